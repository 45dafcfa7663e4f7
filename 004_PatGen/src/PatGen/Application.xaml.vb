' Runs a license check before any window opens. Startup awaits validation by a KeyCabinetClient
' and shows the main window if it passes. If it fails, a dialog explains why and the application
' shuts down. Unhandled UI-thread exceptions are shown with their stack trace, plus a one-time
' warning, and are then left unhandled after the main window closes.
Imports System.Windows
Imports KeyCabinet
Imports App.Text

Namespace PatGen
Partial Public Class Application
    ' security
    Private ReadOnly KeyCabinetClientConnection As New KeyCabinetClient(
    StringTable.GetString399(), StringTable.GetString400(), StringTable.GetString401(), StringTable.GetMainTitle(), Nothing, StringTable.GetTitle(), 120)

    Private Const TLICPath As String = "C:\\AlviRex\\BelneRex\\valid.tlic"

    ''' <summary>
    ''' Never reset, so the second warning appears only for the first dispatcher exception of the
    ''' run.
    ''' </summary>
    Private IsErrorHappened As Boolean = False

    ''' <summary>
    ''' Async Sub: startup returns at the Await and continues later on the UI thread, so a
    ''' validation exception reaches the dispatcher handler below.
    ''' </summary>
    Private Async Sub Application_Startup(ByVal sender As Object, ByVal e As StartupEventArgs)
        Dim monitorValidationResult = Await CheckLicenseAsync() ' True if valid, False if invalid

        If monitorValidationResult Then
            ShowMainWindow(e)
        Else
            Application.Current.Shutdown()
        End If
    End Sub
    ''' <summary>
    ''' Returns the result's Status as is; dialogs appear only when it is False.
    ''' </summary>
    Private Async Function CheckLicenseAsync() As Task(Of Boolean)
        Dim monitorValidationResult = Await KeyCabinetClientConnection.ValidateLicense()

        If Not monitorValidationResult.Status Then
            ' Known detailed statuses get fixed texts; any other status falls back to the result's
            ' own Message.
            If monitorValidationResult.DetailedStatus = LicenseStatus.RefuseFromServer Then
                MessageBox.Show(StringTable.GetString660(), StringTable.GetMainTitle(), MessageBoxButton.OK, MessageBoxImage.Information)
            ElseIf monitorValidationResult.DetailedStatus = LicenseStatus.TransmissionError Then
                MessageBox.Show(StringTable.GetString661(), StringTable.GetMainTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            ElseIf monitorValidationResult.DetailedStatus = LicenseStatus.TokenExpired1 Then
                MessageBox.Show(StringTable.GetString662(), StringTable.GetMainTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            ElseIf monitorValidationResult.DetailedStatus = LicenseStatus.TokenExpired2 Then
                MessageBox.Show(StringTable.GetString663(), StringTable.GetMainTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            Else
                MessageBox.Show(monitorValidationResult.Message, StringTable.GetMainTitle(), MessageBoxButton.OK, MessageBoxImage.Warning)
            End If
        End If

        Return monitorValidationResult.Status
    End Function
    Public Sub ShowMainWindow(e As StartupEventArgs)
        ' The local hides Application.MainWindow, but WPF still assigns the first window created
        ' to that property, and the handler below closes it through that property.
        Dim MainWindow As Window = New MainPWindow()

        MainWindow.Show()
        MainWindow.Activate()

    End Sub

    Private Sub Application_DispatcherUnhandledException(sender As Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs)

        MessageBox.Show(e.Exception.Message & StringTable.GetString402() & e.Exception.StackTrace, StringTable.GetString403(), MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)

        If IsErrorHappened = False Then
            MessageBox.Show(StringTable.GetString404(), StringTable.GetString405(), MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
        End If
        IsErrorHappened = True

        ' With Handled left False the exception keeps propagating, and WPF terminates the
        ' application after the dialogs.
        e.Handled = False
        If MainWindow IsNot Nothing Then MainWindow.Close()
    End Sub

End Class

End Namespace
