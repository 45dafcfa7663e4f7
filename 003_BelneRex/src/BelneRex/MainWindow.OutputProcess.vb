' Runs an external executable found beside the entry assembly as the DoWork handler of a
' ProgressDialog, with a command line built from the shared view model and settings. Standard
' output and standard error are read asynchronously into separate handlers while the worker polls
' for exit or cancellation. The outcome goes back through e.Result: the input file argument on
' success, or the failed-result string otherwise. Message boxes are marshalled to the UI thread,
' and both temporary input files are deleted at the end whatever happened.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports Ookii.Dialogs.Wpf

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    Private Sub RunProcessInBackground(sender As Object, e As DoWorkEventArgs)
        Dim capture As OutputCapture = New OutputCapture(Nothing)
        Dim progress As ProgressDialog = CType(sender, ProgressDialog)
        ' capture needs its LogBuilder before its error handler is attached, because the failure
        ' check later reads LogBuilder.Length.
        capture.LogBuilder = New StringBuilder
        Dim exitCode As Integer = -1
        Dim cancelled As Boolean = False
        Dim inputFile As Object = e.Argument
        Try
            Dim isOptiTower As Boolean = MemberTopology.AppGlobals.ViewModel.IsOptiTower
            Dim exePath As String = Path.Combine(Path.GetDirectoryName(Assembly.GetEntryAssembly.Location), Resources2.ResourceStrings.ProcessExeName())
            Dim startInfo As New ProcessStartInfo(exePath) With {
                .UseShellExecute = False,
                .RedirectStandardError = True,
                .RedirectStandardOutput = True,
                .CreateNoWindow = True,
                .WindowStyle = ProcessWindowStyle.Hidden}
            ' When isOptiTower is true, the unique-angle-group and common-node flags are passed as
            ' True whatever the view model holds. The order of values must match the placeholders
            ' in the format resource.
            startInfo.Arguments = String.Format(Resources2.ResourceStrings.ProcessArgumentsFormat(), inputFile, RunInputFileNameFull, My.Settings.DefLibPath, MemberTopology.AppGlobals.ViewModel.IncludeDescription, MemberTopology.AppGlobals.ViewModel.ClearanceCheck,
                            MemberTopology.AppGlobals.ViewModel.UseCustomDimensions, MemberTopology.AppGlobals.ViewModel.ColoredDwg, MemberTopology.AppGlobals.ViewModel.ViewColumns, isOptiTower, isOptiTower OrElse MemberTopology.AppGlobals.ViewModel.IncludeUniqueAngleGroups,
                            isOptiTower OrElse MemberTopology.AppGlobals.ViewModel.CreateCommonNode, MemberTopology.AppGlobals.ViewModel.SortAngleGroups, MemberTopology.AppGlobals.ViewModel.DesignMembers, MemberTopology.AppGlobals.ViewModel.Create2DScr, MemberTopology.AppGlobals.ViewModel.Create3DScr, MemberTopology.AppGlobals.ViewModel.Create2DDxf, MemberTopology.AppGlobals.ViewModel.Create3DDxf,
                            MemberTopology.AppGlobals.ViewModel.CreateIndividualTowFiles)
            Using proc As New Process()
                proc.StartInfo = startInfo
                proc.EnableRaisingEvents = True
                AddHandler proc.OutputDataReceived, AddressOf DelegateCache.Instance.AppendOutputLine
                AddHandler proc.ErrorDataReceived, AddressOf capture.OnOutputReceived
                proc.Start()
                ' Asynchronous line reading can begin only after Start, and both redirected
                ' streams are drained so neither pipe fills and stalls the child.
                proc.BeginOutputReadLine()
                proc.BeginErrorReadLine()
                Do
                    ' Polls every 100 ms so the worker can notice CancellationPending. A True
                    ' return means the process exited, and the loop ends at Exit Do.
                    If Not proc.WaitForExit(100) Then
                        If progress.CancellationPending Then
                            ConsoleOutputManager.AppendLine(Resources2.ResourceStrings.CancellingMessage())
                            Try
                                ' A failing Kill, such as when the process has just exited, is
                                ' ignored, and the run still counts as cancelled.
                                proc.Kill()
                            Catch
                            End Try
                            cancelled = True
                        Else
                            Continue Do
                        End If
                    End If
                    Exit Do
                Loop
                If Not cancelled Then
                    ' The untimed WaitForExit also waits for the asynchronous handlers to reach
                    ' end of stream, so LogBuilder is complete before it is examined.
                    proc.WaitForExit()
                End If
                proc.Refresh()
                If Not cancelled Then
                    exitCode = proc.ExitCode
                End If
            End Using
            If cancelled Then
                e.Cancel = True
                e.Result = Resources2.ResourceStrings.FailedResult()
                System.Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf DelegateCache.Instance.ShowInfoMessage))
            ElseIf exitCode <> 0 OrElse capture.LogBuilder.Length > 0 Then
                Dim errorDisplay As ErrorMessageDisplay = New ErrorMessageDisplay(Nothing)
                e.Result = Resources2.ResourceStrings.FailedResult()
                Dim message As String = If(capture.LogBuilder.Length > 0, capture.LogBuilder.ToString, String.Format(Resources2.ResourceStrings.ExitCodeFormat(), exitCode))
                MemberTopology.AppGlobals.LoggerFor(Resources2.ResourceStrings.LoggerName()).Error(message)
                ' Only the exit-code message is echoed to the console; captured error text goes to
                ' the log and the error box.
                If capture.LogBuilder.Length = 0 Then
                    ConsoleOutputManager.AppendLine(Resources2.ResourceStrings.ErrorPrefix() & message)
                End If
                errorDisplay.ErrorText = MemberTopology.ErrorMessages.Describe(message)
                System.Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf errorDisplay.ShowErrorBox))
            Else
                e.Result = inputFile
            End If
        Catch ex As Exception
            Dim criticalDisplay As CriticalMessageDisplay = New CriticalMessageDisplay(Nothing)
            ' exitCode is compared against one specific code to pick a fixed termination message;
            ' otherwise the exception itself is described.
            criticalDisplay.CriticalText = If(exitCode = -1073741510, Resources2.ResourceStrings.ProcessTerminatedMessage(), MemberTopology.ErrorMessages.Describe(ex, 0))
            MemberTopology.AppGlobals.LoggerFor(Resources2.ResourceStrings.LoggerName()).Error(ex, Resources2.ResourceStrings.ProcessFailedMessage())
            ConsoleOutputManager.AppendLine(Resources2.ResourceStrings.ErrorPrefix() & ex.ToString)
            System.Windows.Application.Current.Dispatcher.Invoke(New Action(AddressOf criticalDisplay.ShowCriticalBox))
            e.Result = Resources2.ResourceStrings.FailedResult()
        Finally
            Try
                ' Cleanup errors are swallowed so that a locked file cannot raise an exception out
                ' of the worker after e.Result is set.
                If File.Exists(CStr(inputFile)) Then
                    File.Delete(CStr(inputFile))
                End If
                If File.Exists(RunInputFileNameFull) Then
                    File.Delete(RunInputFileNameFull)
                End If
            Catch
            End Try
        End Try
    End Sub

End Class
End Namespace
