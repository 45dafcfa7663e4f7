' Replays recorded member topology edits onto the selected tower variant's members, rolls that
' replay back, and keeps per-variant caches of canonical members, replay contexts and replayed
' members by node ID, all keyed by the selected tower ID. TryReplayMemberTopology applies the
' snapshot's operations one after another and swaps the result into the view model. It then
' reloads geometry only for the panels the edits touched, and checks that the untouched members'
' geometry did not change. RestoreMemberTopologyState puts back the prior values held in a
' LiveReplayState, and a suppression flag blocks replay until it is cleared. ToTopologyOperation
' and CollectReplayNodeEntries turn an OperationPlan into a topology record and into node inputs.
Imports MemberTopology
Imports AlreTor
Imports RuleCatalog

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Variables / Properties"

    ''' <summary>
    ''' While True, TryReplayMemberTopology returns False without doing anything. It is set by
    ''' BeginMemberTopologySuppression and cleared by ResumeMemberTopologyReplay,
    ''' ClearMemberTopologyVariantState and ResetIncrementalReplayState.
    ''' </summary>
    Private _suppressIFCMemberTopologyReplay As Boolean

#End Region ' Variables / Properties

#Region "Methods"

    ''' <summary>
    ''' Returns False with no side effects when there is nothing pending, replay is suppressed or
    ''' the snapshot has no operations. Otherwise it returns True after replacing the tower members,
    ''' or throws InvalidOperationException when an operation is rejected or fails, or when the
    ''' touched-panel reload cannot be reconciled.
    ''' </summary>
    Private Function TryReplayMemberTopology(pending As LiveReplayState, Optional progressCallback As Action(Of Integer, String, String) = Nothing, Optional canonicalMembers As CanonicalMemberSet = Nothing) As Boolean
        If pending Is Nothing _
            OrElse _suppressIFCMemberTopologyReplay _
            OrElse pending.TopologySnapshot?.Operations Is Nothing _
            OrElse Not pending.TopologySnapshot.Operations.Any() Then
            Return False
        End If
        ' Operations run against the list returned by MaterializeMembers, which reaches
        ' ReplaceTowerMembers only after every operation has succeeded.
        Dim baseMembers = ConnectionBuilder.MaterializeMembers(AppGlobals.ViewModel.TowerIFCMembers)
        Dim replacementMembersByNodeID As New Dictionary(Of String, Pat_IFC_Member)(StringComparer.OrdinalIgnoreCase)
        Dim replayContext As New ParticipantStore()
        ' Holds the node IDs of members whose geometry must be reloaded after replay. A
        ' MoveConnection adds its participants, and a later operation that consumes a tracked node
        ' passes the tracking on to its outputs.
        Dim reanchoredPanelIDs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ConnectionBuilder.EnsureTopologyIds(baseMembers)
        ' In each iteration, QueueTopologyReplay and ApplyBoltParameters run again on baseMembers
        ' before the operation is built. The node-ID lookup is then merged into
        ' replacementMembersByNodeID, so a later state overwrites an earlier entry for the same
        ' node.
        For Each operation In pending.TopologySnapshot.Operations
            QueueTopologyReplay(pending, baseMembers, canonicalMembers)
            ApplyBoltParameters(baseMembers)
            For Each current In BuildMemberLookupByNodeID(baseMembers)
                replacementMembersByNodeID(current.Key) = current.Value
            Next

            ' The recorded operation is resolved against baseMembers as earlier iterations left
            ' it, so the order of Operations matters.
            Dim replayOperation = CreateTopologyOperation(operation, baseMembers)
            If replayOperation Is Nothing OrElse Not replayOperation.IsEligible Then
                Throw New InvalidOperationException("Sequential topology replay rejected an operation without rebuilding from the canonical member projection.")
            End If

            ' For example, a MoveConnection with participants P1 and P2 gives {P1, P2}. A later
            ' Merge lane with sources P1 and X and output M removes P1 and X and adds M, giving
            ' {P2, M}.
            If replayOperation.Kind = IFCMemberTopologyOperationKind.MoveConnection Then
                For Each nodeID In replayOperation.Lanes.SelectMany(Function(lane) lane.ParticipantNodeIDs)
                    reanchoredPanelIDs.Add(nodeID)
                Next
            Else
                For Each lane In replayOperation.Lanes
                    ' A lane whose sources include no tracked node leaves the set unchanged, even
                    ' if it has outputs.
                    If lane.SourceNodeIDs.Any(AddressOf reanchoredPanelIDs.Contains) Then
                        For Each sourceNodeId In lane.SourceNodeIDs
                            reanchoredPanelIDs.Remove(sourceNodeId)
                        Next
                        For Each outputNodeId In lane.OutputNodeIDs
                            reanchoredPanelIDs.Add(outputNodeId)
                        Next
                    End If
                Next
            End If

            ' The same replayContext is passed to every operation and is stored per variant once
            ' all of them succeed.
            Dim replayResult = ConnectionBuilder.ExecuteOperation(replayOperation, baseMembers, replayContext)
            If replayResult Is Nothing OrElse Not replayResult.Succeeded Then
                Throw New InvalidOperationException("Sequential topology replay failed to apply a batched operation.")
            End If
        Next
        ' This final pass applies queueing and bolt parameters to the state left by the last
        ' operation, which the loop's per-iteration pass never sees.
        QueueTopologyReplay(pending, baseMembers, canonicalMembers)
        ApplyBoltParameters(baseMembers)
        ' This is set before the swap, so RestoreMemberTopologyState restores PriorMembers even if
        ' the geometry reload below throws.
        pending.ReplacedProjection = True
        ReplaceTowerMembers(baseMembers)
        If reanchoredPanelIDs.Any() Then
            If progressCallback IsNot Nothing Then
                progressCallback(70, "Replaying member topology edits...", "Applying connector geometry after topology edits...")
            End If
            ' Members are matched by TopologyNodeID in the swapped-in list. A missing node makes
            ' the count smaller and a duplicated node ID makes it larger, and either mismatch
            ' throws.
            Dim reanchoredPanels = AppGlobals.ViewModel.TowerIFCMembers.Where(Function(member) reanchoredPanelIDs.Contains(member.TopologyNodeID)).ToList()
            If reanchoredPanels.Count <> reanchoredPanelIDs.Count Then
                Throw New InvalidOperationException("Touched-panel visual reload could not resolve every incremental edited member.")
            End If
            ' Membership is checked by reference identity, so members that are equal but distinct
            ' still count as untouched.
            Dim previousVisualPanels As New HashSet(Of Pat_IFC_Member)(reanchoredPanels, IdentityComparer(Of Pat_IFC_Member).Instance)
            Dim untouchedMembers = AppGlobals.ViewModel.TowerIFCMembers.Where(Function(member) Not previousVisualPanels.Contains(member)).ToList()
            ' Signatures of the untouched members are taken with a tolerance of 0.001 before and
            ' after the reload. The reload may change only the edited panels, and any difference
            ' throws.
            Dim previousSignature = MemberSignatureSet.Create(untouchedMembers, 0.001D)
            ' The edited panels are removed from the resolver so that RefreshIFCGeometry rebuilds
            ' just those, moving progress from 70 to 84.
            Dim replayGeometryPass = New ConnectionResolver(AppGlobals.ViewModel.TowerIFCMembers, AddressOf Pat_IFC_Member.ToMemberList, False)
            replayGeometryPass.RemoveMembers(reanchoredPanels)
            RefreshIFCGeometry(replayGeometryPass,
                New ProgressReport(IFCGeometryPassReason.MemberTopologyReplay, "Reloading edited member panels...", 70, 84, True, True),
                progressCallback,
                reanchoredPanels)
            Dim touchedSignature = MemberSignatureSet.Create(untouchedMembers, 0.001D)
            If Not previousSignature.IsEquivalentTo(touchedSignature) Then
                Throw New InvalidOperationException("Touched-panel visual reload changed the discrete leg/contact geometry height.")
            End If
        End If
        ' The lookup is captured again after the reload so that the cache holds the members' final
        ' state.
        For Each current In BuildMemberLookupByNodeID(baseMembers)
            replacementMembersByNodeID(current.Key) = current.Value
        Next
        ' Both caches are keyed by pending.VariantKey; BuildTopologyNodeIndex reads the member
        ' cache, and RestoreMemberTopologyState overwrites or removes both.
        _ifcMemberTopologyReplayContextsByVariant(pending.VariantKey) = replayContext
        _ifcMemberTopologyReplayMembersByVariant(pending.VariantKey) = replacementMembersByNodeID
        Return True
    End Function

    ''' <summary>
    ''' The pending changed node IDs and the canonical members are always restored. Members and
    ''' replay caches are restored only when ReplacedProjection shows the projection was actually
    ''' swapped.
    ''' </summary>
    Private Sub RestoreMemberTopologyState(pending As LiveReplayState)
        If pending Is Nothing Then Exit Sub
        _pendingIFCMemberTopologyChangedNodeIDs.Clear()
        For Each nodeID In If(pending.PriorPendingChangedNodeIDs, Enumerable.Empty(Of String)())
            _pendingIFCMemberTopologyChangedNodeIDs.Add(nodeID)
        Next
        If pending.ReplacedProjection AndAlso AppGlobals.ViewModel?.TowerIFCMembers IsNot Nothing Then
            ReplaceTowerMembers(pending.PriorMembers)
            If pending.PriorReplayMembersByNodeID Is Nothing Then
                _ifcMemberTopologyReplayMembersByVariant.Remove(pending.VariantKey)
            Else
                ' The prior snapshot is copied into a new case-insensitive dictionary, and the
                ' context is cloned, so later replays writing to the cache cannot alter what
                ' pending holds.
                _ifcMemberTopologyReplayMembersByVariant(pending.VariantKey) = New Dictionary(Of String, Pat_IFC_Member)(pending.PriorReplayMembersByNodeID, StringComparer.OrdinalIgnoreCase)
            End If
            If pending.PriorReplayContext Is Nothing Then
                _ifcMemberTopologyReplayContextsByVariant.Remove(pending.VariantKey)
            Else
                _ifcMemberTopologyReplayContextsByVariant(pending.VariantKey) = pending.PriorReplayContext.Clone()
            End If
        End If
        SetCanonicalMembers(pending.VariantKey, pending.PriorCanonicalMembers)
    End Sub

    ''' <summary>
    ''' Cached replay state for the variant is dropped only when it is not being retained and the
    ''' snapshot has no operations; a snapshot that has operations keeps its cache.
    ''' </summary>
    Private Sub ClearStaleReplayState(pending As LiveReplayState, retainReplayCache As Boolean)
        If pending Is Nothing OrElse retainReplayCache Then Exit Sub
        If pending.TopologySnapshot?.Operations Is Nothing _
            OrElse Not pending.TopologySnapshot.Operations.Any() Then
            _ifcMemberTopologyReplayContextsByVariant.Remove(pending.VariantKey)
            _ifcMemberTopologyReplayMembersByVariant.Remove(pending.VariantKey)
        End If
    End Sub

    Private Sub BeginMemberTopologySuppression()
        If AppGlobals.ViewModel?.TowerIFCMembers IsNot Nothing Then
            Dim variantKey = GetSelectedTowerId()
            ' When no member carries a user topology path, the live list, minus null entries, is
            ' recorded as the variant's canonical members before rolling back to them.
            If Not ConnectionBuilder.AnyHasUserTopologyPath(AppGlobals.ViewModel.TowerIFCMembers) Then
                _ifcMemberTopologyCanonicalMembersByVariant(variantKey) = AppGlobals.ViewModel.TowerIFCMembers.Where(Function(member) member IsNot Nothing).ToList()
            End If
            Dim rollbackMembers = GetCanonicalMembers(variantKey)
            ' The rollback is skipped when no canonical members are stored or the stored list is
            ' empty.
            If rollbackMembers IsNot Nothing AndAlso rollbackMembers.Any Then ReplaceTowerMembers(rollbackMembers)
            _suppressIFCMemberTopologyReplay = True
            ResetMirilioContext("Member topology edits are disabled until the next panel selection/query.")
        End If
    End Sub

    Private Sub ClearMemberTopologyVariantState()
        Dim variantKey = GetSelectedTowerId()
        _ifcMemberTopologyCanonicalMembersByVariant.Remove(variantKey)
        _ifcMemberTopologyReplayContextsByVariant.Remove(variantKey)
        _ifcMemberTopologyReplayMembersByVariant.Remove(variantKey)
        ' The keys are gathered with ToList before any removal, because removing from the
        ' dictionary while enumerating it would throw.
        For Each rollbackKey In _ifcMemberTopologyRollbackStates.Where(Function(entry) entry.Value IsNot Nothing AndAlso String.Equals(entry.Value.VariantKey, variantKey, StringComparison.OrdinalIgnoreCase)).Select(Function(entry) entry.Key).ToList()
            _ifcMemberTopologyRollbackStates.Remove(rollbackKey)
        Next
        _suppressIFCMemberTopologyReplay = False
    End Sub

    Private Sub ResumeMemberTopologyReplay()
        _suppressIFCMemberTopologyReplay = False
    End Sub

    ''' <summary>
    ''' Without user edits, the live list is itself the replay base. With edits, the stored
    ''' canonical list is used, or an empty sequence when none is stored.
    ''' </summary>
    Private Function GetReplayBaseMembers() As IEnumerable(Of Pat_IFC_Member)
        If AppGlobals.ViewModel?.TowerIFCMembers Is Nothing Then Return Enumerable.Empty(Of Pat_IFC_Member)()
        If Not ConnectionBuilder.AnyHasUserTopologyPath(AppGlobals.ViewModel.TowerIFCMembers) Then Return AppGlobals.ViewModel.TowerIFCMembers
        Dim canonicalMembers As IEnumerable(Of Pat_IFC_Member) = GetCanonicalMembers(GetSelectedTowerId())
        Return If(canonicalMembers, Enumerable.Empty(Of Pat_IFC_Member)())
    End Function

    Private Sub ResetIncrementalReplayState()
        _ifcMemberTopologyCanonicalMembersByVariant.Clear()
        _ifcMemberTopologyReplayContextsByVariant.Clear()
        _ifcMemberTopologyReplayMembersByVariant.Clear()
        _ifcMemberTopologyRollbackStates.Clear()
        _pendingIFCMemberTopologyChangedNodeIDs.Clear()
        _suppressIFCMemberTopologyReplay = False
        _MirilioIncrementalDisabledModelSignature = String.Empty
        _MirilioIncrementalDisabledReason = String.Empty
        ResetMirilioContext("Member topology edit history was cleared with the new model.")
    End Sub

    ''' <summary>
    ''' Three sources are written in order: canonical members, then the replay cache, then live
    ''' members. Later writes override earlier ones, so a node ID present in all three maps to the
    ''' live member.
    ''' </summary>
    Private Function BuildTopologyNodeIndex() As IDictionary(Of String, Pat_IFC_Member)
        Dim result As New Dictionary(Of String, Pat_IFC_Member)(StringComparer.OrdinalIgnoreCase)
        If AppGlobals.ViewModel?.TowerIFCMembers Is Nothing Then Return result

        Dim canonicalMembers = GetCanonicalMembers(GetSelectedTowerId())
        If canonicalMembers IsNot Nothing Then
            ConnectionBuilder.EnsureTopologyIds(canonicalMembers)
            For Each member In canonicalMembers
                If member Is Nothing OrElse String.IsNullOrWhiteSpace(member.TopologyNodeID) Then Continue For
                result(member.TopologyNodeID) = member
            Next
        End If

        Dim replayMembers As Dictionary(Of String, Pat_IFC_Member) = Nothing
        If _ifcMemberTopologyReplayMembersByVariant.TryGetValue(GetSelectedTowerId(), replayMembers) Then
            For Each current In replayMembers
                If current.Value Is Nothing OrElse String.IsNullOrWhiteSpace(current.Key) Then Continue For
                result(current.Key) = current.Value
            Next
        End If

        ConnectionBuilder.EnsureTopologyIds(AppGlobals.ViewModel.TowerIFCMembers)
        For Each member In AppGlobals.ViewModel.TowerIFCMembers
            If member Is Nothing OrElse String.IsNullOrWhiteSpace(member.TopologyNodeID) Then Continue For
            result(member.TopologyNodeID) = member
        Next
        Return result
    End Function

    ''' <summary>
    ''' Any kind other than Merge or MoveConnection is recorded as "Shift". A lane with a blank
    ''' SymmetryGroupID takes the plan's OperationGroupID instead.
    ''' </summary>
    Private Shared Function ToTopologyOperation(plan As OperationPlan) As TopologyOperation
        Dim memberTopologyOperationKind As String

        Select Case plan.Kind
            Case IFCMemberTopologyOperationKind.Merge
                memberTopologyOperationKind = "Merge"
            Case IFCMemberTopologyOperationKind.MoveConnection
                memberTopologyOperationKind = "MoveConnection"
            Case Else
                memberTopologyOperationKind = "Shift"
        End Select

        Dim operation = New TopologyOperation With {
            .Kind = memberTopologyOperationKind,
            .OperationGroupID = plan.OperationGroupID
        }
        For Each lane In plan.Lanes
            Dim topologyLane = New SymmetryTransform With {
                .SymmetryLane = lane.SymmetryLane,
                .SymmetryGroupID = If(String.IsNullOrWhiteSpace(lane.SymmetryGroupID), plan.OperationGroupID, lane.SymmetryGroupID)
            }
            For index = 0 To lane.SourceNodeIDs.Count - 1
                ' SourceMembers may be shorter than SourceNodeIDs, and missing members yield empty
                ' strings. SourcePorts is indexed directly, so it must be at least as long as
                ' SourceNodeIDs; the same applies to ParticipantPorts below.
                Dim sourceMember = If(index < lane.SourceMembers.Count, lane.SourceMembers(index), Nothing)
                topologyLane.Sources.Add(New MemberNode() With {
                    .NodeID = lane.SourceNodeIDs(index),
                    .PanelID = If(sourceMember?.PanelID, String.Empty),
                    .MemberNum = If(sourceMember?.MemberNum, String.Empty),
                    .Name = If(sourceMember?.Name, String.Empty),
                    .EndpointPort = PortToLookupString(lane.SourcePorts(index))
                })
            Next
            For index = 0 To lane.ParticipantNodeIDs.Count - 1
                Dim participantMember = If(index < lane.ParticipantMembers.Count, lane.ParticipantMembers(index), Nothing)
                topologyLane.Participants.Add(New MemberNode() With {
                    .NodeID = lane.ParticipantNodeIDs(index),
                    .PanelID = If(participantMember?.PanelID, String.Empty),
                    .MemberNum = If(participantMember?.MemberNum, String.Empty),
                    .Name = If(participantMember?.Name, String.Empty),
                    .EndpointPort = PortToLookupString(lane.ParticipantPorts(index))
                })
            Next
            ' The output panel IDs, member numbers and names are read in parallel with
            ' OutputNodeIDs and must be at least as long. Outputs carry no endpoint port.
            For index = 0 To lane.OutputNodeIDs.Count - 1
                topologyLane.Results.Add(New MemberNode() With {
                    .NodeID = lane.OutputNodeIDs(index),
                    .PanelID = lane.OutputPanelIDs(index),
                    .MemberNum = lane.OutputMemberNums(index),
                    .Name = lane.OutputNames(index),
                    .EndpointPort = String.Empty
                })
            Next
            ' Every lane of a MoveConnection gets the same plan-level offset.
            If plan.Kind = IFCMemberTopologyOperationKind.MoveConnection Then
                topologyLane.MoveConnection = New ConnectionOffset() With {
                    .AbsoluteOffsetFromOriginalMillimeters = plan.ConnectionOffsetMillimeters
                }
            End If
            operation.Transforms.Add(topologyLane)
        Next
        Return operation
    End Function

    ''' <summary>
    ''' Builds one NodeInput per node ID, compared case-insensitively. Sources use the plan's
    ''' members, participants prefer members from changes, and outputs are included only when
    ''' changes contains them. A later write replaces an earlier one, so a node that is both source
    ''' and output ends up with its output version.
    ''' </summary>
    Private Shared Function CollectReplayNodeEntries(plan As OperationPlan, changes As MemberTopology.MemberChangeSet) As IEnumerable(Of NodeInput)
        Dim replacements As New Dictionary(Of String, NodeInput)(StringComparer.OrdinalIgnoreCase)
        Dim addedMembers As IEnumerable(Of Pat_IFC_Member) = changes?.AddedMembers
        If addedMembers Is Nothing Then addedMembers = Enumerable.Empty(Of Pat_IFC_Member)()
        Dim changedMembers As IEnumerable(Of Pat_IFC_Member) = changes?.ChangedMembers
        If changedMembers Is Nothing Then changedMembers = Enumerable.Empty(Of Pat_IFC_Member)()
        ' Added members come before changed ones in the Concat, so when both contain the same node
        ' ID, First keeps the added member.
        Dim resultMembersByNodeID = addedMembers.Concat(changedMembers) _
            .Where(Function(member) member IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(member.TopologyNodeID)) _
            .GroupBy(Function(member) member.TopologyNodeID, StringComparer.OrdinalIgnoreCase) _
            .ToDictionary(Function(group) group.Key, Function(group) group.First(), StringComparer.OrdinalIgnoreCase)
        For Each lane In plan.Lanes
            For index = 0 To lane.SourceNodeIDs.Count - 1
                Dim member = If(index < lane.SourceMembers.Count, lane.SourceMembers(index), Nothing)
                If member IsNot Nothing Then replacements(lane.SourceNodeIDs(index)) = ModelInputSession.CreateNodeInput(lane.SourceNodeIDs(index), member)
            Next
            For index = 0 To lane.ParticipantNodeIDs.Count - 1
                Dim member As Pat_IFC_Member = Nothing
                ' The changed member is used first, and the plan's member at the same index only
                ' as a fallback. A node found in neither is left out.
                If Not resultMembersByNodeID.TryGetValue(lane.ParticipantNodeIDs(index), member) AndAlso index < lane.ParticipantMembers.Count Then
                    member = lane.ParticipantMembers(index)
                End If
                If member IsNot Nothing Then replacements(lane.ParticipantNodeIDs(index)) = ModelInputSession.CreateNodeInput(lane.ParticipantNodeIDs(index), member)
            Next
            For Each output In lane.OutputNodeIDs
                Dim member As Pat_IFC_Member = Nothing
                If resultMembersByNodeID.TryGetValue(output, member) Then replacements(output) = ModelInputSession.CreateNodeInput(output, member)
            Next
        Next
        Return replacements.Values.ToList()
    End Function

#End Region ' Methods

End Class
End Namespace
