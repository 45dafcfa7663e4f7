' Converts stored topology history into operation plans and carries member design settings through
' the resulting merge, divide and move-connection history. Operations are read as transforms whose
' result node IDs map to their transforms' source node IDs. ResolveDependentNodeIDs,
' PropagateToConnectedNodes and PropagateReplayedSettings walk that map, and MergeNodeSettings
' builds the settings copied onto each reached node. Settings and members are matched
' case-insensitively by TopologyNodeID, with ConnectionBuilder.EnsureTopologyIds called before IDs
' are read from tower members. Canonical member lists and replay contexts are cached per variant
' name in two dictionaries that several methods share.
Imports MemberTopology
Imports Resources2

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' Rebuilds an OperationPlan from a recorded TopologyOperation by turning each recorded
    ''' transform into a TopologyDescriptor and passing them all, with the operation kind and group
    ''' ID, to ConnectionBuilder.CreateTopologyOperation.
    ''' </summary>
    Private Shared Function CreateTopologyOperation(
            historicalOperation As TopologyOperation,
            newMembers As IEnumerable(Of AlreTor.Pat_IFC_Member)) As OperationPlan
        ' A missing history entry yields Nothing rather than an empty plan.
        If historicalOperation Is Nothing Then
            Return Nothing
        End If

        Dim operationKind As IFCMemberTopologyOperationKind
        Select Case historicalOperation.Kind
            Case ResourceStrings.MergeOperationKind()
                operationKind = IFCMemberTopologyOperationKind.Merge
            Case ResourceStrings.MoveConnectionOperationKind()
                operationKind = IFCMemberTopologyOperationKind.MoveConnection
            ' Any kind string matching neither the merge nor the move-connection token, including
            ' Nothing, is treated as Divide.
            Case Else
                operationKind = IFCMemberTopologyOperationKind.Divide
        End Select

        ' Stays 0 unless the operation is a move-connection; when several transforms carry move
        ' data, the last non-null one processed sets the distance.
        Dim moveConnectionDistanceMillimeters = 0D
        Dim transforms As New List(Of TopologyDescriptor)
        ' A null transform list counts as empty, so the plan gets no descriptors, and null entries
        ' are skipped.
        For Each transform In If(historicalOperation.Transforms, New List(Of SymmetryTransform))
            If transform Is Nothing Then Continue For
            Dim sources = If(transform.Sources, New List(Of MemberNode))
            Dim results = If(transform.Results, New List(Of MemberNode))
            Dim participants = If(transform.Participants, New List(Of MemberNode))
            ' The port lists are materialized with ToList here, while the ID, name, panel and
            ' number projections below are deferred LINQ queries that run only when they are
            ' enumerated.
            Dim topologicalSources = sources.Select(Function(item) DelegateCache.Instance.GetEndpointPort(item)).ToList()
            Dim topologicalParticipants = participants.Select(Function(item) DelegateCache.Instance.GetEndpointPortAlt(item)).ToList()
            If operationKind = IFCMemberTopologyOperationKind.MoveConnection AndAlso transform.MoveConnection IsNot Nothing Then
                moveConnectionDistanceMillimeters = transform.MoveConnection.AbsoluteOffsetFromOriginalMillimeters
            End If

            ' Sources supply IDs and ports, results supply IDs, names, panel IDs and member
            ' numbers, and participants supply IDs and ports; each projection follows the order of
            ' its list.
            transforms.Add(New TopologyDescriptor(
                transform.SymmetryLane,
                transform.SymmetryGroupID,
                sources.Select(Function(item) DelegateCache.Instance.GetNodeId(item)),
                topologicalSources,
                results.Select(Function(item) DelegateCache.Instance.GetNodeIdAlt(item)),
                results.Select(Function(item) DelegateCache.Instance.GetNodeName(item)),
                results.Select(Function(item) DelegateCache.Instance.GetPanelId(item)),
                results.Select(Function(item) DelegateCache.Instance.GetMemberNum(item)),
                Nothing,
                participants.Select(Function(item) DelegateCache.Instance.GetNodeIdAlt2(item)),
                topologicalParticipants))
        Next

        Return ConnectionBuilder.CreateTopologyOperation(
            operationKind,
            historicalOperation.OperationGroupID,
            transforms,
            newMembers,
            moveConnectionDistanceMillimeters)
    End Function

    ''' <summary>
    ''' End maps to the end token; every other port value maps to the start token.
    ''' </summary>
    Private Shared Function PortToLookupString(port As IFCMemberTopologyPort) As String
        Return If(
            port = IFCMemberTopologyPort.End,
            ResourceStrings.EndPortToken(),
            ResourceStrings.StartPortToken())
    End Function

    ''' <summary>
    ''' Only a case-insensitive match of the end token gives End, so any other text, including
    ''' Nothing, parses as Start; Start and End therefore convert back and forth unchanged through
    ''' PortToLookupString.
    ''' </summary>
    Private Shared Function ParsePort(token As String) As IFCMemberTopologyPort
        Return If(String.Equals(token, ResourceStrings.EndPortToken(), StringComparison.OrdinalIgnoreCase), IFCMemberTopologyPort.End, IFCMemberTopologyPort.Start)
    End Function

    ''' <summary>
    ''' Captures ConnectionBuilder.CreateMemberData for each member under its TopologyNodeID; null
    ''' members and blank IDs are skipped, and null input gives an empty dictionary.
    ''' </summary>
    Private Shared Function BuildNodeSettingsByID(members As IEnumerable(Of AlreTor.Pat_IFC_Member)) As Dictionary(Of String, MemberDesignSettings)
        Dim settingsByNodeID = New Dictionary(Of String, MemberDesignSettings)(StringComparer.OrdinalIgnoreCase)
        For Each member In If(members, Enumerable.Empty(Of AlreTor.Pat_IFC_Member)())
            If member IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(member.TopologyNodeID) Then
                ' Indexer assignment means that when two members share an ID, ignoring case, the
                ' later member's data replaces the earlier one.
                settingsByNodeID(member.TopologyNodeID) = ConnectionBuilder.CreateMemberData(member)
            End If
        Next

        Return settingsByNodeID
    End Function

    ''' <summary>
    ''' Records the distinct topology node IDs of changed members, in first-seen order, into the
    ''' shared pending list.
    ''' </summary>
    Private Sub CollectPendingChangedNodeIDs(changedMembers As IEnumerable(Of AlreTor.Pat_IFC_Member))
        ' Cleared before the guard, so stale IDs are dropped even when nothing new is collected.
        _pendingIFCMemberTopologyChangedNodeIDs.Clear()
        If AppGlobals.ViewModel?.TowerIFCMembers IsNot Nothing AndAlso ConnectionBuilder.AnyHasUserTopologyPath(AppGlobals.ViewModel.TowerIFCMembers) Then
            ' IDs are ensured across the whole tower before any member's TopologyNodeID is read
            ' below.
            ConnectionBuilder.EnsureTopologyIds(AppGlobals.ViewModel.TowerIFCMembers)
            For Each member In If(changedMembers, Enumerable.Empty(Of AlreTor.Pat_IFC_Member)())
                ' The case-insensitive Contains check keeps IDs such as "N1" and "n1" from both
                ' being added.
                If member IsNot Nothing AndAlso
                        Not String.IsNullOrWhiteSpace(member.TopologyNodeID) AndAlso
                        Not _pendingIFCMemberTopologyChangedNodeIDs.Contains(member.TopologyNodeID, StringComparer.OrdinalIgnoreCase) Then
                    _pendingIFCMemberTopologyChangedNodeIDs.Add(member.TopologyNodeID)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns a copy of the seed dictionary in which every node reached from the given source IDs
    ''' through the replayed operations holds settings merged from that source's seed. The input
    ''' dictionary itself is never modified.
    ''' </summary>
    Private Shared Function PropagateReplayedSettings(
            designSeedsByNodeID As Dictionary(Of String, MemberDesignSettings),
            replayMembers As ImportBatch,
            sourceNodeIDs As IEnumerable(Of String)) As Dictionary(Of String, MemberDesignSettings)
        Dim replayLookup As New LookupContext(Nothing)
        ' Only the dictionary is new; its MemberDesignSettings values are the same references as
        ' in the input until they are replaced by merged copies.
        Dim clonedSeeds = New Dictionary(Of String, MemberDesignSettings)(If(designSeedsByNodeID, New Dictionary(Of String, MemberDesignSettings)), StringComparer.OrdinalIgnoreCase)
        ' Blank and duplicate source IDs are removed first, so each source is processed once.
        Dim normalizedSourceNodeIDs = If(sourceNodeIDs, Enumerable.Empty(Of String)()).
            Where(Function(nodeID) DelegateCache.Instance.IsNonWhitespace(nodeID)).
            Distinct(StringComparer.OrdinalIgnoreCase).
            ToList()
        ' With no sources or no replayed operations, the plain copy is returned.
        If normalizedSourceNodeIDs.Count = 0 OrElse replayMembers?.Operations Is Nothing Then
            Return clonedSeeds
        End If

        ' The map stored in PanelsByType is keyed by result node ID, and each value is the source
        ' ID list of the transform that produced that result; a result produced again by a later
        ' transform keeps only the later list.
        replayLookup.PanelsByType = New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        For Each operation In replayMembers.Operations
            For Each transform In If(operation.Transforms, New List(Of SymmetryTransform))
                Dim transformSourceNodeIDs = If(transform?.Sources, New List(Of MemberNode)).
                    Where(Function(item) DelegateCache.Instance.HasNodeId(item)).
                    Select(Function(item) DelegateCache.Instance.GetNodeIdAlt3(item)).
                    ToList()
                For Each result In If(transform?.Results, New List(Of MemberNode))
                    If result IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(result.NodeID) Then
                        replayLookup.PanelsByType(result.NodeID) = transformSourceNodeIDs
                    End If
                Next
            Next
        Next

        ' Each loop pass wraps the previous filter in a new ExclusionFilter, including passes
        ' whose source has no seed, and every filter shares the same replay lookup.
        Dim scopeFilter As ExclusionFilter = Nothing
        For Each sourceNodeID In normalizedSourceNodeIDs
            scopeFilter = New ExclusionFilter(scopeFilter)
            scopeFilter.PanelTypeIndex = replayLookup
            Dim sourceSeed As MemberDesignSettings = Nothing
            ' A source without its own seed has nothing to propagate.
            If designSeedsByNodeID Is Nothing OrElse Not designSeedsByNodeID.TryGetValue(sourceNodeID, sourceSeed) Then
                Continue For
            End If

            ' The filter's names are the terminal IDs reached from this source through the map;
            ' for a source that is no result key, that is the source alone.
            scopeFilter.PanelTypeNames = New HashSet(Of String)(ResolveDependentNodeIDs(sourceNodeID, scopeFilter.PanelTypeIndex.PanelsByType, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)), StringComparer.OrdinalIgnoreCase)
            ' Merging reads each target's original seed from the input dictionary, not from the
            ' copy, so a node matched by several sources gets the last source's merge over its
            ' original settings.
            For Each resultNodeID In designSeedsByNodeID.Keys.Where(AddressOf scopeFilter.MatchesAnyName).ToList()
                clonedSeeds(resultNodeID) = MergeNodeSettings(sourceSeed, designSeedsByNodeID(resultNodeID))
            Next

            ' The walk merges onto seeds already in the copy, so its changes can build on earlier
            ' sources' results.
            PropagateToConnectedNodes(sourceNodeID, sourceSeed, scopeFilter.PanelTypeIndex.PanelsByType, clonedSeeds, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
        Next

        Return clonedSeeds
    End Function

    ''' <summary>
    ''' Builds a new settings object from the source seed, except that backmark and viewer
    ''' visibility come from the fallback seed when one exists. When the source is Nothing, the
    ''' fallback itself is returned, and that may be Nothing.
    ''' </summary>
    Private Shared Function MergeNodeSettings(sourceSeed As MemberDesignSettings, fallbackSeed As MemberDesignSettings) As MemberDesignSettings
        If sourceSeed Is Nothing Then
            Return fallbackSeed
        End If

        Dim clonedSeed As New MemberDesignSettings()
        ' Uses the Clone result of the source's design group data rather than its reference, or
        ' Nothing when the source has none.
        clonedSeed.DesignGroupData = sourceSeed.DesignGroupData?.Clone()
        clonedSeed.FlangeDirection = sourceSeed.FlangeDirection
        clonedSeed.IsAutoAxisEndOffsetEnabled = sourceSeed.IsAutoAxisEndOffsetEnabled
        clonedSeed.IsAutoAxisStartOffsetEnabled = sourceSeed.IsAutoAxisStartOffsetEnabled
        clonedSeed.IsAutoEndThicknessOffsetEnabled = sourceSeed.IsAutoEndThicknessOffsetEnabled
        clonedSeed.IsAutoStartThicknessOffsetEnabled = sourceSeed.IsAutoStartThicknessOffsetEnabled
        ' Backmark and viewer visibility belong to the target node, so they are kept from the
        ' fallback and taken from the source only when there is no fallback.
        clonedSeed.IsBackmarkEnabled = If(fallbackSeed IsNot Nothing, fallbackSeed.IsBackmarkEnabled, sourceSeed.IsBackmarkEnabled)
        clonedSeed.IsFlangeABSwapped = sourceSeed.IsFlangeABSwapped
        clonedSeed.IsHiddenInViewer = If(fallbackSeed IsNot Nothing, fallbackSeed.IsHiddenInViewer, sourceSeed.IsHiddenInViewer)
        clonedSeed.IsHorizontalFlangeDown = sourceSeed.IsHorizontalFlangeDown
        clonedSeed.IsHorizontalFlangeDownUserDefined = sourceSeed.IsHorizontalFlangeDownUserDefined
        clonedSeed.Material = sourceSeed.Material
        clonedSeed.UIAngleSection = sourceSeed.UIAngleSection
        clonedSeed.UIAxisEndOffset = sourceSeed.UIAxisEndOffset
        clonedSeed.UIAxisStartOffset = sourceSeed.UIAxisStartOffset
        clonedSeed.UIEndThicknessOffset = sourceSeed.UIEndThicknessOffset
        clonedSeed.UIFlangeDirection = sourceSeed.UIFlangeDirection
        clonedSeed.UIStartThicknessOffset = sourceSeed.UIStartThicknessOffset
        Return clonedSeed
    End Function

    ''' <summary>
    ''' Depth-first walk from a node through the IDs listed for it in the map, writing a merge of
    ''' the same original source seed onto every node reached.
    ''' </summary>
    Private Shared Sub PropagateToConnectedNodes(
            sourceNodeID As String,
            sourceSeed As MemberDesignSettings,
            sourceNodesByResultNodeID As IDictionary(Of String, List(Of String)),
            clonedSeedsByNodeID As IDictionary(Of String, MemberDesignSettings),
            visitedNodeIDs As HashSet(Of String))
        ' One visited set is shared by all branches, so each node is expanded at most once per
        ' walk and cycles end; blank IDs stop the walk.
        If String.IsNullOrWhiteSpace(sourceNodeID) OrElse Not visitedNodeIDs.Add(sourceNodeID) Then
            Return
        End If

        Dim resultNodeIDs As List(Of String) = Nothing
        If sourceNodesByResultNodeID.TryGetValue(sourceNodeID, resultNodeIDs) AndAlso resultNodeIDs IsNot Nothing Then
            For Each resultNodeID In resultNodeIDs
                Dim fallbackSeed As MemberDesignSettings = Nothing
                clonedSeedsByNodeID.TryGetValue(resultNodeID, fallbackSeed)
                ' A node with no existing entry receives a merge with no fallback, so it takes
                ' backmark and visibility from the source seed.
                clonedSeedsByNodeID(resultNodeID) = MergeNodeSettings(sourceSeed, fallbackSeed)
                PropagateToConnectedNodes(resultNodeID, sourceSeed, sourceNodesByResultNodeID, clonedSeedsByNodeID, visitedNodeIDs)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Captures the window, replay state, members and canonical set in a LoadClosure, whose
    ''' ApplyMembers method is handed to ConnectionBuilder.RunWithOffsetRestore along with the same
    ''' members.
    ''' </summary>
    Private Sub QueueTopologyReplay(replayState As LiveReplayState, members As IEnumerable(Of AlreTor.Pat_IFC_Member), canonicalSet As CanonicalMemberSet)
        Dim loadScope As New LoadClosure()
        loadScope._owner = Me
        loadScope._replayState = replayState
        loadScope._members = members
        loadScope._key = canonicalSet
        ConnectionBuilder.RunWithOffsetRestore(loadScope._members, New Action(AddressOf loadScope.ApplyMembers), False)
    End Sub

    ''' <summary>
    ''' Builds the result-to-source map from the snapshot's topology operations and pushes its live
    ''' input settings onto the current tower members through that map.
    ''' </summary>
    Private Sub PopulateLiveDependencies(snapshot As LiveReplayState)
        If snapshot?.LiveInputSnapshots Is Nothing OrElse snapshot.LiveInputSnapshots.Count = 0 Then
            Return
        End If

        ' Same mapping as in PropagateReplayedSettings: a result ID produced again by a later
        ' transform keeps only the later transform's source list.
        Dim sourceNodesByResultNodeID = New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
        For Each operation In snapshot.TopologySnapshot.Operations
            For Each transform In If(operation.Transforms, New List(Of SymmetryTransform))
                Dim sourceNodeIDs = If(transform?.Sources, New List(Of MemberNode)).
                    Where(Function(item) DelegateCache.Instance.IsNonNullNode(item)).
                    Select(Function(item) DelegateCache.Instance.GetNodeIdAlt4(item)).
                    ToList()
                For Each result In If(transform?.Results, New List(Of MemberNode))
                    If result IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(result.NodeID) Then
                        sourceNodesByResultNodeID(result.NodeID) = sourceNodeIDs
                    End If
                Next
            Next
        Next

        ' The live input snapshots serve as the settings keyed by node ID.
        ApplySettingsAcrossDependencies(snapshot.LiveInputSnapshots, sourceNodesByResultNodeID, AppGlobals.ViewModel.TowerIFCMembers)
    End Sub

    ''' <summary>
    ''' Applies each seed to the current members found at the terminal IDs reached from its key. For
    ''' example, with map {C: [B], B: [A]}, the seed for C is applied to the member whose ID is A.
    ''' If several seeds reach the same member, the last one enumerated is applied last.
    ''' </summary>
    Private Shared Sub ApplySettingsAcrossDependencies(
            designSeedsByNodeID As IDictionary(Of String, MemberDesignSettings),
            sourceNodesByResultNodeID As IDictionary(Of String, List(Of String)),
            currentMembers As IEnumerable(Of AlreTor.Pat_IFC_Member))
        If designSeedsByNodeID Is Nothing OrElse designSeedsByNodeID.Count = 0 Then
            Return
        End If

        Dim currentMembersByNodeID = BuildMemberLookupByNodeID(currentMembers)
        For Each designSeed In designSeedsByNodeID
            ' Each seed gets a fresh visited set so that walks for different seeds do not block
            ' one another.
            For Each targetNodeID In ResolveDependentNodeIDs(designSeed.Key, sourceNodesByResultNodeID, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))
                Dim targetMember As AlreTor.Pat_IFC_Member = Nothing
                If currentMembersByNodeID.TryGetValue(targetNodeID, targetMember) Then
                    ConnectionBuilder.ApplyMemberData(designSeed.Value, targetMember, False)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Follows the map from a node to the IDs listed for it, recursively, and returns the set of
    ''' IDs that have no entry. For example, with map {C: [B], B: [A]}, "C" resolves to {A}, while
    ''' "A" or an unmapped "X" resolves to itself.
    ''' </summary>
    Private Shared Function ResolveDependentNodeIDs(
            nodeID As String,
            sourceNodesByResultNodeID As IDictionary(Of String, List(Of String)),
            visitedNodeIDs As HashSet(Of String)) As IEnumerable(Of String)
        ' A blank ID or one already on the current path yields nothing, which ends cycles.
        If String.IsNullOrWhiteSpace(nodeID) OrElse Not visitedNodeIDs.Add(nodeID) Then
            Return Enumerable.Empty(Of String)()
        End If

        Dim resultNodeIDs As List(Of String) = Nothing
        If Not sourceNodesByResultNodeID.TryGetValue(nodeID, resultNodeIDs) OrElse
                resultNodeIDs Is Nothing OrElse
                Not resultNodeIDs.Any() Then
            ' A node with no entry or an empty list is itself a terminal.
            Return New String() {nodeID}
        End If

        Dim targetNodeIDs As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each resultNodeID In resultNodeIDs
            ' Each branch gets its own copy of the visited set, so a node reached along two
            ' separate branches is still resolved on both; the result set removes the duplicate.
            For Each targetNodeID In ResolveDependentNodeIDs(
                    resultNodeID,
                    sourceNodesByResultNodeID,
                    New HashSet(Of String)(visitedNodeIDs, StringComparer.OrdinalIgnoreCase))
                targetNodeIDs.Add(targetNodeID)
            Next
        Next

        Return targetNodeIDs
    End Function

    ''' <summary>
    ''' Indexes members by TopologyNodeID, ignoring case.
    ''' </summary>
    Private Shared Function BuildMemberLookupByNodeID(members As IEnumerable(Of AlreTor.Pat_IFC_Member)) As IDictionary(Of String, AlreTor.Pat_IFC_Member)
        Dim lookup = New Dictionary(Of String, AlreTor.Pat_IFC_Member)(StringComparer.OrdinalIgnoreCase)
        ' IDs are ensured before they are read, so members without an ID can still be indexed once
        ' one is assigned.
        ConnectionBuilder.EnsureTopologyIds(members)

        For Each member In If(members, Enumerable.Empty(Of AlreTor.Pat_IFC_Member)())
            ' On duplicate IDs the first member is kept, whereas BuildNodeSettingsByID keeps the
            ' last.
            If member Is Nothing OrElse String.IsNullOrWhiteSpace(member.TopologyNodeID) OrElse lookup.ContainsKey(member.TopologyNodeID) Then
                Continue For
            End If

            lookup.Add(member.TopologyNodeID, member)
        Next

        Return lookup
    End Function

    ''' <summary>
    ''' Indexes the members by node ID and hands them, with all angle profiles, to the input
    ''' session's ApplyMemberUpdates for the named variant, passing force through.
    ''' </summary>
    Private Sub SubmitVariantMembers(variantName As String, members As IEnumerable(Of AlreTor.Pat_IFC_Member), Optional force As Boolean = False)
        Dim canonicalMembersByNodeID = BuildMemberLookupByNodeID(members)
        _mirilioInputSession.ApplyMemberUpdates(variantName, canonicalMembersByNodeID, AppGlobals.ViewModel.AllAngleProfilesList, True, force)
    End Sub

    ''' <summary>
    ''' Applies the seed for each member's TopologyNodeID where one exists; members without an ID
    ''' are skipped because IDs are not ensured here.
    ''' </summary>
    Private Shared Sub ApplyNodeSettingsToMembers(designSeedsByNodeID As IDictionary(Of String, MemberDesignSettings), members As IEnumerable(Of AlreTor.Pat_IFC_Member), Optional preserveExplicitDimensions As Boolean = False)
        If designSeedsByNodeID Is Nothing OrElse designSeedsByNodeID.Count = 0 Then
            Return
        End If

        For Each member In If(members, Enumerable.Empty(Of AlreTor.Pat_IFC_Member)())
            If member Is Nothing OrElse String.IsNullOrWhiteSpace(member.TopologyNodeID) Then
                Continue For
            End If

            Dim designSeed As MemberDesignSettings = Nothing
            If designSeedsByNodeID.TryGetValue(member.TopologyNodeID, designSeed) Then
                ConnectionBuilder.ApplyMemberData(designSeed, member, preserveExplicitDimensions)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the ParticipantStore for a variant, creating and storing one on first request so
    ''' that later calls share the same instance.
    ''' </summary>
    Private Function GetOrCreateReplayContext(variantName As String) As ParticipantStore
        Dim replayContext As ParticipantStore = Nothing
        ' A Nothing variant name is stored under the default variant key.
        If Not _ifcMemberTopologyReplayContextsByVariant.TryGetValue(If(variantName, ResourceStrings.DefaultVariantKey()), replayContext) Then
            replayContext = New ParticipantStore()
            _ifcMemberTopologyReplayContextsByVariant(If(variantName, ResourceStrings.DefaultVariantKey())) = replayContext
        End If

        Return replayContext
    End Function

    ''' <summary>
    ''' Replaces the cached canonical list for a variant with the non-null members that the
    ''' DelegateCache check accepts, or removes the entry when members is Nothing.
    ''' </summary>
    Private Sub SetCanonicalMembers(variantName As String, members As IEnumerable(Of AlreTor.Pat_IFC_Member))
        If members Is Nothing Then
            _ifcMemberTopologyCanonicalMembersByVariant.Remove(If(variantName, ResourceStrings.DefaultVariantKey()))
            Return
        End If

        ' ToList stores a separate list, so later changes to the source collection do not change
        ' which members are cached, though the member objects are shared.
        _ifcMemberTopologyCanonicalMembersByVariant(If(variantName, ResourceStrings.DefaultVariantKey())) =
            members.Where(Function(member) DelegateCache.Instance.IsMemberNonNull(member)).ToList()
    End Sub

    ''' <summary>
    ''' Caches a snapshot of the tower members only when the variant has no entry yet; an existing
    ''' entry is never refreshed here and is changed only through SetCanonicalMembers.
    ''' </summary>
    Private Sub EnsureCanonicalMembers(variantName As String)
        ' Unlike SetCanonicalMembers and GetOrCreateReplayContext, the variant name is used as
        ' given here, with no default-key substitution.
        If AppGlobals.ViewModel?.TowerIFCMembers IsNot Nothing AndAlso Not _ifcMemberTopologyCanonicalMembersByVariant.ContainsKey(variantName) Then
            Dim towerMembers As PatGen.ObservableCollectionFast(Of AlreTor.Pat_IFC_Member) = AppGlobals.ViewModel.TowerIFCMembers
            Dim canonicalMembers = towerMembers.Where(Function(member) DelegateCache.Instance.IsMemberNonNullAlt(member)).ToList()
            ConnectionBuilder.EnsureTopologyIds(canonicalMembers)
            _ifcMemberTopologyCanonicalMembersByVariant(variantName) = canonicalMembers
        End If
    End Sub

    ''' <summary>
    ''' Returns the cached list itself, so changes made by a caller affect the cache, or Nothing
    ''' when the variant has no entry.
    ''' </summary>
    Private Function GetCanonicalMembers(variantName As String) As List(Of AlreTor.Pat_IFC_Member)
        Dim canonicalMembers As List(Of AlreTor.Pat_IFC_Member) = Nothing
        If _ifcMemberTopologyCanonicalMembersByVariant.TryGetValue(variantName, canonicalMembers) Then
            Return canonicalMembers
        End If

        Return Nothing
    End Function

End Class
End Namespace
