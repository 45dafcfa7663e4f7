' Holds descriptive metadata shared by a rule catalog, such as its schema version, revision,
' title, summary and scope.
Option Strict On
Option Explicit On

Namespace RuleCatalog
Friend NotInheritable Class CatalogMetadata
    Public Property SchemaVersion As Integer
    Public Property CatalogRevision As String
    Public Property Title As String
    Public Property Summary As String
    Public Property Scope As String
    Public Property ReviewedAgainstAppVersion As String
End Class
End Namespace
