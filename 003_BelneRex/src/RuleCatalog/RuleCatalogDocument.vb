' Root of a rule catalog, holding its metadata and an initially empty category list.
Option Strict On
Option Explicit On

Namespace RuleCatalog
Friend NotInheritable Class RuleCatalogDocument
    Public Property Metadata As CatalogMetadata
    Public Property Categories As List(Of RuleCategory) = New List(Of RuleCategory)()
End Class
End Namespace
