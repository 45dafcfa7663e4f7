Namespace KeyCabinet
''' <summary>
''' The email-validation request: a licence and its one-time password, the shape of OTPData.
''' </summary>
Public Class LicensePayloadPair(Of T1, T2)
    Public Property License As T1
    Public Property Otp As T2

    Public Sub New(_License As T1, _Otp As T2)
        License = _License
        Otp = _Otp
    End Sub
End Class
End Namespace
