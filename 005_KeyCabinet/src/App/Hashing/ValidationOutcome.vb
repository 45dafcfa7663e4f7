' Holds one validation's outcome: authoritative results carry Result and possibly LicensePayload,
' while failures carry FailureKind, DiagnosticCode and an optional status.
Imports KeyCabinet

Namespace App.Hashing
Friend NotInheritable Class ValidationOutcome
    Public Property HasAuthoritativeResult As Boolean
    Public Property Result As LicenseResult
    Public Property LicensePayload As BelneRexLicense
    Public Property FailureKind As LicenseServiceFailureKind
    Public Property DiagnosticCode As String
    Public Property HttpStatusCode As Net.HttpStatusCode?
End Class
End Namespace
