Imports System.Windows
Imports System.Windows.Controls
Imports KeyCabinet
Imports MemberTopology

Namespace BelneRex
''' <summary>
''' The program's start. It follows PatGen's
''' Application: the licence is validated first and only a valid licence reaches MainWindow; a
''' refused licence opens NewActivationWindow to request one and is checked again after it.
''' </summary>
Partial Public Class Application

    ' The licence server's address and key are the product's own hidden data: none is given here.
    Private Const LicenseServerUri As String = ""
    Private Const LicenseApiKey As String = ""
    Private Const TLICPath As String = "C:\\AlviRex\\BelneRex\\valid.tlic"

    Private _Splash As SplashScreenWindow

    Private Async Sub Application_Startup(sender As Object, e As StartupEventArgs)
        Dim vers As String = GetType(Application).Assembly.GetName().Version.ToString()
        _Splash = New SplashScreenWindow(vers)
        _Splash.Show()

        Dim client As New KeyCabinetClient(LicenseServerUri, LicenseApiKey, TLICPath, AppGlobals.Title, GetType(Application).Assembly.GetName().Version)
        Dim result As LicenseResult = Await client.ValidateLicense()

        If Not result.Status Then
            CloseStartupSplash(False)
            MessageBox.Show(result.Message, AppGlobals.Title, MessageBoxButton.OK, MessageBoxImage.Warning)
            Dim activation As New NewActivationWindow(client, vers, String.Empty, String.Empty, String.Empty, String.Empty)
            If activation.ShowDialog() = True Then result = Await client.ValidateLicense()
        End If

        If Not result.Status Then
            Shutdown()
            Return
        End If

        AppGlobals.KEYCABINETCLIENTCONNECTION = client
        AppGlobals.LICENSEPLAN = result.LicensePlan
        Dim win As New MainWindow(vers, result.UserName, result.CompanyName, result.EmailID, result.Location, result.LicenseEndDate, e.Args)
        MainWindow = win
        ShutdownMode = ShutdownMode.OnMainWindowClose
        win.Show()
    End Sub

    ''' <summary>MainWindow calls this once it has loaded. The splash closes if the start showed one.</summary>
    Public Sub CloseStartupSplash(keepOpen As Boolean)
        If keepOpen OrElse _Splash Is Nothing Then Return
        _Splash.Close()
        _Splash = Nothing
    End Sub

    ''' <summary>Selects the whole text of a text box that gets the focus.</summary>
    Public Sub TextBox_SelectAll(sender As Object, e As RoutedEventArgs)
        Dim box = TryCast(sender, TextBox)
        If box IsNot Nothing Then box.SelectAll()
    End Sub

End Class
End Namespace
