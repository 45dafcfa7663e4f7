' Handles completion of the window's background jobs by matching the finished ProgressDialog's
' WindowTitle against known resource titles, then reporting errors, showing results or starting
' follow-up commands. A successful save commits and clears any pending Save As, marks the input as
' saved and then runs the continuation named in the SaveResult. Reading output shares the
' _ReadOutputCancelled and _SuppressReadOutputErrorMessages fields with the code that starts the
' read, and the suppression flag is reset after every read. Every branch ends by activating the
' window again.
Imports System.ComponentModel
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Windows
Imports System.Windows.Input
Imports System.Xml.Serialization
Imports MemberTopology
Imports API_Interface
Imports CADFunction
Imports ClosedXML.Excel
Imports Ookii.Dialogs.Wpf
Imports AlreTor
Imports AlreTor.TeklaPoint
Imports Serilog

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow


    ''' <summary>
    ''' The sender must be the ProgressDialog that ran the work, or DirectCast throws. A title that
    ''' matches no branch only resets the cursor and activates the window.
    ''' </summary>
    Private Sub OnBackgroundWorkCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        AppGlobals.LoggerFor(LogNames.BackgroundWorkCompleted)
        ' The cursor is reset before any message box appears, so the user never sees a busy cursor
        ' over a dialog.
        Me.Cursor = Cursors.Arrow
        Dim dia = DirectCast(sender, ProgressDialog)
        If dia.WindowTitle = My.Resources.BGW_Title_Saving_Input_File Then
            If e.Error IsNot Nothing Then
                Dim baseEx = e.Error.GetBaseException
                ' logFilePath goes into the error message as it stands and is replaced with the
                ' prefixed folder only when the diagnostic package is created.
                Dim logFilePath = AppSettingNames.Undefined
                AppGlobals.LoggerFor(LogNames.MainWindow).Error(e.Error, FunctionMsgs.Save_BGW_Error_Msg_Log_Template, baseEx.Message)
                If AppGlobals.ViewModel.EnableSaveDiagnostics Then
                    Try
                        ' A failure while building the diagnostic package is logged and swallowed,
                        ' so the user still sees the save error.
                        Dim diagPack = SaveWorkflow.CreateSessionFolder(FunctionNames.SaveBreadcrumbDiagPack)
                        logFilePath = FunctionMsgs.Save_BGW_Error_Msg_Diag_File_Name_Prefix & diagPack
                        AppGlobals.LoggerFor(LogNames.MainWindow).Information(LogMsgs.Save_BGW_Complete_Diag_Package, diagPack)
                    Catch exD As Exception
                        AppGlobals.LoggerFor(LogNames.MainWindow).Error(exD, LogMsgs.Save_BGW_Failure_Complete_Diag_Package)
                    End Try
                End If
                ' The text is the intro, then the base exception message, then the diagnostic path
                ' text, then the closing text.
                MessageBox.Show(FunctionMsgs.Save_BGW_Error_Msg_Intro & baseEx.Message & logFilePath & FunctionMsgs.Save_BGW_Error_Msg_Close_File, FunctionNames.SaveInputFileBGWErrorTitle, MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
                ' Every failed save reapplies the title and returns early, so IsSaveChanges is not
                ' set and no continuation command runs.
                ApplySavedFileTitle()
                Activate()
                Return
            Else
                ' Any worker result that is not a SaveResult, including Nothing, is reported as a
                ' type mismatch.
                Dim result = TryCast(e.Result, SaveResult)
                If result Is Nothing Then
                    Dim msg As String = FunctionMsgs.Save_BGW_Error_Msg_Type_Mismatch
                    MessageBox.Show(msg, FunctionNames.SaveInputFileBGWTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
                    ApplySavedFileTitle()
                    Activate()
                    Return
                ElseIf Not result.Succeeded Then
                    ' A save that ran but did not succeed shows the worker's own UserMessage
                    ' rather than an exception text.
                    MessageBox.Show(result.UserMessage, FunctionNames.SaveInputFileBGWTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
                    ApplySavedFileTitle()
                    Activate()
                    Return
                Else
                    ' A pending Save As pairs its inputs with the new file, then is cleared before the
                    ' continuation command runs, so New, Open or Close does not act on a stale one.
                    CommitPendingSaveAs()
                    ClearPendingSaveAs()
                    ' The input is saved: Run and the other commands no longer ask to save it.
                    AppGlobals.ViewModel.IsSaveChanges = True
                    ' The save request carries the next step. For example, ActionClose closes the
                    ' window once the file is written. ActionContinueWorking, Nothing or any
                    ' unknown value leaves the window as it is.
                    Dim nextStep As String = result.ContinuationAction
                    If nextStep = AppSettingNames.ActionStartNew Then
                        ApplicationCommands.[New].Execute(Nothing, Me)
                    ElseIf nextStep = AppSettingNames.ActionSelectInput Then
                        ApplicationCommands.Open.Execute(Nothing, Me)
                    ElseIf nextStep = AppSettingNames.ActionRunCalculator Then
                        RibbonCommands.CmdRun.Execute(Nothing, Me)
                    ElseIf nextStep = AppSettingNames.ActionCheckUpdate Then
                        RibbonCommands.CmdCheckUpdate.Execute(Nothing, Me)
                    ElseIf nextStep = AppSettingNames.ActionClose Then
                        Me.Close()
                    ElseIf nextStep <> Nothing AndAlso nextStep <> AppSettingNames.Undefined AndAlso nextStep = AppSettingNames.ActionContinueWorking Then
                        '###SILENCING THIS BRANCH BECAUSE CASE OF USER INITIATED SAVE AS THAT IS NOT CLOSE, NEW, OR OPEN
                        'I.E. JUST BECAUSE YOU'VE SPECIFIED A NEW FILE DOES NOT MEAN WE SHOULD NAG YOU ABOUT IT...
                    End If
                End If
            End If
        ElseIf dia.WindowTitle = My.Resources.BGW_Title_Opening_Input_File Then
            ' The only follow-up to opening is the optional Excel upload, run with True as its
            ' parameter. Errors from the open job are not examined here.
            If AppGlobals.ViewModel.AutoUploadDesignExcelFile Then
                RibbonCommands.CmdUploadExcel.Execute(True, Me)
            End If
        ElseIf dia.WindowTitle = My.Resources.BGW_Title_Generating_Output_Files Then
            ' The console is hidden before the outcome is checked, so it also closes after an
            ' error or a cancel.
            If AppGlobals.ViewModel.AutoCloseConsole Then ConsoleOutputManager.HideWindow()
            If e.Error IsNot Nothing Then
                AppGlobals.LoggerFor(LogNames.MainWindow).Error(e.Error, e.Error.Message)
            ElseIf Not e.Cancelled Then
                ' Unless the result is the skip sentinel, it is taken as an output file path. For
                ' example, a result of "out\run1.xlsx" opens the folder "out" in Explorer.
                If e.Result <> FunctionNames.SkippingFunctionalityInSpecificApp Then
                    If AppGlobals.ViewModel.OpenOutputFolder Then
                        If MessageBox.Show(FunctionMsgs.Generating_Output_Files_BGW_Open_Output_Folder, AppWarningMsgs.AppTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No, MessageBoxOptions.DefaultDesktopOnly) = MessageBoxResult.Yes Then
                            ' Using disposes the process handle, and Refresh runs only when Start
                            ' returned a process.
                            Using proc As Process = Process.Start(CommonFunctionNames.OpenWithWindowsExplorer, IO.Path.GetDirectoryName(CStr(e.Result)))
                                If proc IsNot Nothing Then proc.Refresh()
                            End Using
                        End If
                    End If
                End If
            End If
        ElseIf dia.WindowTitle = My.Resources.BGW_Title_Reading_Output_file Then
            Try
                If e.Cancelled Then
                    ' Both a cancel and an error set _ReadOutputCancelled, which blocks the
                    ' auto-connect branch below.
                    _ReadOutputCancelled = True
                ElseIf e.Error IsNot Nothing Then
                    Dim baseEx = e.Error.GetBaseException
                    AppGlobals.LoggerFor(LogNames.MainWindow).Error(e.Error, FunctionMsgs.Read_Output_File_BGW_Error_Msg_Log_Template, baseEx.Message)
                    _ReadOutputCancelled = True
                    ' A failed read clears the design output file name so it no longer points at
                    ' the file that could not be read.
                    AppGlobals.ViewModel.UpdatedDesignOutputFileName = AppSettingNames.Undefined
                    ' The caller can set _SuppressReadOutputErrorMessages to keep this read
                    ' silent. Errors are still logged.
                    If Not _SuppressReadOutputErrorMessages Then
                        MessageBox.Show(Me, baseEx.Message, FunctionNames.ReadOutputBGWTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                ElseIf Not _ReadOutputCancelled AndAlso AppGlobals.ViewModel.AutoConnectSyleza AndAlso
                        (SylezaModel Is Nothing OrElse AlreTor.StartSylezaAPI.GetSylezaJobOpenStatus() = 0) Then
                    ' Auto-connect is tried only when there is no model or GetSylezaJobOpenStatus
                    ' returns 0. The model is opened only if ValidateSylezaPaths returns True.
                    Dim modelPath As String = AppSettingNames.Undefined
                    ' The model is opened only when the path check passes. The path it yields is
                    ' passed on to TryOpenSylezaRun.
                    If ValidateSylezaPaths(True, modelPath) Then
                        TryOpenSylezaRun(True, modelPath, True, True)
                    End If
                End If
            Catch ex As Exception
                ' This catches failures in the handler's own steps, such as the auto-connect, and
                ' reports them the same way as worker errors.
                Dim baseEx = ex.GetBaseException
                AppGlobals.LoggerFor(LogNames.MainWindow).Error(ex, FunctionMsgs.Read_Output_File_BGW_Error_Msg_Data_Debug_Header, baseEx.Message)
                If Not _SuppressReadOutputErrorMessages Then
                    MessageBox.Show(Me, baseEx.Message, FunctionNames.ReadOutputBGWTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            Finally
                ' The flag is reset in Finally so suppression covers one read only, whatever the
                ' outcome.
                _SuppressReadOutputErrorMessages = False
            End Try
        ElseIf dia.WindowTitle = My.Resources.BGW_Title_Creating_IFC_Model Then
            ' Only an error-free, uncancelled run whose result is not the skip sentinel offers to
            ' open the created IFC file. A cancel is silent.
            If e.Error Is Nothing AndAlso Not e.Cancelled AndAlso e.Result.ToString() <> FunctionNames.SkippingFunctionalityInSpecificApp Then
                If AppGlobals.ViewModel.OpenIFCFile Then
                    If MessageBox.Show(FunctionMsgs.Generating_IFC_Model_BGW_Open_File, AppWarningMsgs.AppTitle, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No, MessageBoxOptions.DefaultDesktopOnly) = MessageBoxResult.Yes Then
                        ' The result is passed to Process.Start as the file to open with its
                        ' associated program.
                        Using proc As Process = Process.Start(e.Result)
                            If proc IsNot Nothing Then proc.Refresh()
                        End Using
                    End If
                End If
            Else
                If e.Error IsNot Nothing Then
                    AppGlobals.LoggerFor(LogNames.MainWindow).Error(e.Error, e.Error.Message)
                End If
            End If
        ElseIf dia.WindowTitle = My.Resources.BGW_Title_Creating_GA_Drawing Then
            ' The confirmation appears only when the drawing job was neither cancelled nor failed.
            If Not e.Cancelled And e.Error Is Nothing Then
                MsgBox(CADFunctionMsgs.AppDrawingCreatedMSG, MsgBoxStyle.Information, SharedMsgs.InfoDialogTitle)
            End If
        ElseIf dia.WindowTitle = My.Resources.BGW_Title_Updating_Tekla_Model Then
            If e.Error Is Nothing Then
                If Not e.Result Is Nothing Then
                    ' The result is a string split on splitChar. The first field says whether an
                    ' update happened and the second whether it was complete. For example, "True"
                    ' then "False" gives the partial-update warning, and "False" first gives no
                    ' message at all.
                    If CBool(Split(CStr(e.Result), splitChar, , CompareMethod.Binary)(0)) Then
                        If CBool(Split(CStr(e.Result), splitChar, , CompareMethod.Binary)(1)) Then
                            ' The full-success message can be turned off, but the partial-update
                            ' warning cannot.
                            If AppGlobals.ViewModel.DisplayTeklaConfirm Then
                                MsgBox(CADFunctionMsgs.UpdateTekla, MsgBoxStyle.Information, SharedMsgs.InfoDialogTitle)
                            End If
                        Else
                            MsgBox(CADFunctionMsgs.PartialUpdateTekla, MsgBoxStyle.Exclamation, SharedMsgs.InfoDialogTitle)
                        End If
                    End If
                End If
            End If
        ElseIf dia.WindowTitle = My.Resources.BGW_Title_Updating_Syleza_Model Then
            ' After an error, an existing model is flagged for reconnection with the error text.
            ' Without one, the job is abandoned. Either way the model name is reset to
            ' SpecifyNewFile.
            If e.Error IsNot Nothing Then
                Dim baseEx = e.Error.GetBaseException
                AppGlobals.LoggerFor(LogNames.MainWindow).Error(e.Error, FunctionMsgs.Update_Syleza_BGW_Error_Msg_Log_Template)
                If SylezaModel IsNot Nothing Then
                    StartSylezaAPI.RequireSylezaReconnection(SylezaModel, String.Format(FunctionMsgs.Update_Syleza_BGW_Error_Msg_Manual_Open_Model, baseEx.Message))
                Else
                    StartSylezaAPI.AbandonSylezaJob(SylezaModel)
                End If
                AppGlobals.ViewModel.SylezaModelName = AppSettingNames.SpecifyNewFile
                ' This re-runs CanExecute so that ribbon commands see the reset SylezaModelName
                ' straight away.
                CommandManager.InvalidateRequerySuggested()
                MessageBox.Show(FunctionMsgs.Update_Syleza_BGW_Error_Msg_Intro & baseEx.Message & FunctionMsgs.Update_Syleza_BGW_Error_Msg_Open_Model, SharedMsgs.Update_Syleza_BGW_Error_Title, MessageBoxButton.OK, MessageBoxImage.Error)
            ElseIf Not e.Cancelled Then
                ' The worker reports a success flag in Item1 and an optional failure text in
                ' Item2.
                Dim result = TryCast(e.Result, Tuple(Of Boolean, String))
                If result Is Nothing Then
                    AppGlobals.LoggerFor(LogNames.MainWindow).Error(FunctionMsgs.Update_Syleza_BGW_Error_Msg_Unexpected_Result)
                    MessageBox.Show(FunctionMsgs.Update_Syleza_BGW_Error_Msg_Unexpected_Result_User_Message, SharedMsgs.Update_Syleza_BGW_Error_Title, MessageBoxButton.OK, MessageBoxImage.Error)
                ElseIf result.Item1 Then
                    If AppGlobals.ViewModel.DisplayTeklaConfirm Then
                        MessageBox.Show(FunctionMsgs.Update_Syleza_BGW_Success_Msg, CommonMsgs.SuccessTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                    End If
                Else
                    ' The generic failure text is used only when Item2 is blank or whitespace.
                    Dim altMsg = FunctionMsgs.Update_Syleza_BGW_Fail_Unknown_Msg
                    If Not String.IsNullOrWhiteSpace(result.Item2) Then
                        altMsg = result.Item2
                    End If
                    ' The job is abandoned and the name reset under the same test as auto-connect.
                    ' Otherwise the connection and the model name are kept and only the message is
                    ' shown.
                    If SylezaModel Is Nothing OrElse AlreTor.StartSylezaAPI.GetSylezaJobOpenStatus() = 0 Then
                        AlreTor.StartSylezaAPI.AbandonSylezaJob(SylezaModel)
                        AppGlobals.ViewModel.SylezaModelName = AppSettingNames.SpecifyNewFile
                        CommandManager.InvalidateRequerySuggested()
                    End If
                    MessageBox.Show(altMsg, SharedMsgs.Update_Syleza_BGW_Error_Title, MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
        ElseIf dia.WindowTitle = AppFunctionMsgs.CheckForUpdateBGWTitle Then
            If e.Error IsNot Nothing Then
                Dim baseEx = e.Error.GetBaseException
                AppGlobals.LoggerFor(LogNames.MainWindow).Error(e.Error, AppFunctionMsgs.UpdateBGW_Error_Log_Msg)
                MessageBox.Show(Me, SharedMsgs.UpdateBGW_Error_Msg_Intro & baseEx.Message & SharedMsgs.UpdateBGW_Error_Msg_Close_File, AppFunctionMsgs.UpdateBGW_Error_Title, MessageBoxButton.OK, MessageBoxImage.Error)
            ElseIf Not e.Cancelled Then
                ' When Item1 is False, Item2 chooses the message. If it is True, an informational
                ' message formatted with Item3 is shown. If it is False, a failure message is
                ' shown with Item4 added on a new line when present. If Item1 is True or the
                ' result is not this tuple, nothing is shown.
                Dim result = TryCast(e.Result, Tuple(Of Boolean, Boolean, String, String))
                If result IsNot Nothing AndAlso Not result.Item1 Then
                    If result.Item2 Then
                        MessageBox.Show(Me, String.Format(AppFunctionMsgs.UpdateCheckNoInternetMsg, result.Item3), CommonMsgs.SuccessTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                    Else
                        Dim failMsg As String = AppFunctionMsgs.UpdateCheckFailMsg
                        If Not String.IsNullOrWhiteSpace(result.Item4) Then
                            failMsg &= AppFunctionMsgs.StartNewLine & result.Item4
                        End If
                        MessageBox.Show(Me, failMsg, AppFunctionMsgs.UpdateBGW_Error_Title, MessageBoxButton.OK, MessageBoxImage.Error)
                    End If
                End If
            End If
        End If
        ' Success paths and the paths that do not return early reach this point and bring the main
        ' window back to the front.
        Activate()
    End Sub

End Class
End Namespace
