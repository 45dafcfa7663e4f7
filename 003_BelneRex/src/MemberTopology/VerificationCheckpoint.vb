' One check of a file taken after a delay: existence, size, last write time, attributes, SHA-256
' hash and whether a read open worked.
Namespace MemberTopology
Friend Class VerificationCheckpoint
    Property DelayMs As Integer
    Property TimestampUtc As String
    Property Exists As Boolean
    Property LengthBytes As Long
    Property LastWriteUtc As String
    Property Attributes As String
    Property Sha256 As String
    Property OpenReadSucceeded As Boolean
    Property ErrorMessage As String
End Class
End Namespace
