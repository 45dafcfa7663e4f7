Imports System.Net
Imports System.Threading
Imports App.Hashing
Imports KeyCabinet

''' <summary>
''' Validation without a licence server: the client posts to the localhost placeholder, where
''' nothing listens unless a test starts the refusing stand-in. The tests of this class run one at
''' a time.
''' </summary>
Public Class LicenceValidationTests
    Private Shared Function TempPath() As String
        Return Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".txt")
    End Function

    <Fact>
    Public Sub WithoutServerOrStoredLicenceTheCheckFails()
        Dim result = New KeyCabinetClient("", "", TempPath()).ValidateLicense().Result

        Assert.False(result.Status)
        Assert.Equal(LicenseStatus.LICENSE_CONNECTIVITY_FAILED, result.DetailedStatus)
        Assert.False(String.IsNullOrEmpty(result.ConnectivityDiagnostic))
    End Sub

    <Fact>
    Public Sub StoredFileThatIsNotBase64IsReportedDamaged()
        Dim filePath = TempPath()
        File.WriteAllText(filePath, "not a licence")

        Dim result = New KeyCabinetClient("", "", filePath).ValidateLicense().Result

        Assert.False(result.Status)
        Assert.Equal(ApiConstants.LicenseFileInvalidMessage, result.Message)
    End Sub

    <Fact>
    Public Sub StoredFileThatDoesNotDecryptNeverPasses()
        Dim filePath = TempPath()
        File.WriteAllText(filePath, Convert.ToBase64String(New Byte(47) {}))

        Dim result = New KeyCabinetClient("", "", filePath).ValidateLicense().Result

        Assert.False(result.Status)
        Assert.NotEqual(LicenseStatus.OFFLINE_MODE_ACTIVE, result.DetailedStatus)
    End Sub

    <Fact>
    Public Sub ServerRefusalIsReturnedAsItIs()
        Dim filePath = TempPath()
        Using listener As New HttpListener()
            listener.Prefixes.Add(CONST_ActivateLicenseClient_HTTP)
            listener.Start()
            ' The stand-in always refuses: HTTP 200 with Status false.
            Dim server = Task.Run(Sub()
                                      Dim context = listener.GetContext()
                                      Dim body = Encoding.UTF8.GetBytes("{""Status"":false,""Message"":""refused""}")
                                      context.Response.ContentType = "application/json"
                                      context.Response.OutputStream.Write(body, 0, body.Length)
                                      context.Response.Close()
                                  End Sub)

            Dim result = New KeyCabinetClient("", "", filePath).ValidateLicense().Result

            Assert.False(result.Status)
            Assert.Equal("refused", result.Message)
            Assert.False(File.Exists(filePath))
            server.Wait(TimeSpan.FromSeconds(10))
        End Using
    End Sub
End Class

Public Class OfflineGraceTests
    Private Shared ReadOnly Today As New Date(2026, 3, 10, 12, 0, 0)

    <Fact>
    Public Sub WithinSevenDaysTheStoredLicenceStillCounts()
        Dim licence As New BelneRexLicense With {.UserName = "Ann", .LastActive = Today.AddDays(-6.9)}

        Dim result = OfflineLicenseBuilder.BuildOfflineResult(licence, Today, False, "LICENSE_SERVICE_UNREACHABLE")

        Assert.True(result.Status)
        Assert.Equal(LicenseStatus.OFFLINE_MODE_ACTIVE, result.DetailedStatus)
        Assert.Equal("Ann", result.UserName)
        Assert.Contains("6 day(s) ago; 1 day(s)", result.Message)
    End Sub

    <Fact>
    Public Sub AfterSevenDaysOfflineTheCheckFails()
        Dim licence As New BelneRexLicense With {.UserName = "Ann", .LastActive = Today.AddDays(-7)}

        Dim result = OfflineLicenseBuilder.BuildOfflineResult(licence, Today, True, Nothing)

        Assert.False(result.Status)
        Assert.Equal(LicenseStatus.OFFLINE_MODE_EXPIRED, result.DetailedStatus)
        Assert.Null(result.UserName)
        Assert.Equal(String.Empty, result.ConnectivityDiagnostic)
    End Sub
End Class
