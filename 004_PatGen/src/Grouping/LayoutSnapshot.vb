' Holds the result of a LayoutPlanner run: the rebuilt member and length texts, the old-to-new id
' map, the divided records' old ids, one change record per division and the next free id, along
' with a text summary of those changes.
Namespace Grouping
Friend NotInheritable Class LayoutSnapshot

    ' validated members text
    Friend ReadOnly Property MembersText As List(Of String)
    ' effective length text
    Friend ReadOnly Property EffectiveLengthText As List(Of String)
    ' stable id mapping
    Friend ReadOnly Property StableMemberIdMap As Dictionary(Of Integer, Integer)
    ' affected old member ids
    Friend ReadOnly Property AffectedOldMemberIds As HashSet(Of Integer)
    ' changed members
    Friend ReadOnly Property Changes As List(Of MemberDivisionRecord)
    ' next available member prefix
    Friend ReadOnly Property NextMemberPrefix As Integer

    ' initialize result
    Friend Sub New(mbrs As IEnumerable(Of String), Lengths As IEnumerable(Of String),
                   stableIds As IDictionary(Of Integer, Integer), affectedIds As IEnumerable(Of Integer),
                   changeRecords As IEnumerable(Of MemberDivisionRecord), nextPrefix As Integer)

        ' Each input is copied into a new collection, so later changes to the caller's lists or
        ' map do not alter the snapshot.
        MembersText = mbrs.ToList
        EffectiveLengthText = Lengths.ToList
        StableMemberIdMap = New Dictionary(Of Integer, Integer)(stableIds)
        AffectedOldMemberIds = New HashSet(Of Integer)(affectedIds)
        Me.Changes = changeRecords.ToList
        NextMemberPrefix = nextPrefix
    End Sub

    ' whether any member changed
    Friend ReadOnly Property HasChanges As Boolean
        Get
            Return Changes.Count > 0
        End Get
    End Property

    ' build summary text
    Friend Function ToDiffText() As String
        ' With no change records the summary is only the no-changes text. Otherwise a header line
        ' is followed by one prefixed line per change, in the order TryPlan recorded them, which
        ' is member order.
        If Not HasChanges Then Return My.Resources.Str_CheckMember_SummaryNoChanges
        Return My.Resources.Str_CheckMember_SummaryHeader & Environment.NewLine &
               String.Join(Environment.NewLine, Changes.Select(Function(x) My.Resources.Str_CheckMember_SummaryChangePrefix & x.BuildDescription()))
    End Function
End Class
End Namespace
