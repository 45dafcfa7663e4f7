' A catalog category with id, order, title, description and its rules, starting as an empty list.
Option Strict On
Option Explicit On

Namespace RuleCatalog
Friend NotInheritable Class RuleCategory
    Public Property Id As String
    Public Property Order As Integer
    Public Property Title As String
    Public Property Description As String
    Public Property Rules As List(Of CatalogRule) = New List(Of CatalogRule)()
End Class
End Namespace
