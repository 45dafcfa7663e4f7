' Code-behind for a settings window. One button deletes top-level files in bDir whose paths start
' with OrderExportFileName, except TempExcelFileName. A checkbox change asks the owning MainWindow
' to redraw. Two async handlers run only when the view model has EnableSaveDiagnostics on: each
' asks for a folder, runs a MemberTopology.SaveWorkflow call on a background thread, then reports
' the outcome. While that call runs, the window is disabled and shows a wait cursor.
Imports System.IO
Imports System.Windows
Imports System.Windows.Input

Imports Ookii.Dialogs.Wpf

Namespace BelneRex
Public Class GeneralSettingsWindow
    ''' <summary>
    ''' The one matching file the cleanup keeps; it is compared with the paths GetFiles returns, so
    ''' it must be in that same form to be spared.
    ''' </summary>
    Public TempExcelFileName As String

    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        ' Only bDir itself is scanned, not subfolders, and the whole name list is read before any
        ' delete.
        For Each filename As String In Directory.GetFiles(bDir, "*", SearchOption.TopDirectoryOnly) '<- could be enumerated if these were really big.

            ' The Try sits inside the loop, so a file that cannot be deleted shows its message and
            ' the rest are still tried.
            Try
                If filename.StartsWith(OrderExportFileName) And filename <> TempExcelFileName Then
                    File.Delete(filename)
                End If
            Catch ex As Exception

                MsgBox(ex.Message)
            End Try
        Next
    End Sub

    Private Sub CheckBox_CheckedChanged(sender As Object, e As RoutedEventArgs)
        ' CType throws if Owner is not a MainWindow.
        CType(Owner, MainWindow).RefreshDrawing(True, True)
    End Sub

    Private Async Sub RunSaveLocationTest_Click(sender As Object, e As RoutedEventArgs)
        Dim viewModel As MainViewModel = TryCast(Me.DataContext, MainViewModel)
        ' Without a MainViewModel, or with diagnostics off, the click does nothing.
        If viewModel Is Nothing OrElse Not viewModel.EnableSaveDiagnostics Then Exit Sub

        Dim folderDlg As New Ookii.Dialogs.Wpf.VistaFolderBrowserDialog() With {
            .Description = "Select a folder to test (and create) for BelneRex save diagnostics.",
            .UseDescriptionForTitle = True,
            .SelectedPath = If(Directory.Exists(My.Settings.SaveInputPath), My.Settings.SaveInputPath, bDir)
        }

        ' ShowDialog returns a nullable Boolean, so both Cancel and Nothing end the handler.
        If folderDlg.ShowDialog() <> True Then Exit Sub

        Me.Cursor = Cursors.Wait
        ' Disabling the window stops a second click from starting another run during the Await;
        ' Finally restores it.
        Me.IsEnabled = False

        Try
            ' Await resumes on the UI thread, so the MessageBox calls below can touch the window.
            Dim result = Await Task.Run(Function() MemberTopology.SaveWorkflow.SaveFileSafely(folderDlg.SelectedPath))

            MessageBox.Show(result.UserMessage,
                            My.Application.Info.ProductName,
                            MessageBoxButton.OK,
                            If(result.Succeeded, MessageBoxImage.Information, MessageBoxImage.Warning),
                            MessageBoxResult.OK,
                            MessageBoxOptions.DefaultDesktopOnly)
        Catch ex As Exception
            ' Exceptions thrown inside Task.Run are rethrown by Await and land here.
            MessageBox.Show(ex.Message,
                            My.Application.Info.ProductName,
                            MessageBoxButton.OK,
                            MessageBoxImage.Error,
                            MessageBoxResult.OK,
                            MessageBoxOptions.DefaultDesktopOnly)
        Finally
            Me.IsEnabled = True
            Me.Cursor = Cursors.Arrow
        End Try
    End Sub

    Private Async Sub ExportSaveDiagnosticsBundle_Click(sender As Object, e As RoutedEventArgs)
        Dim viewModel As MainViewModel = TryCast(Me.DataContext, MainViewModel)
        If viewModel Is Nothing OrElse Not viewModel.EnableSaveDiagnostics Then Exit Sub

        Dim folderDlg As New Ookii.Dialogs.Wpf.VistaFolderBrowserDialog() With {
            .Description = "Select a folder where the latest BelneRex save diagnostics bundle should be exported.",
            .UseDescriptionForTitle = True,
            .SelectedPath = If(Directory.Exists(My.Settings.SaveInputPath), My.Settings.SaveInputPath, bDir)
        }

        If folderDlg.ShowDialog() <> True Then Exit Sub

        Me.Cursor = Cursors.Wait
        Me.IsEnabled = False

        Try
            ' The returned path is shown to the user as the bundle location.
            Dim outputPath = Await Task.Run(Function() MemberTopology.SaveWorkflow.CreateSessionFolder(folderDlg.SelectedPath))

            MessageBox.Show("Latest save diagnostics bundle exported to:" & vbCrLf & outputPath,
                            My.Application.Info.ProductName,
                            MessageBoxButton.OK,
                            MessageBoxImage.Information,
                            MessageBoxResult.OK,
                            MessageBoxOptions.DefaultDesktopOnly)
        Catch ex As Exception
            MessageBox.Show(ex.Message,
                            My.Application.Info.ProductName,
                            MessageBoxButton.OK,
                            MessageBoxImage.Error,
                            MessageBoxResult.OK,
                            MessageBoxOptions.DefaultDesktopOnly)
        Finally
            Me.IsEnabled = True
            Me.Cursor = Cursors.Arrow
        End Try
    End Sub

End Class
End Namespace
