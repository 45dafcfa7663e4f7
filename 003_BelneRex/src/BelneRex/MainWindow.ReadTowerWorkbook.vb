' Loads a tower design from an Excel workbook into the main window's view model and drawings,
' driving Excel through COM interop from a handler whose DoWorkEventArgs argument is the file
' path. It checks the sheet layout and chooses between the new and the old format by whether a
' clearance sheet exists. It hands the circuit, clearance and slope rows to an ExcelDataLoader,
' then walks each slope's panel rows to fill panel types, cross arms on four sides and their
' clearances. Loader steps and drawing go through Dispatcher.Invoke, progress is reported between
' stages, and IsOpeningFile brackets the drawing work. Whatever happens after the open, the
' Finally block closes the workbook unsaved, quits Excel and releases the COM objects it holds.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports MemberTopology
Imports Microsoft.Office.Interop

Namespace BelneRex
    Partial Public Class MainWindow
        Inherits Fluent.RibbonWindow

        ''' <summary>
        ''' The workbook path arrives in e.Argument and is read with CStr wherever a name or
        ''' extension is needed. Progress runs through the stages 10, 20, 25, 35, 45, 50, 60,
        ''' optionally 70, then 80 and 90. Three things end the method early: a failure to start
        ''' Excel, which only logs; a wrong sheet layout; and any exception while reading. The last
        ''' two set the view model titles to MainAbortText.
        ''' </summary>
        Private Sub ReadTowerWorkbook(sender As Object, e As DoWorkEventArgs)
            ' Only the file name, taken with Path.GetFileName, goes into the progress text, not
            ' the full path.
            OpenProgress.ReportProgress(10, "Open File", "Opening File " & IO.Path.GetFileName(CStr(e.Argument)))
            Dim xlApp As Excel.Application = Nothing
            Dim xlWorkBook As Excel.Workbook = Nothing
            Dim towerWKSheet As Excel.Worksheet = Nothing
            Dim clearanceWKSheet As Excel.Worksheet = Nothing
            ' rowOffset is the row just above the current slope's first panel, so panel col of
            ' slope j sits on row col + rowOffset. clearanceLastPopulatedRow stays 0 when there is
            ' no clearance sheet, so every For k = 2 To clearanceLastPopulatedRow loop then runs
            ' no iterations.
            Dim lastPopulatedRow, clearanceLastPopulatedRow, rowOffset As Integer
            Dim i, j, col As Integer
            ' One flag for the whole call, shared by every pattern lookup. Once the user answers
            ' No to an unknown-pattern prompt, later unknown patterns are still reset to
            ' MainAbortText but raise no further prompt.
            Dim SuppressMessageBox As Boolean
            Dim myWorkbook As Excel.Workbooks
            Try
                ' Excel is started hidden with alerts off, so opening and closing the workbook
                ' raise no Excel dialogs. If the COM server cannot be created, the error is logged
                ' and the method returns before any title or view model state changes.
                xlApp = New Excel.Application
                xlApp.Visible = False
                xlApp.DisplayAlerts = False
            Catch ex As Exception
                ' Nothing has been created at this point, so there is nothing to close or release
                ' before returning.
                AppGlobals.LoggerFor(MainLoggerName).Error(ex, msgcb_Error, ex.Message)
                Exit Sub
            End Try
            AppGlobals.LoggerFor(MainLoggerName).Debug(msgcb_ImportData_Begin)
            AppGlobals.LoggerFor(MainLoggerName).Debug("Opening Data")
            OpenProgress.ReportProgress(20, "Open File", Nothing)
            ' The Workbooks collection is held in its own variable so the Finally block can
            ' release that COM reference too, rather than leaving an unreleased intermediate from
            ' the chained call.
            myWorkbook = xlApp.Workbooks
            ' The flag starts False on each load, so prompts silenced in an earlier load show
            ' again.
            SuppressMessageBox = False
            ' The open and every later step sit inside this Try. The Finally below therefore
            ' closes the read-only workbook and quits Excel on every exit after this point,
            ' including the Exit Sub for a wrong format.
            Try
                'Open the workbook
                xlWorkBook = myWorkbook.Open(e.Argument, ReadOnly:=True)

                ' A file is accepted only when it has the tower datasheet and lacks the group
                ' loadings sheet. Both lookups run because And does not short-circuit. The second
                ' lookup passes Nothing because only its Boolean result is used.
                If TryFindWorksheet(TowerDatasheetName, xlWorkBook, towerWKSheet) _
                And Not TryFindWorksheet(GroupLoadingsSheetName, xlWorkBook, Nothing) Then
                    ' xlCellTypeLastCell gives the bottom-right cell of the sheet's used area. Its
                    ' row bounds the marker scan below.
                    lastPopulatedRow = towerWKSheet.Cells.SpecialCells(Excel.XlCellType.xlCellTypeLastCell, Type.Missing).Row
                    AppGlobals.LoggerFor(MainLoggerName).Debug("Tower Data Sheet Last populated row: {0}", lastPopulatedRow)
                Else
                    ' On a wrong layout the user is told, and the input name and titles are set to
                    ' MainAbortText. The method then leaves through the Finally, so no loading or
                    ' drawing happens.
                    MsgBox("The file is wrong format.", vbCritical, MyApplicationTitle)
                    InputFileNameFull = MainAbortText
                    AppGlobals.ViewModel.Title = MainAbortText
                    AppGlobals.ViewModel.IsSaveChanges = True
                    ' The main title gets DevAppTitle appended in a development configuration, and
                    ' MainAbortText otherwise.
                    AppGlobals.ViewModel.MainTitle = MyApplicationTitle & If(AppGlobals.ViewModel.IsDevConfig, DevAppTitle, MainAbortText)
                    AppGlobals.LoggerFor(MainLoggerName).Error("Wrong file format {0}", e.Argument)
                    Exit Sub
                End If

                ' Only a .xlsx path, compared without regard to case, gets LoadMirilioInputs. Other
                ' extensions skip that step.
                If String.Equals(IO.Path.GetExtension(CStr(e.Argument)), ".xlsx", StringComparison.OrdinalIgnoreCase) Then
                    LoadMirilioInputs(CStr(e.Argument))
                End If

                ' The clearance sheet decides the format for the whole load. With it, _OldFormat
                ' is False and each arm's clearances come from matching clearance-sheet rows.
                ' Without it, _OldFormat is True and each arm builds one clearance from columns of
                ' its own tower-sheet row.
                If TryFindWorksheet(clearanceSheetName, xlWorkBook, clearanceWKSheet) Then
                    clearanceLastPopulatedRow = clearanceWKSheet.Cells.SpecialCells(Excel.XlCellType.xlCellTypeLastCell, Type.Missing).Row
                    AppGlobals.LoggerFor(MainLoggerName).Debug("Tower Clearance Worksheet last populated row: {0}", clearanceLastPopulatedRow)
                    _OldFormat = False
                Else
                    _OldFormat = True
                End If
                AppGlobals.LoggerFor(MainLoggerName).Debug(msgcb_ImportData)
                OpenProgress.ReportProgress(25, "Read Excel data", Nothing)
                ' Specs are imported by path, separately from the workbook object opened here.
                ImportSpecsFromWorkbook(CStr(e.Argument))
                OpenProgress.ReportProgress(35, "Front View Projection", Nothing)
                ' IsOpeningFile stays True through the panel and mast drawing. It is cleared
                ' before the final rebuild, or in the Catch if reading fails.
                IsOpeningFile = True
                AppGlobals.LoggerFor(MainLoggerName).Debug("Drawing Front View.")

                OpenProgress.ReportProgress(45, "Open File", Nothing)

                ' Each of these header cells falls back to a default when its text equals
                ' MainAbortText. Otherwise the raw Value2 is assigned and converted late-bound to
                ' the property's type, and a value that cannot convert raises an exception that
                ' ends the load in the outer Catch.
                AppGlobals.ViewModel.MuffingHeight = If(CType(towerWKSheet.Range(TowHtMuffRow & TowheightColumn).Value2, String) = MainAbortText, 0, towerWKSheet.Range(TowHtMuffRow & TowheightColumn).Value2)    'if not mast then no input of towerheight
                ' NormalTowerID falls back to 1 for both MainAbortText and strtextEmpty, while the
                ' neighbouring cells test only MainAbortText.
                AppGlobals.ViewModel.NormalTowerID = If((CType(towerWKSheet.Range(TowerIDRow & TowerIDColumn).Value2, String) = MainAbortText) Or (CType(towerWKSheet.Range(TowerIDRow & TowerIDColumn).Value2, String) = strtextEmpty), 1, towerWKSheet.Range(TowerIDRow & TowerIDColumn).Value2)    'is it a normal tower

                AppGlobals.ViewModel.ClampDrop = If(CType(towerWKSheet.Range(ClampDropRow & ClampDropColumn).Value2, String) = MainAbortText, 0, towerWKSheet.Range(ClampDropRow & ClampDropColumn).Value2)
                ' ClearanceTowerType falls back to ClearanceTowerType1 rather than 0.
                AppGlobals.ViewModel.ClearanceTowerType = If(CType(towerWKSheet.Range(ClearanceTowerTypeRow & ClearanceTowerTypeColumn).Value2, String) = MainAbortText, ClearanceTowerType1, towerWKSheet.Range(ClearanceTowerTypeRow & ClearanceTowerTypeColumn).Value2)    'if not mast then no input of tower type
                AppGlobals.ViewModel.ClampOffset = If(CType(towerWKSheet.Range(ClampOffsetRow & ClampOffsetColumn).Value2, String) = MainAbortText, 0, towerWKSheet.Range(ClampOffsetRow & ClampOffsetColumn).Value2)
                ' The read stops at the first match. When nothing matches, the completed For
                ' leaves i at lastPopulatedRow + 1. For example, with lastPopulatedRow = 40 and
                ' the marker on row 12, FirstRow is 12; with no marker it is 41.
                AppGlobals.LoggerFor(MainLoggerName).Debug(msgcb_DecimalData)
                For i = 1 To lastPopulatedRow
                    If CType(towerWKSheet.Range(ImPlaneName & i).Value2, String) = ImPlaneNameValue Then
                        Exit For
                    End If
                Next

                'Draw Image planes and load data into processing it
                System.Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf DrawImagePlane))
                ' Circuits and clearances are read from row i down, then the slopes, then the extension
                ' block from three rows below the last slope's final panel; all touch the window and its
                ' bound lists, so they run on the UI thread.
                Dim loader As New ExcelDataLoader With {.PrimarySheet = towerWKSheet, .OwnerWindow = Me, .FirstRow = i, .FirstColumn = lastPopulatedRow}
                ' The three loader steps share one Invoke, so they run in this order on the UI
                ' thread without other background work in between.
                System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                         loader.LoadCircuitsAndClearances()
                                                                         loader.ImportSlopes()
                                                                         ' RowCount is computed after ImportSlopes because it
                                                                         ' reads nSlopes and SlopesList. It is 8 rows, plus
                                                                         ' one per slope, plus PanelCount + 4 for each of the
                                                                         ' first nSlopes slopes. Two slopes with 3 and 2
                                                                         ' panels give 8 + 2 + 7 + 6 = 23, the same row the
                                                                         ' mast test below reaches.
                                                                         loader.RowCount = 8 + AppGlobals.ViewModel.nSlopes + AppGlobals.ViewModel.SlopesList.Take(AppGlobals.ViewModel.nSlopes).Sum(Function(s) s.PanelCount + 4)
                                                                         loader.LoadSheetData()
                                                                     End Sub)

                AppGlobals.LoggerFor(MainLoggerName).Debug(msgcb_DrawingFirstView)
                OpenProgress.ReportProgress(50, "Draw First View", Nothing)
                ' The front view is drawn once the loader has filled circuits, clearances and
                ' slopes, and before the panel loop draws each panel.
                System.Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf DrawFV))

                AppGlobals.LoggerFor(MainLoggerName).Debug(msgcb_DrawingSecondView)
                OpenProgress.ReportProgress(60, "Draw Second View", Nothing)
                'Draw panels
                rowOffset = 5 + AppGlobals.ViewModel.nSlopes
                col = 0
                ' Math.Min keeps SlopesList(j - 1) in range when nSlopes is larger than the number
                ' of slopes in the list.
                For j = 1 To Math.Min(AppGlobals.ViewModel.nSlopes, AppGlobals.ViewModel.SlopesList.Count)
                    ' col still holds the previous slope's PanelCount (0 before the first slope),
                    ' so the offset moves past those panel rows plus 4. With panel counts 3 and 2,
                    ' slope 1 gives 7 + 0 + 4 = 11 with panels on rows 12 to 14. Slope 2 gives 11
                    ' + 3 + 4 = 18 with panels on rows 19 and 20.
                    rowOffset += col + 4
                    ' usedHeight sums the PanelHeight of every panel row in this slope and is
                    ' stored after the inner loop. A panel later skipped with Continue For still
                    ' counts, because its height is added before any lookup.
                    Dim usedHeight As Decimal = 0

                    For col = 1 To AppGlobals.ViewModel.SlopesList(j - 1).PanelCount

                        ' Panels are taken from the slope's existing PanelsList by index, so that
                        ' list must hold at least PanelCount entries. This loop fills their
                        ' properties rather than creating panels.
                        Dim TowerPanel = AppGlobals.ViewModel.SlopesList(j - 1).PanelsList(col - 1)

                        ' The height is stored as text in StrPanelHeight, and PanelHeight is read
                        ' back from the panel for the sum. Later changes, such as the
                        ' free-standing reset, do not alter a value already added.
                        TowerPanel.StrPanelHeight = towerWKSheet.Range(TowPanelHeightcolumn & col + rowOffset).Value2
                        usedHeight += TowerPanel.PanelHeight

                        TowerPanel.WindLoadLevel = towerWKSheet.Range(TowerWindLoadCol & col + rowOffset).Value2
                        TowerPanel.PanelPattern = towerWKSheet.Range(TowPanelTypeColumn & col + rowOffset).Value2
                        ' A panel whose pattern cell is MainAbortText keeps its height and wind
                        ' level but gets no type, no drawing and no arms.
                        If Not TowerPanel.PanelPattern = MainAbortText Then
                            Try
                                ' An unknown pattern makes FirstOrDefault return Nothing, so
                                ' reading PanelType throws and control goes to the Catch.
                                ' OldPanelType records the type as it was loaded.
                                TowerPanel.PanelType = AppGlobals.ViewModel.FullBodyPanelNamesList.FirstOrDefault(Function(p) p.PanelPattern = TowerPanel.PanelPattern).PanelType
                                TowerPanel.OldPanelType = TowerPanel.PanelType
                            Catch ex As Exception
                                ' The prompt offers Yes to keep being asked and No to silence it
                                ' for the rest of this load. Either way the pattern becomes
                                ' MainAbortText, and Continue For moves to the next panel row,
                                ' skipping this panel's drawing and all its arms.
                                If Not SuppressMessageBox Then
                                    If (MsgBox(String.Format(msg_WrongAvailiablePanelType, TowerPanel.PanelPattern, MainTowerPanelType), vbCritical + vbYesNo + vbQuestion, MyApplicationTitle) = vbNo) Then
                                        SuppressMessageBox = True
                                    End If
                                End If
                                TowerPanel.PanelPattern = MainAbortText
                                Continue For
                            End Try
                            ' For a free-standing panel, the height text, height and wind level
                            ' read above are cleared. The arm blocks below then set no arm on such
                            ' a panel, even when its check cells say YesAnswer.
                            If TowerPanel.PanelType = FreeStandPanelName1 Then
                                TowerPanel.StrPanelHeight = strtextEmpty
                                TowerPanel.PanelHeight = 0
                                TowerPanel.WindLoadLevel = MainAbortText
                            End If

                            ' The panel is drawn on the UI thread as soon as its type is known,
                            ' before any of its arm data is read.
                            System.Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf TowerPanel.Draw_Panels))
                            ' PanelType?.Contains yields Nothing when PanelType is Nothing, and If
                            ' treats that as False. A horizontal-beam panel gets a new arm whose
                            ' circuit is the one with an ID matching the BeamWindLoadClearanceCol
                            ' cell. When that cell is MainAbortText, the first circuit is used.
                            If TowerPanel.PanelType?.Contains(Horizontalbeam) Then
                                TowerPanel.HorzBeamArm = New AlreTor.Pat_Arm
                                If Not CStr(towerWKSheet.Range(BeamWindLoadClearanceCol & col + rowOffset).Value2) = MainAbortText Then
                                    TowerPanel.HorzBeamArm.ConductorCircuit = AppGlobals.ViewModel.UI_CircuitList.FirstOrDefault(Function(x) x.ID = towerWKSheet.Range(BeamWindLoadClearanceCol & col + rowOffset).Value2)
                                Else
                                    ' First throws when UI_CircuitList is empty, which ends the
                                    ' load in the outer Catch. The same holds for every First
                                    ' fallback below.
                                    TowerPanel.HorzBeamArm.ConductorCircuit = AppGlobals.ViewModel.UI_CircuitList.First
                                End If

                                ' A clearance-sheet row from row 2 down belongs to this arm when
                                ' its ImPlaneName cell equals the slope number j, its
                                ' TowPanelHeightcolumn cell equals the panel number col, and its
                                ' TowPanelTypeColumn cell names the arm kind. On that sheet the
                                ' same column letters therefore mean slope, panel and kind. In the
                                ' old format this loop runs no iterations.
                                For k = 2 To clearanceLastPopulatedRow
                                    ' And evaluates all three cell tests on every row.
                                    ' ConductorClearance is the UI clearance whose PointToPoint
                                    ' equals the cell as a Decimal; it is the first UI clearance
                                    ' when the cell is MainAbortText or empty, and Nothing when a
                                    ' value has no match.
                                    If (clearanceWKSheet.Range(ImPlaneName & k).Value2 = j) And (clearanceWKSheet.Range(TowPanelHeightcolumn & k).Value2 = col) And (clearanceWKSheet.Range(TowPanelTypeColumn & k).Value2 = MainTowerCradesPanel) Then
                                        TowerPanel.HorzBeamArm.ClearanceList.Add(New AlreTor.Pat_Arm.ClearanceData With {
                                                                                       .ClrID = clearanceWKSheet.Range(CrossarmPatternClrColumn & k).Value2,
                                                                                       .ConductorClearance = If((CStr(clearanceWKSheet.Range(ConductorClearanceCol & k).Value2) <> MainAbortText) And (CStr(clearanceWKSheet.Range(ConductorClearanceCol & k).Value2) <> strtextEmpty),
                                                                                                 AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault(Function(y) y.PointToPoint = CDec(clearanceWKSheet.Range(ConductorClearanceCol & k).Value2)),
                                                                                                 AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault),
                                                                                       .UsePilot = clearanceWKSheet.Range(UsePilotInsulatorCol & k).Value2,
                                                                                       .Clearance1P = clearanceWKSheet.Range(Cleranace1PCol & k).Value2,
                                                                                       .Clearance2P = clearanceWKSheet.Range(Cleranace2Pcol & k).Value2,
                                                                                       .MinUpliftLoad = clearanceWKSheet.Range(MinUpliftLoadCol & k).Value2,
                                                                                       .VStringLength = clearanceWKSheet.Range(VStringLengthCol & k).Value2,
                                                                                       .VStringAngle = clearanceWKSheet.Range(VStringAngleCol & k).Value2,
                                                                                       .Clearance3P = clearanceWKSheet.Range(Cleranace3Pcol & k).Value2,
                                                                                       .YStringLength = clearanceWKSheet.Range(YStringLengthCol & k).Value2,
                                                                                       .YStringAngle = clearanceWKSheet.Range(YStringAngleCol & k).Value2
                                                                                   })
                                    End If
                                Next
                                ' An arm always ends with at least one clearance. When no
                                ' clearance-sheet row matched, that clearance is ClrID 1 with the
                                ' first UI clearance.
                                If TowerPanel.HorzBeamArm.ClearanceList.Count = 0 Then
                                    TowerPanel.HorzBeamArm.ClearanceList.Add(New AlreTor.Pat_Arm.ClearanceData With {.ClrID = 1, .ConductorClearance = AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault})
                                End If
                            End If

                            ' Each side is switched on by YesAnswer in its own check column of the
                            ' tower row. Turning any side on also colours the panel's button green
                            ' with white text.
                            If towerWKSheet.Range(LeftCrossArmCheckCol & col + rowOffset).Value2 = YesAnswer Then
                                If Not TowerPanel.PanelType = FreeStandPanelName1 Then
                                    TowerPanel.WithLeftCrossArm = True

                                    ' Each side gets fresh arm and grid objects, so values from an
                                    ' earlier state of the panel do not carry into this load.
                                    TowerPanel.LeftArm = New AlreTor.Pat_Arm
                                    TowerPanel.LeftCrossArmGrid = New AlreTor.Pat_Panel

                                    TowerPanel.ButtonColor = MainViewModel.GreenColor
                                    TowerPanel.ButtonForeGroundColor = MainViewModel.WhiteColor
                                    ' A cell holding two values joined by CharMaintAbort is split,
                                    ' with part 0 for 1P and part 1 for 2P. Without the separator
                                    ' both take the left-side defaults.
                                    If InStr(towerWKSheet.Range(CrossArmBPCol & col + rowOffset).Value2, CharMaintAbort) <> 0 Then
                                        TowerPanel.LeftCABody1P = Split(towerWKSheet.Range(CrossArmBPCol & col + rowOffset).Value2, CharMaintAbort)(0)
                                        TowerPanel.LeftCABody2P = Split(towerWKSheet.Range(CrossArmBPCol & col + rowOffset).Value2, CharMaintAbort)(1)
                                    Else
                                        TowerPanel.LeftCABody1P = LeftCrossarmBP1
                                        TowerPanel.LeftCABody2P = LeftCrossarmBP2
                                    End If

                                    ' Inverted and mirrored come from one cell as two YesAnswer
                                    ' flags joined by CharMaintAbort. A single value sets only
                                    ' IsInverted and leaves IsMirrored False.
                                    If InStr(towerWKSheet.Range(CrossarmPatternClrColumn & col + rowOffset).Value2, CharMaintAbort) <> 0 Then
                                        TowerPanel.LeftArm.IsInverted = Split(towerWKSheet.Range(CrossarmPatternClrColumn & col + rowOffset).Value2, CharMaintAbort)(0) = YesAnswer
                                        TowerPanel.LeftArm.IsMirrored = Split(towerWKSheet.Range(CrossarmPatternClrColumn & col + rowOffset).Value2, CharMaintAbort)(1) = YesAnswer
                                    Else
                                        TowerPanel.LeftArm.IsInverted = (towerWKSheet.Range(CrossarmPatternClrColumn & col + rowOffset).Value2 = YesAnswer)
                                        TowerPanel.LeftArm.IsMirrored = False
                                    End If
                                    TowerPanel.LeftArm.Projection = towerWKSheet.Range(ConductorClearanceCol & col + rowOffset).Value2
                                    ' Split on text without the separator returns the whole text
                                    ' as its only element, so EndWidth always takes part 0.
                                    ' IsEndWidthAuto reads part 1 only when the separator is
                                    ' present, and is False otherwise.
                                    TowerPanel.LeftArm.EndWidth = Split(towerWKSheet.Range(YStringLengthCol & col + rowOffset).Value2, CharMaintAbort)(0)
                                    TowerPanel.LeftArm.IsEndWidthAuto = If(InStr(towerWKSheet.Range(YStringLengthCol & col + rowOffset).Value2, CharMaintAbort) <> 0, Split(towerWKSheet.Range(YStringLengthCol & col + rowOffset).Value2, CharMaintAbort)(1), False)

                                    ' TipHeight keeps its existing value when the cell is
                                    ' MainAbortText.
                                    If Not CStr(towerWKSheet.Range(LeftArmTipHeightCol & col + rowOffset).Value2) = MainAbortText Then
                                        TowerPanel.LeftArm.TipHeight = towerWKSheet.Range(LeftArmTipHeightCol & col + rowOffset).Value2
                                    End If

                                    ' Value2 of an empty cell is Nothing, so this check prevents
                                    ' ToString on it. The flag is set when the cell text contains
                                    ' 12, or equals MainTrueAnswer or TrueAnswer.
                                    If Not towerWKSheet.Range(WindLoadAtTipCol & col + rowOffset).Value2 Is Nothing Then
                                        TowerPanel.LeftArm.WindLoadAtTip = (towerWKSheet.Range(WindLoadAtTipCol & col + rowOffset).Value2.ToString.Contains(12)) _
                                                Or (towerWKSheet.Range(WindLoadAtTipCol & col + rowOffset).Value2 = MainTrueAnswer) _
                                                Or (towerWKSheet.Range(WindLoadAtTipCol & col + rowOffset).Value2 = TrueAnswer)
                                    End If

                                    ' In the new format the circuit comes from
                                    ' LeftConductorCircuitcol by ID, with the first circuit used
                                    ' when that cell is MainAbortText. Clearances come from
                                    ' clearance-sheet rows whose kind is MainLeftPanel.
                                    If _OldFormat = False Then

                                        If (CStr(towerWKSheet.Range(LeftConductorCircuitcol & col + rowOffset).Value2) <> MainAbortText) Then
                                            TowerPanel.LeftArm.ConductorCircuit = AppGlobals.ViewModel.UI_CircuitList.FirstOrDefault(Function(x) x.ID = towerWKSheet.Range(LeftConductorCircuitcol & col + rowOffset).Value2)
                                        Else
                                            TowerPanel.LeftArm.ConductorCircuit = AppGlobals.ViewModel.UI_CircuitList.First
                                        End If

                                        For k = 2 To clearanceLastPopulatedRow
                                            If (clearanceWKSheet.Range(ImPlaneName & k).Value2 = j) And (clearanceWKSheet.Range(TowPanelHeightcolumn & k).Value2 = col) And (clearanceWKSheet.Range(TowPanelTypeColumn & k).Value2 = MainLeftPanel) Then
                                                TowerPanel.LeftArm.ClearanceList.Add(New AlreTor.Pat_Arm.ClearanceData With {
                                                                                           .ClrID = clearanceWKSheet.Range(CrossarmPatternClrColumn & k).Value2,
                                                                                           .ConductorClearance = If((CStr(clearanceWKSheet.Range(ConductorClearanceCol & k).Value2) <> MainAbortText) And (CStr(clearanceWKSheet.Range(ConductorClearanceCol & k).Value2) <> strtextEmpty),
                                                                                                                     AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault(Function(x) x.PointToPoint = CDec(clearanceWKSheet.Range(ConductorClearanceCol & k).Value2)),
                                                                                                                     AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault),
                                                                                           .UsePilot = clearanceWKSheet.Range(UsePilotInsulatorCol & k).Value2,
                                                                                           .Clearance1P = clearanceWKSheet.Range(Cleranace1PCol & k).Value2,
                                                                                           .Clearance2P = clearanceWKSheet.Range(Cleranace2Pcol & k).Value2,
                                                                                           .MinUpliftLoad = clearanceWKSheet.Range(MinUpliftLoadCol & k).Value2,
                                                                                           .VStringLength = clearanceWKSheet.Range(VStringLengthCol & k).Value2,
                                                                                           .VStringAngle = clearanceWKSheet.Range(VStringAngleCol & k).Value2,
                                                                                           .Clearance3P = clearanceWKSheet.Range(Cleranace3Pcol & k).Value2,
                                                                                           .YStringLength = clearanceWKSheet.Range(YStringLengthCol & k).Value2,
                                                                                           .YStringAngle = clearanceWKSheet.Range(YStringAngleCol & k).Value2
                                                                                       })
                                            End If
                                        Next
                                        ' Same one-clearance floor as for the beam arm.
                                        If TowerPanel.LeftArm.ClearanceList.Count = 0 Then
                                            TowerPanel.LeftArm.ClearanceList.Add(New AlreTor.Pat_Arm.ClearanceData With {.ClrID = 1, .ConductorClearance = AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault})
                                        End If
                                    Else
                                        ' The old format keeps one clearance per arm, built from
                                        ' columns of this tower row. In this format
                                        ' LeftConductorCircuitcol holds the 1P clearance rather
                                        ' than a circuit ID, and the circuit is always the first
                                        ' one. Missing values fall back to False for UsePilot,
                                        ' MainAbortText for 1P and 2P, and MinUpliftLoadValue for
                                        ' the uplift load. Clearance3P is always MainAbortText.
                                        TowerPanel.LeftArm.ConductorCircuit = AppGlobals.ViewModel.UI_CircuitList.First

                                        TowerPanel.LeftArm.ClearanceList.Add(New AlreTor.Pat_Arm.ClearanceData With {
                                                                                            .ClrID = 1,
                                                                                            .ConductorClearance = If((CStr(towerWKSheet.Range(LeftConductorClearanceCol & col + rowOffset).Value2) <> MainAbortText) And (CStr(towerWKSheet.Range(LeftConductorClearanceCol & col + rowOffset).Value2) <> strtextEmpty),
                                                                                                                      AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault(Function(x) x.PointToPoint = CDec(towerWKSheet.Range(LeftConductorClearanceCol & col + rowOffset).Value2)),
                                                                                                                      AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault()),
                                                                                            .UsePilot = If(CStr(towerWKSheet.Range(Use1PilotInsulatorColumn & col + rowOffset).Value2) <> MainAbortText, towerWKSheet.Range(Use1PilotInsulatorColumn & col + rowOffset).Value2, False),
                                                                                            .Clearance1P = If(CStr(towerWKSheet.Range(LeftConductorCircuitcol & col + rowOffset).Value2) <> MainAbortText, towerWKSheet.Range(LeftConductorCircuitcol & col + rowOffset).Value2, MainAbortText),
                                                                                            .Clearance2P = If(CStr(towerWKSheet.Range(Clearance2PintheOSlopeCrossArmcolumn & col + rowOffset).Value2) <> MainAbortText, towerWKSheet.Range(Clearance2PintheOSlopeCrossArmcolumn & col + rowOffset).Value2, MainAbortText),
                                                                                            .Clearance3P = MainAbortText,
                                                                                            .MinUpliftLoad = If(CStr(towerWKSheet.Range(MinUpliftLoadOldVer & col + rowOffset).Value2) <> MainAbortText, towerWKSheet.Range(MinUpliftLoadOldVer & col + rowOffset).Value2, MinUpliftLoadValue)
                                                                                           })
                                    End If

                                    ' On the left and right arms the outer-slope settings below
                                    ' are read whatever WithDoubleSlope says. The back and front
                                    ' arms read them only when it is set.
                                    TowerPanel.LeftArm.WithDoubleSlope = towerWKSheet.Range(LeftOSlopeCheckCol & col + rowOffset).Value2 = YesAnswer    ' if checklist is true then double slope arm

                                    ' A length cell holding bottom and top joined by
                                    ' CharMaintAbort sets both. A single value is used for bottom
                                    ' and top alike.
                                    If InStr(towerWKSheet.Range(LSlopeArmLengthCol & col + rowOffset).Value2, CharMaintAbort) <> 0 Then
                                        TowerPanel.LeftArm.OArmSlope.SlopeBotLength = Split(towerWKSheet.Range(LSlopeArmLengthCol & col + rowOffset).Value2, CharMaintAbort)(0)
                                        TowerPanel.LeftArm.OArmSlope.SlopeTopLength = Split(towerWKSheet.Range(LSlopeArmLengthCol & col + rowOffset).Value2, CharMaintAbort)(1)
                                    Else
                                        TowerPanel.LeftArm.OArmSlope.SlopeBotLength = towerWKSheet.Range(LSlopeArmLengthCol & col + rowOffset).Value2
                                        TowerPanel.LeftArm.OArmSlope.SlopeTopLength = TowerPanel.LeftArm.OArmSlope.SlopeBotLength
                                    End If

                                    ' With the separator, part 0 is the arm's height shift and
                                    ' part 1 the panel's LSlopeOHeight. A single value goes to
                                    ' LSlopeOHeight and the shift becomes 0.
                                    If InStr(towerWKSheet.Range(SlopeEPURowCol & col + rowOffset).Value2, CharMaintAbort) <> 0 Then
                                        TowerPanel.LeftArm.OArmSlope.SlopeHeightShift = Split(towerWKSheet.Range(SlopeEPURowCol & col + rowOffset).Value2, CharMaintAbort)(0)
                                        TowerPanel.LSlopeOHeight = Split(towerWKSheet.Range(SlopeEPURowCol & col + rowOffset).Value2, CharMaintAbort)(1)
                                    Else
                                        TowerPanel.LeftArm.OArmSlope.SlopeHeightShift = 0
                                        TowerPanel.LSlopeOHeight = towerWKSheet.Range(SlopeEPURowCol & col + rowOffset).Value2
                                    End If

                                    ' A single value sets LSlopeWidth, and the two-argument If
                                    ' substitutes EmptySlopeWidth when the cell is empty.
                                    ' LSlopeOWidth is then always EmptySlopeWidth.
                                    If InStr(towerWKSheet.Range(LSlopeWidthCol & col + rowOffset).Value2, CharMaintAbort) <> 0 Then
                                        TowerPanel.LSlopeWidth = Split(towerWKSheet.Range(LSlopeWidthCol & col + rowOffset).Value2, CharMaintAbort)(0)
                                        TowerPanel.LSlopeOWidth = Split(towerWKSheet.Range(LSlopeWidthCol & col + rowOffset).Value2, CharMaintAbort)(1)
                                    Else
                                        TowerPanel.LSlopeWidth = If(towerWKSheet.Range(LSlopeWidthCol & col + rowOffset).Value2, EmptySlopeWidth)
                                        TowerPanel.LSlopeOWidth = EmptySlopeWidth
                                    End If

                                    ' BotWbasedonTopW keeps its existing value when the connection
                                    ' cell is MainAbortText.
                                    If Not CStr(towerWKSheet.Range(LeftArmConnectionType & col + rowOffset).Value2) = MainAbortText Then
                                        TowerPanel.LeftArm.OArmSlope.BotWbasedonTopW = towerWKSheet.Range(LeftArmConnectionType & col + rowOffset).Value2
                                    End If

                                    ' The arm pattern comes from the tower row's
                                    ' UsePilotInsulatorCol cell. On the clearance sheet that
                                    ' column letter holds UsePilot instead.
                                    TowerPanel.LeftArm.PanelPattern = towerWKSheet.Range(UsePilotInsulatorCol & col + rowOffset).Value2
                                    If Not TowerPanel.LeftArm.PanelPattern = MainAbortText Then
                                        Try
                                            ' The lookup runs against the cross-arm pattern list.
                                            ' An unknown pattern throws just as for panels, but no
                                            ' Continue For follows. The rest of the panel is still
                                            ' read, and the insulation-at-IP check below runs even
                                            ' after the pattern is reset.
                                            TowerPanel.LeftArm.PanelType = AppGlobals.ViewModel.FullCrossarmsNamesList.FirstOrDefault(Function(f) f.PanelPattern = TowerPanel.LeftArm.PanelPattern).PanelType
                                        Catch ex As Exception
                                            If Not SuppressMessageBox Then
                                                If (MsgBox(String.Format(msg_WrongAvailiablePanelType, TowerPanel.LeftArm.PanelPattern, MainTowerPanelType), vbCritical + vbYesNo + vbQuestion, MyApplicationTitle) = vbNo) Then
                                                    SuppressMessageBox = True
                                                End If
                                            End If
                                            TowerPanel.LeftArm.PanelPattern = MainAbortText
                                        End Try
                                        ' reading data of cross arm insulation at ip

                                        If towerWKSheet.Range(LeftcrossArmIPCol & col + rowOffset).Value2 <> MainAbortText Then
                                            ' An IP cell other than MainAbortText creates the
                                            ' insulation grid and reads its height, width, 1P and
                                            ' 2P from this row.
                                            TowerPanel.WithLeftCAIP = True
                                            TowerPanel.LeftCAIPGrid = New AlreTor.Pat_Panel
                                            TowerPanel.LeftCAIPHeight = towerWKSheet.Range(LeftCACheckHeightCol & col + rowOffset).Value2
                                            TowerPanel.LeftCAIPWidth = towerWKSheet.Range(LeftCACheckWidthCol & col + rowOffset).Value2
                                            TowerPanel.LeftCAIP1 = towerWKSheet.Range(LeftCACheck1PCol & col + rowOffset).Value2
                                            TowerPanel.LeftCAIP2 = towerWKSheet.Range(LeftCACheck2PCol & col + rowOffset).Value2

                                            ' Convert.ToString turns an empty cell into an empty
                                            ' string, so this line needs no Nothing check. The IP
                                            ' grid's tip-load flag tests for 13, where the arm's
                                            ' test used 12.
                                            TowerPanel.LeftCAIPGrid.WindLoadAtTip = Convert.ToString(towerWKSheet.Range(WindLoadAtTipCol & col + rowOffset).Value2).Contains(13)
                                            TowerPanel.LeftCAIPGrid.PanelPattern = towerWKSheet.Range(LeftcrossArmIPCol & col + rowOffset).Value2    'attribute variable to store x-arm i.p panel pattern
                                            If Not TowerPanel.LeftCAIPGrid.PanelPattern = MainAbortText Then

                                                Try
                                                    ' IP patterns are looked up in the inclined-peak
                                                    ' list. An unknown one gets the same prompt and the
                                                    ' same reset to MainAbortText.
                                                    TowerPanel.LeftCAIPGrid.PanelType = AppGlobals.ViewModel.FullInclinedPeakNamesList.FirstOrDefault(Function(f) f.PanelPattern = TowerPanel.LeftCAIPGrid.PanelPattern).PanelType

                                                Catch ex As Exception
                                                    If Not SuppressMessageBox Then
                                                        If (MsgBox(String.Format(msg_WrongAvailiablePanelType, TowerPanel.LeftCAIPGrid.PanelPattern, MainTowerPanelType), vbCritical + vbYesNo + vbQuestion, MyApplicationTitle) = vbNo) Then
                                                            SuppressMessageBox = True
                                                        End If
                                                    End If
                                                    TowerPanel.LeftCAIPGrid.PanelPattern = MainAbortText
                                                End Try
                                            End If
                                        End If
                                    End If
                                Else
                                    ' A free-standing panel has this side turned off even when the
                                    ' sheet asks for it.
                                    TowerPanel.WithLeftCrossArm = False ' free stand panel shouldn't has cross arm
                                End If
                            End If

                            ' The right arm's check flag sits in Cleranace2Pcol of the tower row.
                            ' Its other fields sit in columns that the clearance sheet uses for
                            ' different values.
                            If towerWKSheet.Range(Cleranace2Pcol & col + rowOffset).Value2 = YesAnswer Then
                                If Not TowerPanel.PanelType = FreeStandPanelName1 Then
                                    TowerPanel.WithRightCrossArm = True

                                    TowerPanel.RightArm = New AlreTor.Pat_Arm
                                    TowerPanel.RightCrossArmGrid = New AlreTor.Pat_Panel

                                    TowerPanel.ButtonColor = MainViewModel.GreenColor
                                    TowerPanel.ButtonForeGroundColor = MainViewModel.WhiteColor

                                    If InStr(towerWKSheet.Range(RightCrossArmBPCol & col + rowOffset).Value2, CharMaintAbort) <> 0 Then
                                        TowerPanel.RightCABody1P = Split(towerWKSheet.Range(RightCrossArmBPCol & col + rowOffset).Value2, CharMaintAbort)(0)
                                        TowerPanel.RightCABody2P = Split(towerWKSheet.Range(RightCrossArmBPCol & col + rowOffset).Value2, CharMaintAbort)(1)
                                    Else
                                        ' Without a separated pair, 1P falls back to
                                        ' RightCrossarmBP1 and 2P depends on the panel type. A V
                                        ' slope takes RightCABody2PLimit, an inverted V takes
                                        ' LeftCrossarmBP2, a pyramid takes pyramidBody2Line1, and
                                        ' any other type takes RightCrossarmBP2.
                                        TowerPanel.RightCABody1P = RightCrossarmBP1

                                        If TowerPanel.PanelType = V_SlopeName Then
                                            TowerPanel.RightCABody2P = RightCABody2PLimit
                                        ElseIf TowerPanel.PanelType = InvertedV_SlopeName Then
                                            TowerPanel.RightCABody2P = LeftCrossarmBP2
                                        ElseIf TowerPanel.PanelType = PyramidPanelName Then
                                            TowerPanel.RightCABody2P = pyramidBody2Line1
                                        Else
                                            TowerPanel.RightCABody2P = RightCrossarmBP2
                                        End If

                                    End If

                                    ' InStr returns 0 when the separator is absent, so > 0 here
                                    ' tests the same thing as <> 0 on the left side.
                                    If InStr(towerWKSheet.Range(MinUpliftLoadCol & col + rowOffset).Value2, CharMaintAbort) <> 0 Then
                                        TowerPanel.RightArm.IsInverted = (Split(towerWKSheet.Range(MinUpliftLoadCol & col + rowOffset).Value2, CharMaintAbort)(0) = YesAnswer)
                                        TowerPanel.RightArm.IsMirrored = (Split(towerWKSheet.Range(MinUpliftLoadCol & col + rowOffset).Value2, CharMaintAbort)(1) = YesAnswer)
                                    Else
                                        TowerPanel.RightArm.IsInverted = (towerWKSheet.Range(MinUpliftLoadCol & col + rowOffset).Value2 = YesAnswer)
                                        TowerPanel.RightArm.IsMirrored = False
                                    End If
                                    ' Projection, end width and the auto flag come from
                                    ' VStringLengthCol and YStringAngleCol of the tower row, with
                                    ' the same split rules as the left arm.
                                    TowerPanel.RightArm.Projection = towerWKSheet.Range(VStringLengthCol & col + rowOffset).Value2
                                    TowerPanel.RightArm.EndWidth = Split(towerWKSheet.Range(YStringAngleCol & col + rowOffset).Value2, CharMaintAbort)(0)
                                    TowerPanel.RightArm.IsEndWidthAuto = If(InStr(towerWKSheet.Range(YStringAngleCol & col + rowOffset).Value2, CharMaintAbort) <> 0, Split(towerWKSheet.Range(YStringAngleCol & col + rowOffset).Value2, CharMaintAbort)(1), False)
                                    If Not CStr(towerWKSheet.Range(RightArmTipHeightCol & col + rowOffset).Value2) = MainAbortText Then
                                        TowerPanel.RightArm.TipHeight = towerWKSheet.Range(RightArmTipHeightCol & col + rowOffset).Value2
                                    End If
                                    If Not towerWKSheet.Range(WindLoadAtTipCol & col + rowOffset).Value2 Is Nothing Then
                                        ' This is the left arm's tip-load test, with
                                        ' RightTrueAnswer in place of MainTrueAnswer.
                                        TowerPanel.RightArm.WindLoadAtTip = (towerWKSheet.Range(WindLoadAtTipCol & col + rowOffset).Value2.ToString.Contains(12)) _
                                                Or (towerWKSheet.Range(WindLoadAtTipCol & col + rowOffset).Value2 = RightTrueAnswer) _
                                                Or (towerWKSheet.Range(WindLoadAtTipCol & col + rowOffset).Value2 = TrueAnswer)
                                    End If
                                    If _OldFormat = False Then
                                        ' The right circuit ID comes from
                                        ' Clearance2PintheOSlopeCrossArmcolumn. In old-format
                                        ' files the left arm reads that same column as its 2P
                                        ' clearance.
                                        If (CStr(towerWKSheet.Range(Clearance2PintheOSlopeCrossArmcolumn & col + rowOffset).Value2) <> MainAbortText) Then
                                            TowerPanel.RightArm.ConductorCircuit = AppGlobals.ViewModel.UI_CircuitList.FirstOrDefault(Function(x) x.ID = towerWKSheet.Range(Clearance2PintheOSlopeCrossArmcolumn & col + rowOffset).Value2)
                                        Else
                                            TowerPanel.RightArm.ConductorCircuit = AppGlobals.ViewModel.UI_CircuitList.First
                                        End If

                                        For k = 2 To clearanceLastPopulatedRow
                                            If (clearanceWKSheet.Range(ImPlaneName & k).Value2 = j) And (clearanceWKSheet.Range(TowPanelHeightcolumn & k).Value2 = col) And (clearanceWKSheet.Range(TowPanelTypeColumn & k).Value2 = MainRightPanel) Then
                                                TowerPanel.RightArm.ClearanceList.Add(New AlreTor.Pat_Arm.ClearanceData With {
                                                                                          .ClrID = clearanceWKSheet.Range(CrossarmPatternClrColumn & k).Value2,
                                                                                          .ConductorClearance = If((CStr(clearanceWKSheet.Range(ConductorClearanceCol & k).Value2) <> MainAbortText) And (CStr(clearanceWKSheet.Range(ConductorClearanceCol & k).Value2) <> strtextEmpty),
                                                                                                                   AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault(Function(x) x.PointToPoint = CDec(clearanceWKSheet.Range(ConductorClearanceCol & k).Value2)),
                                                                                                                   AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault),
                                                                                         .UsePilot = clearanceWKSheet.Range(UsePilotInsulatorCol & k).Value2,
                                                                                         .Clearance1P = clearanceWKSheet.Range(Cleranace1PCol & k).Value2,
                                                                                         .Clearance2P = clearanceWKSheet.Range(Cleranace2Pcol & k).Value2,
                                                                                         .MinUpliftLoad = clearanceWKSheet.Range(MinUpliftLoadCol & k).Value2,
                                                                                         .VStringLength = clearanceWKSheet.Range(VStringLengthCol & k).Value2,
                                                                                         .VStringAngle = clearanceWKSheet.Range(VStringAngleCol & k).Value2,
                                                                                         .Clearance3P = clearanceWKSheet.Range(Cleranace3Pcol & k).Value2,
                                                                                         .YStringLength = clearanceWKSheet.Range(YStringLengthCol & k).Value2,
                                                                                         .YStringAngle = clearanceWKSheet.Range(YStringAngleCol & k).Value2
                                                                                     })
                                            End If
                                        Next
                                        ' Same one-clearance floor as the other arms.
                                        If TowerPanel.RightArm.ClearanceList.Count = 0 Then
                                            TowerPanel.RightArm.ClearanceList.Add(New AlreTor.Pat_Arm.ClearanceData With {.ClrID = 1, .ConductorClearance = AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault})
                                        End If
                                    Else
                                        ' The old-format right arm takes its conductor clearance
                                        ' from CleranaceUpperCol and 1P and 2P from the CL-slope
                                        ' columns. It uses the same fallbacks as the left arm.
                                        TowerPanel.RightArm.ConductorCircuit = AppGlobals.ViewModel.UI_CircuitList.First

                                        TowerPanel.RightArm.ClearanceList.Add(New AlreTor.Pat_Arm.ClearanceData With {
                                                                                            .ClrID = 1,
                                                                                            .ConductorClearance = If((CStr(towerWKSheet.Range(CleranaceUpperCol & col + rowOffset).Value2) <> MainAbortText) And (CStr(towerWKSheet.Range(CleranaceUpperCol & col + rowOffset).Value2) <> strtextEmpty),
                                                                                                                       AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault(Function(x) x.PointToPoint = CDec(towerWKSheet.Range(CleranaceUpperCol & col + rowOffset).Value2)),
                                                                                                                       AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault),
                                                                                            .UsePilot = If(CStr(towerWKSheet.Range(RightUsePilotInsulatorColumn & col + rowOffset).Value2) <> MainAbortText, towerWKSheet.Range(RightUsePilotInsulatorColumn & col + rowOffset).Value2, False),
                                                                                            .Clearance1P = If(CStr(towerWKSheet.Range(Clearance1CLSlopeCrossArmcolumn & col + rowOffset).Value2) <> MainAbortText, towerWKSheet.Range(Clearance1CLSlopeCrossArmcolumn & col + rowOffset).Value2, MainAbortText),
                                                                                            .Clearance2P = If(CStr(towerWKSheet.Range(Clearance2CLSlopeCrossArmcolumn & col + rowOffset).Value2) <> MainAbortText, towerWKSheet.Range(Clearance2CLSlopeCrossArmcolumn & col + rowOffset).Value2, MainAbortText),
                                                                                            .Clearance3P = MainAbortText,
                                                                                            .MinUpliftLoad = If(CStr(towerWKSheet.Range(RightMinUpliftLoadOldVer & col + rowOffset).Value2) <> MainAbortText, towerWKSheet.Range(RightMinUpliftLoadOldVer & col + rowOffset).Value2, MinUpliftLoadValue)
                                                                                           })
                                    End If

                                    ' Right-side slope parsing mirrors the left. Lengths, then
                                    ' height shift with RSlopeOHeight, then widths, each accept
                                    ' either a separated pair or a single value.
                                    TowerPanel.RightArm.WithDoubleSlope = towerWKSheet.Range(RightOSlopeCheckCol & col + rowOffset).Value2 = YesAnswer
                                    If InStr(towerWKSheet.Range(RightSlopeArmLengthCol & col + rowOffset).Value2, CharMaintAbort) > 0 Then
                                        TowerPanel.RightArm.OArmSlope.SlopeBotLength = Split(towerWKSheet.Range(RightSlopeArmLengthCol & col + rowOffset).Value2, CharMaintAbort)(0)
                                        TowerPanel.RightArm.OArmSlope.SlopeTopLength = Split(towerWKSheet.Range(RightSlopeArmLengthCol & col + rowOffset).Value2, CharMaintAbort)(1)
                                    Else
                                        TowerPanel.RightArm.OArmSlope.SlopeBotLength = towerWKSheet.Range(RightSlopeArmLengthCol & col + rowOffset).Value2
                                        TowerPanel.RightArm.OArmSlope.SlopeTopLength = TowerPanel.RightArm.OArmSlope.SlopeBotLength
                                    End If

                                    If InStr(towerWKSheet.Range(SlopeEPURightRowCol & col + rowOffset).Value2, CharMaintAbort) > 0 Then
                                        TowerPanel.RightArm.OArmSlope.SlopeHeightShift = Split(towerWKSheet.Range(SlopeEPURightRowCol & col + rowOffset).Value2, CharMaintAbort)(0)
                                        TowerPanel.RSlopeOHeight = Split(towerWKSheet.Range(SlopeEPURightRowCol & col + rowOffset).Value2, CharMaintAbort)(1)
                                    Else
                                        TowerPanel.RightArm.OArmSlope.SlopeHeightShift = 0
                                        TowerPanel.RSlopeOHeight = towerWKSheet.Range(SlopeEPURightRowCol & col + rowOffset).Value2
                                    End If

                                    If InStr(towerWKSheet.Range(RSlopeWidthCol & col + rowOffset).Value2, CharMaintAbort) > 0 Then
                                        TowerPanel.RSlopeWidth = Split(towerWKSheet.Range(RSlopeWidthCol & col + rowOffset).Value2, CharMaintAbort)(0)
                                        TowerPanel.RSlopeOWidth = Split(towerWKSheet.Range(RSlopeWidthCol & col + rowOffset).Value2, CharMaintAbort)(1)
                                    Else
                                        ' The two-argument If supplies EmptySlopeWidth for an
                                        ' empty width cell.
                                        TowerPanel.RSlopeWidth = If(towerWKSheet.Range(RSlopeWidthCol & col + rowOffset).Value2, EmptySlopeWidth)
                                        TowerPanel.RSlopeOWidth = EmptySlopeWidth
                                    End If


                                    If Not CStr(towerWKSheet.Range(RightArmConnectionType & col + rowOffset).Value2) = MainAbortText Then
                                        TowerPanel.RightArm.OArmSlope.BotWbasedonTopW = towerWKSheet.Range(RightArmConnectionType & col + rowOffset).Value2
                                    End If

                                    ' The right arm's pattern sits in VStringAngleCol of the tower
                                    ' row.
                                    TowerPanel.RightArm.PanelPattern = towerWKSheet.Range(VStringAngleCol & col + rowOffset).Value2

                                    If Not TowerPanel.RightArm.PanelPattern = MainAbortText Then
                                        Try
                                            ' An unknown right-arm pattern is handled as on the
                                            ' left, and the IP data below is still read.
                                            TowerPanel.RightArm.PanelType = AppGlobals.ViewModel.FullCrossarmsNamesList.FirstOrDefault(Function(f) f.PanelPattern = TowerPanel.RightArm.PanelPattern).PanelType

                                        Catch ex As Exception
                                            If Not SuppressMessageBox Then
                                                If (MsgBox(String.Format(msg_WrongAvailiablePanelType, TowerPanel.RightArm.PanelPattern, MainTowerPanelType), vbCritical + vbYesNo + vbQuestion, MyApplicationTitle) = vbNo) Then
                                                    SuppressMessageBox = True
                                                End If
                                            End If
                                            TowerPanel.RightArm.PanelPattern = MainAbortText
                                        End Try

                                        ' reading data of cross arm insulation at ip

                                        If towerWKSheet.Range(RightCACheckIPCol & col + rowOffset).Value2 <> MainAbortText Then
                                            ' Right insulation-at-IP data is read only when the
                                            ' right arm's pattern cell was not MainAbortText.
                                            TowerPanel.WithRightCAIP = True
                                            TowerPanel.RightCAIPGrid = New AlreTor.Pat_Panel
                                            TowerPanel.RightCAIPHeight = towerWKSheet.Range(RightCACheckHeightCol & col + rowOffset).Value2
                                            TowerPanel.RightCAIPWidth = towerWKSheet.Range(RightCACheckWidthCol & col + rowOffset).Value2
                                            TowerPanel.RightCAIP1 = towerWKSheet.Range(RightCACheck1PCol & col + rowOffset).Value2
                                            TowerPanel.RightCAIP2 = towerWKSheet.Range(RightCACheck2PCol & col + rowOffset).Value2
                                            ' The right IP grid uses the same 13 test as the left
                                            ' one.
                                            TowerPanel.RightCAIPGrid.WindLoadAtTip = Convert.ToString(towerWKSheet.Range(WindLoadAtTipCol & col + rowOffset).Value2).Contains(13)
                                            TowerPanel.RightCAIPGrid.PanelPattern = towerWKSheet.Range(RightCACheckIPCol & col + rowOffset).Value2    'attribute variable to store x-arm i.p panel pattern
                                            If Not TowerPanel.RightCAIPGrid.PanelPattern = MainAbortText Then

                                                Try
                                                    TowerPanel.RightCAIPGrid.PanelType = AppGlobals.ViewModel.FullInclinedPeakNamesList.FirstOrDefault(Function(f) f.PanelPattern = TowerPanel.RightCAIPGrid.PanelPattern).PanelType

                                                Catch ex As Exception
                                                    If Not SuppressMessageBox Then
                                                        If (MsgBox(String.Format(msg_WrongAvailiablePanelType, TowerPanel.RightCAIPGrid.PanelPattern, MainTowerPanelType), vbCritical + vbYesNo + vbQuestion, MyApplicationTitle) = vbNo) Then
                                                            SuppressMessageBox = True
                                                        End If
                                                    End If
                                                    TowerPanel.RightCAIPGrid.PanelPattern = MainAbortText
                                                End Try
                                            End If
                                        End If
                                    End If
                                Else
                                    TowerPanel.WithRightCrossArm = False ' free stand panel shouldn't has cross arm
                                End If
                            End If
                            ' The back and front arms expect every paired cell to hold both parts.
                            ' Split(...)(1) on text without CharMaintAbort has only one element,
                            ' so indexing part 1 throws and the load ends in the outer Catch.
                            If towerWKSheet.Range(BackCrossArmCheckCol & col + rowOffset).Value2 = YesAnswer Then
                                If Not TowerPanel.PanelType = FreeStandPanelName1 Then
                                    TowerPanel.WithBackCrossArm = True

                                    TowerPanel.BackArm = New AlreTor.Pat_Arm
                                    TowerPanel.BackCrossArmGrid = New AlreTor.Pat_Panel

                                    TowerPanel.ButtonColor = MainViewModel.GreenColor
                                    TowerPanel.ButtonForeGroundColor = MainViewModel.WhiteColor

                                    TowerPanel.BackCABody1P = Split(towerWKSheet.Range(BackCABody1PCol & col + rowOffset).Value2, CharMaintAbort)(0)
                                    TowerPanel.BackCABody2P = Split(towerWKSheet.Range(BackCABody1PCol & col + rowOffset).Value2, CharMaintAbort)(1)


                                    TowerPanel.BackArm.IsInverted = (Split(towerWKSheet.Range(BackInvertedCol & col + rowOffset).Value2, CharMaintAbort)(0) = YesAnswer)
                                    TowerPanel.BackArm.IsMirrored = (Split(towerWKSheet.Range(BackInvertedCol & col + rowOffset).Value2, CharMaintAbort)(1) = YesAnswer)
                                    ' Back-arm projection and tip height are read without a
                                    ' MainAbortText fallback.
                                    TowerPanel.BackArm.Projection = towerWKSheet.Range(BackProjectionCol & col + rowOffset).Value2
                                    TowerPanel.BackArm.EndWidth = Split(towerWKSheet.Range(BackEndWidthCol & col + rowOffset).Value2, CharMaintAbort)(0)
                                    TowerPanel.BackArm.IsEndWidthAuto = If(InStr(towerWKSheet.Range(BackEndWidthCol & col + rowOffset).Value2, CharMaintAbort) <> 0, Split(towerWKSheet.Range(BackEndWidthCol & col + rowOffset).Value2, CharMaintAbort)(1), False)
                                    TowerPanel.BackArm.TipHeight = towerWKSheet.Range(BackTipHeihtCol & col + rowOffset).Value2
                                    ' The back arm's tip-load flag tests for 14.
                                    TowerPanel.BackArm.WindLoadAtTip = (Convert.ToString(towerWKSheet.Range(WindLoadAtTipCol & col + rowOffset).Value2).Contains(14))
                                    ' The back circuit ID comes from MinUpliftLoadOldVer, the
                                    ' column the old-format left arm reads as its uplift load.
                                    If _OldFormat = False Then
                                        If (CStr(towerWKSheet.Range(MinUpliftLoadOldVer & col + rowOffset).Value2) <> MainAbortText) Then
                                            TowerPanel.BackArm.ConductorCircuit = AppGlobals.ViewModel.UI_CircuitList.FirstOrDefault(Function(x) x.ID = towerWKSheet.Range(MinUpliftLoadOldVer & col + rowOffset).Value2)
                                        Else
                                            TowerPanel.BackArm.ConductorCircuit = AppGlobals.ViewModel.UI_CircuitList.First
                                        End If

                                        ' New-format back clearances match rows of kind
                                        ' MainBackPanel.
                                        For k = 2 To clearanceLastPopulatedRow
                                            If (clearanceWKSheet.Range(ImPlaneName & k).Value2 = j) And (clearanceWKSheet.Range(TowPanelHeightcolumn & k).Value2 = col) And (clearanceWKSheet.Range(TowPanelTypeColumn & k).Value2 = MainBackPanel) Then
                                                TowerPanel.BackArm.ClearanceList.Add(New AlreTor.Pat_Arm.ClearanceData With {
                                                                                         .ClrID = clearanceWKSheet.Range(CrossarmPatternClrColumn & k).Value2,
                                                                                         .ConductorClearance = If((CStr(clearanceWKSheet.Range(ConductorClearanceCol & k).Value2) <> MainAbortText) And (CStr(clearanceWKSheet.Range(ConductorClearanceCol & k).Value2) <> strtextEmpty),
                                                                                                                  AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault(Function(x) x.PointToPoint = CDec(clearanceWKSheet.Range(ConductorClearanceCol & k).Value2)),
                                                                                                                  AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault),
                                                                                         .UsePilot = clearanceWKSheet.Range(UsePilotInsulatorCol & k).Value2,
                                                                                         .Clearance1P = clearanceWKSheet.Range(Cleranace1PCol & k).Value2,
                                                                                         .Clearance2P = clearanceWKSheet.Range(Cleranace2Pcol & k).Value2,
                                                                                         .MinUpliftLoad = clearanceWKSheet.Range(MinUpliftLoadCol & k).Value2,
                                                                                         .VStringLength = clearanceWKSheet.Range(VStringLengthCol & k).Value2,
                                                                                         .VStringAngle = clearanceWKSheet.Range(VStringAngleCol & k).Value2,
                                                                                         .Clearance3P = clearanceWKSheet.Range(Cleranace3Pcol & k).Value2,
                                                                                         .YStringLength = clearanceWKSheet.Range(YStringLengthCol & k).Value2,
                                                                                         .YStringAngle = clearanceWKSheet.Range(YStringAngleCol & k).Value2
                                                                                     })
                                            End If
                                        Next
                                        ' Same one-clearance floor as the other arms.
                                        If TowerPanel.BackArm.ClearanceList.Count = 0 Then
                                            TowerPanel.BackArm.ClearanceList.Add(New AlreTor.Pat_Arm.ClearanceData With {.ClrID = 1, .ConductorClearance = AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault})
                                        End If
                                    Else
                                        ' The old-format back arm takes its conductor clearance
                                        ' from Cleranace3PBackCrossArmcolumn and 1P and 2P from
                                        ' the U-slope columns, with the usual fallbacks.
                                        TowerPanel.BackArm.ConductorCircuit = AppGlobals.ViewModel.UI_CircuitList.First

                                        TowerPanel.BackArm.ClearanceList.Add(New AlreTor.Pat_Arm.ClearanceData With {
                                                                                            .ClrID = 1,
                                                                                            .ConductorClearance = If((CStr(towerWKSheet.Range(Cleranace3PBackCrossArmcolumn & col + rowOffset).Value2) <> MainAbortText) And (CStr(towerWKSheet.Range(Cleranace3PBackCrossArmcolumn & col + rowOffset).Value2) <> strtextEmpty),
                                                                                                                      AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault(Function(x) x.PointToPoint = CDec(towerWKSheet.Range(Cleranace3PBackCrossArmcolumn & col + rowOffset).Value2)),
                                                                                                                      AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault),
                                                                                            .UsePilot = If(CStr(towerWKSheet.Range(BackUsePilotInsulatorColumn & col + rowOffset).Value2) <> MainAbortText, towerWKSheet.Range(BackUsePilotInsulatorColumn & col + rowOffset).Value2, False),
                                                                                            .Clearance1P = If(CStr(towerWKSheet.Range(Clearance1PintheUSlopeCrossArmcolumn & col + rowOffset).Value2) <> MainAbortText, towerWKSheet.Range(Clearance1PintheUSlopeCrossArmcolumn & col + rowOffset).Value2, MainAbortText),
                                                                                            .Clearance2P = If(CStr(towerWKSheet.Range(Clearance2PintheUSlopeCrossArmcolumn & col + rowOffset).Value2) <> MainAbortText, towerWKSheet.Range(Clearance2PintheUSlopeCrossArmcolumn & col + rowOffset).Value2, MainAbortText),
                                                                                            .Clearance3P = MainAbortText,
                                                                                            .MinUpliftLoad = If(CStr(towerWKSheet.Range(BackMinUpliftLoadOldVer & col + rowOffset).Value2) <> MainAbortText, towerWKSheet.Range(BackMinUpliftLoadOldVer & col + rowOffset).Value2, MinUpliftLoadValue)
                                                                                           })
                                    End If


                                    ' Back-arm slope lengths, height, widths and connection type
                                    ' are read only when the slope flag is YesAnswer, and each of
                                    ' those cells must then hold a separated pair.
                                    TowerPanel.BackArm.WithDoubleSlope = towerWKSheet.Range(BackArmSlopeCol & col + rowOffset).Value2 = YesAnswer
                                    If TowerPanel.BackArm.WithDoubleSlope Then
                                        TowerPanel.BackArm.OArmSlope.SlopeBotLength = Split(towerWKSheet.Range(BackSlopeArmLengthCol & col + rowOffset).Value2, CharMaintAbort)(0)
                                        TowerPanel.BackArm.OArmSlope.SlopeTopLength = Split(towerWKSheet.Range(BackSlopeArmLengthCol & col + rowOffset).Value2, CharMaintAbort)(1)
                                        'extract data from the string before draw arm slope 
                                        TowerPanel.BackArm.OArmSlope.SlopeHeightShift = Split(towerWKSheet.Range(BackSlopeEPUCol & col + rowOffset).Value2, CharMaintAbort)(0)
                                        TowerPanel.BSlopeOHeight = Split(towerWKSheet.Range(BackSlopeEPUCol & col + rowOffset).Value2, CharMaintAbort)(1)
                                        TowerPanel.BSlopeWidth = Split(towerWKSheet.Range(BackSlopeWidthCol & col + rowOffset).Value2, CharMaintAbort)(0)
                                        TowerPanel.BSlopeOWidth = Split(towerWKSheet.Range(BackSlopeWidthCol & col + rowOffset).Value2, CharMaintAbort)(1)
                                        TowerPanel.BackArm.OArmSlope.BotWbasedonTopW = towerWKSheet.Range(BackSlopeConnectionType & col + rowOffset).Value2
                                    End If

                                    ' The back pattern comes from BArmPatternColumn and is looked
                                    ' up in the cross-arm list.
                                    TowerPanel.BackArm.PanelPattern = towerWKSheet.Range(BArmPatternColumn & col + rowOffset).Value2
                                    If Not TowerPanel.BackArm.PanelPattern = MainAbortText Then
                                        Try
                                            TowerPanel.BackArm.PanelType = AppGlobals.ViewModel.FullCrossarmsNamesList.FirstOrDefault(Function(f) f.PanelPattern = TowerPanel.BackArm.PanelPattern).PanelType

                                        Catch ex As Exception
                                            If Not SuppressMessageBox Then
                                                If (MsgBox(String.Format(msg_WrongAvailiablePanelType, TowerPanel.BackArm.PanelPattern, MainTowerPanelType), vbCritical + vbYesNo + vbQuestion, MyApplicationTitle) = vbNo) Then
                                                    SuppressMessageBox = True
                                                End If
                                            End If
                                            ' A failed back-arm lookup resets the pattern but
                                            ' still reads the IP data below.
                                            TowerPanel.BackArm.PanelPattern = MainAbortText
                                        End Try

                                        ' reading data of cross arm insulation at ip

                                        If towerWKSheet.Range(BackCACheckIPcol & col + rowOffset).Value2 <> MainAbortText Then
                                            ' An IP cell other than MainAbortText creates the back
                                            ' insulation grid.
                                            TowerPanel.WithBackCAIP = True
                                            TowerPanel.BackCAIPGrid = New AlreTor.Pat_Panel
                                            TowerPanel.BackCAIPHeight = towerWKSheet.Range(BackCACheckHeightcol & col + rowOffset).Value2
                                            TowerPanel.BackCAIPWidth = towerWKSheet.Range(BackCACheckWidthcol & col + rowOffset).Value2
                                            TowerPanel.BackCAIP1 = towerWKSheet.Range(BackCACheck1Pcol & col + rowOffset).Value2
                                            TowerPanel.BackCAIP2 = towerWKSheet.Range(BackCACheck2Pcol & col + rowOffset).Value2

                                            ' The back IP grid's tip-load flag tests for 15.
                                            TowerPanel.BackCAIPGrid.WindLoadAtTip = Convert.ToString(towerWKSheet.Range(WindLoadAtTipCol & col + rowOffset).Value2).Contains(15)
                                            TowerPanel.BackCAIPGrid.PanelPattern = towerWKSheet.Range(BackCACheckIPcol & col + rowOffset).Value2    'attribute variable to store x-arm i.p panel pattern
                                            If Not TowerPanel.BackCAIPGrid.PanelPattern = MainAbortText Then

                                                Try
                                                    TowerPanel.BackCAIPGrid.PanelType = AppGlobals.ViewModel.FullInclinedPeakNamesList.FirstOrDefault(Function(f) f.PanelPattern = TowerPanel.BackCAIPGrid.PanelPattern).PanelType

                                                Catch ex As Exception
                                                    If Not SuppressMessageBox Then
                                                        If (MsgBox(String.Format(msg_WrongAvailiablePanelType, TowerPanel.BackCAIPGrid.PanelPattern, MainTowerPanelType), vbCritical + vbYesNo + vbQuestion, MyApplicationTitle) = vbNo) Then
                                                            SuppressMessageBox = True
                                                        End If
                                                    End If
                                                    TowerPanel.BackCAIPGrid.PanelPattern = MainAbortText
                                                End Try
                                            End If
                                        End If
                                    End If
                                Else
                                    TowerPanel.WithBackCrossArm = False ' free stand panel shouldn't has cross arm
                                End If
                            End If
                            ' For a free-standing panel the front side is turned off and Continue
                            ' For ends this panel. No other step for the panel follows the front
                            ' block.
                            If towerWKSheet.Range(FrontCrossArmCheckCol & col + rowOffset).Value2 = YesAnswer Then
                                If Not TowerPanel.PanelType = FreeStandPanelName1 Then
                                    TowerPanel.WithFrontCrossArm = True
                                Else
                                    TowerPanel.WithFrontCrossArm = False
                                    Continue For ' free stand panel shouldn't has cross arm
                                End If
                                ' From here the front arm is read like the back arm, with paired
                                ' cells that must contain CharMaintAbort.
                                TowerPanel.FrontArm = New AlreTor.Pat_Arm
                                TowerPanel.FrontCrossArmGrid = New AlreTor.Pat_Panel

                                TowerPanel.ButtonColor = MainViewModel.GreenColor
                                TowerPanel.ButtonForeGroundColor = MainViewModel.WhiteColor

                                TowerPanel.FrontCABody1P = Split(towerWKSheet.Range(FrontCABody1PCol & col + rowOffset).Value2, CharMaintAbort)(0)
                                TowerPanel.FrontCABody2P = Split(towerWKSheet.Range(FrontCABody1PCol & col + rowOffset).Value2, CharMaintAbort)(1)

                                TowerPanel.FrontArm.IsInverted = (Split(towerWKSheet.Range(FrontInvertedArmCol & col + rowOffset).Value2, CharMaintAbort)(0) = YesAnswer)
                                TowerPanel.FrontArm.IsMirrored = (Split(towerWKSheet.Range(FrontInvertedArmCol & col + rowOffset).Value2, CharMaintAbort)(1) = YesAnswer)
                                TowerPanel.FrontArm.Projection = towerWKSheet.Range(FrontProjectionCol & col + rowOffset).Value2
                                TowerPanel.FrontArm.EndWidth = Split(towerWKSheet.Range(FrontEndwidthCol & col + rowOffset).Value2, CharMaintAbort)(0)
                                TowerPanel.FrontArm.IsEndWidthAuto = If(InStr(towerWKSheet.Range(FrontEndwidthCol & col + rowOffset).Value2, CharMaintAbort) <> 0, Split(towerWKSheet.Range(FrontEndwidthCol & col + rowOffset).Value2, CharMaintAbort)(1), False)
                                TowerPanel.FrontArm.TipHeight = towerWKSheet.Range(FrontTipHeihtCol & col + rowOffset).Value2

                                ' The front arm tests for 14, as the back arm does.
                                TowerPanel.FrontArm.WindLoadAtTip = Convert.ToString(towerWKSheet.Range(WindLoadAtTipCol & col + rowOffset).Value2).Contains(14)

                                ' In the new format the front circuit comes from
                                ' FrontConductorCircuitcol, and clearances come from rows of kind
                                ' MainFrontPanel.
                                If Not _OldFormat Then
                                    If (CStr(towerWKSheet.Range(FrontConductorCircuitcol & col + rowOffset).Value2) <> MainAbortText) Then
                                        TowerPanel.FrontArm.ConductorCircuit = AppGlobals.ViewModel.UI_CircuitList.FirstOrDefault(Function(x) x.ID = towerWKSheet.Range(FrontConductorCircuitcol & col + rowOffset).Value2)
                                    Else
                                        TowerPanel.FrontArm.ConductorCircuit = AppGlobals.ViewModel.UI_CircuitList.First
                                    End If
                                    For k = 2 To clearanceLastPopulatedRow
                                        If (clearanceWKSheet.Range(ImPlaneName & k).Value2 = j) And (clearanceWKSheet.Range(TowPanelHeightcolumn & k).Value2 = col) And (clearanceWKSheet.Range(TowPanelTypeColumn & k).Value2 = MainFrontPanel) Then
                                            TowerPanel.FrontArm.ClearanceList.Add(New AlreTor.Pat_Arm.ClearanceData With {
                                                                                  .ClrID = clearanceWKSheet.Range(CrossarmPatternClrColumn & k).Value2,
                                                                                  .ConductorClearance = If((CStr(clearanceWKSheet.Range(ConductorClearanceCol & k).Value2) <> MainAbortText) And (CStr(clearanceWKSheet.Range(ConductorClearanceCol & k).Value2) <> strtextEmpty),
                                                                                                           AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault(Function(x) x.PointToPoint = CDec(clearanceWKSheet.Range(ConductorClearanceCol & k).Value2)),
                                                                                                           AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault),
                                                                                  .UsePilot = clearanceWKSheet.Range(UsePilotInsulatorCol & k).Value2,
                                                                                  .Clearance1P = clearanceWKSheet.Range(Cleranace1PCol & k).Value2,
                                                                                  .Clearance2P = clearanceWKSheet.Range(Cleranace2Pcol & k).Value2,
                                                                                  .MinUpliftLoad = clearanceWKSheet.Range(MinUpliftLoadCol & k).Value2,
                                                                                  .VStringLength = clearanceWKSheet.Range(VStringLengthCol & k).Value2,
                                                                                  .VStringAngle = clearanceWKSheet.Range(VStringAngleCol & k).Value2,
                                                                                  .Clearance3P = clearanceWKSheet.Range(Cleranace3Pcol & k).Value2,
                                                                                  .YStringLength = clearanceWKSheet.Range(YStringLengthCol & k).Value2,
                                                                                  .YStringAngle = clearanceWKSheet.Range(YStringAngleCol & k).Value2
                                                                              })
                                        End If
                                    Next
                                    If TowerPanel.FrontArm.ClearanceList.Count = 0 Then
                                        ' Same one-clearance floor as the other arms.
                                        TowerPanel.FrontArm.ClearanceList.Add(New AlreTor.Pat_Arm.ClearanceData With {.ClrID = 1, .ConductorClearance = AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault})
                                    End If

                                Else
                                    ' The old-format front arm takes its values from the
                                    ' Cleranace3PFront, Clearance1PFront, Clearance2PFront and
                                    ' MinUpliftLoadFront columns.
                                    TowerPanel.FrontArm.ConductorCircuit = AppGlobals.ViewModel.UI_CircuitList.First

                                    TowerPanel.FrontArm.ClearanceList.Add(New AlreTor.Pat_Arm.ClearanceData With {
                                                                                  .ClrID = 1,
                                                                                  .ConductorClearance = If((CStr(towerWKSheet.Range(Cleranace3PFrontCrossArmcolumn & col + rowOffset).Value2) <> MainAbortText) And (CStr(towerWKSheet.Range(Cleranace3PFrontCrossArmcolumn & col + rowOffset).Value2) <> strtextEmpty),
                                                                                                           AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault(Function(x) x.PointToPoint = CDec(towerWKSheet.Range(Cleranace3PFrontCrossArmcolumn & col + rowOffset).Value2)),
                                                                                                           AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault),
                                                                                  .UsePilot = If(CStr(towerWKSheet.Range(FrontUsePilotInsulatorColumn & col + rowOffset).Value2) <> MainAbortText, towerWKSheet.Range(FrontUsePilotInsulatorColumn & col + rowOffset).Value2, False),
                                                                                  .Clearance1P = If(CStr(towerWKSheet.Range(Clearance1PFrontCrossArmcolumn & col + rowOffset).Value2) <> MainAbortText, towerWKSheet.Range(Clearance1PFrontCrossArmcolumn & col + rowOffset).Value2, MainAbortText),
                                                                                  .Clearance2P = If(CStr(towerWKSheet.Range(Clearance2PFrontCrossArmcolumn & col + rowOffset).Value2) <> MainAbortText, towerWKSheet.Range(Clearance2PFrontCrossArmcolumn & col + rowOffset).Value2, MainAbortText),
                                                                                  .Clearance3P = MainAbortText,
                                                                                  .MinUpliftLoad = If(CStr(towerWKSheet.Range(MinUpliftLoadFrontCrossArmcolumn & col + rowOffset).Value2) <> MainAbortText, towerWKSheet.Range(MinUpliftLoadFrontCrossArmcolumn & col + rowOffset).Value2, MinUpliftLoadValue)
                                                                              })

                                End If
                                ' Slope data is read only with the YesAnswer flag, as for the back
                                ' arm.
                                TowerPanel.FrontArm.WithDoubleSlope = (towerWKSheet.Range(FrontArmSlopeCol & col + rowOffset).Value2 = YesAnswer)
                                If TowerPanel.FrontArm.WithDoubleSlope = True Then
                                    TowerPanel.FrontArm.OArmSlope.SlopeBotLength = Split(towerWKSheet.Range(FrontSlopeArmLengthCol & col + rowOffset).Value2, CharMaintAbort)(0)
                                    TowerPanel.FrontArm.OArmSlope.SlopeTopLength = Split(towerWKSheet.Range(FrontSlopeArmLengthCol & col + rowOffset).Value2, CharMaintAbort)(1)
                                    'extract data from the string before draw arm slope 
                                    TowerPanel.FrontArm.OArmSlope.SlopeHeightShift = Split(towerWKSheet.Range(FrontSlopeEPUcol & col + rowOffset).Value2, CharMaintAbort)(0)
                                    TowerPanel.FSlopeOHeight = Split(towerWKSheet.Range(FrontSlopeEPUcol & col + rowOffset).Value2, CharMaintAbort)(1)
                                    TowerPanel.FSlopeWidth = Split(towerWKSheet.Range(FrontSlopeWidthcol & col + rowOffset).Value2, CharMaintAbort)(0)
                                    TowerPanel.FSlopeOWidth = Split(towerWKSheet.Range(FrontSlopeWidthcol & col + rowOffset).Value2, CharMaintAbort)(1)
                                    TowerPanel.FrontArm.OArmSlope.BotWbasedonTopW = towerWKSheet.Range(FrontSlopeConnectionType & col + rowOffset).Value2
                                End If

                                ' The front pattern comes from FArmPanelPatternCol and is looked
                                ' up in the cross-arm list.
                                TowerPanel.FrontArm.PanelPattern = towerWKSheet.Range(FArmPanelPatternCol & col + rowOffset).Value2

                                If Not TowerPanel.FrontArm.PanelPattern = MainAbortText Then
                                    Try
                                        TowerPanel.FrontArm.PanelType = AppGlobals.ViewModel.FullCrossarmsNamesList.FirstOrDefault(Function(f) f.PanelPattern = TowerPanel.FrontArm.PanelPattern).PanelType

                                    Catch ex As Exception
                                        If Not SuppressMessageBox Then
                                            If (MsgBox(String.Format(msg_WrongAvailiablePanelType, TowerPanel.FrontArm.PanelPattern, MainTowerPanelType), vbCritical + vbYesNo + vbQuestion, MyApplicationTitle) = vbNo) Then
                                                SuppressMessageBox = True
                                            End If
                                        End If
                                        ' A failed front-arm lookup resets the pattern but still
                                        ' reads the IP data below.
                                        TowerPanel.FrontArm.PanelPattern = MainAbortText
                                    End Try

                                    ' reading data of cross arm insulation at ip

                                    If towerWKSheet.Range(FrontCAipIPCol & col + rowOffset).Value2 <> MainAbortText Then
                                        ' The front IP grid is read like the back one and tests
                                        ' for 15.
                                        TowerPanel.WithFrontCAIP = True
                                        TowerPanel.FrontCAIPGrid = New AlreTor.Pat_Panel
                                        TowerPanel.FrontCAIPHeight = towerWKSheet.Range(FrontCAipHeightCol & col + rowOffset).Value2
                                        TowerPanel.FrontCAIPWidth = towerWKSheet.Range(FrontCAipWidthCol & col + rowOffset).Value2
                                        TowerPanel.FrontCAIP1 = towerWKSheet.Range(FrontCAip1Pcol & col + rowOffset).Value2
                                        TowerPanel.FrontCAIP2 = towerWKSheet.Range(FrontCAip2Pcol & col + rowOffset).Value2
                                        TowerPanel.FrontCAIPGrid.WindLoadAtTip = Convert.ToString(towerWKSheet.Range(WindLoadAtTipCol & col + rowOffset).Value2).Contains(15)
                                        TowerPanel.FrontCAIPGrid.PanelPattern = towerWKSheet.Range(FrontCAipIPCol & col + rowOffset).Value2    'attribute variable to store x-arm i.p panel pattern

                                        If Not TowerPanel.FrontCAIPGrid.PanelPattern = MainAbortText Then

                                            Try
                                                TowerPanel.FrontCAIPGrid.PanelType = AppGlobals.ViewModel.FullInclinedPeakNamesList.FirstOrDefault(Function(f) f.PanelPattern = TowerPanel.FrontCAIPGrid.PanelPattern).PanelType

                                            Catch ex As Exception
                                                If Not SuppressMessageBox Then
                                                    If (MsgBox(String.Format(msg_WrongAvailiablePanelType, TowerPanel.FrontCAIPGrid.PanelPattern, MainTowerPanelType), vbCritical + vbYesNo + vbQuestion, MyApplicationTitle) = vbNo) Then
                                                        SuppressMessageBox = True
                                                    End If
                                                End If
                                                TowerPanel.FrontCAIPGrid.PanelPattern = MainAbortText
                                            End Try
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    Next

                    ' Each slope's height sum is stored, and CalculateSlops runs on the UI thread
                    ' once that slope's panels are read. Each recalculation therefore sees the
                    ' slopes filled so far.
                    AppGlobals.ViewModel.SlopesList(j - 1).UsedHeight = usedHeight
                    System.Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf AppGlobals.ViewModel.CalculateSlops))
                    ' A completed For leaves col at PanelCount + 1 (1 for an empty slope). The
                    ' decrement restores PanelCount, so the next slope's offset and the final
                    ' offset move past exactly this slope's panel rows.
                    col -= 1
                Next
                ' After the last slope the offset moves past its panels plus 3 rows. For slopes of
                ' 3 and 2 panels this is 18 + 2 + 3 = 23. When nSlopes does not exceed
                ' SlopesList.Count, it equals 8 + nSlopes plus each slope's PanelCount + 4, the
                ' loader's RowCount.
                rowOffset += col + 3
                ' The mast is drawn only when that row's ImPlaneName cell equals MainIsMast and
                ' its TowPanelHeightcolumn value is above 0. AndAlso skips the height comparison
                ' for a non-mast row.
                If (towerWKSheet.Range(ImPlaneName & rowOffset).Value2 = MainIsMast) AndAlso (towerWKSheet.Range(TowPanelHeightcolumn & rowOffset).Value2 > 0) Then
                    AppGlobals.LoggerFor(MainLoggerName).Debug("Mast template: drawing mast shape with Y bottom arm.")
                    OpenProgress.ReportProgress(70, "Export Data", Nothing)
                    System.Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf Draw_Mast))
                End If

                ' The opening flag is cleared before the final rebuild runs.
                IsOpeningFile = False
                AppGlobals.LoggerFor(MainLoggerName).Debug(msgcb_CompleteReadingImplane)
                OpenProgress.ReportProgress(80, "Export Data", Nothing)

                AppGlobals.LoggerFor(MainLoggerName).Debug("Reading Excel data completed. Check Data.")
                OpenProgress.ReportProgress(90, "Export Data", Nothing)
                ' Rebuilding and zooming share one Invoke, so ZoomExtents works on the geometry
                ' just rebuilt.
                System.Windows.Application.Current.Dispatcher.Invoke(Sub()
                                                                         RebuildTowerGeometry()
                                                                         RibbonCommands.ZoomExtents.Execute(Nothing, Me)
                                                                     End Sub)

                ' IsSaveChanges is set True on success, on a wrong layout and on failure alike.
                AppGlobals.ViewModel.IsSaveChanges = True
            Catch ex As Exception
                ' Any exception after the open stops the load here, whether from COM, a late-bound
                ' conversion, a Split index or an empty circuit list. The user sees the message
                ' and the titles revert to MainAbortText. Panels already filled keep the values
                ' they were given.
                IsOpeningFile = False
                AppGlobals.LoggerFor(MainLoggerName).Error(ex, ex.Message)
                MsgBox(ex.Message, vbCritical, MessageBoxErrorTitle)
                AppGlobals.ViewModel.IsSaveChanges = True
                AppGlobals.ViewModel.Title = MainAbortText
                AppGlobals.ViewModel.MainTitle = MyApplicationTitle & If(AppGlobals.ViewModel.IsDevConfig, DevAppTitle, MainAbortText)
            Finally
                ' Close(False) discards changes to the read-only workbook. Errors from Close and
                ' Quit are swallowed so the releases below still run.
                If Not (xlWorkBook Is Nothing) Then
                    Try
                        xlWorkBook.Close(False)
                    Catch
                        'ignore errors while closing the workbook
                    End Try
                End If
                If Not (xlApp Is Nothing) Then
                    Try
                        ' Quit is requested before the references are released.
                        xlApp.Quit()
                    Catch
                        'doesn't matter if have any error when closing xlApp
                    End Try
                End If
                ' The COM references are released with ReleaseComObject in this order: sheets,
                ' workbook, Workbooks collection, application. Clearing the variables keeps the
                ' later Is Nothing checks consistent.
                If Not towerWKSheet Is Nothing Then
                    Marshal.ReleaseComObject(towerWKSheet)
                    towerWKSheet = Nothing
                End If
                If Not clearanceWKSheet Is Nothing Then
                    Marshal.ReleaseComObject(clearanceWKSheet)
                    clearanceWKSheet = Nothing
                End If
                If Not xlWorkBook Is Nothing Then
                    Marshal.ReleaseComObject(xlWorkBook)
                    xlWorkBook = Nothing
                End If
                ' This releases the collection reference kept when the workbook was opened.
                If Not myWorkbook Is Nothing Then
                    Marshal.ReleaseComObject(myWorkbook)
                End If
                ' The application object is released last, after every object obtained from it.
                If Not xlApp Is Nothing Then
                    Marshal.ReleaseComObject(xlApp)
                End If
            End Try
        End Sub

    End Class
End Namespace
