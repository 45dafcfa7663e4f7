' Pairs catalog metadata with a read-only list of flattened rules.
Option Strict On
Option Explicit On

Namespace RuleCatalog
Friend NotInheritable Class CatalogView
    Public Property Metadata As CatalogMetadata
    Public Property Rules As IReadOnlyList(Of FlatRule)
End Class
End Namespace
