' Plans member-topology operations as OperationPlan values without applying them.
' ResolveConnection plans moving the connection between two selected members to a signed offset,
' and BuildTopologyOperation plans a merge or divide. Both check the selection against the
' filtered model members and use the lane key of the primary member. When includeLinked is set,
' they add one lane per further key found by BuildMemberLookup, after checking that every lookup
' has all keys of the first lookup. Each lane is then resolved on its own, and the first lane that
' fails ends the plan with its message, which is empty text on success.
Imports AlreTor
Imports BelneRex

Namespace MemberTopology
Partial Friend NotInheritable Class ConnectionBuilder

    ''' <summary>
    ''' Returns a MoveConnection plan whose lanes must all resolve at the requested offset, together
    ''' with the intersection of their allowed offset ranges and the current offset of the first
    ''' lane.
    ''' </summary>
    Private Shared Function ResolveConnection(ByVal originalMember As Pat_IFC_Member, ByVal selection As IEnumerable(Of Pat_IFC_Member), ByVal modelMembers As IEnumerable(Of Pat_IFC_Member), ByVal includeLinked As Boolean, ByVal offset As Decimal, ByVal store As ParticipantStore) As OperationPlan
        Dim excludedMembers = FilterValidMembers(modelMembers)
        Dim selected As List(Of Pat_IFC_Member) = FilterValidMembers(selection).Distinct().ToList()
        ' The id is created before validation, so rejected plans also carry one, and the same id
        ' is passed into every lane's view.
        Dim operationId = Guid.NewGuid.ToString(Resources2.ResourceStrings.GuidFormat(), Globalization.CultureInfo.InvariantCulture)
        ' Distinct collapses repeated picks, so selecting the same member twice counts as one and
        ' fails this check.
        If Not selected.Count = 2 Then
            Return New OperationPlan(IFCMemberTopologyOperationKind.MoveConnection, operationId, includeLinked, Nothing, Resources2.ResourceStrings.MoveNeedsTwoMembers(), False, offset, Nothing, Nothing, Nothing)
        ElseIf originalMember Is Nothing OrElse Not selected.Contains(originalMember) Then
            Return New OperationPlan(IFCMemberTopologyOperationKind.MoveConnection, operationId, includeLinked, Nothing, Resources2.ResourceStrings.MoveMemberNotSelected(), False, offset, Nothing, Nothing, Nothing)
        ElseIf selected.Any(Function(m) Not excludedMembers.Contains(m)) Then
            Return New OperationPlan(IFCMemberTopologyOperationKind.MoveConnection, operationId, includeLinked, Nothing, Resources2.ResourceStrings.MemberNotInModel(), False, offset, Nothing, Nothing, Nothing)
        Else
            ' The pair always puts originalMember first, so its participant supplies the lower
            ' offset bound and the reference point for the current offset.
            Dim pair As New List(Of Pat_IFC_Member) From {
                originalMember, selected.First(Function(m) m IsNot originalMember)
            }
            Dim laneKey = GetLaneKey(originalMember)
            ' Because the pair holds originalMember, this is true only when the second member's
            ' lane key differs from the first, ignoring case.
            Dim crossesLanes As Boolean = pair.Any(Function(m) Not [String].Equals(GetLaneKey(m), laneKey, StringComparison.OrdinalIgnoreCase))
            If crossesLanes Then
                Dim joinMessage = ValidateJoinKind(IFCMemberTopologyOperationKind.MoveConnection, pair(0), pair(1))
                If joinMessage <> Resources2.ResourceStrings.EmptyText() Then Return New OperationPlan(IFCMemberTopologyOperationKind.MoveConnection, operationId, includeLinked, Nothing, DescribeMembers(pair, True, joinMessage), False, offset, Nothing, Nothing, Nothing)
            End If
            ' The primary lane always comes first, so index 0 in the loop below refers to the
            ' selected pair itself.
            Dim lanes = New List(Of KeyValuePair(Of String, List(Of Pat_IFC_Member))) From {
                New KeyValuePair(Of String, List(Of Pat_IFC_Member))(laneKey, pair)
            }
            If includeLinked Then
                ' A missing Symmetry counts as empty text, so two members without one match, but a
                ' member with one never matches a member without one.
                If Not [String].Equals(If(CType(pair(0), Pat_Member).Symmetry, Resources2.ResourceStrings.EmptyText()), If(CType(pair(1), Pat_Member).Symmetry, Resources2.ResourceStrings.EmptyText()), StringComparison.OrdinalIgnoreCase) Then
                    Return New OperationPlan(IFCMemberTopologyOperationKind.MoveConnection, operationId, True, Nothing, Resources2.ResourceStrings.SymmetryMismatch(), False, offset, Nothing, Nothing, Nothing)
                End If
                Dim lookups = pair.Select(Function(m) BuildMemberLookup(m, excludedMembers)).ToList()
                If crossesLanes Then
                    Dim pairMessage = MatchPairedMembers(lookups)
                    If pairMessage <> Resources2.ResourceStrings.EmptyText() Then Return New OperationPlan(IFCMemberTopologyOperationKind.MoveConnection, operationId, True, Nothing, pairMessage, False, offset, Nothing, Nothing, Nothing)
                End If
                ' Keys come from the first lookup only, and every lookup must contain each of
                ' them, otherwise no lane can be formed for that key.
                Dim knownKeys As New HashSet(Of String)(lookups(0).Keys, StringComparer.OrdinalIgnoreCase)
                If lookups.Any(Function(lookup) knownKeys.Any(Function(k) Not lookup.ContainsKey(k))) Then
                    Return New OperationPlan(IFCMemberTopologyOperationKind.MoveConnection, operationId, True, Nothing, Resources2.ResourceStrings.ConnectionKeysMismatch(), False, offset, Nothing, Nothing, Nothing)
                End If
                ' Keys listed in ExcludedKeys are added first, in the order of ExcludedKeys, and
                ' only if the first lookup has them and they differ from the primary lane.
                For Each label In ExcludedKeys
                    If Not [String].Equals(label, laneKey, StringComparison.OrdinalIgnoreCase) AndAlso knownKeys.Contains(label) Then
                        lanes.Add(New KeyValuePair(Of String, List(Of Pat_IFC_Member))(label, (From lookup In lookups Select lookup(label)).ToList()))
                    End If
                Next
                ' The remaining keys follow in case-insensitive alphabetical order, so the lane
                ' order is the same each time for the same lookups.
                For Each key In knownKeys.OrderBy(Function(k) k, StringComparer.OrdinalIgnoreCase)
                    If Not ExcludedKeys.Contains(key, StringComparer.OrdinalIgnoreCase) AndAlso Not [String].Equals(key, laneKey, StringComparison.OrdinalIgnoreCase) Then
                        lanes.Add(New KeyValuePair(Of String, List(Of Pat_IFC_Member))(key, (From lookup In lookups Select lookup(key)).ToList()))
                    End If
                Next
            End If
            ' Joints created while resolving lanes are added to this working store, so later lanes
            ' with the same joint key can find them through TryGetEntry.
            Dim workingStore = If(store?.Clone(), New ParticipantStore)
            Dim views = New List(Of TopologyView)()
            ' The bounds start fully open and are narrowed by each lane, so the plan carries only
            ' offsets that every resolved lane allows.
            Dim lowerBound = Decimal.MinValue
            Dim upperBound = Decimal.MaxValue
            Dim firstOffset = 0D
            Dim moved = False
            For index As Integer = 0 To lanes.Count - 1
                Dim lane As KeyValuePair(Of String, List(Of Pat_IFC_Member)) = lanes(index)
                Dim view As TopologyView = Nothing
                Dim minOffset, maxOffset, currentOffset As Decimal
                ' Locals declared inside a VB loop keep their values between iterations, so these
                ' resets stop a lane that fails early from reporting the previous lane's offsets.
                minOffset = Nothing
                maxOffset = Nothing
                currentOffset = Nothing
                Dim message = ResolvePortConnection(operationId, lane.Key, lane.Value, excludedMembers, offset, workingStore, view, minOffset, maxOffset, currentOffset)
                ' For example, lane ranges of -99.98 to 79.98 and -49.98 to 119.98 narrow the plan
                ' bounds to -49.98 to 79.98.
                lowerBound = Math.Max(lowerBound, minOffset)
                upperBound = Math.Min(upperBound, maxOffset)
                If index = 0 Then firstOffset = currentOffset
                If message <> Resources2.ResourceStrings.EmptyText() Then
                    ' A failed lane still returns the views of the lanes resolved before it, along
                    ' with the bounds narrowed so far, including those of the failing lane.
                    Return New OperationPlan(IFCMemberTopologyOperationKind.MoveConnection, operationId, includeLinked, views, DescribeMembers(lane.Value, index = 0, message), False, offset, lowerBound, upperBound, firstOffset)
                End If
                ' One lane whose current offset differs from the requested offset by more than
                ' OffsetTolerance is enough for the plan to count as a move.
                If Math.Abs(offset - currentOffset) > OffsetTolerance Then
                    moved = True
                End If
                views.Add(view)
            Next
            If moved Then
                Return New OperationPlan(IFCMemberTopologyOperationKind.MoveConnection, operationId, includeLinked, views, Resources2.ResourceStrings.EmptyText(), False, offset, lowerBound, upperBound, firstOffset)
            End If
            ' All lanes resolved, but the requested offset already matches every current offset,
            ' so the plan carries the views with a not-moved message.
            Return New OperationPlan(IFCMemberTopologyOperationKind.MoveConnection, operationId, includeLinked, views, Resources2.ResourceStrings.ConnectionNotMoved(), False, offset, lowerBound, upperBound, firstOffset)
        End If
    End Function

    ''' <summary>
    ''' Resolves one lane and returns empty text on success. It sets view only when every check
    ''' passes, but sets the offset outputs as soon as both participants are found, so the caller
    ''' gets bounds even for an offset that is out of range.
    ''' </summary>
    Private Shared Function ResolvePortConnection(ByVal operationId As String, ByVal connectionKey As String, ByVal pair As IReadOnlyList(Of Pat_IFC_Member), ByVal modelMembers As IReadOnlyList(Of Pat_IFC_Member), ByVal offset As Decimal,
                               ByVal store As ParticipantStore, ByRef view As TopologyView, ByRef minOffset As Decimal, ByRef maxOffset As Decimal, ByRef currentOffset As Decimal) As String
        If pair Is Nothing OrElse Not pair.Count = 2 OrElse Object.ReferenceEquals(pair(0), pair(1)) Then
            Return Resources2.ResourceStrings.ConnectionNeedsTwoMembers()
        End If
        If pair.Any(Function(m) String.IsNullOrEmpty(GetNodeId(m))) Then
            Return Resources2.ResourceStrings.MemberWithoutNodeId()
        End If
        Dim firstPort, secondPort As IFCMemberTopologyPort
        ' ValidateEndConnection also supplies the port of each member, which is used for the joint
        ' key, the participant lookup and the view.
        Dim endMessage = ValidateEndConnection(pair(0), pair(1), firstPort, secondPort)
        If endMessage <> Resources2.ResourceStrings.EmptyText() Then Return endMessage
        Dim connectionsMessage = ValidateConnections(pair, modelMembers)
        If connectionsMessage <> Resources2.ResourceStrings.EmptyText() Then Return connectionsMessage
        Dim ports As New List(Of IFCMemberTopologyPort) From {
            firstPort, secondPort
        }
        Dim jointKey = CollectNeighborCandidates(pair, CType(ports, IReadOnlyList(Of IFCMemberTopologyPort)))
        Dim joint As JointSnapshot = Nothing
        ' A joint already in the store is reused. Otherwise it is created and stored, so another
        ' lane that produces the same key shares it.
        If Not store.TryGetEntry(jointKey, joint) Then
            joint = CreateJoint(jointKey, pair, CType(ports, IReadOnlyList(Of IFCMemberTopologyPort)))
            If joint Is Nothing Then Return Resources2.ResourceStrings.JointNotFound()
            store.AddEntry(joint)
        End If
        Dim firstEntry As ParticipantEntry = joint.FindParticipant(GetNodeId(pair(0)), firstPort), secondEntry As ParticipantEntry = joint.FindParticipant(GetNodeId(pair(1)), secondPort)
        If firstEntry Is Nothing OrElse secondEntry Is Nothing Then Return Resources2.ResourceStrings.ParticipantNotFound()
        ' The 0.02 margin keeps the joint off the member ends. With terminal lengths of 100 and
        ' 80, the allowed offsets lie strictly between -99.98 and 79.98.
        minOffset = -firstEntry.TerminalLengthMillimeters + 0.02D
        maxOffset = secondEntry.TerminalLengthMillimeters - 0.02D
        ' The current offset is measured from the first member's port point relative to its
        ' participant in the joint, and the caller compares it with the requested offset.
        currentOffset = GetSignedOffset(joint, firstEntry, GetPortPoint(pair(0), firstPort))
        ' The bounds are exclusive, so with the example above an offset of exactly 79.98 is
        ' rejected.
        If offset <= minOffset OrElse offset >= maxOffset Then
            Return [String].Format(Resources2.ResourceStrings.OffsetOutOfRange(), minOffset.ToString(Resources2.ResourceStrings.OffsetFormat(), Globalization.CultureInfo.InvariantCulture), maxOffset.ToString(Resources2.ResourceStrings.OffsetFormat(), Globalization.CultureInfo.InvariantCulture))
        End If
        ' The moved joint point is computed before the attachment and conflict checks, because
        ' both checks test it rather than the current joint position.
        Dim jointPoint As Point3 = OffsetJointPoint(joint, firstEntry, offset)
        Dim attachmentMessage = ValidateAttachment(pair, CType(ports, IReadOnlyList(Of IFCMemberTopologyPort)), joint, jointPoint)
        If attachmentMessage <> Resources2.ResourceStrings.EmptyText() Then Return attachmentMessage
        Dim conflictMessage = FindConflictMessage(pair, modelMembers, jointPoint)
        If conflictMessage <> Resources2.ResourceStrings.EmptyText() Then Return conflictMessage
        ' The view records the lane key, the shared operation id, the node ids in pair order and
        ' the two ports.
        view = New TopologyView(New TopologyDescriptor(connectionKey, operationId, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, pair.Select(Function(m) GetNodeId(m)).ToList(), ports), Nothing, pair)
        Return Resources2.ResourceStrings.EmptyText()
    End Function

    ''' <summary>
    ''' Plans a merge or divide. A merge needs two selected members and a divide needs one, and each
    ''' lane is built by BuildOperation.
    ''' </summary>
    Private Shared Function BuildTopologyOperation(ByVal kind As IFCMemberTopologyOperationKind, ByVal selection As IEnumerable(Of Pat_IFC_Member), ByVal modelMembers As IEnumerable(Of Pat_IFC_Member), ByVal includeLinked As Boolean) As OperationPlan
        Dim members = FilterValidMembers(modelMembers)
        Dim selected As List(Of Pat_IFC_Member) = FilterValidMembers(selection).Distinct().ToList()
        ' Any kind other than Merge expects exactly one member.
        Dim expectedCount As Integer = If(kind = IFCMemberTopologyOperationKind.Merge, 2, 1)
        Dim operationId = Guid.NewGuid.ToString(Resources2.ResourceStrings.GuidFormat(), Globalization.CultureInfo.InvariantCulture)
        If Not selected.Count = expectedCount Then
            Return New OperationPlan(kind, operationId, includeLinked, Nothing, If(kind = IFCMemberTopologyOperationKind.Merge, Resources2.ResourceStrings.MergeNeedsTwoMembers(), Resources2.ResourceStrings.DivideNeedsOneMember()), False, 0D, Nothing, Nothing, Nothing)
        ElseIf selected.Any(Function(m) Not members.Contains(m)) Then
            Return New OperationPlan(kind, operationId, includeLinked, Nothing, Resources2.ResourceStrings.MemberNotInModel(), False, 0D, Nothing, Nothing, Nothing)
        Else
            Dim lanes = New List(Of KeyValuePair(Of String, List(Of Pat_IFC_Member)))()
            Dim name = GetLaneKey(selected.First())
            Dim crossesLanes As Boolean = selected.Any(Function(m) Not [String].Equals(GetLaneKey(m), name, StringComparison.OrdinalIgnoreCase))
            If crossesLanes Then
                ' Two lane keys can differ only when more than one member is selected, so indexing
                ' selected(1) here cannot go past the list.
                Dim joinMessage = ValidateJoinKind(kind, selected(0), selected(1))
                If joinMessage <> Resources2.ResourceStrings.EmptyText() Then
                    Return New OperationPlan(kind, operationId, includeLinked, Nothing, DescribeMembers(selected, True, joinMessage), False, 0D, Nothing, Nothing, Nothing)
                End If
                ' Across lanes, the members are reordered by their position in the model list, and
                ' the primary lane key is taken again from the new first member.
                selected = selected.OrderBy(Function(m) members.IndexOf(m)).ToList()
                name = GetLaneKey(selected.First())
            End If
            lanes.Add(New KeyValuePair(Of String, List(Of Pat_IFC_Member))(name, selected))
            If includeLinked Then
                ' The symmetry check applies only to Merge, since the other kinds have a single
                ' member to compare.
                If kind = IFCMemberTopologyOperationKind.Merge AndAlso Not [String].Equals(If(CType(selected(0), Pat_Member).Symmetry, Resources2.ResourceStrings.EmptyText()), If(CType(selected(1), Pat_Member).Symmetry, Resources2.ResourceStrings.EmptyText()), StringComparison.OrdinalIgnoreCase) Then
                    Return New OperationPlan(kind, operationId, True, Nothing, Resources2.ResourceStrings.SymmetryMismatch(), False, 0D, Nothing, Nothing, Nothing)
                End If
                Dim lookups As List(Of Dictionary(Of String, Pat_IFC_Member)) = selected.Select(Function(m) BuildMemberLookup(m, members)).ToList()
                If crossesLanes Then
                    Dim pairMessage = MatchPairedMembers(lookups)
                    If pairMessage <> Resources2.ResourceStrings.EmptyText() Then
                        Return New OperationPlan(kind, operationId, True, Nothing, pairMessage, False, 0D, Nothing, Nothing, Nothing)
                    End If
                End If
                Dim keys As New HashSet(Of String)(lookups(0).Keys, StringComparer.OrdinalIgnoreCase)
                If lookups.Any(Function(lookup) keys.Any(Function(k) Not lookup.ContainsKey(k))) Then
                    Return New OperationPlan(kind, operationId, True, Nothing, Resources2.ResourceStrings.ConnectionKeysMismatch(), False, 0D, Nothing, Nothing, Nothing)
                End If
                For Each keyName In ExcludedKeys
                    If Not [String].Equals(keyName, name, StringComparison.OrdinalIgnoreCase) AndAlso keys.Contains(keyName) Then
                        lanes.Add(New KeyValuePair(Of String, List(Of Pat_IFC_Member))(keyName, (From lookup In lookups Select lookup(keyName)).ToList()))
                    End If
                Next
                For Each identifier In keys.OrderBy(Function(k) k, StringComparer.OrdinalIgnoreCase)
                    If Not ExcludedKeys.Contains(identifier, StringComparer.OrdinalIgnoreCase) AndAlso Not [String].Equals(identifier, name, StringComparison.OrdinalIgnoreCase) Then
                        lanes.Add(New KeyValuePair(Of String, List(Of Pat_IFC_Member))(identifier, (From lookup In lookups Select lookup(identifier)).ToList()))
                    End If
                Next
            End If
            Dim views = New List(Of TopologyView)()
            ' These sets persist across all lanes of one operation, so BuildOperation can see what
            ' earlier lanes have already recorded in them.
            Dim usedFirst As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase), usedSecond As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each lane As KeyValuePair(Of String, List(Of Pat_IFC_Member)) In lanes
                Dim view As TopologyView = Nothing
                Dim message = BuildOperation(kind, operationId, lane.Key, lane.Value, members, usedFirst, usedSecond, view)
                If message <> Resources2.ResourceStrings.EmptyText() Then
                    ' The failure message marks the members as primary only for the lane whose key
                    ' equals the primary lane key.
                    Return New OperationPlan(kind, operationId, includeLinked, views, DescribeMembers(lane.Value, [String].Equals(lane.Key, name, StringComparison.OrdinalIgnoreCase), message), False, 0D, Nothing, Nothing, Nothing)
                End If
                views.Add(view)
            Next
            ' Reaching this point means every lane produced a view, and the plan carries them in
            ' lane order with an empty message.
            Return New OperationPlan(kind, operationId, includeLinked, views, Resources2.ResourceStrings.EmptyText(), False, 0D, Nothing, Nothing, Nothing)
        End If
    End Function

End Class
End Namespace
