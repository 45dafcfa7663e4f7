Option Strict On
Option Explicit On

Namespace RuleCatalog
''' <summary>
''' A rule flattened together with its category fields. Lists are read-only, unlike the mutable
''' lists on CatalogRule.
''' </summary>
Friend NotInheritable Class FlatRule
    Public Property Id As String
    Public Property CategoryId As String
    Public Property Category As String
    ''' <summary>
    ''' CategoryOrder and RuleOrder are plain Integers with no range check here, so an unset one
    ''' reads as 0.
    ''' </summary>
    Public Property CategoryOrder As Integer
    Public Property RuleOrder As Integer
    Public Property RuleType As String
    Public Property Title As String
    Public Property Behavior As String
    Public Property AppliesWhen As String
    Public Property DefaultOrHardcodedValuesDisplay As String
    ''' <summary>
    ''' Unlike the two display strings around it, this one has no matching list property in this
    ''' class.
    ''' </summary>
    Public Property CurrentValuesDisplay As String
    Public Property LimitationsDisplay As String
    ''' <summary>
    ''' These list properties start as Nothing until assigned, because nothing in this class sets
    ''' them to empty lists.
    ''' </summary>
    Public Property DefaultOrHardcodedValues As IReadOnlyList(Of String)
    Public Property Limitations As IReadOnlyList(Of String)
    Public Property Keywords As IReadOnlyList(Of String)
    Public Property SettingKeys As IReadOnlyList(Of String)
    Public Property SourceReferences As IReadOnlyList(Of SourceReference)
    ''' <summary>
    ''' Holds whatever string is assigned; this class does not build it from the other fields.
    ''' </summary>
    Public Property SearchText As String
End Class
End Namespace
