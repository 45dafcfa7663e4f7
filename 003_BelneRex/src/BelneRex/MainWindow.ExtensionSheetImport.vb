' Reads the extension slopes, extension panels, leg combinations and tower combinations blocks
' from the worksheet into the shared view model and the window's controls. RowCount is a cursor
' shared across the blocks, and it advances past each one, so the blocks must be read in this
' order. Each block reads its count first, pushes it through the matching control and raises
' LostFocus, then fills that many rows. Tower combination cells refer by code to slopes, extension
' panels and leg combinations, so those lists must already be filled when they are read, and each
' match raises that item's UsingFlag. The saved default tower combination is applied last.
Imports System.Windows
Imports System.Windows.Media
Imports Fluent
Imports AlreTor
Imports MemberTopology
Imports Resources2

Namespace BelneRex
    Partial Public Class MainWindow
        Inherits RibbonWindow

        Partial Friend NotInheritable Class ExcelDataLoader

            ''' <summary>
            ''' Expects RowCount to point at the extension slopes count row of PrimarySheet, and
            ''' leaves it past the tower combination header and count rows, not past the tower
            ''' combination rows.
            ''' </summary>
            Friend Sub LoadSheetData()

                ' The extensions section is expanded and extensions are turned on before any rows
                ' are read, so the controls and lists filled below are live.
                OwnerWindow.ExpExtensions.IsExpanded = True
                AppGlobals.ViewModel.WithExtensions = True
                ' ====================== Extension Slopes Inputs ==========================================

                ' Get number of existing extension slopes
                OwnerWindow.TxtExtnSlopes.Value = CType(PrimarySheet.Range($"{ResourceStrings.gk()}{RowCount}").Value2, Double?)
                ' The count is taken back from the control rather than from the cell, so any value
                ' the control coerces is the one that sizes the loop below; CInt of an empty value
                ' gives 0 and the loop is skipped.
                AppGlobals.ViewModel.nESlopes = CInt(OwnerWindow.TxtExtnSlopes.Value)
                ' Fire Lost Focus Event to update tower graphic
                OwnerWindow.TxtExtnSlopes.RaiseEvent(New RoutedEventArgs(UIElement.LostFocusEvent))
                ' Skips two rows to reach the auto slope flag row.
                RowCount += 2

                ' Check if slope widths and heights calculated automatically
                OwnerWindow.ChkAutoSlope.IsChecked = (CStr(PrimarySheet.Range($"{ResourceStrings.gk()}{RowCount}").Value2) = ResourceStrings.dp())
                ' Each slope row supplies five text values, one per column, and rows are indexed
                ' by slope position. ExtnSlopesList must already hold at least nESlopes entries.
                For LastRow = 0 To AppGlobals.ViewModel.nESlopes - 1
                    AppGlobals.ViewModel.ExtnSlopesList(LastRow).BwtText = CStr(PrimarySheet.Range($"{ResourceStrings.gk()}{RowCount + LastRow}").Value2)
                    AppGlobals.ViewModel.ExtnSlopesList(LastRow).TwtText = CStr(PrimarySheet.Range($"{ResourceStrings.gL()}{RowCount + LastRow}").Value2)
                    AppGlobals.ViewModel.ExtnSlopesList(LastRow).BwlText = CStr(PrimarySheet.Range($"{ResourceStrings.Ew()}{RowCount + LastRow}").Value2)
                    AppGlobals.ViewModel.ExtnSlopesList(LastRow).TwlText = CStr(PrimarySheet.Range($"{ResourceStrings.gl()}{RowCount + LastRow}").Value2)
                    AppGlobals.ViewModel.ExtnSlopesList(LastRow).seHeight = CStr(PrimarySheet.Range($"{ResourceStrings.gM()}{RowCount + LastRow}").Value2)
                Next
                ' After a VB For loop the counter is one past its last value, so with 3 slopes
                ' LastRow is 3 and RowCount moves 4 rows, the slope rows plus one; with 0 slopes
                ' it moves 1.
                RowCount += LastRow + 1

                ' ====================== Extension Panels ================================================

                ' Get number of extension grid panels
                OwnerWindow.TxtExtnPanels.Value = CType(PrimarySheet.Range($"{ResourceStrings.gM()}{RowCount}").Value2, Double?)
                ' As for slopes, the panel count comes back from the control and sizes the loop
                ' that indexes ExtnPanelsList.
                AppGlobals.ViewModel.nEPanels = CInt(OwnerWindow.TxtExtnPanels.Value)
                ' Fire Lost Focus Event to update tower graphic
                OwnerWindow.TxtExtnPanels.RaiseEvent(New RoutedEventArgs(UIElement.LostFocusEvent))
                RowCount += 1

                For LastRow = 0 To AppGlobals.ViewModel.nEPanels - 1
                    AppGlobals.ViewModel.ExtnPanelsList(LastRow).ExtnPanelCode = CStr(PrimarySheet.Range($"{ResourceStrings.gk()}{RowCount + LastRow}").Value2)
                    AppGlobals.ViewModel.ExtnPanelsList(LastRow).StrPanelHeight = CStr(PrimarySheet.Range($"{ResourceStrings.gL()}{RowCount + LastRow}").Value2)

                    ' A girder width cell equal to ResourceStrings.c() leaves both girder widths
                    ' as they were.
                    If CStr(PrimarySheet.Range($"{ResourceStrings.gl()}{RowCount + LastRow}").Value2) <> ResourceStrings.c() Then
                        ' A cell holding the ResourceStrings.n() separator carries two widths,
                        ' transverse first and longitudinal second; for example "a{n}b" sets Tran
                        ' from a and Long from b. Without the separator the single number is used
                        ' for both, and CDec throws on text that is not numeric.
                        If InStr(CStr(PrimarySheet.Range($"{ResourceStrings.gl()}{RowCount + LastRow}").Value2), ResourceStrings.n()) Then
                            AppGlobals.ViewModel.ExtnPanelsList(LastRow).WidthOfGirderTran = CDec(Split(CStr(PrimarySheet.Range($"{ResourceStrings.gl()}{RowCount + LastRow}").Value2), ResourceStrings.n())(0))
                            AppGlobals.ViewModel.ExtnPanelsList(LastRow).WidthOfGirderLong = CDec(Split(CStr(PrimarySheet.Range($"{ResourceStrings.gl()}{RowCount + LastRow}").Value2), ResourceStrings.n())(1))
                        Else
                            AppGlobals.ViewModel.ExtnPanelsList(LastRow).WidthOfGirderTran = CDec(PrimarySheet.Range($"{ResourceStrings.gl()}{RowCount + LastRow}").Value2)
                            AppGlobals.ViewModel.ExtnPanelsList(LastRow).WidthOfGirderLong = CDec(PrimarySheet.Range($"{ResourceStrings.gl()}{RowCount + LastRow}").Value2)
                        End If
                    End If

                    ' The body slope values are read only when the flag cell is not
                    ' ResourceStrings.c(); the flag is true only when that cell equals
                    ' ResourceStrings.Gt().
                    If CStr(PrimarySheet.Range($"{ResourceStrings.EW()}{RowCount + LastRow}").Value2) <> ResourceStrings.c() Then
                        AppGlobals.ViewModel.ExtnPanelsList(LastRow).IsBodySlopeAdded = (PrimarySheet.Range($"{ResourceStrings.EW()}{RowCount + LastRow}").Value2 = ResourceStrings.Gt())
                        If AppGlobals.ViewModel.ExtnPanelsList(LastRow).IsBodySlopeAdded Then
                            AppGlobals.ViewModel.ExtnPanelsList(LastRow).BodySlopeNode = CStr(PrimarySheet.Range($"{ResourceStrings.gR()}{RowCount + LastRow}").Value2)
                            AppGlobals.ViewModel.ExtnPanelsList(LastRow).BodySlopeWidTran = CStr(PrimarySheet.Range($"{ResourceStrings.gS()}{RowCount + LastRow}").Value2)
                            ' Each body slope text box is shown light gray when its value equals
                            ' ResourceStrings.dp() and black otherwise. The four text boxes are
                            ' shared, so after the loop they reflect the last panel that had a
                            ' body slope.
                            OwnerWindow.TxtExtnSlopeWidTran.Foreground = If(AppGlobals.ViewModel.ExtnPanelsList(LastRow).BodySlopeWidTran = ResourceStrings.dp(), Brushes.LightGray, Brushes.Black)
                            AppGlobals.ViewModel.ExtnPanelsList(LastRow).BodySlopeHgtTran = CStr(PrimarySheet.Range($"{ResourceStrings.gs()}{RowCount + LastRow}").Value2)
                            OwnerWindow.TxtExtnSlopeHgtTran.Foreground = If(AppGlobals.ViewModel.ExtnPanelsList(LastRow).BodySlopeHgtTran = ResourceStrings.dp(), Brushes.LightGray, Brushes.Black)
                            AppGlobals.ViewModel.ExtnPanelsList(LastRow).BodySlopeWidLong = CStr(PrimarySheet.Range($"{ResourceStrings.gT()}{RowCount + LastRow}").Value2)
                            OwnerWindow.TxtExtnSlopeWidLong.Foreground = If(AppGlobals.ViewModel.ExtnPanelsList(LastRow).BodySlopeWidLong = ResourceStrings.dp(), Brushes.LightGray, Brushes.Black)
                            AppGlobals.ViewModel.ExtnPanelsList(LastRow).BodySlopeHgtLong = CStr(PrimarySheet.Range($"{ResourceStrings.EV()}{RowCount + LastRow}").Value2)
                            OwnerWindow.TxtExtnSlopeHgtLong.Foreground = If(AppGlobals.ViewModel.ExtnPanelsList(LastRow).BodySlopeHgtLong = ResourceStrings.dp(), Brushes.LightGray, Brushes.Black)
                        End If
                    End If

                    ' The panel type comes from the entry in FullExtensionsNamesList whose
                    ' PanelPattern matches this one.
                    AppGlobals.ViewModel.ExtnPanelsList(LastRow).PanelPattern = CStr(PrimarySheet.Range($"{ResourceStrings.Ew()}{RowCount + LastRow}").Value2)
                    If AppGlobals.ViewModel.ExtnPanelsList(LastRow).PanelPattern <> ResourceStrings.c() Then
                        Try
                            ' FirstOrDefault gives Nothing when no pattern matches, and reading
                            ' PanelType from it then throws, which sends control to the Catch
                            ' below.
                            AppGlobals.ViewModel.ExtnPanelsList(LastRow).PanelType = AppGlobals.ViewModel.FullExtensionsNamesList.FirstOrDefault(Function(ba As PanelsInfo) ba.PanelPattern = AppGlobals.ViewModel.ExtnPanelsList(LastRow).PanelPattern).PanelType

                            ' Panels of type ResourceStrings.bV() get a fixed height text and a
                            ' cleared numeric height, whatever the sheet held.
                            If AppGlobals.ViewModel.ExtnPanelsList(LastRow).PanelType = ResourceStrings.bV() Then
                                AppGlobals.ViewModel.ExtnPanelsList(LastRow).StrPanelHeight = ResourceStrings.Dj()
                                AppGlobals.ViewModel.ExtnPanelsList(LastRow).PanelHeight = Nothing
                            End If

                            ' The girder cells are disabled when the type does not contain
                            ' ResourceStrings.Ev(); they are only ever set to True here, never
                            ' cleared.
                            If InStr(AppGlobals.ViewModel.ExtnPanelsList(LastRow).PanelType, ResourceStrings.Ev()) = 0 Then
                                AppGlobals.ViewModel.ExtnPanelsList(LastRow).GirderTranCellDisable = True
                                AppGlobals.ViewModel.ExtnPanelsList(LastRow).GirderLongCellDisable = True
                            End If

                            ' Height is locked for type bV(). The additional inputs are locked for
                            ' type bV() or for a type exactly equal to Ev().
                            AppGlobals.ViewModel.ExtnPanelsList(LastRow).HeightCellDisable = (AppGlobals.ViewModel.ExtnPanelsList(LastRow).PanelType = ResourceStrings.bV())
                            AppGlobals.ViewModel.ExtnPanelsList(LastRow).ExtnAddlInputsCellDisable = (AppGlobals.ViewModel.ExtnPanelsList(LastRow).PanelType = ResourceStrings.bV()) Or (AppGlobals.ViewModel.ExtnPanelsList(LastRow).PanelType = ResourceStrings.Ev())
                        Catch ex As Exception
                            ' IsExported acts as a suppress flag: the first unknown pattern
                            ' prompts, and answering No stops the prompts for every later row in
                            ' the import.
                            If IsExported = False Then
                                If MsgBox(String.Format(ResourceStrings.amZ(), AppGlobals.ViewModel.ExtnPanelsList(LastRow).PanelPattern, ResourceStrings.CD()), vbCritical + vbYesNo + vbQuestion, ResourceStrings.Bl()) = vbNo Then
                                    IsExported = True
                                End If
                            End If
                            ' The unknown pattern is cleared so that the row is left without a
                            ' pattern.
                            AppGlobals.ViewModel.ExtnPanelsList(LastRow).PanelPattern = ResourceStrings.c()
                        End Try
                    End If
                Next
                ' Moves past the panel rows and one more row, as for slopes: nEPanels + 1.
                RowCount += LastRow + 1

                ' The leg extension codes are rebuilt from every panel in the list, not only the
                ' nEPanels rows just read, taking each one whose type contains
                ' ResourceStrings.bE().
                AppGlobals.ViewModel.LegExtensionsCodesList.Clear()
                For Each pn In AppGlobals.ViewModel.ExtnPanelsList
                    If pn.PanelType IsNot Nothing Then
                        If InStr(pn.PanelType, ResourceStrings.bE()) Then
                            AppGlobals.ViewModel.LegExtensionsCodesList.Add(pn.ExtnPanelCode)
                        End If
                    End If
                Next

                ' ======================= Tower Combinations ===============================================

                ' Get number of additional leg loading combinations
                Dim va = PrimarySheet.Range($"{ResourceStrings.EW()}{RowCount}").Value2
                ' The raw cell value is kept in va because it is used again further down to
                ' advance RowCount.
                OwnerWindow.TxtLegComb.Value = va
                AppGlobals.ViewModel.nLegCombs = CInt(OwnerWindow.TxtLegComb.Value)
                ' Fire Lost Focus Event to update tower graphic
                OwnerWindow.TxtLegComb.RaiseEvent(New RoutedEventArgs(UIElement.LostFocusEvent))
                RowCount += 1

                ' Each leg combination row gives a code, four corner values and a wind corner.
                ' LegCombsList must already hold at least nLegCombs entries.
                For LastRow = 0 To AppGlobals.ViewModel.nLegCombs - 1
                    AppGlobals.ViewModel.LegCombsList(LastRow).LegCode = CStr(PrimarySheet.Range($"{ResourceStrings.gk()}{RowCount + LastRow}").Value2)
                    AppGlobals.ViewModel.LegCombsList(LastRow).Corner1 = CStr(PrimarySheet.Range($"{ResourceStrings.gL()}{RowCount + LastRow}").Value2)
                    AppGlobals.ViewModel.LegCombsList(LastRow).Corner2 = CStr(PrimarySheet.Range($"{ResourceStrings.Ew()}{RowCount + LastRow}").Value2)
                    AppGlobals.ViewModel.LegCombsList(LastRow).Corner3 = CStr(PrimarySheet.Range($"{ResourceStrings.gl()}{RowCount + LastRow}").Value2)
                    AppGlobals.ViewModel.LegCombsList(LastRow).Corner4 = CStr(PrimarySheet.Range($"{ResourceStrings.gM()}{RowCount + LastRow}").Value2)
                    ' An empty wind corner cell, one equal to ResourceStrings.c(), falls back to
                    ' the first entry of CmbWindCorners.
                    AppGlobals.ViewModel.LegCombsList(LastRow).WindCorner = If(CStr(PrimarySheet.Range($"{ResourceStrings.EW()}{RowCount + LastRow}").Value2) = ResourceStrings.c(), AppGlobals.ViewModel.CmbWindCorners(0), PrimarySheet.Range($"{ResourceStrings.EW()}{RowCount + LastRow}").Value2)
                Next

                ' After the loop LastRow equals nLegCombs, so LastRow - 1 is the last combination
                ' read. The number after ResourceStrings.Mi() or ResourceStrings.ec() in its code
                ' becomes UniqueLegCombID; for example a code of "x{Mi}7" gives 7. CInt throws if
                ' that part is not numeric.
                If AppGlobals.ViewModel.LegCombsList.Any Then
                    If InStr(AppGlobals.ViewModel.LegCombsList(LastRow - 1).LegCode, ResourceStrings.Mi()) Then
                        OwnerWindow.UniqueLegCombID = CInt(Split(AppGlobals.ViewModel.LegCombsList(LastRow - 1).LegCode, ResourceStrings.Mi())(1))
                    Else
                        OwnerWindow.UniqueLegCombID = CInt(Split(AppGlobals.ViewModel.LegCombsList(LastRow - 1).LegCode, ResourceStrings.ec())(1))
                    End If
                End If

                ' Here the raw count cell is used instead of LastRow; with 2 combinations the
                ' cursor moves 3 rows.
                RowCount += va + 1

                ' Get number of defined tower combination/s
                OwnerWindow.TxtTowComb.Value = CType(PrimarySheet.Range($"{ResourceStrings.Ew()}{RowCount}").Value2, Double?)
                ' k11 keeps the tower combination header row. The extension heights list and the
                ' saved default ID are read from this row, while RowCount moves on to the
                ' combination rows.
                Dim k11 = RowCount
                Dim saveddefaultrowId As Integer = 0
                ' Older sheets lack the marker, so saveddefaultrowId stays 0. TryParse also leaves
                ' it 0 when the cell is not an integer.
                Dim strAutoSecSnap As String = CStr(PrimarySheet.Range($"{ResourceStrings.gl()}{k11}").Value2)

                ' Backward compatibility: check if saved default row ID is present
                If String.Equals(strAutoSecSnap, ResourceStrings.iV(), StringComparison.OrdinalIgnoreCase) Then
                    Integer.TryParse(CStr(PrimarySheet.Range($"{ResourceStrings.gM()}{k11}").Value2), saveddefaultrowId)
                End If

                AppGlobals.ViewModel.nTowCombs = CInt(OwnerWindow.TxtTowComb.Value)
                ' Fire Lost Focus Event to update tower graphic
                OwnerWindow.TxtTowComb.RaiseEvent(New RoutedEventArgs(UIElement.LostFocusEvent))
                RowCount += 1

                ' Tower combination IDs are 1-based positions.
                For LastRow = 0 To AppGlobals.ViewModel.nTowCombs - 1
                    AppGlobals.ViewModel.TowCombsList(LastRow).ID = LastRow + 1
                    AppGlobals.ViewModel.TowCombsList(LastRow).Description = CStr(PrimarySheet.Range($"{ResourceStrings.gk()}{RowCount + LastRow}").Value2)
                    ' The header row cell holds one extension height per combination, separated by
                    ' ResourceStrings.n(), and combination LastRow takes the element at LastRow.
                    ' Too few elements makes the index throw.
                    If PrimarySheet.Range($"{ResourceStrings.EW()}{k11}").Value2 <> ResourceStrings.c() Then
                        AppGlobals.ViewModel.TowCombsList(LastRow).ExtnHeight = CDec(Split(CStr(PrimarySheet.Range($"{ResourceStrings.EW()}{k11}").Value2), ResourceStrings.n())(LastRow))
                    End If

                    ' Update Dropdown menu item content
                    For Each cc As Fluent.MenuItem In OwnerWindow.RibBtnTowerComb.Items
                        If cc.Header = AppGlobals.ViewModel.TowCombsList(LastRow).TCName Then
                            cc.Description = AppGlobals.ViewModel.TowCombsList(LastRow).Description
                            cc.ToolTip = cc.Description
                            Exit For
                        End If
                    Next

                    ' Panel cells start at column 4 and are read left to right until the property
                    ' named by ResourceStrings.iW() returns Nothing. Each panel gets position jj -
                    ' 3, so column 4 is panel 1.
                    Dim jj As Integer
                    jj = 4
                    Do While CallByName(PrimarySheet.Cells(RowCount + LastRow, jj), ResourceStrings.iW(), CallType.Get) IsNot Nothing
                        ' A cell holds slope and panel separated by ResourceStrings.n(), with an
                        ' optional third part for wind load. With no separator, indexing element 1
                        ' throws.
                        Dim myTPanel As New MainViewModel.TowCombPanelsGrid(jj - 3) With {
                            .TowSlope = Split(CStr(CallByName(PrimarySheet.Cells(RowCount + LastRow, jj), ResourceStrings.iW(), CallType.Get)), ResourceStrings.n())(0),
                            .TowPanel = Split(CStr(CallByName(PrimarySheet.Cells(RowCount + LastRow, jj), ResourceStrings.iW(), CallType.Get)), ResourceStrings.n())(1)
                        }

                        ' The slope reference is normalized to ResourceStrings.Em() plus the part
                        ' after the separator. Without Mi() the text is lowercased and split on
                        ' ResourceStrings.amz() instead.
                        If InStr(myTPanel.TowSlope, ResourceStrings.Mi()) = 0 Then
                            myTPanel.TowSlope = ResourceStrings.Em() & Split(myTPanel.TowSlope.ToLower, ResourceStrings.amz())(1)
                        Else
                            myTPanel.TowSlope = ResourceStrings.Em() & Split(myTPanel.TowSlope, ResourceStrings.Mi())(1)
                        End If

                        ' Only First Occurance of slope is considered
                        Dim sl = (From pp As MainViewModel.SlopeGrid In AppGlobals.ViewModel.ExtnSlopesList
                                  Where pp.ID.ToUpper = myTPanel.TowSlope.ToUpper).First
                        ' First throws when no slope ID matches, case-insensitively. UsingFlag
                        ' counts how many tower panels reference each slope.
                        sl.UsingFlag += 1

                        If myTPanel.TowPanel <> ResourceStrings.c() Then
                            ' Panel codes containing ResourceStrings.bI() refer to leg
                            ' combinations and are counted only when leg combinations exist. Every
                            ' other code must match an extension panel, whose type is copied onto
                            ' the tower panel.
                            If InStr(myTPanel.TowPanel, ResourceStrings.bI()) Then
                                If AppGlobals.ViewModel.LegCombsList.Any Then
                                    Dim lg = (From pp As MainViewModel.LegCombGrid In AppGlobals.ViewModel.LegCombsList
                                              Where pp.LegCode.ToUpper = myTPanel.TowPanel.ToUpper).First
                                    lg.UsingFlag += 1
                                End If
                            Else
                                Dim ep = (From pp As MainViewModel.PanelGrid In AppGlobals.ViewModel.ExtnPanelsList
                                          Where pp.ExtnPanelCode.ToUpper = myTPanel.TowPanel.ToUpper).First
                                ep.UsingFlag += 1
                                myTPanel.TowPanelType = (From pp As MainViewModel.PanelGrid In AppGlobals.ViewModel.ExtnPanelsList
                                                         Where pp.ExtnPanelCode.ToUpper = myTPanel.TowPanel.ToUpper).First.PanelType
                            End If
                        End If
                        ' The wind load is taken only when the cell has exactly three parts.
                        If Split(CStr(CallByName(PrimarySheet.Cells(RowCount + LastRow, jj), ResourceStrings.iW(), CallType.Get)), ResourceStrings.n()).Count = 3 Then
                            myTPanel.TowWindLoad = Split(CStr(CallByName(PrimarySheet.Cells(RowCount + LastRow, jj), ResourceStrings.iW(), CallType.Get)), ResourceStrings.n())(2)
                        End If
                        ' Type bV() panels never carry a wind load, even if the sheet gives one.
                        If myTPanel.TowPanelType = ResourceStrings.bV() Then
                            myTPanel.TowWindLoad = ResourceStrings.c()
                        End If

                        AppGlobals.ViewModel.TowCombsList(LastRow).TowCPanelsList.Add(myTPanel)
                        ' Count tracks the panels added, one per nonempty cell.
                        AppGlobals.ViewModel.TowCombsList(LastRow).Count += 1
                        jj += 1
                    Loop
                Next

                Dim idxx As Integer

                'Apply saved default Tower Combination
                idxx = AppGlobals.ViewModel.ApplySavedDefaultTowComb(saveddefaultrowId)
                ' ApplySavedDefaultTowComb returns the menu index to select, or a negative value
                ' when there is none. Raising Click on that ribbon item runs the same path as a
                ' user choosing it.
                If idxx >= 0 Then CType(OwnerWindow.RibBtnTowerComb.Items(idxx), Fluent.MenuItem).RaiseEvent(New RoutedEventArgs(System.Windows.Controls.MenuItem.ClickEvent))
            End Sub

        End Class

    End Class
End Namespace
