' Holds an email draft's recipient, copy line, subject, body and mailto URI as plain strings.
Namespace RuleCatalog
Friend NotInheritable Class MailDraft
    Public Property Recipient As String
    Public Property Cc As String
    Public Property Subject As String
    Public Property Body As String
    Public Property MailtoUri As String
End Class
End Namespace
