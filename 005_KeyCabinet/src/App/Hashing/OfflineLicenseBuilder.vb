' Builds a LicenseResult from a cached license when the service gives no answer, allowing offline
' use for up to seven days after the license was last active. BuildOfflineResult picks expired or
' active from the elapsed time, and only when active does it copy the license details in through
' PopulateLicenseMeta.
Imports KeyCabinet

Namespace App.Hashing
Friend NotInheritable Class OfflineLicenseBuilder

#Region "Offline License Builder"

    Friend Const OfflineGraceDays As Integer = 7

    Private Sub New()
    End Sub

    Friend Shared Function BuildOfflineResult(License As BelneRexLicense, _Today As Date,
                                              IsNewVersionAvailable As Boolean,
                                              ConnectivityDiagnostic As String) As LicenseResult
        Dim _Result As New LicenseResult(False, CONST_EMPTY, CONST_EMPTY, CONST_EMPTY, Nothing)
        ' A LastActive later than _Today gives a negative span, which counts as active with zero
        ' days used.
        Dim _OfflineGraceTimeSpan As TimeSpan = _Today - License.LastActive
        ' 2 or 1, used only as a format argument.
        Dim _OfflineGracePeriod As Integer = If(IsNewVersionAvailable, 2, 1)

        ' Example: 7.0 days elapsed is expired, while 6.9 days stays active with 6 days used and 1
        ' left.
        If _OfflineGraceTimeSpan >= TimeSpan.FromDays(OfflineGraceDays) Then
            _Result.Status = False
            _Result.DetailedStatus = LicenseStatus.OFFLINE_MODE_EXPIRED
            _Result.Message = String.Format(L_OFFLINE_GRACE_PERIOD_EXPIRED_FORMAT, _OfflineGracePeriod,
                                            L_MANUAL_RECONNECT_FOR_NEW, OfflineGraceDays)
        Else
            ' Floors, then clamps. For example, 3.6 days gives 3 days used and 4 remaining.
            Dim _DaysSinceLastActive As Integer = Math.Max(0, CInt(Math.Floor(_OfflineGraceTimeSpan.TotalDays)))
            _Result.Status = True
            _Result.DetailedStatus = LicenseStatus.OFFLINE_MODE_ACTIVE
            _Result.Message = If(IsNewVersionAvailable,
                                 CONST_EMPTY,
                                 String.Format(L_OFFLINE_GRACE_PERIOD_NEW_UPDATE_FORMAT, _OfflineGracePeriod,
                                               L_MANUAL_RECONNECT_FOR_NEW, _DaysSinceLastActive,
                                               Math.Max(0, OfflineGraceDays - _DaysSinceLastActive)))
            ' Expired results carry no user or plan details.
            PopulateLicenseMeta(_Result, License)
        End If

        _Result.ConnectivityDiagnostic = If(ConnectivityDiagnostic, CONST_EMPTY)
        Return _Result
    End Function

    Private Shared Sub PopulateLicenseMeta(Result As LicenseResult, License As BelneRexLicense)
        Result.UserName = License.UserName
        Result.CompanyName = License.CompanyName
        Result.EmailID = License.Email
        Result.Location = License.Location
        Result.LicensePlan = License.LicensePlan
        Result.LicenseEndDate = License.EndTime.ToString()
    End Sub

#End Region

End Class
End Namespace
