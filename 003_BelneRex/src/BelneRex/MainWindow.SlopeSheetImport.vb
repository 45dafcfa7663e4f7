' Imports an Excel sheet's tower settings and slope table into the shared view model and the owner
' window. ImportSlopes reads the slope count first and pushes it through the TxtSlopes box and its
' LostFocus event. It then reads the option cells and fills SlopesList row by row, updating the
' slope panel stack for each entry. The Match functions compare a circuit or clearance ID with one
' cell whose row is LastColumn + RowCount, so callers set those two fields before using them.
' LastRow is shared state: the import loop leaves it set, and ClearSlopeRow reads it.
Imports System.Windows
Imports MemberTopology

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    Partial Friend NotInheritable Class ExcelDataLoader

        ''' <summary>
        ''' The worksheet that ImportSlopes and the Match functions read from; it must be set before
        ''' they are called.
        ''' </summary>
        Public PrimarySheet As Microsoft.Office.Interop.Excel.Worksheet
        ''' <summary>
        ''' Serves as the ImportSlopes loop counter and keeps its value afterwards, so a full loop
        ''' over 3 slopes leaves it at 4, and ClearSlopeRow works from that value.
        ''' </summary>
        Public LastRow As Integer
        ''' <summary>
        ''' Added to RowCount to give the sheet row that the Match functions read; for example, 10
        ''' plus 2 reads row 12.
        ''' </summary>
        Public LastColumn As Integer
        ''' <summary>
        ''' The offset added to LastColumn; changing it between calls moves the Match functions to
        ''' another row.
        ''' </summary>
        Public RowCount As Integer
        ''' <summary>
        ''' Window whose controls and UpdatePanelStack the import drives; it must be set before
        ''' ImportSlopes or ClearSlopeRow runs.
        ''' </summary>
        Public OwnerWindow As MainWindow

        Friend Sub ImportSlopes()
            ' An empty count cell gives Nothing here, since Value2 is Nothing and the cast goes to
            ' a nullable Double.
            OwnerWindow.TxtSlopes.Value = CType(PrimarySheet.Range(Resources2.ResourceStrings.SlopeCountCell()).Value2, Double?)
            ' BlockHandlers is cleared before the LostFocus event below is raised, so the order of
            ' these lines matters to any handler that checks it.
            OwnerWindow.BlockHandlers = False
            ' CInt rounds to the nearest whole number, with halves going to even, so a cell
            ' holding 3.6 gives 4 slopes and 2.5 gives 2.
            AppGlobals.ViewModel.nSlopes = CInt(OwnerWindow.TxtSlopes.Value)
            AppGlobals.LoggerFor(Resources2.ResourceStrings.LoggerSource()).Debug(Resources2.ResourceStrings.SlopeCountLogMessage(), AppGlobals.ViewModel.nSlopes)
            ' Raising LostFocus by hand runs the box's focus-loss handlers with the new value, as
            ' if the user had left the box, and the SlopesList count is logged only after that.
            CType(OwnerWindow.TxtSlopes, UIElement).RaiseEvent(New RoutedEventArgs(UIElement.LostFocusEvent))
            AppGlobals.LoggerFor(Resources2.ResourceStrings.LoggerSource()).Debug(Resources2.ResourceStrings.SlopeListLogMessage(), AppGlobals.ViewModel.SlopesList.Count)
            ' This only logs the mismatch, and the loop below stops at the last entry that
            ' SlopesList holds.
            If AppGlobals.ViewModel.nSlopes <> 0 AndAlso Not AppGlobals.ViewModel.SlopesList.Any Then AppGlobals.LoggerFor(Resources2.ResourceStrings.LoggerSource()).Error(Resources2.ResourceStrings.SlopesMissingMessage())
            ' Both comparisons run because Or does not short-circuit; the flag is True when the
            ' cross-bracing cell holds either text.
            AppGlobals.ViewModel.WithRedundants = (PrimarySheet.Range(Resources2.ResourceStrings.CrossBracingCell()).Value2 = Resources2.ResourceStrings.DefaultValueText() Or PrimarySheet.Range(Resources2.ResourceStrings.CrossBracingCell()).Value2 = Resources2.ResourceStrings.AlternateValueText())
            ' When the cell holds the default text, the fixed value is used; otherwise the raw
            ' cell value is assigned and converted to the property's type. The option cells below
            ' follow the same pattern, each with its own fallback.
            AppGlobals.ViewModel.IsContinousRed = If(CStr(PrimarySheet.Range(Resources2.ResourceStrings.ContinuousRedundantCell()).Value2) = Resources2.ResourceStrings.DefaultValueText(), True, PrimarySheet.Range(Resources2.ResourceStrings.ContinuousRedundantCell()).Value2)
            AppGlobals.ViewModel.UsePanelCG = If(CStr(PrimarySheet.Range(Resources2.ResourceStrings.PanelCgCell()).Value2) = Resources2.ResourceStrings.DefaultValueText(), True, PrimarySheet.Range(Resources2.ResourceStrings.PanelCgCell()).Value2)
            AppGlobals.ViewModel.TowerShape = PrimarySheet.Range(Resources2.ResourceStrings.TowerShapeCell()).Value2
            AppGlobals.ViewModel.DimensionType = If(CType(PrimarySheet.Range(Resources2.ResourceStrings.DimensionSystemCell()).Value2, String) = Resources2.ResourceStrings.DefaultValueText(), Resources2.ResourceStrings.DefaultDimensionType(), PrimarySheet.Range(Resources2.ResourceStrings.DimensionSystemCell()).Value2)
            AppGlobals.ViewModel.IncludePLSInsulators = If(CStr(PrimarySheet.Range(Resources2.ResourceStrings.IncludePlsInsulatorsCell()).Value2) = Resources2.ResourceStrings.DefaultValueText(), False, PrimarySheet.Range(Resources2.ResourceStrings.IncludePlsInsulatorsCell()).Value2)
            AppGlobals.ViewModel.UnitSystem = If(CStr(PrimarySheet.Range(Resources2.ResourceStrings.UnitSystemCell()).Value2) = Resources2.ResourceStrings.DefaultValueText(), AlreTor.Pat_Enums.UnitSystemEnum.Metric, PrimarySheet.Range(Resources2.ResourceStrings.UnitSystemCell()).Value2)
            ' Extensions and auto slope are switched off on every import, whatever the sheet
            ' holds.
            OwnerWindow.ExpExtensions.IsExpanded = False
            AppGlobals.ViewModel.WithExtensions = False
            OwnerWindow.ChkAutoSlope.IsChecked = False
            ' LastRow is a field used as the loop counter, so each slope is read from sheet row
            ' LastRow + 5. For example, slope 3 is read from row 8 into SlopesList index 2. The
            ' loop reads no more than the entries SlopesList holds, and a count of zero reads no
            ' rows.
            For LastRow = 1 To Math.Min(AppGlobals.ViewModel.nSlopes, AppGlobals.ViewModel.SlopesList.Count) 'Put the data in the project
                ' The leg-type cell is read again for each slope, and it chooses which column
                ' layout the slope row uses.
                If PrimarySheet.Range(Resources2.ResourceStrings.LegTypeCell()).Value2 = Resources2.ResourceStrings.MarkerText() Then
                    AppGlobals.ViewModel.SlopesList(LastRow - 1).BottomWebThickness = PrimarySheet.Range(Resources2.ResourceStrings.BwtColumn() & CStr(LastRow + 5)).Value2
                    AppGlobals.ViewModel.SlopesList(LastRow - 1).TopWebThickness = PrimarySheet.Range(Resources2.ResourceStrings.TwtColumn() & CStr(LastRow + 5)).Value2
                    ' In this layout the web lengths come from the same cells as the web
                    ' thicknesses.
                    AppGlobals.ViewModel.SlopesList(LastRow - 1).BottomWebLength = PrimarySheet.Range(Resources2.ResourceStrings.BwtColumn() & CStr(LastRow + 5)).Value2
                    AppGlobals.ViewModel.SlopesList(LastRow - 1).TopWebLength = PrimarySheet.Range(Resources2.ResourceStrings.TwtColumn() & CStr(LastRow + 5)).Value2
                    AppGlobals.ViewModel.SlopesList(LastRow - 1).Height = PrimarySheet.Range(Resources2.ResourceStrings.HeightColumn() & CStr(LastRow + 5)).Value2 'The slope height between legs
                    AppGlobals.ViewModel.SlopesList(LastRow - 1).PanelCount = PrimarySheet.Range(Resources2.ResourceStrings.PanelCountColumn() & CStr(LastRow + 5)).Value2 'The panel count in the given slope or tab
                    AppGlobals.ViewModel.SlopesList(LastRow - 1).PCount = AppGlobals.ViewModel.SlopesList(LastRow - 1).PanelCount 'The panel count in the given slope or tab
                Else
                    AppGlobals.ViewModel.SlopesList(LastRow - 1).BottomWebThickness = PrimarySheet.Range(Resources2.ResourceStrings.BwtColumn() & CStr(LastRow + 5)).Value2
                    AppGlobals.ViewModel.SlopesList(LastRow - 1).TopWebThickness = PrimarySheet.Range(Resources2.ResourceStrings.TwtColumn() & CStr(LastRow + 5)).Value2
                    ' This layout reads six different columns: the lengths come from the height
                    ' and panel-count columns, and the height and panel count come from the low
                    ' height and low panel-count columns.
                    AppGlobals.ViewModel.SlopesList(LastRow - 1).BottomWebLength = PrimarySheet.Range(Resources2.ResourceStrings.HeightColumn() & CStr(LastRow + 5)).Value2
                    AppGlobals.ViewModel.SlopesList(LastRow - 1).TopWebLength = PrimarySheet.Range(Resources2.ResourceStrings.PanelCountColumn() & CStr(LastRow + 5)).Value2
                    AppGlobals.ViewModel.SlopesList(LastRow - 1).Height = PrimarySheet.Range(Resources2.ResourceStrings.LowHeightColumn() & CStr(LastRow + 5)).Value2 'The slope height between legs
                    AppGlobals.ViewModel.SlopesList(LastRow - 1).PanelCount = PrimarySheet.Range(Resources2.ResourceStrings.LowPanelCountColumn() & CStr(LastRow + 5)).Value2 'The panel count in the given slope or tab
                    AppGlobals.ViewModel.SlopesList(LastRow - 1).PCount = AppGlobals.ViewModel.SlopesList(LastRow - 1).PanelCount 'The panel count in the given slope or tab
                End If
                ' The stack index is zero based, matching SlopesList, and it is given the panel
                ' count that was just read.
                OwnerWindow.UpdatePanelStack(Resources2.ResourceStrings.SlopeStackName(), LastRow - 1, AppGlobals.ViewModel.SlopesList(LastRow - 1).PanelCount)
            Next
        End Sub

        ''' <summary>
        ''' The signature fits Predicate(Of Circuit), so it can be passed with AddressOf. The cell
        ''' row is worked out again on each call, so changing LastColumn or RowCount between calls
        ''' changes the cell being compared.
        ''' </summary>
        Friend Function MatchCircuitA(ByVal circuit As AlreTor.Pat_Arm.Circuit) As Boolean
            Return circuit.ID = PrimarySheet.Range(Resources2.ResourceStrings.CircuitColumnA() & CStr(LastColumn + RowCount)).Value2
        End Function
        Friend Function MatchCircuitB(ByVal circuit As AlreTor.Pat_Arm.Circuit) As Boolean
            Return circuit.ID = PrimarySheet.Range(Resources2.ResourceStrings.CircuitColumnB() & CStr(LastColumn + RowCount)).Value2
        End Function
        ''' <summary>
        ''' Same check as the circuit predicates, made against a clearance ID in its own column.
        ''' </summary>
        Friend Function MatchClearanceA(ByVal clearance As AlreTor.Pat_Arm.Clearance) As Boolean
            Return clearance.ID = PrimarySheet.Range(Resources2.ResourceStrings.ClearanceColumnA() & CStr(LastColumn + RowCount)).Value2
        End Function
        Friend Function MatchCircuitC(ByVal circuit As AlreTor.Pat_Arm.Circuit) As Boolean
            Return circuit.ID = PrimarySheet.Range(Resources2.ResourceStrings.CircuitColumnC() & CStr(LastColumn + RowCount)).Value2
        End Function
        Friend Function MatchClearanceB(ByVal clearance As AlreTor.Pat_Arm.Clearance) As Boolean
            Return clearance.ID = PrimarySheet.Range(Resources2.ResourceStrings.ClearanceColumnB() & CStr(LastColumn + RowCount)).Value2
        End Function
        Friend Function MatchCircuitD(ByVal circuit As AlreTor.Pat_Arm.Circuit) As Boolean
            Return circuit.ID = PrimarySheet.Range(Resources2.ResourceStrings.CircuitColumnD() & CStr(LastColumn + RowCount)).Value2
        End Function
        Friend Function MatchClearanceC(ByVal clearance As AlreTor.Pat_Arm.Clearance) As Boolean
            Return clearance.ID = PrimarySheet.Range(Resources2.ResourceStrings.ClearanceColumnC() & CStr(LastColumn + RowCount)).Value2
        End Function
        Friend Function MatchCircuitE(ByVal circuit As AlreTor.Pat_Arm.Circuit) As Boolean
            Return circuit.ID = PrimarySheet.Range(Resources2.ResourceStrings.CircuitColumnE() & CStr(LastColumn + RowCount)).Value2
        End Function
        Friend Function MatchClearanceD(ByVal clearance As AlreTor.Pat_Arm.Clearance) As Boolean
            Return clearance.ID = PrimarySheet.Range(Resources2.ResourceStrings.ClearanceColumnD() & CStr(LastColumn + RowCount)).Value2
        End Function
        ''' <summary>
        ''' Uses whatever LastRow holds when it is called; right after ImportSlopes over 3 slopes
        ''' that is 4, so index 3 is given a count of 0 under the MarkerText stack name.
        ''' </summary>
        Friend Sub ClearSlopeRow()
            OwnerWindow.UpdatePanelStack(Resources2.ResourceStrings.MarkerText(), LastRow - 1, 0) 'The slope ID in VM.SlopesList
        End Sub
    End Class

End Class
End Namespace
