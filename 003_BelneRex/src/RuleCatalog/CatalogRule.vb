' Describes one catalog rule: id, order, type, behavior and when it applies, plus lists of values,
' limitations, keywords, setting keys and source references.
Option Strict On
Option Explicit On

Namespace RuleCatalog
Friend NotInheritable Class CatalogRule
    Public Property Id As String
    Public Property Order As Integer
    Public Property RuleType As String
    Public Property Title As String
    Public Property Behavior As String
    Public Property AppliesWhen As String
    ''' <summary>
    ''' Every list starts empty, not Nothing, so it can be enumerated without a null check.
    ''' </summary>
    Public Property DefaultOrHardcodedValues As List(Of String) = New List(Of String)()
    Public Property Limitations As List(Of String) = New List(Of String)()
    Public Property Keywords As List(Of String) = New List(Of String)()
    Public Property SettingKeys As List(Of String) = New List(Of String)()
    Public Property SourceReferences As List(Of SourceReference) = New List(Of SourceReference)()
End Class
End Namespace
