' Plain data holders for the key cabinet: a full license record, and small shapes carrying the
' fields for key generation, validation, reading, updating and deletion, OTP exchange, company
' license caps, release files and login credentials. None of them has behaviour; other code fills
' and reads them.
Namespace KeyCabinet
    ''' <summary>
    ''' Represents a license record associated with BelneRex.
    ''' </summary>
    Public Class BelneRexLicense
        Public Property SerialNo As Integer = 0
        Public Property Version As String = String.Empty
        Public Property CompanyName As String = String.Empty
        Public Property CompanyId As String = String.Empty
        Public Property Location As String = String.Empty
        Public Property UserName As String = String.Empty
        Public Property Email As String = String.Empty
        Public Property RequestCode As String = String.Empty
        Public Property ActivationCode As String = String.Empty
        ''' <summary>
        ''' Each DateTime.Now initializer runs once per new instance and gives local time, and
        ''' StartTime and EndTime read the clock separately. A fresh record therefore has an almost
        ''' zero-length period until the caller sets real dates.
        ''' </summary>
        Public Property StartTime As DateTime = DateTime.Now
        Public Property EndTime As DateTime = DateTime.Now
        Public Property LicensePeriod As Integer = 0
        Public Property Type As LicenseType = LicenseType.Trial
        Public Property LicensePlan As String = String.Empty
        Public Property DecryptedSystemCode As String = String.Empty
        Public Property Reason As String = String.Empty
        Public Property Notes As String = String.Empty
        Public Property ActiveDaysLastMonth As Integer = 0
        Public Property ActiveDaysLastYear As Integer = 0
        Public Property LastActive As DateTime = DateTime.Now
        ''' <summary>
        ''' New records default to a Trial type with Claimed status and zero counters, so a caller
        ''' that skips these properties stores those values.
        ''' </summary>
        Public Property Status As LicenseState = LicenseState.Claimed
    End Class

    Public Class ReleaseFile
        Public Property FileName As String
    End Class

    Public Class OTPData
        Public Property License As BelneRexLicense
        Public Property Otp As String
    End Class
    
    Public Class CompanyLicenseCap
        Public Property CompanyId As String
        Public Property LicenseCap As Integer
    End Class

    Public Class KeyGeneratorData
        Public Property [User] As String = String.Empty
        Public Property HardwareId As String = String.Empty
        Public Property LicenseKey As String = String.Empty
        Public Property StartDate As DateTime = DateTime.Now
        ''' <summary>
        ''' Initializers run in declaration order, so EndDate is computed from StartDate's initial
        ''' value, for example StartDate 1 March gives EndDate 365 days later. Setting StartDate
        ''' afterwards does not move EndDate.
        ''' </summary>
        Public Property EndDate As DateTime = StartDate.AddDays(365)
        Public Property Status As String = String.Empty
        Public Property Email As String = String.Empty
    End Class

    Public Class KeyValidatorData
        Public Property HardwareId As String
        Public Property LicenseKey As String
    End Class

    Public Class KeyReaderData
        Public Property LicenseKey As String
    End Class

    ''' <summary>
    ''' Unlike KeyGeneratorData, this has no initializers, so unset strings are Nothing and unset
    ''' dates are DateTime.MinValue.
    ''' </summary>
    Public Class KeyUpdaterData
        Public Property [User] As String
        Public Property HardwareId As String
        Public Property LicenseKey As String
        Public Property StartDate As DateTime
        Public Property EndDate As DateTime
        Public Property Status As String
        Public Property Email As String
    End Class

    Public Class KeyDeleterData
        Public Property LicenseKey As String
    End Class

    Public Class AuthenticatorData
        Public Property Username As String
        Public Property Password As String
    End Class
End Namespace
