' Builds a snapshot of a dependency expansion: a tree of member nodes with depths, parents and
' reasons, plus per-member counts of group appearances. The constructor numbers every member from
' 1 by its position in the ordered list. AddMemberNode must then be called parent-first, since a
' child's depth and parent id are read from entries its parent created. RecordGroupMembers may
' follow for members already added, and CreateSnapshot copies the nodes with their group hit
' counts and edited flags filled in. All member-keyed maps and sets use IdentityComparer, so every
' member lookup agrees.
Option Strict On
Option Explicit On

Imports AlreTor
Imports BelneRex

Namespace RuleCatalog
Friend NotInheritable Class DependencyExpansionBuilder
    Private ReadOnly changeSet As MemberChangeSet
    ''' <summary>
    ''' Counts, per member id, how many RecordGroupMembers calls included that member; an id with no
    ''' entry counts as zero.
    ''' </summary>
    Private ReadOnly groupHitCounts As New Dictionary(Of Integer, Integer)()
    ''' <summary>
    ''' Ids of members listed as edited in any recorded group; an id stays here once added.
    ''' </summary>
    Private ReadOnly editedGroupMemberIds As New HashSet(Of Integer)()
    ''' <summary>
    ''' Depth of each added node, read back when a child is added; it also marks which members
    ''' already have nodes.
    ''' </summary>
    Private ReadOnly nodeDepths As New Dictionary(Of Pat_IFC_Member, Integer)(IdentityComparer(Of Pat_IFC_Member).Instance)
    Private ReadOnly fallbackParents As IReadOnlyDictionary(Of Pat_IFC_Member, Pat_IFC_Member)
    Private ReadOnly geometryChangedMembers As HashSet(Of Pat_IFC_Member)
    ''' <summary>
    ''' 1-based id of each ordered member, used as both node id and parent id.
    ''' </summary>
    Private ReadOnly memberIds As New Dictionary(Of Pat_IFC_Member, Integer)(IdentityComparer(Of Pat_IFC_Member).Instance)
    ''' <summary>
    ''' Nodes in the order they were added, holding hit count 0 and no edited flag until
    ''' CreateSnapshot fills them in.
    ''' </summary>
    Private ReadOnly nodes As New List(Of IFCDependencyExpansionNode)()
    Private ReadOnly projectedMemberNames As IReadOnlyDictionary(Of String, String)

    Friend Sub New(ByVal changes As MemberChangeSet,
                   ByVal orderedMembers As IReadOnlyList(Of Pat_IFC_Member),
                   ByVal parentLookup As IReadOnlyDictionary(Of Pat_IFC_Member, Pat_IFC_Member),
                   Optional ByVal topologyNames As IReadOnlyDictionary(Of String, String) = Nothing)
        changeSet = changes
        geometryChangedMembers = New HashSet(Of Pat_IFC_Member)(changes.GeometryChangedMembers, IdentityComparer(Of Pat_IFC_Member).Instance)
        fallbackParents = parentLookup
        projectedMemberNames = topologyNames

        ' Ids follow list position, so the first member gets 1; a member that appears twice in the
        ' list makes Add throw.
        For i As Integer = 0 To orderedMembers.Count - 1
            memberIds.Add(orderedMembers(i), i + 1)
        Next
    End Sub

    Friend Sub AddMemberNode(ByVal member As Pat_IFC_Member,
                  ByVal parent As Pat_IFC_Member,
                  ByVal edgeKind As BelneRex.IFCMemberDependencyEdgeKind?,
                  ByVal groupKind As BelneRex.IFCMemberDependencyGroupKind?)
        Dim reason As String = Resources2.ResourceStrings.DirectReason()
        Dim depth As Integer = 0

        ' With an explicit parent, that parent must already have been added, or the nodeDepths
        ' lookup throws. The edge kind is used whenever it has a value; otherwise the group kind
        ' is used.
        If parent IsNot Nothing Then
            depth = nodeDepths(parent) + 1
            reason = If(edgeKind.HasValue, DescribeEdgeKind(edgeKind.GetValueOrDefault()), DescribeGroupKind(groupKind.GetValueOrDefault()))
        ElseIf Not geometryChangedMembers.Contains(member) AndAlso fallbackParents IsNot Nothing AndAlso fallbackParents.TryGetValue(member, parent) Then
            depth = 1
            reason = Resources2.ResourceStrings.FallbackParentReason()
        End If

        Dim parentId As Integer?
        Dim identity As String
        Dim projectedNames As String

        ' The parent, explicit or fallback, must be one of the ordered members, or the memberIds
        ' lookup throws.
        parentId = If(parent IsNot Nothing, New Integer?(memberIds(parent)), Nothing)
        ' Each of the four parts falls back to the missing-value text when it is Nothing; the side
        ' is boxed with CObj so If can test it for Nothing.
        identity = String.Format(Resources2.ResourceStrings.MemberIdentityFormat(), If(member.PanelID, Resources2.ResourceStrings.MissingValue()), If(member.MemberNum, Resources2.ResourceStrings.MissingValue()), If(CObj(member.FlangeSymmetrySide), Resources2.ResourceStrings.MissingValue()), If(member.Name, Resources2.ResourceStrings.MissingValue()))
        projectedNames = Resources2.ResourceStrings.MissingValue()
        ' The placeholder survives only when the topology id is blank or no name map was given; if
        ' the map lacks the id, TryGetValue sets projectedNames to Nothing.
        If Not String.IsNullOrWhiteSpace(member.TopologyNodeID) Then
            projectedMemberNames?.TryGetValue(member.TopologyNodeID, projectedNames)
        End If
        ' Hit count 0 and Nothing are placeholders that CreateSnapshot replaces. Adding the same
        ' member twice throws at nodeDepths.Add.
        nodes.Add(New BelneRex.IFCDependencyExpansionNode(memberIds(member), parentId, depth, member.Name, identity, member.TopologyNodeID, reason, Me.DescribeEditedFields(member), projectedNames, 0, Nothing))
        nodeDepths.Add(member, depth)
    End Sub

    Friend Sub RecordGroupMembers(ByVal groupMembers As IEnumerable(Of Pat_IFC_Member),
                  ByVal editedMembers As IEnumerable(Of Pat_IFC_Member))
        ' Nothing for either argument is treated as an empty sequence.
        Dim editedSet As New HashSet(Of Pat_IFC_Member)(If(editedMembers, Enumerable.Empty(Of Pat_IFC_Member)()), IdentityComparer(Of Pat_IFC_Member).Instance)

        ' Distinct stops a member listed twice in one group from being counted twice, so each call
        ' adds at most one hit per member.
        For Each member As Pat_IFC_Member In If(groupMembers, Enumerable.Empty(Of Pat_IFC_Member)()).Distinct(IdentityComparer(Of Pat_IFC_Member).Instance)
            ' Only members that already have nodes can be recorded.
            If Not nodeDepths.ContainsKey(member) Then Throw New ArgumentException(Resources2.ResourceStrings.UnknownMemberMessage(), Resources2.ResourceStrings.MembersParameterName())
            Dim memberId As Integer = memberIds(member)
            Dim count As Integer
            groupHitCounts.TryGetValue(memberId, count)
            groupHitCounts(memberId) = count + 1
            ' Example: a member in two recorded groups and edited in one of them ends with hit
            ' count 2 and is marked edited.
            If editedSet.Contains(member) Then editedGroupMemberIds.Add(memberId)
        Next
    End Sub

    Friend Function CreateSnapshot() As IFCDependencyExpansionSnapshot
        ' Grouped replaces expanded as soon as any group hit has been recorded.
        Dim status As String = If(nodes.Count = 0, Resources2.ResourceStrings.EmptyStatus(), Resources2.ResourceStrings.ExpandedStatus())
        If groupHitCounts.Count > 0 Then status = Resources2.ResourceStrings.GroupedStatus()
        Dim result As New List(Of IFCDependencyExpansionNode)()

        For Each node As IFCDependencyExpansionNode In nodes
            Dim hitCount As Integer
            groupHitCounts.TryGetValue(node.Id, hitCount)
            ' Edited stays unknown for members never seen in a group; otherwise it says whether
            ' any group listed them as edited.
            Dim isEdited As Boolean? = If(hitCount <= 0, New Boolean?(), New Boolean?(editedGroupMemberIds.Contains(node.Id)))
            result.Add(New BelneRex.IFCDependencyExpansionNode(node.Id, node.ParentId, node.Depth, node.MemberName, node.MemberIdentity, node.TopologyNodeID, node.Reason, node.EditedFields, node.ProjectedMemberNames, hitCount, isEdited))
        Next

        ' The total counts every ordered member, so it can exceed the node count. Stored nodes are
        ' not changed, so repeated calls give the same result.
        Return New IFCDependencyExpansionSnapshot(result, memberIds.Count, status, True)
    End Function

    ''' <summary>
    ''' Maps an edge kind to its reason text; any value not listed falls to the generic edge reason.
    ''' </summary>
    Private Shared Function DescribeEdgeKind(ByVal kind As IFCMemberDependencyEdgeKind) As String
        Select Case kind
            Case IFCMemberDependencyEdgeKind.RawConnectionTarget
                Return Resources2.ResourceStrings.RawConnectionTargetReason()
            Case IFCMemberDependencyEdgeKind.SpecialSurfaceAnchor
                Return Resources2.ResourceStrings.SpecialSurfaceAnchorReason()
            Case IFCMemberDependencyEdgeKind.LogicalGeometryOwner
                Return Resources2.ResourceStrings.LogicalGeometryOwnerReason()
            Case IFCMemberDependencyEdgeKind.OffsetSource
                Return Resources2.ResourceStrings.OffsetSourceReason()
            Case IFCMemberDependencyEdgeKind.CommonArmBottom
                Return Resources2.ResourceStrings.CommonArmBottomReason()
            Case IFCMemberDependencyEdgeKind.EqualizerWorkingPoint
                Return Resources2.ResourceStrings.EqualizerWorkingPointReason()
            Case IFCMemberDependencyEdgeKind.ArmTopBackmarkTarget
                Return Resources2.ResourceStrings.ArmTopBackmarkTargetReason()
            Case IFCMemberDependencyEdgeKind.SharedConnectionPoint
                Return Resources2.ResourceStrings.SharedConnectionPointReason()
            Case Else
                Return Resources2.ResourceStrings.OtherEdgeReason()
        End Select
    End Function

    ''' <summary>
    ''' Maps a group kind to its reason text; any value not listed falls to the generic group
    ''' reason.
    ''' </summary>
    Private Shared Function DescribeGroupKind(ByVal kind As IFCMemberDependencyGroupKind) As String
        Select Case kind
            Case IFCMemberDependencyGroupKind.SymmetryFamily
                Return Resources2.ResourceStrings.SymmetryFamilyReason()
            Case IFCMemberDependencyGroupKind.SharedWorkingPoint
                Return Resources2.ResourceStrings.SharedWorkingPointReason()
            Case IFCMemberDependencyGroupKind.CommonPoint
                Return Resources2.ResourceStrings.CommonPointReason()
            Case IFCMemberDependencyGroupKind.MergeCluster
                Return Resources2.ResourceStrings.MergeClusterReason()
            Case IFCMemberDependencyGroupKind.BackToBackPair
                Return Resources2.ResourceStrings.BackToBackPairReason()
            Case IFCMemberDependencyGroupKind.LengthEqualizerFamily
                Return Resources2.ResourceStrings.LengthEqualizerFamilyReason()
            Case Else
                Return Resources2.ResourceStrings.OtherGroupReason()
        End Select
    End Function

    ''' <summary>
    ''' Collects labels for the member's edited fields from the change set's two flag sets, in a
    ''' fixed order, and joins them with the separator; with no flags set the result is an empty
    ''' string.
    ''' </summary>
    Private Function DescribeEditedFields(ByVal member As Pat_IFC_Member) As String
        Dim inputFields As BelneRex.MirilioMemberInputFields = changeSet.GetFields(member)
        Dim offsetFields As BelneRex.IFCMemberOffsetInputFields = changeSet.GetOffsetFields(member)
        Dim names As New List(Of String)()

        If (inputFields And BelneRex.MirilioMemberInputFields.SectionProfile) <> 0 Then names.Add(Resources2.ResourceStrings.SectionProfileField())
        If (offsetFields And BelneRex.IFCMemberOffsetInputFields.AxisStart) <> 0 Then names.Add(Resources2.ResourceStrings.AxisStartField())
        If (offsetFields And BelneRex.IFCMemberOffsetInputFields.AxisEnd) <> 0 Then names.Add(Resources2.ResourceStrings.AxisEndField())
        If (offsetFields And BelneRex.IFCMemberOffsetInputFields.ThicknessStart) <> 0 Then names.Add(Resources2.ResourceStrings.ThicknessStartField())
        If (offsetFields And BelneRex.IFCMemberOffsetInputFields.ThicknessEnd) <> 0 Then names.Add(Resources2.ResourceStrings.ThicknessEndField())
        ' The general axis-offsets label appears only when neither the axis start nor the axis end
        ' flag is set, so specific labels win: AxisOffsets together with AxisEnd yields just the
        ' axis end label.
        If (inputFields And BelneRex.MirilioMemberInputFields.AxisOffsets) <> 0 AndAlso
           (offsetFields And (BelneRex.IFCMemberOffsetInputFields.AxisStart Or BelneRex.IFCMemberOffsetInputFields.AxisEnd)) = 0 Then names.Add(Resources2.ResourceStrings.AxisOffsetsField())
        ' Thickness offsets follow the same rule, giving way to the thickness start and end
        ' labels.
        If (inputFields And BelneRex.MirilioMemberInputFields.ThicknessOffsets) <> 0 AndAlso
           (offsetFields And (BelneRex.IFCMemberOffsetInputFields.ThicknessStart Or BelneRex.IFCMemberOffsetInputFields.ThicknessEnd)) = 0 Then names.Add(Resources2.ResourceStrings.ThicknessOffsetsField())
        If (inputFields And BelneRex.MirilioMemberInputFields.FlangeABSwapped) <> 0 Then names.Add(Resources2.ResourceStrings.FlangeABSwappedField())
        If (inputFields And BelneRex.MirilioMemberInputFields.FlangeDirection) <> 0 Then names.Add(Resources2.ResourceStrings.FlangeDirectionField())
        If (inputFields And BelneRex.MirilioMemberInputFields.HorizontalFlangeDown) <> 0 Then names.Add(Resources2.ResourceStrings.HorizontalFlangeDownField())
        If (inputFields And BelneRex.MirilioMemberInputFields.BackmarkEnabled) <> 0 Then names.Add(Resources2.ResourceStrings.BackmarkEnabledField())
        If (inputFields And BelneRex.MirilioMemberInputFields.HiddenInViewer) <> 0 Then names.Add(Resources2.ResourceStrings.HiddenInViewerField())

        Return String.Join(Resources2.ResourceStrings.FieldSeparator(), names)
    End Function
End Class
End Namespace
