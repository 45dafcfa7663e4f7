' Points to a source path and a symbol within it.
Option Strict On
Option Explicit On

Namespace RuleCatalog
Friend NotInheritable Class SourceReference
    Public Property Path As String
    Public Property Symbol As String
End Class
End Namespace
