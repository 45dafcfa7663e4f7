' Turns a selection of IFC members into topology lanes for merge, split and connection-move
' operations, checks them, and applies them to a working member list. BuildOperation validates one
' selection and builds a TopologyView with the source node IDs, ports and planned outputs.
' ValidateLanes checks that each lane has the shape its kind requires. ProcessLanes then replays
' the lanes, replacing sources with generated outputs or moving joints, and finally remaps
' connections. Each function returns a resource message on failure and EmptyText on success, and
' the sets, lists and store passed in carry state between calls and lanes.
Namespace MemberTopology
Partial Friend NotInheritable Class ConnectionBuilder

    ''' <summary>
    ''' view is assigned only when every check passes; otherwise the message is returned and view is
    ''' left as it was. usedKeys and usedNames keep what they gain across calls, so passing the same
    ''' sets to successive calls rejects outputs that clash with an earlier operation in the batch.
    ''' </summary>
    Private Shared Function BuildOperation( _
        kind As BelneRex.IFCMemberTopologyOperationKind, _
        panelKey As String, _
        memberPrefix As String, _
        members As IEnumerable(Of AlreTor.Pat_IFC_Member), _
        allMembers As IReadOnlyList(Of AlreTor.Pat_IFC_Member), _
        usedKeys As HashSet(Of String), _
        usedNames As HashSet(Of String), _
        ByRef view As TopologyView) As String
        Dim keyBuilder As CompositeKeyBuilder = Nothing
        Dim orderState As GroupState = Nothing
        Dim startPort As BelneRex.IFCMemberTopologyPort
        Dim endPort As BelneRex.IFCMemberTopologyPort
        Dim keyMatch As KeyMatchFilter = Nothing

        keyBuilder = New CompositeKeyBuilder(keyBuilder)
        keyBuilder.PanelKey = panelKey
        keyBuilder.MemberPrefix = memberPrefix
        keyBuilder.ExcludedMembers = FilterValidMembers(members)
        If kind = BelneRex.IFCMemberTopologyOperationKind.Merge Then
            orderState = New GroupState(orderState)
            orderState.Members = allMembers.ToList()
            ' For a merge the pair is sorted by orderState.IndexOfMember over a copy of
            ' allMembers, so the end-connection check, joined name and pair formats see the
            ' earlier member first; selecting C then B from [A,B,C] yields (B, C).
            keyBuilder.ExcludedMembers = keyBuilder.ExcludedMembers.OrderBy(AddressOf orderState.IndexOfMember).ToList()
        End If

        ' A merge needs exactly two sources and a split exactly one; any other kind passed here is
        ' handled as a split.
        Dim expectedCount As Integer = If(kind = BelneRex.IFCMemberTopologyOperationKind.Merge, 2, 1)
        If keyBuilder.ExcludedMembers.Count <> expectedCount Then
            Return If(kind = BelneRex.IFCMemberTopologyOperationKind.Merge, Resources2.ResourceStrings.JoinMemberCountInvalid(), Resources2.ResourceStrings.SplitMemberCountInvalid())
        End If

        If keyBuilder.ExcludedMembers.Any(AddressOf DelegateCache.Instance.IsMissingNodeId) Then
            Return Resources2.ResourceStrings.MemberNodeIdMissing()
        End If

        Dim ports As New List(Of BelneRex.IFCMemberTopologyPort)()
        Dim names As New List(Of String)()
        Dim panelIds As New List(Of String)()
        Dim memberNums As New List(Of String)()

        If kind = BelneRex.IFCMemberTopologyOperationKind.Merge Then
            ' ValidateEndConnection fills startPort and endPort, which become the two source
            ' ports, one per source, matching the two SourcePorts that ValidateLanes expects for a
            ' merge.
            Dim endMessage = ValidateEndConnection(keyBuilder.ExcludedMembers(0), keyBuilder.ExcludedMembers(1), startPort, endPort)
            If endMessage <> Resources2.ResourceStrings.EmptyText() Then Return endMessage
            Dim pairMessage = ValidateMemberPair(keyBuilder.ExcludedMembers(0), keyBuilder.ExcludedMembers(1))
            If pairMessage <> Resources2.ResourceStrings.EmptyText() Then Return pairMessage

            ports.Add(startPort)
            ports.Add(endPort)

            ' A merge plans one output, so names, panelIds and memberNums each get one entry built
            ' from both sources; a split plans two entries per list from its single source.
            names.Add(JoinStripPrefix(keyBuilder.ExcludedMembers(0).Name, keyBuilder.ExcludedMembers(1).Name))
            panelIds.Add(String.Format(Resources2.ResourceStrings.PairFormat(), If(keyBuilder.ExcludedMembers(0).PanelID, Resources2.ResourceStrings.EmptyText()), If(keyBuilder.ExcludedMembers(1).PanelID, Resources2.ResourceStrings.EmptyText())))
            memberNums.Add(String.Format(Resources2.ResourceStrings.PairFormat(), If(keyBuilder.ExcludedMembers(0).MemberNum, Resources2.ResourceStrings.EmptyText()), If(keyBuilder.ExcludedMembers(1).MemberNum, Resources2.ResourceStrings.EmptyText())))
        Else
            Dim segmentMessage = ValidateSingleSegment(keyBuilder.ExcludedMembers(0))
            If segmentMessage <> Resources2.ResourceStrings.EmptyText() Then Return segmentMessage
            ' A single Start port is recorded because a split has one source, and ValidateLanes
            ' requires one SourcePorts entry for it.
            ports.Add(BelneRex.IFCMemberTopologyPort.Start)

            names.Add(String.Format(Resources2.ResourceStrings.StartSegmentFormat(), If(keyBuilder.ExcludedMembers(0).Name, Resources2.ResourceStrings.EmptyText())))
            names.Add(String.Format(Resources2.ResourceStrings.EndSegmentFormat(), If(keyBuilder.ExcludedMembers(0).Name, Resources2.ResourceStrings.EmptyText())))

            panelIds.Add(String.Format(Resources2.ResourceStrings.StartSegmentFormat(), If(keyBuilder.ExcludedMembers(0).PanelID, Resources2.ResourceStrings.EmptyText())))
            panelIds.Add(String.Format(Resources2.ResourceStrings.EndSegmentFormat(), If(keyBuilder.ExcludedMembers(0).PanelID, Resources2.ResourceStrings.EmptyText())))

            memberNums.Add(String.Format(Resources2.ResourceStrings.StartSegmentFormat(), If(keyBuilder.ExcludedMembers(0).MemberNum, Resources2.ResourceStrings.EmptyText())))
            memberNums.Add(String.Format(Resources2.ResourceStrings.EndSegmentFormat(), If(keyBuilder.ExcludedMembers(0).MemberNum, Resources2.ResourceStrings.EmptyText())))
        End If

        ' This set is built before the output loop so that each KeyMatchFilter, which holds
        ' keyBuilder, can see the source keys; case is ignored here.
        keyBuilder.ExcludedKeys = New HashSet(Of String)(
            keyBuilder.ExcludedMembers.Select(AddressOf DelegateCache.Instance.GetPanelMemberKey),
            StringComparer.OrdinalIgnoreCase
        )

        For i As Integer = 0 To names.Count - 1
            ' A fresh filter is made on each pass, so each check sees only the current output's
            ' expected key and name.
            keyMatch = New KeyMatchFilter(keyMatch)
            keyMatch.KeyBuilder = keyBuilder
            keyMatch.ExpectedKey = BuildPanelMemberKey(panelIds(i), memberNums(i))
            keyMatch.ExpectedName = names(i)
            ' Add returns False when another output, in this call or in an earlier call sharing
            ' the set, already claimed the key; usedNames works the same way two lines down.
            If Not usedKeys.Add(keyMatch.ExpectedKey) Then Return Resources2.ResourceStrings.DuplicateOutputKey()
            If allMembers.Any(AddressOf keyMatch.IsUnexcludedKeyMatch) Then Return Resources2.ResourceStrings.OutputKeyConflict()
            If Not usedNames.Add(keyMatch.ExpectedName) Then Return Resources2.ResourceStrings.DuplicateOutputName()
            If allMembers.Any(AddressOf keyMatch.IsUnlistedNameMatch) Then Return Resources2.ResourceStrings.OutputNameConflict()
        Next

        ' Makes one output node ID per planned name from its index: index 0 for a merge, and 0 and
        ' 1 for a split.
        Dim outputNodeIds = Enumerable.Range(0, names.Count).Select(AddressOf keyBuilder.BuildMemberKey).ToList()

        ' Node IDs and member codes follow ExcludedMembers order, so for a merge they line up with
        ' the sorted pair and with ports.
        Dim sourceNodeIds = keyBuilder.ExcludedMembers.Select(AddressOf DelegateCache.Instance.GetNodeIdSelector).ToList()
        Dim snapshots = keyBuilder.ExcludedMembers.Select(AddressOf DelegateCache.Instance.GetMemberCode).ToList()
        Dim descriptor = New TopologyDescriptor(keyBuilder.MemberPrefix, keyBuilder.PanelKey, sourceNodeIds, ports, outputNodeIds, names, panelIds, memberNums, snapshots, Nothing, Nothing)
        view = New TopologyView(descriptor, keyBuilder.ExcludedMembers, Nothing)
        Return Resources2.ResourceStrings.EmptyText()
    End Function

    Private Shared Function ValidateLanes( _
        kind As BelneRex.IFCMemberTopologyOperationKind, _
        lanes As IEnumerable(Of TopologyView) _
        ) As String

        ' A null lanes argument counts as empty, and lanes rejected by IsNonNullNodeSet are
        ' dropped, so a plan with no usable lane fails with NoLanes.
        Dim validLanes = If(lanes, Enumerable.Empty(Of TopologyView)()).Where(AddressOf DelegateCache.Instance.IsNonNullNodeSet).ToList()
        If Not validLanes.Any Then Return Resources2.ResourceStrings.NoLanes()

        Dim isMove = kind = BelneRex.IFCMemberTopologyOperationKind.MoveConnection
        ' Per-lane sizes: Merge has 2 sources and 1 output; MoveConnection has 2 participants and
        ' no sources or outputs; any other kind gets 1 source and 2 outputs.
        Dim sourceCount = If(isMove, 0, If(kind = BelneRex.IFCMemberTopologyOperationKind.Merge, 2, 1))
        Dim outputCount = If(isMove, 0, If(kind = BelneRex.IFCMemberTopologyOperationKind.Merge, 1, 2))
        Dim participantCount = If(isMove, 2, 0)

        For Each lane In validLanes

            If String.IsNullOrWhiteSpace(lane.SymmetryGroupID) Then Return Resources2.ResourceStrings.SymmetryGroupMissing()
            If lane.SourceNodeIDs.Count <> sourceCount OrElse lane.SourcePorts.Count <> sourceCount Then Return Resources2.ResourceStrings.SourceCountMismatch()
            If lane.ParticipantNodeIDs.Count <> participantCount OrElse lane.ParticipantPorts.Count <> participantCount Then Return Resources2.ResourceStrings.ParticipantCountMismatch()
            If lane.OutputNodeIDs.Count <> outputCount OrElse lane.OutputNames.Count <> outputCount OrElse lane.OutputPanelIDs.Count <> outputCount OrElse lane.OutputMemberNums.Count <> outputCount Then Return Resources2.ResourceStrings.OutputCountMismatch()

            ' Within one lane, node IDs must be non-blank, and sources and participants must be
            ' distinct ignoring case, so "m1" and "M1" count as one node.
            If lane.SourceNodeIDs.Concat(lane.ParticipantNodeIDs).Concat(lane.OutputNodeIDs).Any(AddressOf DelegateCache.Instance.IsBlankText) Then Return Resources2.ResourceStrings.BlankNodeId()
            If lane.SourceNodeIDs.Distinct(StringComparer.OrdinalIgnoreCase).Count <> lane.SourceNodeIDs.Count Then Return Resources2.ResourceStrings.DuplicateSourceNodeId()
            If lane.ParticipantNodeIDs.Distinct(StringComparer.OrdinalIgnoreCase).Count <> lane.ParticipantNodeIDs.Count Then Return Resources2.ResourceStrings.DuplicateParticipantNodeId()
            If lane.SourcePorts.Concat(lane.ParticipantPorts).Any(AddressOf DelegateCache.Instance.IsUndefinedPort) Then Return Resources2.ResourceStrings.UndefinedPort()

        Next
        ' Output IDs must be unique across all lanes: the distinct count is compared with the
        ' summed count, so two two-output lanes sharing one ID give 3 against 4 and fail.
        If validLanes.SelectMany(AddressOf DelegateCache.Instance.GetOutputNodeIds).Distinct(StringComparer.OrdinalIgnoreCase).Count <> validLanes.Sum(AddressOf DelegateCache.Instance.CountOutputNodeIds) Then Return Resources2.ResourceStrings.DuplicateOutputNodeId()
        If isMove Then
            ' For a move the same cross-lane rule applies to participants, so no member can take
            ' part in two lanes.
            If validLanes.SelectMany(AddressOf DelegateCache.Instance.GetParticipantNodeIds).Distinct(StringComparer.OrdinalIgnoreCase).Count <> validLanes.Sum(AddressOf DelegateCache.Instance.CountParticipantNodeIds) Then Return Resources2.ResourceStrings.SharedParticipantNodeId()
        End If
        Return Resources2.ResourceStrings.EmptyText()

    End Function

    ''' <summary>
    ''' Applies the plan's lanes in order to members in place and fills the ID lists. A failure
    ''' returns at once, so changes made by earlier lanes stay in members and the lists.
    ''' </summary>
    Private Shared Function ProcessLanes(
        plan As OperationPlan,
        members As List(Of AlreTor.Pat_IFC_Member),
        createdNodeIds As List(Of String),
        removedNodeIds As List(Of String),
        changedNodeIds As List(Of String),
        snapshotLookup As Func(Of String, MemberDesignSettings),
        store As ParticipantStore) As String

        Dim lookup As MemberLookupCache = Nothing
        lookup = New MemberLookupCache(lookup)
        ' lookup.Members is the caller's list, so each removal and insertion below is seen by the
        ' caller and by later lanes.
        lookup.Members = members

        Dim laneMessage = ValidateLanes(plan.Kind, plan.Lanes)
        If laneMessage <> Resources2.ResourceStrings.EmptyText() Then Return laneMessage
        Dim mappings As New List(Of OutputMapping)()
        ' Created once for the whole plan and not reset per lane, so keys added through TryAddKey
        ' build up across lanes.
        lookup.Keys = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each lane In plan.Lanes
            DebugLog.WriteDebug(
                AppGlobals.LoggerFor(Resources2.ResourceStrings.LogSourceName()),
                Resources2.ResourceStrings.LaneLogTemplate(),
                New Object() {
                    plan.Kind,
                    lane.SymmetryLane,
                    String.Join(Resources2.ResourceStrings.ListSeparator(), lane.SourceNodeIDs),
                    String.Join(Resources2.ResourceStrings.ListSeparator(), lane.ParticipantNodeIDs)
                }
            )

            If plan.Kind = BelneRex.IFCMemberTopologyOperationKind.MoveConnection Then
                Dim participants = lane.ParticipantNodeIDs.Select(AddressOf lookup.FindByKey).ToList()

                If participants.Any(AddressOf DelegateCache.Instance.IsNullMember) Then Return Resources2.ResourceStrings.LaneMemberMissing()

                Dim joint As JointSnapshot = Nothing
                Dim connectionMessage = ValidateConnection(plan, lane, participants, lookup.Members, store, joint)
                If connectionMessage <> Resources2.ResourceStrings.EmptyText() Then Return connectionMessage

                ' The offset is measured from the first participant and its port only; the second
                ' participant enters only through ValidateConnection and ApplyConnectionTopology.
                Dim entry = joint.FindParticipant(lane.ParticipantNodeIDs(0), lane.ParticipantPorts(0))
                If entry Is Nothing Then Return Resources2.ResourceStrings.ParticipantEntryMissing()

                ' A lane is moved only when the measured offset misses the plan's offset by more
                ' than OffsetTolerance; e.g. a planned 50 against a measured 48 compares 2 with
                ' the tolerance, and a lane within it is left untouched.
                If Math.Abs(plan.ConnectionOffsetMillimeters - GetSignedOffset(joint, entry, GetPortPoint(participants(0), lane.ParticipantPorts(0)))) > OffsetTolerance Then
                    Dim textKey = FormatPair(plan.OperationGroupID, joint.BasisID)
                    Dim connectionHash = ComputeConnectionHash(plan, lane, joint)
                    Dim storedHash As String = Nothing

                    ' The key pairs the operation group with the joint's basis, so lanes sharing a
                    ' joint meet here: an equal stored hash skips the lane as already applied,
                    ' while a different hash means conflicting moves of one joint.
                    If store.TryGetText(textKey, storedHash) Then
                        If String.Equals(storedHash, connectionHash, StringComparison.Ordinal) Then
                            Continue For
                        End If
                        Return Resources2.ResourceStrings.ConflictingConnectionMove()
                    End If

                    Dim attached As New List(Of AlreTor.Pat_IFC_Member)()
                    connectionMessage = ApplyConnectionTopology(plan, lane, participants, lookup.Members, joint, attached)
                    If connectionMessage <> Resources2.ResourceStrings.EmptyText() Then Return connectionMessage

                    ' The hash is stored only after ApplyConnectionTopology succeeds, so a failed
                    ' apply leaves no record.
                    store.SetText(textKey, connectionHash)

                    For Each member In participants.Concat(attached)
                        If Not changedNodeIds.Contains(member.TopologyNodeID, StringComparer.OrdinalIgnoreCase) Then
                            changedNodeIds.Add(member.TopologyNodeID)
                        End If
                    Next
                End If

            Else
                Dim sources = lane.SourceNodeIDs.Select(AddressOf lookup.FindByName).ToList()

                If sources.Any(AddressOf DelegateCache.Instance.IsMissingMember) Then Return Resources2.ResourceStrings.LaneMemberMissing()
                ' Any stops at the first True, so TryAddKey is not called for the lane's remaining
                ' IDs after that.
                If lane.SourceNodeIDs.Any(AddressOf lookup.TryAddKey) Then Return Resources2.ResourceStrings.SourceUsedTwice()

                ' Design groups are read before any snapshot data is applied, and
                ' RestoreDesignGroups receives these earlier values.
                Dim designGroups = sources.Select(AddressOf DelegateCache.Instance.GetDesignGroup).ToList()

                For i As Integer = 0 To sources.Count - 1
                    ' The lane's stored snapshot is applied first when one exists at this index,
                    ' then the current settings from snapshotLookup, which therefore run last.
                    Dim snapshot = If(i < lane.SourceInputSnapshots.Count, lane.SourceInputSnapshots(i), Nothing)
                    If snapshot IsNot Nothing Then ApplyMemberData(snapshot, sources(i), False)
                    If snapshotLookup IsNot Nothing Then
                        Dim current = snapshotLookup(lane.SourceNodeIDs(i))
                        If current IsNot Nothing Then ApplyMemberData(current, sources(i), False)
                    End If
                Next

                RestoreDesignGroups(lookup.Members, sources, designGroups)

                Dim operationMessage = ValidateTopologyOperation(plan.Kind, lane, sources)
                If operationMessage <> Resources2.ResourceStrings.EmptyText() Then Return operationMessage

                ' lookup.Members already holds outputs inserted by earlier lanes, so this lane's
                ' outputs are also checked against them.
                Dim outputMessage = ValidateOutputs(lane, sources, lookup.Members)
                If outputMessage <> Resources2.ResourceStrings.EmptyText() Then Return outputMessage

                ' Taken before removal; as the smallest source index it lies at or before every
                ' removed source. Merging B and C in [A,B,C,D] gives 1, removal leaves [A,D], and
                ' the merged member goes in at 1: [A,M,D].
                Dim insertIndex = sources.Select(AddressOf lookup.IndexOfMember).ToList().Min()

                Dim outputs As List(Of AlreTor.Pat_IFC_Member)
                If plan.Kind = BelneRex.IFCMemberTopologyOperationKind.Merge Then
                    outputs = BuildMemberTopology(lane, sources)
                Else
                    outputs = SplitMemberAtCenter(lane, sources(0))
                End If
                ' The builders must return one member per planned output node ID; Nothing or
                ' another count fails the lane before members change.
                If outputs Is Nothing OrElse outputs.Count <> lane.OutputNodeIDs.Count Then
                    Return Resources2.ResourceStrings.OutputMembersMismatch()
                End If

                ' Each source maps, by panel ID and member number, to the full outputs list for
                ' RemapConnections; removed IDs are recorded once each, ignoring case.
                For Each source In sources
                    mappings.Add(New OutputMapping(source.PanelID, source.MemberNum, outputs))
                    lookup.Members.Remove(source)

                    If Not removedNodeIds.Contains(source.TopologyNodeID, StringComparer.OrdinalIgnoreCase) Then
                        removedNodeIds.Add(source.TopologyNodeID)
                    End If
                Next

                ' Outputs go in order from insertIndex, clamped to the list end; splitting D, the
                ' last of [A,B,C,D], puts its two outputs at 3 and 4.
                For i As Integer = 0 To outputs.Count - 1
                    lookup.Members.Insert(Math.Min(insertIndex + i, lookup.Members.Count), outputs(i))
                    createdNodeIds.Add(outputs(i).TopologyNodeID)
                Next
            End If

        Next

        ' Remapping runs once after all lanes with every lane's mappings; move-only plans add none
        ' and skip it.
        If mappings.Any Then RemapConnections(lookup.Members, mappings)

        Return Resources2.ResourceStrings.EmptyText()
    End Function

    ''' <summary>
    ''' Returns the message for the first output whose node ID, name, or panel and member number key
    ''' is already used by a member that is not one of the lane's sources.
    ''' </summary>
    Private Shared Function ValidateOutputs(
        lane As TopologyView,
        sources As IReadOnlyList(Of AlreTor.Pat_IFC_Member),
        allMembers As IReadOnlyList(Of AlreTor.Pat_IFC_Member)
        ) As String

        Dim sourceFilter As LaneFilter = Nothing
        Dim outputMatch As NameMatchFilter = Nothing
        sourceFilter = New LaneFilter(sourceFilter)
        sourceFilter.ReadOnlyMembers = sources

        ' Sources are left out, so an output that matches only a source passes.
        Dim others = allMembers.Where(AddressOf sourceFilter.NotContainedIn).ToList()
        For i As Integer = 0 To lane.OutputNodeIDs.Count - 1
            outputMatch = New NameMatchFilter(outputMatch)
            outputMatch.ExpectedPrimaryName = lane.OutputNodeIDs(i)
            outputMatch.ExpectedMemberName = lane.OutputNames(i)
            outputMatch.ExpectedConnectionKey = BuildPanelMemberKey(lane.OutputPanelIDs(i), lane.OutputMemberNums(i))
            If others.Any(AddressOf outputMatch.MatchesPrimaryName) Then Return Resources2.ResourceStrings.OutputNodeIdExists()
            If others.Any(AddressOf outputMatch.MatchesMemberName) Then Return Resources2.ResourceStrings.OutputNameExists()
            If others.Any(AddressOf outputMatch.MatchesConnectionKey) Then Return Resources2.ResourceStrings.OutputKeyExists()
        Next
        Return Resources2.ResourceStrings.EmptyText()
    End Function

End Class
End Namespace
