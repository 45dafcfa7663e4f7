' Gathers a snapshot of the working context, covering project, selected rule and member,
' calculation and unit choices, runtime environment and the current settings, as settable
' properties with no behaviour of its own.
Namespace RuleCatalog

Friend NotInheritable Class ProjectSession
    Public Property AppVersion As String
    Public Property CatalogRevision As String
    Public Property ProjectName As String
    Public Property TowerCombination As String
    Public Property SelectedRuleId As String
    Public Property SelectedRuleTitle As String
    Public Property SelectedMember As String
    ''' <summary>
    ''' Nullable, so it stays Nothing until a count is assigned, which is distinct from zero.
    ''' </summary>
    Public Property ActiveIFCMemberCount As Integer?
    Public Property CalculationMode As String
    Public Property UnitSystem As String
    Public Property OperatingSystem As String
    Public Property ProcessBitness As String
    Public Property ClrVersion As String
    Public Property CultureName As String
    ''' <summary>
    ''' Starts as an empty list on construction, so callers can add items straight away without
    ''' creating it first.
    ''' </summary>
    Public Property CurrentSettings As New List(Of SettingDisplayItem)

End Class

End Namespace
