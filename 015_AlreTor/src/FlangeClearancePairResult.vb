''' <summary>
''' Carries the result of a flange clearance check between two members. It names the moving and
''' target member, panel, segment and flange, and holds the translation range, if any, over which
''' the moving one is blocked.
''' </summary>
Public NotInheritable Class FlangeClearancePairResult
    Public Property MovingMemberName As String
    Public Property MovingPanelID As String
    Public Property MovingMemberNum As String
    Public Property MovingMemberClass As String
    Public Property MovingSegmentIndex As Integer
    Public Property MovingFlange As String

    Public Property TargetMemberName As String
    Public Property TargetPanelID As String
    Public Property TargetMemberNum As String
    Public Property TargetMemberClass As String
    Public Property TargetSegmentIndex As Integer
    Public Property TargetFlange As String

    Public Property HasBlockedTranslationInterval As Boolean
    Public Property BlockedFromTranslation As Decimal
    Public Property BlockedUntilTranslation As Decimal
    Public Property IsBlockingAtCurrentPosition As Boolean
End Class
