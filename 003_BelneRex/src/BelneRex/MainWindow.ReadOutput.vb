' Reads a design-output workbook through hidden Excel automation on a background progress worker
' and loads its contents into the shared view model, then rebuilds the tower. The workbook is
' opened read-only and must hold three worksheets, which are read in a fixed order. The turn sheet
' yields angle profiles sorted into five lists by their note. The XN sheet yields design groups
' that point at those profiles, and the settings sheet yields members that point at those groups.
' Any exception is logged, optionally shown, and marks the read as cancelled; the Finally block
' closes Excel and releases its COM objects whatever the outcome.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports MemberTopology
Imports Microsoft.Office.Interop.Excel
Imports Ookii.Dialogs.Wpf
Imports PatGen
Imports AlreTor
Imports Resources2

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' Runs on the worker thread and reports progress through ReadOutputProgress rather than the
    ''' sender. Every early exit sets _ReadOutputCancelled; a user cancellation also sets e.Cancel,
    ''' while a missing sheet or an exception does not.
    ''' </summary>
    Private Sub ReadOutputDoWork(sender As Object, e As DoWorkEventArgs)
        Dim ProgressWorker = DirectCast(sender, ProgressDialog)

        ' DisplayAlerts is off so Excel raises no prompts that would stall an unattended,
        ' invisible instance.
        Dim ExcelInstance = New Microsoft.Office.Interop.Excel.Application With {
            .Visible = False,
            .DisplayAlerts = False
        }

        Dim ExcelApp = ExcelInstance
        Dim ExcelWorkBook As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim TurnSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim SettingsSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        Dim XNSheet As Microsoft.Office.Interop.Excel.Worksheet = Nothing
        ' The Workbooks collection is kept in a variable so that Finally can release it
        ' explicitly, along with every other COM object used here.
        Dim ExcelWorkBooks = ExcelApp.Workbooks
        ' Maps each angle type to the turn note of its first row in the turn sheet; the XN loop
        ' uses it to choose which profile list to search.
        Dim AlternateSketchReference As New Dictionary(Of String, String)

        Try
            ' The read-back names the tower's members: those of every panel and grid RefreshDrawing draws.
            ReplaceTowerMembers(TowerPanels.Where(Function(p) p IsNot Nothing AndAlso p.Render).SelectMany(Function(p) RenderedGrids(p)).Where(Function(g) g.IFC_Members IsNot Nothing).SelectMany(Function(g) g.IFC_Members))
            ' Progress runs in stages: 10 opening, 30 turn sheet, 60 to 80 XN sheet, 80 to 100
            ' settings sheet.
            ReadOutputProgress.ReportProgress(10, ResourceStrings.ReadOutputMsg_OpeningChecks, ResourceStrings.InputField_Empty)

            TurnSheet = Nothing
            SettingsSheet = Nothing
            XNSheet = Nothing

            ExcelWorkBook = ExcelWorkBooks.Open(AppGlobals.ViewModel.UpdatedDesignOutputFileName, [ReadOnly]:=True)

            ' Or, not OrElse, is used, so all three lookups run even after one fails; sheets found
            ' before the failure are still released in Finally.
            If Not _
                TryFindWorksheet(ResourceStrings.DesignOutput_TurnSheetName, ExcelWorkBook, TurnSheet) _
                Or Not _
                TryFindWorksheet(ResourceStrings.DesignOutput_SettingsSheetName, ExcelWorkBook, SettingsSheet) _
                Or Not _
                TryFindWorksheet(ResourceStrings.DesignOutput_XNSheetName, ExcelWorkBook, XNSheet) Then

                If Not _SuppressReadOutputErrorMessages Then
                    MsgBox(ResourceStrings.ErrorMsg_WorksheetMissing, MsgBoxStyle.Critical, ResourceStrings.ErrorCaption_WorksheetMissing)
                End If
                _ReadOutputCancelled = True

                ' Exit Sub inside Try still runs Finally, so Excel is closed on this path too.
                Exit Sub
            End If

            If ProgressWorker.CancellationPending Then
                _ReadOutputCancelled = True
                e.Cancel = True
                Exit Sub
            End If

            ReadOutputProgress.ReportProgress(30, ResourceStrings.ReadOutputMsg_ReadSettings, ResourceStrings.InputField_Empty)

            Dim AnglesDB07 As New List(Of AnglesDB)
            Dim AnglesDB06 As New List(Of AnglesDB)
            Dim AnglesDB05 As New List(Of AnglesDB)
            Dim AnglesDB03 As New List(Of AnglesDB)
            Dim AnglesDB02 As New List(Of AnglesDB)

            Dim AngleType As String
            Dim AngleSize As String
            Dim Ha As Decimal
            Dim Hb As Decimal
            Dim Hc As Decimal
            Dim TurnNotes As String
            Dim TurnMarks As List(Of Decimal)
            Dim DefaultTurn As Decimal
            Dim DefaultTurnDir As Decimal

            ' The last used row bounds the loop; row 1 holds headers, so a sheet with only headers
            ' yields no profiles.
            Dim TurnEndRow = TurnSheet.Cells.SpecialCells(XlCellType.xlCellTypeLastCell).Row
            Dim AngleSections As New ObservableCollectionFast(Of String)
            Dim AngleTypes As New ObservableCollectionFast(Of String)

            For r = 2 To TurnEndRow

                If ProgressWorker.CancellationPending Then
                    _ReadOutputCancelled = True
                    e.Cancel = True
                    Exit Sub
                End If

                ' Rows whose angle type in column 1 is empty are skipped.
                If CStr(TurnSheet.Cells(r, 1).Value) <> ResourceStrings.InputField_Empty Then
                    ' Columns 3 to 5 are scaled by ten before they are used as backmark lookup
                    ' keys, so a cell holding 7.5 becomes 75.
                    Ha = TurnSheet.Cells(r, 3).Value * 10
                    Hb = TurnSheet.Cells(r, 4).Value * 10
                    Hc = TurnSheet.Cells(r, 5).Value * 10

                    ' A new list is made for each row because each AnglesDB is given this list,
                    ' and reusing one would share it between profiles.
                    TurnMarks = New List(Of Decimal)

                    ' Reset for each row so that values from an earlier row cannot carry into this
                    ' row's profile.
                    DefaultTurn = 6
                    DefaultTurnDir = -1

                    _AngleBackmarksLibrary.TryGetBackmarks(AppGlobals.ViewModel.AngleBackmarkGroup, Ha, Hb, Hc, TurnMarks)
                    _AngleBackmarksLibrary.TryGetDecimal(AppGlobals.ViewModel.AngleBackmarkGroup, Ha, Hb, Hc, ResourceStrings.DesignFileColumnHeader_DefaultTurn, DefaultTurn)
                    _AngleBackmarksLibrary.TryGetDecimal(AppGlobals.ViewModel.AngleBackmarkGroup, Ha, Hb, Hc, ResourceStrings.DesignFileColumnHeader_DefaultTurnDir, DefaultTurnDir)

                    ' The note in column 13 picks one of the five lists; a note matching none adds
                    ' no profile, but the type and size are still recorded below.
                    TurnNotes = TurnSheet.Cells(r, 13).Value

                    AngleType = TurnSheet.Cells(r, 1).Value
                    AngleSize = TurnSheet.Cells(r, 2).Value

                    If TurnNotes = ResourceStrings.DesignFileTurnNotes_AngleDB07 Then
                        AnglesDB07.Add(New AnglesDB(TurnNotes, AngleType, AngleSize, Ha, Hb, Hc, TurnMarks, DefaultTurn, DefaultTurnDir))
                    ElseIf TurnNotes = ResourceStrings.DesignFileTurnNotes_AngleDB06 Then
                        AnglesDB06.Add(New AnglesDB(TurnNotes, AngleType, AngleSize, Ha, Hb, Hc, TurnMarks, DefaultTurn, DefaultTurnDir))
                    ElseIf TurnNotes = ResourceStrings.DesignFileTurnNotes_AngleDB05 Then
                        AnglesDB05.Add(New AnglesDB(TurnNotes, AngleType, AngleSize, Ha, Hb, Hc, TurnMarks, DefaultTurn, DefaultTurnDir))
                    ElseIf TurnNotes = ResourceStrings.DesignFileTurnNotes_AngleDB03 Then
                        AnglesDB03.Add(New AnglesDB(TurnNotes, AngleType, AngleSize, Ha, Hb, Hc, TurnMarks, DefaultTurn, DefaultTurnDir))
                    ElseIf TurnNotes = ResourceStrings.DesignFileTurnNotes_AngleDB02 Then
                        AnglesDB02.Add(New AnglesDB(TurnNotes, AngleType, AngleSize, Ha, Hb, Hc, TurnMarks, DefaultTurn, DefaultTurnDir))
                    End If

                    ' Only the first row for a type sets its note: if a type appears with notes 06
                    ' and then 03, the XN loop will search the 06 list.
                    If Not AlternateSketchReference.Keys.Contains(AngleType) Then
                        AlternateSketchReference(AngleType) = TurnNotes
                    End If

                    If Not AngleTypes.Contains(AngleType) Then
                        AngleTypes.Add(AngleType)
                    End If

                    If Not AngleSections.Contains(AngleSize) Then
                        AngleSections.Add(AngleSize)
                    End If
                End If
            Next

            If ProgressWorker.CancellationPending Then
                _ReadOutputCancelled = True
                e.Cancel = True
                Exit Sub
            End If

            ' Concatenation keeps the 07, 06, 05, 03, 02 order in the combined list.
            Dim AllAngleProfiles = AnglesDB07 _
                .Concat(AnglesDB06) _
                .Concat(AnglesDB05) _
                .Concat(AnglesDB03) _
                .Concat(AnglesDB02) _
                .ToList

            ' Invoke blocks the worker until the UI thread has assigned the collections built on
            ' this thread.
            System.Windows.Application.Current.Dispatcher.Invoke(New System.Action(Sub()
                                                                                     AppGlobals.ViewModel.AngleTypesList = AngleTypes
                                                                                     AppGlobals.ViewModel.AngleSectionsList = AngleSections
                                                                                     AppGlobals.ViewModel.AllAngleProfilesList = New ObservableCollectionFast(Of AnglesDB)(AllAngleProfiles)
                                                                                 End Sub))

            ReadOutputProgress.ReportProgress(60, ResourceStrings.ReadOutputMsg_ReadPatDesignGroups, ResourceStrings.InputField_Empty)

            Dim DesignGroups As New ObservableCollectionFast(Of DesignGroup)

            Dim GroupName As String
            Dim XNType As Integer
            Dim Diagonal As Decimal
            Dim FacePl As Integer
            Dim DsgnMemb As String

            Dim XNColumnIndex As Integer
            Dim SketchReferenceColumnIndex As Integer
            Dim BeamCodeColumnIndex As Integer
            Dim DesignatorColumnIndex As Integer
            Dim XNTypeColumnIndex As Integer
            Dim DiagonalColumnIndex As Integer
            Dim FacePlateColumnIndex As Integer

            Dim XNEndRow = XNSheet.Cells.SpecialCells(XlCellType.xlCellTypeLastCell).Row

            ' Unlike the turn and settings sheets, which use fixed column numbers, the XN sheet's
            ' columns are located by their header text in row 1.
            XNColumnIndex = FindColumnIndex(XNSheet, ResourceStrings.DesignOutput_XNSheetColumnHeader_XN, 1)
            SketchReferenceColumnIndex = FindColumnIndex(XNSheet, ResourceStrings.DesignOutput_XNSheetColumnHeader_AlternateSketchReference, 1)
            BeamCodeColumnIndex = FindColumnIndex(XNSheet, ResourceStrings.DesignOutput_XNSheetColumnHeader_BeamCode, 1)
            DesignatorColumnIndex = FindColumnIndex(XNSheet, ResourceStrings.DesignOutput_XNSheetColumnHeader_DesignMember, 1)
            XNTypeColumnIndex = FindColumnIndex(XNSheet, ResourceStrings.DesignOutput_XNSheetColumnHeader_XNType, 1)
            DiagonalColumnIndex = FindColumnIndex(XNSheet, ResourceStrings.DesignOutput_XNSheetColumnHeader_PattVal, 1)
            FacePlateColumnIndex = FindColumnIndex(XNSheet, ResourceStrings.DesignOutput_XNSheetColumnHeader_FacePlate, 1)

            For r = 2 To XNEndRow

                If ProgressWorker.CancellationPending Then
                    _ReadOutputCancelled = True
                    e.Cancel = True
                    Exit Sub
                End If

                ' Rows with an empty sketch reference, such as blank rows below the data, are
                ' skipped.
                If CStr(XNSheet.Cells(r, SketchReferenceColumnIndex).Value) = ResourceStrings.InputField_Empty Then Continue For

                GroupName = XNSheet.Cells(r, XNColumnIndex).Value
                AngleType = XNSheet.Cells(r, SketchReferenceColumnIndex).Value
                AngleSize = XNSheet.Cells(r, BeamCodeColumnIndex).Value
                DsgnMemb = XNSheet.Cells(r, DesignatorColumnIndex).Value
                XNType = XNSheet.Cells(r, XNTypeColumnIndex).Value
                Diagonal = XNSheet.Cells(r, DiagonalColumnIndex).Value
                FacePl = XNSheet.Cells(r, FacePlateColumnIndex).Value

                ' The dictionary indexer throws when a sketch reference never appeared in the turn
                ' sheet, and the Catch block reports it; FirstOrDefault takes the first profile of
                ' that type in the chosen list, or Nothing.
                If AlternateSketchReference(AngleType) = ResourceStrings.DesignFileTurnNotes_AngleDB07 Then
                    DesignGroups.Add(New DesignGroup(GroupName, DsgnMemb, AnglesDB07.FirstOrDefault(Function(db) db.AngleType = AngleType), XNType, Diagonal, FacePl))
                ElseIf AlternateSketchReference(AngleType) = ResourceStrings.DesignFileTurnNotes_AngleDB06 Then
                    DesignGroups.Add(New DesignGroup(GroupName, DsgnMemb, AnglesDB06.FirstOrDefault(Function(db) db.AngleType = AngleType), XNType, Diagonal, FacePl))
                ElseIf AlternateSketchReference(AngleType) = ResourceStrings.DesignFileTurnNotes_AngleDB05 Then
                    DesignGroups.Add(New DesignGroup(GroupName, DsgnMemb, AnglesDB05.FirstOrDefault(Function(db) db.AngleType = AngleType), XNType, Diagonal, FacePl))
                ElseIf AlternateSketchReference(AngleType) = ResourceStrings.DesignFileTurnNotes_AngleDB03 Then
                    DesignGroups.Add(New DesignGroup(GroupName, DsgnMemb, AnglesDB03.FirstOrDefault(Function(db) db.AngleType = AngleType), XNType, Diagonal, FacePl))
                ElseIf AlternateSketchReference(AngleType) = ResourceStrings.DesignFileTurnNotes_AngleDB02 Then
                    DesignGroups.Add(New DesignGroup(GroupName, DsgnMemb, AnglesDB02.FirstOrDefault(Function(db) db.AngleType = AngleType), XNType, Diagonal, FacePl))
                End If

                ' Only the most recently added group is checked, and the read stops if no profile
                ' was found for it.
                If DesignGroups.Any AndAlso DesignGroups.Last.TGProfile Is Nothing Then
                    Throw New Exception(String.Format(ResourceStrings.ReadOutputException_MissingTGSizeForSketch, AngleType, AngleSize, ResourceStrings.ReadOutputException_MissingTGSizeHint))
                End If

                ' Maps rows onto 60 to 80; with XNEndRow 11 and r 6 this gives 60 + 5 * 20 / 10 =
                ' 70. The loop only runs when XNEndRow is at least 2, so the divisor is never
                ' zero.
                ReadOutputProgress.ReportProgress(60 + (r - 1) * 20 / (XNEndRow - 1), ResourceStrings.ReadOutputMsg_ReadPatDesignGroups, String.Format(ResourceStrings.ReadOutputMsg_ReadPatDesignGroupsEntry, r - 1, XNEndRow - 1))

            Next

            If ProgressWorker.CancellationPending Then
                _ReadOutputCancelled = True
                e.Cancel = True
                Exit Sub
            End If

            ' At least one design group is required before anything is stored in the view model.
            If Not DesignGroups.Any Then Throw New Exception(ResourceStrings.ReadOutputException_PatDesignGroupsListEmpty)

            System.Windows.Application.Current.Dispatcher.Invoke(New System.Action(Sub()
                                                                                     AppGlobals.ViewModel.DesignGroupsList = DesignGroups
                                                                                 End Sub))

            ReadOutputProgress.ReportProgress(80, ResourceStrings.ReadOutputMsg_ReadOutput, ResourceStrings.InputField_Empty)

            ' The settings sheet uses fixed columns: 5 for the group name, 52 for the XN beam, and
            ' 4, 2 and 7 for the other member fields.
            Dim SettingsEndRow = SettingsSheet.Cells.SpecialCells(XlCellType.xlCellTypeLastCell).Row
            Dim AllMembers As New List(Of MainViewModel.MemberInfo)

            For r = 2 To SettingsEndRow

                If ProgressWorker.CancellationPending Then
                    _ReadOutputCancelled = True
                    e.Cancel = True
                    Exit Sub
                End If

                GroupName = SettingsSheet.Cells(r, 5).Value
                ' The first group with a matching name wins, so later XN rows with a repeated name
                ' are never matched here.
                Dim DsgnGp = DesignGroups.FirstOrDefault(Function(d) d.GroupName = GroupName)

                If DsgnGp IsNot Nothing Then
                    Dim XNBeam = SettingsSheet.Cells(r, 52).Value

                    ' An empty XN beam cell reads as Nothing and aborts the whole read.
                    If XNBeam Is Nothing Then
                        Throw New Exception(ResourceStrings.ReadOutputException_EmptyXNBeamCell)
                    End If

                    AllMembers.Add(New MainViewModel.MemberInfo(SettingsSheet.Cells(r, 4).Value,
                                                                XNBeam,
                                                                SettingsSheet.Cells(r, 2).Value,
                                                                SettingsSheet.Cells(r, 7).Value,
                                                                DsgnGp))
                Else
                    ' Every settings row, unlike XN rows, must resolve to a design group; there is
                    ' no skip for unmatched names.
                    Throw New Exception(String.Format(ResourceStrings.ReadOutputException_MissingSketchDefinition, GroupName))
                End If

                ' Maps rows onto 80 to 100; with SettingsEndRow 5 and r 3 this gives 80 + 2 * 20 /
                ' 4 = 90.
                ReadOutputProgress.ReportProgress(80 + (r - 1) * 20 / (SettingsEndRow - 1), ResourceStrings.ReadOutputMsg_ReadOutput, String.Format(ResourceStrings.ReadOutputMsg_ReadSettingsRows, r - 1, SettingsEndRow - 1))

            Next

            If ProgressWorker.CancellationPending Then
                _ReadOutputCancelled = True
                e.Cancel = True
                Exit Sub
            End If

            ReadOutputProgress.ReportProgress(99, ResourceStrings.ReadOutputMsg_ReadOutput, ResourceStrings.ReadOutputMsg_EndMsg)

            If Not AllMembers.Any Then Throw New Exception(ResourceStrings.ErrorMsg_EmptyPatternList)

            ReadOutputProgress.ReportProgress(100, ResourceStrings.ReadOutputMsg_Idle, ResourceStrings.InputField_Empty)

            ' Members are named, committed and validated only after all three sheets have been
            ' read without error, and before the rebuild.
            AssignMemberNames(AllMembers)
            CommitTowerMembers()
            ValidateTowerMemberInputs(True)

            If ProgressWorker.CancellationPending Then
                _ReadOutputCancelled = True
                e.Cancel = True
                Exit Sub
            End If

            ' The rebuild reports through this callback; its percent is ignored and the bar stays
            ' at 100 while its messages are shown.
            RebuildWithProgress(Sub(Percent, ProgressMsg, InfoMsg)
                                    ReadOutputProgress.ReportProgress(100, ProgressMsg, InfoMsg)
                                End Sub)

            If ProgressWorker.CancellationPending Then
                _ReadOutputCancelled = True
                e.Cancel = True
                Exit Sub
            End If
        Catch ex As Exception

            ' Any failure, including a thrown lookup or a missing group, is logged under the
            ' read-output context.
            AppGlobals.LoggerFor(ResourceStrings.LogContext_ReadOutput).Error(ex, ex.Message)

            If Not _SuppressReadOutputErrorMessages Then
                MsgBox(ex.Message, MsgBoxStyle.Critical, ResourceStrings.ErrorCaption)
            End If

            _ReadOutputCancelled = True
            ' Clearing the file name ensures that a failed workbook is not kept as the current
            ' design output.
            AppGlobals.ViewModel.UpdatedDesignOutputFileName = ResourceStrings.InputField_Empty
        Finally
            ' Close(False) discards changes; failures are swallowed so that the rest of the
            ' cleanup still runs.
            If ExcelWorkBook IsNot Nothing Then

                Try
                    ExcelWorkBook.Close(False)
                Catch
                End Try

            End If

            Try
                ' Quit sits in its own Try so that a failure to quit does not skip the COM
                ' releases.
                ExcelApp.Quit()
            Catch
            End Try

            ' Each sheet is checked for Nothing because a failure can occur before it is assigned.
            If TurnSheet IsNot Nothing Then
                Marshal.ReleaseComObject(TurnSheet)
            End If

            If SettingsSheet IsNot Nothing Then
                Marshal.ReleaseComObject(SettingsSheet)
            End If

            If XNSheet IsNot Nothing Then
                Marshal.ReleaseComObject(XNSheet)
            End If

            If ExcelWorkBook IsNot Nothing Then
                Marshal.ReleaseComObject(ExcelWorkBook)
            End If

            If ExcelWorkBooks IsNot Nothing Then
                Marshal.ReleaseComObject(ExcelWorkBooks)
            End If

            ' The application is released last and without a check, since it is created before the
            ' Try and is always assigned.
            Marshal.ReleaseComObject(ExcelApp)
        End Try

    End Sub

End Class
End Namespace
