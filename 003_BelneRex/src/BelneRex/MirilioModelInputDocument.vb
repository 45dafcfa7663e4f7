' Carries model input as plain data, with no methods of its own. A document has a format version
' and named variants. Each variant holds member records, topology operations and topology node
' inputs.
Imports MemberTopology

Namespace BelneRex
Class MirilioModelInputDocument

    Property FormatVersion As Integer

    ''' <summary>
    ''' Keys compare case-insensitively, so variant names that differ only in letter case collide as
    ''' the same key.
    ''' </summary>
    Property Variants As Dictionary(Of String, MirilioModelInputVariant) = New Dictionary(Of String, MirilioModelInputVariant)(StringComparer.OrdinalIgnoreCase)

End Class

Class MirilioModelInputVariant

    Property Members As New List(Of MirilioMemberInputRecord)

    Property TopologyOperations As New List(Of TopologyOperation)

    Property TopologyNodeInputs As New List(Of NodeInput)

End Class

Class MirilioMemberInputRecord

    Property PanelID As String

    Property MemberNum As String

    Property FlangeDirection As String

    Property SectionSize As String

    Property AngleType As String

    ''' <summary>
    ''' This and the other Boolean? and Decimal? properties can be Nothing, which keeps an unset
    ''' value apart from False or zero.
    ''' </summary>
    Property IsAutoStartThicknessOffsetEnabled As Boolean?

    Property StartThicknessOffset As Decimal?

    Property IsAutoEndThicknessOffsetEnabled As Boolean?

    Property EndThicknessOffset As Decimal?

    Property IsAutoAxisStartOffsetEnabled As Boolean?

    Property AxisStartOffset As Decimal?

    Property IsAutoAxisEndOffsetEnabled As Boolean?

    Property AxisEndOffset As Decimal?

    Property IsBackmarkEnabled As Boolean?

    Property IsFlangeABSwapped As Boolean?

    Property IsHorizontalFlangeDown As Boolean?

    Property IsHorizontalFlangeDownUserDefined As Boolean?

    Property IsHiddenInViewer As Boolean?

End Class
End Namespace
