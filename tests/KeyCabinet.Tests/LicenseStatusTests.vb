Imports KeyCabinet

Public Class LicenseStatusTests
    <Theory>
    <InlineData("ACTIVE", LicenseState.Active)>
    <InlineData("active", LicenseState.Invalid)>
    <InlineData(Nothing, LicenseState.Invalid)>
    Public Sub ServerStatusTextMapsToState(text As String, expected As LicenseState)
        Assert.Equal(expected, KeyCabinetClient.GetLicenseStatus(text))
    End Sub
End Class
