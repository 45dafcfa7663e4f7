' Handles the main window's ribbon commands: saving the input workbook, starting a run, opening
' input flyouts and side windows, switching model colour and view toggles, and exporting panel
' patterns to a library file. Save and run share InputFileNameFull, the path of the current input.
' The save path may move it to a new location before handing the work to SaveProgress. The run
' path derives the log file, the drawing files and a hidden working copy from it before handing
' off to RunProgress. Run can re-enter save through ApplicationCommands.Save with a remark
' parameter, and the save handler uses e.Parameter to build its progress message.
Imports System.Globalization
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Microsoft.Win32
Imports Ookii.Dialogs.Wpf
Imports MemberTopology
Imports My.Resources

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' Created on first use and reused on later clicks; closed by ChkClearance_Unchecked.
    ''' </summary>
    Private ClearanceInputsWindow As ClearanceInputsWindow
    ''' <summary>
    ''' Path of the current input file. BLANKSTR makes save refuse to run, and
    ''' AppGlobals.TempProjectName marks a project with no file on disk, which forces a Save As.
    ''' </summary>
    Private InputFileNameFull As String
    ''' <summary>
    ''' Path of the hidden working copy made before each run: the KEYWORD prefix plus the input's
    ''' base name, with an .xlsm extension, in the input's folder.
    ''' </summary>
    Private RunInputFileNameFull As String
    ''' <summary>
    ''' Index into TowCombsList, taken from the Tag of the clicked combination menu item.
    ''' </summary>
    Private TowCombSelectedID As Integer

#Region "License details"

#End Region


#Region "Toolbar - Menu click events"

    ''' <summary>
    ''' Decides whether a Save As dialog is needed, checks the target for locks, chooses the specs
    ''' source and then starts SaveProgress, which does the actual writing.
    ''' </summary>
    Private Sub RibBtnSave_Click(sender As Object, e As ExecutedRoutedEventArgs)
        AppGlobals.LoggerFor(NameOf(RibBtnSave_Click)).Debug(My.Resources.RibBtnSave_Started, InputFileNameFull)

        ' A blank path means nothing is loaded to save into, so the save stops here.
        If InputFileNameFull = BLANKSTR Then
            MsgBox(My.Resources.RibBtnSave_CantSaveImport, MsgBoxStyle.Exclamation, AppGlobals.Title)
            AppGlobals.LoggerFor(NameOf(RibBtnSave_Click)).Error(My.Resources.RibBtnSave_CantSaveIllegal)
            Exit Sub
        End If

        Dim FileNotExist As Boolean = False
        ' The temp project never exists on disk, so it is exempt from this check. A missing real
        ' file does not stop the save; it is turned into a Save As below.
        If InputFileNameFull <> AppGlobals.TempProjectName AndAlso Not File.Exists(InputFileNameFull) Then
            FileNotExist = True
            AppGlobals.LoggerFor(NameOf(RibBtnSave_Click)).Error(My.Resources.RibBtnSave_CantSaveNoImport)
            MsgBox(My.Resources.RibBtnSave32, MsgBoxStyle.Exclamation, AppGlobals.Title)
        End If

        ' Save As is recognised by the command name containing SaveAs_Name. A plain Save, or a
        ' command that is not a RoutedUICommand, counts as an ordinary save.
        Dim SaveAs As Boolean = TypeOf e.Command Is RoutedUICommand AndAlso
                                InStr(CType(e.Command, RoutedUICommand).Name, SaveAs_Name) > 0
        ' For example, a plain Save on "Tower.xlsm" still sets SaveExcel, because an .xlsm source
        ' always has to be written to a new file.
        Dim SaveExcel As Boolean = InputFileNameFull = AppGlobals.TempProjectName OrElse SaveAs OrElse FileNotExist _
                                    OrElse String.Equals(Path.GetExtension(InputFileNameFull), ".xlsm", StringComparison.OrdinalIgnoreCase)

        ' The original path is kept because InputFileNameFull is replaced once the dialog
        ' succeeds, and TryPrepareSaveAs needs both the old and the new path.
        Dim InputFileNameFullOld = InputFileNameFull
        ' A second save while a background save is still running is refused before any pending
        ' Save As state is touched.
        If SaveProgress.IsBusy Then MsgBox(My.Resources.RibBtnSave_CantSaveSaveAnotherRunning, MsgBoxStyle.Exclamation, AppGlobals.Title) : Return
        ClearPendingSaveAs()

        Dim InputFolder As String
        If SaveExcel Then
            If Not ConfirmSaveAsMirilioInputs() Then Return

            ' If the remembered folder no longer exists, the dialog opens with a blank initial
            ' directory.
            InputFolder = If(Directory.Exists(My.Settings.SaveInputPath), My.Settings.SaveInputPath, BLANKSTR)
            Dim SaveFileDialog As New SaveFileDialog With {
                .Title = My.Resources.RibBtnSave_SelectopData,
                .InitialDirectory = InputFolder,
                .FileName = If(InputFileNameFull = AppGlobals.TempProjectName, AppGlobals.DefaultSourceFileName, Path.GetFileName(InputFileNameFull)),
                .Filter = My.Resources.RibBtnSave_OptiTower_Input,
                .RestoreDirectory = True
            }
            ' Cancelling the dialog also discards any pending Save As state.
            If Not SaveFileDialog.ShowDialog Then ClearPendingSaveAs() : Return

            Dim OutputFilePath As String = SaveFileDialog.FileName
            ' For example, a chosen "Tower.xlsm" becomes "Tower.xlsx" in the same folder after the
            ' information message.
            If String.Equals(Path.GetExtension(OutputFilePath), ".xlsm", StringComparison.OrdinalIgnoreCase) Then
                MsgBox(My.Resources.RibBtnSave_ExcelCantSave, MsgBoxStyle.Information, AppGlobals.Title)
                OutputFilePath = Path.Combine(Path.GetDirectoryName(OutputFilePath), Path.GetFileNameWithoutExtension(OutputFilePath) & ".xlsx")
            End If

            ' The window takes the new path, title and remembered folder only after
            ' TryPrepareSaveAs succeeds; on failure the old path stays in place.
            If Not TryPrepareSaveAs(InputFileNameFullOld, OutputFilePath) Then ClearPendingSaveAs() : Return
            InputFileNameFull = OutputFilePath
            AppGlobals.ViewModel.Title = Path.GetFileNameWithoutExtension(OutputFilePath)
            ' The main title is MAINWINDOWTITLE plus the file's base name, with DEVCONFIGSTR added
            ' in the dev configuration.
            AppGlobals.ViewModel.MainTitle = MAINWINDOWTITLE & AppGlobals.ViewModel.Title & If(AppGlobals.ViewModel.IsDevConfig, DEVCONFIGSTR, BLANKSTR)
            My.Settings.SaveInputPath = Path.GetDirectoryName(InputFileNameFull)
        End If

        ' Only an existing file can be locked; a new Save As target does not exist yet and skips
        ' this check.
        If File.Exists(InputFileNameFull) Then
            If IsFileLocked(InputFileNameFull) Then
                MsgBox(My.Resources.RibBtnSave_CantSaveLockedFile & InputFileNameFull & My.Resources.RibBtnSave_CantSaveLockedFilePostfix,
                       MsgBoxStyle.Exclamation, AppGlobals.Title)
                ' The save is abandoned here after ApplySavedFileTitle runs, so nothing reaches
                ' SaveProgress.
                ApplySavedFileTitle()
                Exit Sub
            End If
        End If

        ' Picks the specs source from settings. If SpecsSelection matches none of the three
        ' options, the path stays BLANKSTR.
        Dim SourceFilePath As String = BLANKSTR
        If My.Settings.SpecsSelection = EmbeddedDB Then
            SourceFilePath = My.Settings.DefSpecsPath
        ElseIf My.Settings.SpecsSelection = InputDB Then
            ' The input's own specs are used only when IsInputDBExist; otherwise the default specs
            ' path is used.
            SourceFilePath = If(IsInputDBExist, TempSpecsDataFile, My.Settings.DefSpecsPath)
        ElseIf My.Settings.SpecsSelection = CustomDB Then
            Dim OpenFileDialog As New OpenFileDialog With {
                .Title = My.Resources.RibBtnSave_SelectSourceDB,
                .InitialDirectory = SourceDatabaseFilesPath,
                .Filter = My.Resources.RibBtnSave_AllFiles_Filter,
                .Multiselect = False
            }
            ' Cancelling the source picker abandons the save. InputFileNameFull may already hold
            ' the new Save As path at this point.
            If Not OpenFileDialog.ShowDialog Then ApplySavedFileTitle() : Exit Sub
            SourceFilePath = OpenFileDialog.FileName
        End If

        ' The wait cursor is set here and is not reset anywhere in this method.
        Cursor = Cursors.Wait

        ' e.Parameter is non-null when Run triggers the save with SaveRemarkForString; it is then
        ' put in front of the progress message.
        If e.Parameter Is Nothing Then
            SaveProgress.ShowDialog(Me, My.Resources.RibBtnSave_SavingDataFromD & SourceFilePath)
        Else
            SaveProgress.ShowDialog(Me, e.Parameter & My.Resources.RibBtnSave_SavingDataFromParam & SourceFilePath)
        End If
    End Sub

    ''' <summary>
    ''' Redraws with False and then True, but only after HandleUnsavedChanges returns True.
    ''' </summary>
    Private Async Sub RibBtnRefresh_Click(sender As Object, e As ExecutedRoutedEventArgs)
        If Await HandleUnsavedChanges() Then
            RefreshDrawing(False)
            RefreshDrawing(True)
        Else
            Exit Sub
        End If
    End Sub

#End Region

#Region "Data handler - Buttons"

    ''' <summary>
    ''' BlockHandlers is set before tabs and flyouts change, so handlers that check it, such as
    ''' TowCombMenuItem_Click, return early during the switch.
    ''' </summary>
    Private Sub RibBtnSlopes_Click(sender As Object, e As ExecutedRoutedEventArgs)
        BlockHandlers = True
        MainFlyOutInput.IsOpen = True
        TabSlopes.IsSelected = True
        FlyOutAdditionalInputs.IsOpen = False
        FlyOutTowCombInputs.IsOpen = False
        FlyOutExtnAddlInputs.IsOpen = False
    End Sub

    ''' <summary>
    ''' Unlike the Slopes button, this one leaves FlyOutAdditionalInputs as it is.
    ''' </summary>
    Private Sub RibBtnPanels_Click(sender As Object, e As ExecutedRoutedEventArgs)
        BlockHandlers = True

        MainFlyOutInput.IsOpen = True
        FlyOutTowCombInputs.IsOpen = False
        FlyOutExtnAddlInputs.IsOpen = False
        TabPanels.IsSelected = True
    End Sub

    Private Sub RibBtnExtensions_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' The Extensions command is enabled only while the extensions checkbox is ticked.
        e.CanExecute = ChkExtensions.IsChecked.Value
    End Sub

    Private Sub RibBtnExtensions_Click(sender As Object, e As ExecutedRoutedEventArgs)
        BlockHandlers = True
        MainFlyOutInput.IsOpen = True
        FlyOutAdditionalInputs.IsOpen = False
        TabExtensions.IsSelected = True
    End Sub

    Private Sub ChkClearance_Unchecked(sender As Object, e As RoutedEventArgs)
        ' Unticking clearance also unchecks the clearance drawing button and closes the inputs
        ' window if it was ever opened.
        RibBtnClearanceDwg.IsChecked = False
        ClearanceInputsWindow?.Close()
    End Sub

    Private Sub RibBtnClearance_Click(sender As Object, e As ExecutedRoutedEventArgs)
        ' The window is created once with this window as owner. DataContext is assigned again on
        ' every show, so it always follows the current AppGlobals.ViewModel.
        If ClearanceInputsWindow Is Nothing Then
            ClearanceInputsWindow = New ClearanceInputsWindow With {
                .DataContext = AppGlobals.ViewModel,
                .Owner = Me
            }
        End If

        ClearanceInputsWindow.DataContext = AppGlobals.ViewModel
        ClearanceInputsWindow.Show()
    End Sub

    Private Sub RibBtnClearanceDwg_Click(sender As Object, e As ExecutedRoutedEventArgs)
        ' The flag flips only when the command source is the window itself; the drawing is
        ' refreshed in both cases.
        If e.Source Is Me Then AppGlobals.ViewModel.ShowClearanceModel = Not AppGlobals.ViewModel.ShowClearanceModel
        RefreshDrawing(True, True)
    End Sub

    Private Sub RibBtnValidate_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' CanExecute is polled by WPF, so this also keeps the clearance checkbox enabled only
        ' while a project title exists.
        ChkClearance.IsEnabled = Not AppGlobals.ViewModel.Title = BLANKSTR
        e.CanExecute = Not AppGlobals.ViewModel.Title = BLANKSTR
    End Sub

    Private Sub RibBtnValidate_Click(sender As Object, e As ExecutedRoutedEventArgs)
        ValidateUI(False, BLANKSTR)
    End Sub

    ''' <summary>
    ''' If IsOptiTower is already set, the flag is cleared and a save is triggered. Otherwise the
    ''' handler offers to save unsaved changes, validates, rejects old formats, picks the output
    ''' folder, checks for locked files, writes the log file, makes the hidden copy and starts
    ''' RunProgress.
    ''' </summary>
    Private Sub RibBtnRun_Click(sender As Object, e As ExecutedRoutedEventArgs)
        If AppGlobals.ViewModel.IsOptiTower Then
            AppGlobals.ViewModel.IsOptiTower = False
            ApplicationCommands.Save.Execute(SaveRemarkForString, Me)
        Else
            AppGlobals.ViewModel.IsOptiTower = _OptiTowerRun
            ' When changes are unsaved, choosing Yes only saves; the run is not continued in the
            ' same click.
            If Not AppGlobals.ViewModel.IsSaveChanges Then
                If MsgBox(My.Resources.RibBtnRun_SaveChanges, MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo, AppGlobals.Title) = MsgBoxResult.Yes Then
                    ApplicationCommands.Save.Execute(SaveRemarkForString, Me)
                Else
                    Exit Sub
                End If
            Else
                Dim ValidationResult As String = BLANKSTR
                ' A True result with a warning string asks whether to continue. A True result with
                ' any other string shows the empty-input message and stops. A False result goes
                ' straight on.
                If ValidateUI(True, ValidationResult) Then
                    If ValidationResult = VALIDATIONWARNINGSTR Then
                        If MsgBox(My.Resources.RibBtnRun_ContinueWithWarnings, MsgBoxStyle.Exclamation + MsgBoxStyle.YesNo, My.Resources.RibBtnRun_WarningsTitle) = MsgBoxResult.No Then
                            Exit Sub
                        End If
                    Else
                        MsgBox(My.Resources.RibBtnRun_InputFileIsEmpty, MsgBoxStyle.Critical, "GeomTower")
                        Exit Sub
                    End If
                End If

                ' The .xlsm format and _OldFormat inputs are not run directly. OK saves them
                ' through the Save command, and Cancel stops.
                If Path.GetExtension(InputFileNameFull) = ".xlsm" Or _OldFormat Then
                    If MsgBox(My.Resources.RibBtnRun_XLSFormatNotSupported, MsgBoxStyle.OkCancel + MsgBoxStyle.Information, AppGlobals.Title) = MsgBoxResult.Ok _
                    Then _
                    ApplicationCommands.Save.Execute(SaveRemarkForString, Me) _
                    Else Exit Sub
                Else
                    ' A click while a run is still busy is ignored without a message.
                    If RunProgress.IsBusy Then Return

                    ' By default the outputs go into the input file's folder.
                    Dim OutputPath As String = Path.GetDirectoryName(InputFileNameFull)

                    If AppGlobals.ViewModel.AskOutputFolder Then
                        Dim fld = New VistaFolderBrowserDialog() With {
                            .Description = RibBtnRun_OutputsFolder,
                            .UseDescriptionForTitle = True,
                            .SelectedPath = My.Settings.RunInputPath
                        }
                        Dim s = fld.ShowDialog()
                        If Not s Then Exit Sub
                        ' The chosen folder is remembered as the starting folder for the next run.
                        My.Settings.RunInputPath = fld.SelectedPath
                        OutputPath = fld.SelectedPath
                    End If

                    ' For example, input "Tower.xlsx" gives a log named "Tower" plus
                    ' OutputLogFileExt in the output folder.
                    Dim OutputLogFile As String = Path.Combine(OutputPath, Path.GetFileNameWithoutExtension(InputFileNameFull) & OutputLogFileExt)

                    ' The Output_File_M bytes are staged in a temp file, which is moved to the log
                    ' location further down. Every abort path before that deletes the temp file.
                    Dim TempFilePath As String = Path.GetTempFileName()
                    File.WriteAllBytes(TempFilePath, Output_File_M)

                    Try
                        ' A missing input and a locked input show different messages; the lock
                        ' case throws so that the Catch below handles it.
                        If File.Exists(InputFileNameFull) Then
                            If IsFileLocked(InputFileNameFull) Then
                                Throw New Exception
                            End If
                        Else
                            MsgBox(My.Resources.RibBtnRun_InputFileNotExists & InputFileNameFull & My.Resources.RibBtnRun_InputFileNoTExistsPostfix, MsgBoxStyle.Information, My.Resources.RibBtnRun_InputFileNotExistsTitle)
                            If File.Exists(TempFilePath) Then File.Delete(TempFilePath)
                            Exit Sub
                        End If
                    Catch ex As Exception
                        MsgBox(My.Resources.RibBtnRun_InputFileNotExists & InputFileNameFull & My.Resources.RibBtnRun_InputFileIsOpen, MsgBoxStyle.Information, My.Resources.RibBtnRun_InputFileNotExistsTitle)
                        If File.Exists(TempFilePath) Then File.Delete(TempFilePath)
                        Exit Sub
                    End Try

                    RunInputFileNameFull = Path.Combine(Path.GetDirectoryName(InputFileNameFull), KEYWORD & Path.GetFileNameWithoutExtension(InputFileNameFull) & ".xlsm")
                    ' Any earlier hidden copy is deleted first, then the input is copied over and
                    ' marked hidden.
                    If File.Exists(RunInputFileNameFull) Then File.Delete(RunInputFileNameFull)
                    File.Copy(InputFileNameFull, RunInputFileNameFull, True)
                    File.SetAttributes(RunInputFileNameFull, FileAttributes.Hidden)

                    Try
                        ' Each tower combination gets its own drawing file, numbered from 1 with
                        ' two digits: index 0 gives "01", index 8 gives "09" and index 9 gives
                        ' "10". The description is added after a space when IncludeDescription is
                        ' set. A locked file throws with its path, which the Catch shows.
                        If AppGlobals.ViewModel.TowCombsList.Any() Then
                            For CurrentTowCombID As Integer = 0 To AppGlobals.ViewModel.TowCombsList.Count - 1
                                Dim OutputJSONFile = Path.Combine(OutputPath,
                                                                  String.Format(OutputDrawingFileExt, Path.GetFileNameWithoutExtension(InputFileNameFull),
                                                                                If(CurrentTowCombID < 9, "0" & CurrentTowCombID + 1, CurrentTowCombID + 1),
                                                                                If(AppGlobals.ViewModel.IncludeDescription, " " & AppGlobals.ViewModel.TowCombsList(CurrentTowCombID).Description, BLANKSTR)))
                                If File.Exists(OutputJSONFile) Then
                                    If IsFileLocked(OutputJSONFile) Then
                                        Throw New Exception(OutputJSONFile)
                                    End If
                                End If
                            Next
                        Else
                            ' With no combinations there is a single drawing file, the input's
                            ' base name plus ".json".
                            Dim OutputDrawingFile As String = Path.Combine(OutputPath, Path.GetFileNameWithoutExtension(InputFileNameFull) & ".json")
                            If File.Exists(OutputDrawingFile) Then
                                If IsFileLocked(OutputDrawingFile) Then Throw New Exception(OutputDrawingFile)
                            End If
                        End If

                        ' An old log is deleted first, because File.Move fails if the destination
                        ' already exists.
                        If File.Exists(OutputLogFile) Then
                            If IsFileLocked(OutputLogFile) Then Throw New Exception(OutputLogFile)
                            File.Delete(OutputLogFile)
                        End If

                        File.Move(TempFilePath, OutputLogFile)
                    Catch ex As Exception
                        MsgBox(My.Resources.RibBtnRun_OutputFileIsOpen & ex.Message & My.Resources.RibBtnRun_InputFileIsOpenPostFix, MsgBoxStyle.Exclamation, My.Resources.RibBtnRun_InputFileNotExistsTitle)
                        If File.Exists(TempFilePath) Then File.Delete(TempFilePath)
                        Exit Sub
                    End Try

                    ' The console is cleared, stamped with the start time in the configured
                    ' culture and shown without focus (False) before RunProgress starts with the
                    ' log path.
                    Cursor = Cursors.Wait
                    ConsoleOutputManager.EnsureOwner(Me)
                    ConsoleOutputManager.Clear()
                    ConsoleOutputManager.AppendLine(My.Resources.RibBtnRun_Start & DateTime.Now.ToString(RibBtnRun_Start_Str, CultureInfo.GetCultureInfo(RibBtnRun_UICulture)))
                    ConsoleOutputManager.Show(Me, False)
                    RunProgress.ShowDialog(Me, OutputLogFile)
                End If
            End If
        End If
    End Sub

    Private Sub ShowConsole_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' The console command is enabled only when the console holds text.
        e.CanExecute = ConsoleOutputManager.HasText()
    End Sub

    Private Sub RibBtnConsole_Click(sender As Object, e As ExecutedRoutedEventArgs)
        ConsoleOutputManager.Show(Me, True)
    End Sub

#End Region

#Region "Tower Combinations - Menu"

    ''' <summary>
    ''' Ignored while BlockHandlers is set or before a view model exists. The menu item's Tag holds
    ''' the combination index, and that combination becomes the selected one.
    ''' </summary>
    Private Sub TowCombMenuItem_Click(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub
        Dim CurrentMenuItem As Fluent.MenuItem
        CurrentMenuItem = DirectCast(sender, Fluent.MenuItem)
        RibBtnTowerComb.Header = CurrentMenuItem.Header
        TowCombSelectedID = CurrentMenuItem.Tag
        AppGlobals.ViewModel.TowCombSelected = AppGlobals.ViewModel.TowCombsList(TowCombSelectedID)
        ' Redraws only when slopes and combinations exist and no file is being opened. The
        ' zoom-extents command below runs in every case.
        If AppGlobals.ViewModel.SlopesList.Any() And AppGlobals.ViewModel.TowCombsList.Any() And Not IsOpeningFile Then RefreshDrawing(True, True)
        RibbonCommands.ZoomExtents.Execute(Nothing, Me)
    End Sub

#End Region

#Region "Model color"

    ''' <summary>
    ''' The four colour buttons act as one exclusive group: each handler sets all four check states,
    ''' stores its colour mode and redraws.
    ''' </summary>
    Private Sub RibBtnDefaultColor_Click(sender As Object, e As ExecutedRoutedEventArgs)
        RibBtnDefaultColor.IsChecked = True
        RibBtnBandedColor.IsChecked = False
        RibBtnBmTrColor.IsChecked = False
        RibBtnPatGenColor.IsChecked = False
        AppGlobals.ViewModel.ModelColor = ModelColorDefault
        RefreshDrawing(True, True)
    End Sub

    Private Sub RibBtnBandedColor_Click(sender As Object, e As ExecutedRoutedEventArgs)
        RibBtnDefaultColor.IsChecked = False
        RibBtnBandedColor.IsChecked = True
        RibBtnBmTrColor.IsChecked = False
        RibBtnPatGenColor.IsChecked = False
        AppGlobals.ViewModel.ModelColor = ModelColorBanded
        RefreshDrawing(True, True)
    End Sub

    Private Sub RibBtnBmTrColor_Click(sender As Object, e As ExecutedRoutedEventArgs)
        RibBtnDefaultColor.IsChecked = False
        RibBtnBandedColor.IsChecked = False
        RibBtnBmTrColor.IsChecked = True
        RibBtnPatGenColor.IsChecked = False
        AppGlobals.ViewModel.ModelColor = ModelColorBmTr
        RefreshDrawing(True, True)
    End Sub

    Private Sub RibBtnPatGenColor_Click(sender As Object, e As ExecutedRoutedEventArgs)
        RibBtnDefaultColor.IsChecked = False
        RibBtnBandedColor.IsChecked = False
        RibBtnBmTrColor.IsChecked = False
        RibBtnPatGenColor.IsChecked = True
        AppGlobals.ViewModel.ModelColor = ModelColorPatGen
        RefreshDrawing(True, True)
    End Sub

#End Region

    Private Sub RibBtnTranLong_Click(sender As Object, e As ExecutedRoutedEventArgs)
        ' Same source rule as the clearance drawing button: only a command raised on the window
        ' flips the flag, and the drawing is refreshed either way.
        If e.Source Is Me Then AppGlobals.ViewModel.ShowTranLongModel = Not AppGlobals.ViewModel.ShowTranLongModel
        RefreshDrawing(True, True)
    End Sub

    Private Sub RibBtnHighlightPanel_Click(sender As Object, e As ExecutedRoutedEventArgs)
        If e.Source Is Me Then AppGlobals.ViewModel.HighlightPanelMode = Not AppGlobals.ViewModel.HighlightPanelMode
        ' Turning highlight mode off clears any current highlight; turning it on changes nothing
        ' until a panel is picked.
        If Not AppGlobals.ViewModel.HighlightPanelMode Then ClearHighlight()
    End Sub

    ''' <summary>
    ''' Hides the text, angle and base-width labels and the joint-error billboard while zooming to
    ''' extents, then shows them again. Each label flag is restored only if it was on before, but
    ''' the billboard is always made visible afterwards, whatever its earlier state.
    ''' </summary>
    Private Sub ViewPort_ZoomExtents(sender As Object, e As ExecutedRoutedEventArgs)

        Dim ShowTextSetting, ShowAnglesSetting, ShowBaseWidthTextSetting As Boolean

        If AppGlobals.ViewModel.ShowText Then
            AppGlobals.ViewModel.ShowText = False
            ShowTextSetting = True
        End If

        If AppGlobals.ViewModel.ShowAngles Then
            AppGlobals.ViewModel.ShowAngles = False
            ShowAnglesSetting = True
        End If

        If AppGlobals.ViewModel.ShowBaseWidthText Then
            AppGlobals.ViewModel.ShowBaseWidthText = False
            ShowBaseWidthTextSetting = True
        End If

        BillBoardJointErrors.Visibility = Visibility.Collapsed
        MainView3D.ZoomExtents(200)

        AppGlobals.ViewModel.ShowText = ShowTextSetting
        AppGlobals.ViewModel.ShowAngles = ShowAnglesSetting
        AppGlobals.ViewModel.ShowBaseWidthText = ShowBaseWidthTextSetting

        BillBoardJointErrors.Visibility = Visibility.Visible
    End Sub

    Private Sub RibBtnAbout_Click(sender As Object, e As ExecutedRoutedEventArgs)
        ' Passes the version and license details to a modal About window.
        Dim AboutWindow As New AboutWindow(AppGlobals.ViewModel.AppVersion, UserName, CompanyName, EmailID, Location, LicenseEndDate, AppGlobals.LICENSEPLAN) With {
            .Owner = Me
        }
        AboutWindow.ShowDialog()
    End Sub

    Private Async Sub RibBtnUpdate_Click(sender As Object, e As ExecutedRoutedEventArgs)
        If Await HandleUnsavedChanges() Then UpdatesManager(True)
    End Sub

    Private Sub RibBtnUpdateLog_Click(sender As Object, e As ExecutedRoutedEventArgs)
        ' The embedded release notes are loaded only once and then kept on the view model.
        If AppGlobals.ViewModel.Notes Is Nothing Then AppGlobals.ViewModel.Notes = AppGlobals.ViewModel.LoadEmbeddedReleaseNotes()
        Dim WhatsNewWindow As New WhatsNewWindow With {
            .Owner = Me,
            .DataContext = AppGlobals.ViewModel,
            .DontShowAgainThisVersion = Not AppGlobals.ViewModel.ShowChangeLogOnUpdate
        }

        WhatsNewWindow.ShowDialog()
        ' The dialog's checkbox is the inverse of ShowChangeLogOnUpdate. Ticking it also records
        ' the current version as the last one seen.
        AppGlobals.ViewModel.ShowChangeLogOnUpdate = Not WhatsNewWindow.DontShowAgainThisVersion
        If WhatsNewWindow.DontShowAgainThisVersion Then AppGlobals.ViewModel.LastSeenVersion = AppGlobals.ViewModel.AppVersion
    End Sub

    Private Async Sub RibBtnBrowse_Click(sender As Object, e As ExecutedRoutedEventArgs)
        If Await HandleUnsavedChanges() Then BrowseForInputFile()
    End Sub

    Private Sub RibBtnGeneral_Click(sender As Object, e As ExecutedRoutedEventArgs)
        Dim GeneralSettingsWindow As New GeneralSettingsWindow With {
            .Owner = Me,
            .DataContext = AppGlobals.ViewModel,
            .TempExcelFileName = TempSpecsDataFile
        }
        GeneralSettingsWindow.ShowDialog()
    End Sub

    Private Sub BtnPatGen_Click(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' Starts the companion program from the folder of the running executable, taken from
            ' the first command-line argument. Using disposes only the Process handle; it does not
            ' wait for the program to exit.
            Using RunPatGen = Process.Start(Path.Combine(Path.GetDirectoryName(Environment.GetCommandLineArgs()(0)), PatGenAppFileName))
                RunPatGen.Refresh()
            End Using
        Catch ex As Exception
            ' A failed launch is logged and shown with the exception text.
            Dim ErrorMsg = String.Format(RibBtnPatGen_Click_Msg, ex.Message, AppNotAssembledMsg, Path.Combine(Environment.CurrentDirectory, PatGenAppFileName))
            AppGlobals.LoggerFor(NameOf(BtnPatGen_Click)).Error(ex, ErrorMsg)
            MsgBox(ErrorMsg, MsgBoxStyle.Critical, [NAMEOF])
        End Try
    End Sub

#Region "Export to Tower Library"

    Private Sub RibBtnExportTowerLibrary_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Export is enabled only when the input path is set and exists on disk.
        e.CanExecute = Not String.IsNullOrWhiteSpace(InputFileNameFull) AndAlso File.Exists(InputFileNameFull)
    End Sub

    Private Sub RibBtnExportTowerLibrary_Click(sender As Object, e As ExecutedRoutedEventArgs)
        Dim TowerLibraryPath As String = My.Settings.DefLibPath
        ' A missing or unset library database stops the export with a warning.
        If String.IsNullOrWhiteSpace(TowerLibraryPath) OrElse Not File.Exists(TowerLibraryPath) Then
            MessageBox.Show(Me, ExportToTowerLibraryNoDBMsg, ExportToTowerLibraryNoDBTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        ' With no panel patterns to export there is nothing to write, so an information message is
        ' shown instead.
        Dim Towers As List(Of String) = GetPanelPatterns()
        If Towers.Count = 0 Then
            MessageBox.Show(Me, ExportToTowerLibraryNoTowerMsg, ExportToTowerLibraryNoDBTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            Exit Sub
        End If

        ' The dialog opens in the input's folder, or else in the remembered save folder if it
        ' exists, or else with a blank directory.
        Dim DefaultLibraryFilePath As String = If(File.Exists(InputFileNameFull), Path.GetDirectoryName(InputFileNameFull), If(Directory.Exists(My.Settings.SaveInputPath), My.Settings.SaveInputPath, BLANKSTR))
        Dim SaveDialog As New SaveFileDialog With {
            .Title = ExportTowerLibraryTitle,
            .InitialDirectory = DefaultLibraryFilePath,
            .FileName = Path.GetFileNameWithoutExtension(InputFileNameFull) & ExportTowerLibraryInputDBWordPostfix,
            .DefaultExt = ExportTowerLibraryDefaultExt,
            .AddExtension = True,
            .OverwritePrompt = True,
            .Filter = ExportTowerLibraryFilterText,
            .RestoreDirectory = True
        }

        If Not SaveDialog.ShowDialog Then Exit Sub

        Try
            ' WritePanelLibraryFile returns the number of towers written, which the success
            ' message shows. Any failure is logged and its message shown.
            Dim AddedTowers = WritePanelLibraryFile(TowerLibraryPath, Towers, SaveDialog.FileName)
            MessageBox.Show(Me, String.Format(ExportToTowerLibrarySuccessMsg, AddedTowers, ExportToTowerLibraryCultureProvider, SaveDialog.FileName), ExportToTowerLibraryNoDBTitle, MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Exception
            AppGlobals.LoggerFor(NameOf(RibBtnExportTowerLibrary_Click)).Error(ex, ExportToTowerLibraryFailedMsg)
            MessageBox.Show(Me, ex.Message, ExportToTowerLibraryNoDBTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region

End Class
End Namespace
