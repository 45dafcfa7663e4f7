' Rebuilds the tower's IFC member model and derives the data that later incremental updates rely
' on. AssignMemberNames walks the tower members in list order and names each one from matched PLS
' member info or from the last matched name. RebuildTowerModel runs the fixed rebuild sequence and
' reports progress through an optional callback. BuildDependencyGraph and its helpers record which
' members depend on which through connections, geometry owners, back-to-back pairs, offset sources
' and equalizers, and UpdateIncrementalContext stores that graph with signatures of the current
' settings and topology. If a rebuild fails, the captured topology state is restored and the error
' is passed on.
Imports Fluent
Imports MemberTopology
Imports AlreTor
Imports RuleCatalog

Namespace BelneRex
Partial Public Class MainWindow
    Inherits RibbonWindow


    ''' <summary>
    ''' Names every tower member in one ordered pass, so the result depends on list order. Members
    ''' with matching info take its PLSName plus the primary suffix and its design group data.
    ''' Members whose name contains ReferenceMemberNameA are only remembered as references. Every
    ''' other member copies the design group data of the member just before it and is named from the
    ''' most recent PLSName with an end suffix. An unmatched, non-reference member at index 0 has no
    ''' predecessor, so the lookup at i - 1 throws and the outer handler logs it and rethrows.
    ''' </summary>
    Private Sub AssignMemberNames(memberInfos As List(Of MainViewModel.MemberInfo))
        Dim i As Integer = 0
        Dim info As MainViewModel.MemberInfo
        Dim isFourMemberCorner As Boolean
        Dim namingState As String
        Dim refMemberA, refMemberB, refMemberC, refMemberD As Pat_IFC_Member
        Dim lastPlsName As String
        Dim lastIndex As Integer
        Dim match As MemberInfoMatch = Nothing
        Try
            ' State carried across iterations: namingState moves from None to Grouped at the first
            ' matched member whose class contains the grouped key, then to AfterGroup at the next
            ' matched member whose class does not. The four reference slots and lastPlsName keep
            ' their values until they are overwritten.
            isFourMemberCorner = False
            namingState = ResourceStrings.NamingStateNone()
            refMemberA = Nothing
            refMemberB = Nothing
            refMemberC = Nothing
            refMemberD = Nothing
            lastPlsName = Nothing
            ' An empty member list gives lastIndex = -1, so the loop body never runs.
            lastIndex = AppGlobals.ViewModel.TowerIFCMembers.Count - 1
            For i = 0 To lastIndex
                ' Each iteration uses a new match object whose _target is the current member, and
                ' its predicate methods serve the FirstOrDefault lookups below.
                match = New MemberInfoMatch(match)
                match._target = AppGlobals.ViewModel.TowerIFCMembers(i)
                match._target.Material = ResourceStrings.DefaultMaterial()
                info = memberInfos.FirstOrDefault(AddressOf match.MatchesMemberInfo)
                If info IsNot Nothing Then
                    ' InStr returns a position, and And with a Boolean works bitwise: a found key
                    ' (position > 0) And True (-1) stays nonzero, while False (0) forces 0. The
                    ' branch therefore fires only when the key is present and the state is still
                    ' None.
                    If InStr(match._target.MClass, ResourceStrings.GroupedClassKey()) And (namingState = ResourceStrings.NamingStateNone()) Then
                        namingState = ResourceStrings.NamingStateGrouped()
                    ElseIf InStr(match._target.MClass, ResourceStrings.GroupedClassKey()) = 0 And namingState = ResourceStrings.NamingStateGrouped() Then
                        namingState = ResourceStrings.NamingStateAfterGroup()
                    End If
                    match._target.Name = info.PLSName & ResourceStrings.PrimaryNameSuffix()
                    lastPlsName = info.PLSName
                    match._target.DesignGroupData = info.DesignGroupData
                    ' The inner Or of two InStr positions is nonzero when either the grouped key
                    ' or the arm key appears in MClass. isFourMemberCorner is set only for corner
                    ' panels and then holds for the rest of the pass until another corner member
                    ' resets it.
                    If (match._target.PanelID.Contains(ResourceStrings.CornerPanelKeyA()) Or match._target.PanelID.Contains(ResourceStrings.CornerPanelKeyB())) AndAlso (InStr(match._target.MClass, ResourceStrings.GroupedClassKey()) Or InStr(match._target.MClass, ResourceStrings.ArmClassKey())) <> 0 Then
                        isFourMemberCorner = (info.MembersCount = 4)
                    End If
                    ' While the state is Grouped, each matched member pushes its design group data
                    ' to every reference member recorded so far.
                    If namingState = ResourceStrings.NamingStateGrouped() Then
                        If refMemberA IsNot Nothing Then
                            refMemberA.DesignGroupData = match._target.DesignGroupData
                        End If
                        If refMemberB IsNot Nothing Then
                            refMemberB.DesignGroupData = match._target.DesignGroupData
                        End If
                        If refMemberC IsNot Nothing Then
                            refMemberC.DesignGroupData = match._target.DesignGroupData
                        End If
                        If refMemberD IsNot Nothing Then
                            refMemberD.DesignGroupData = match._target.DesignGroupData
                        End If
                    End If
                ElseIf InStr(match._target.Name, ResourceStrings.ReferenceMemberNameA()) <> 0 Then
                    If match._target.Name = ResourceStrings.ReferenceMemberNameA() Then
                        refMemberA = AppGlobals.ViewModel.TowerIFCMembers(i)
                    ElseIf match._target.Name = ResourceStrings.ReferenceMemberNameB() Then
                        refMemberB = AppGlobals.ViewModel.TowerIFCMembers(i)
                    ElseIf match._target.Name = ResourceStrings.ReferenceMemberNameC() Then
                        refMemberC = AppGlobals.ViewModel.TowerIFCMembers(i)
                    ElseIf match._target.Name = ResourceStrings.ReferenceMemberNameD() Then
                        refMemberD = AppGlobals.ViewModel.TowerIFCMembers(i)
                    End If
                Else
                    Try
                        ' Inherits design groups from the previous list entry, which is either a
                        ' matched member or an earlier inherited one.
                        match._target.DesignGroupData = AppGlobals.ViewModel.TowerIFCMembers(i - 1).DesignGroupData
                    Catch ex As Exception
                        Throw ex
                    End Try
                    ' Within the parentheses, And binds before Or: (side panel A and key C) or
                    ' (side panel B and key B), and this is tested only for four-member corners.
                    ' InStr Or Boolean is nonzero when key A is found or the corner condition
                    ' holds, so either case selects end suffix A.
                    If InStr(match._target.MemberNum, ResourceStrings.MemberNumKeyA()) Or (isFourMemberCorner And (match._target.PanelID.Contains(ResourceStrings.SidePanelKeyA()) And match._target.MemberNum.Contains(ResourceStrings.MemberNumKeyC()) Or match._target.PanelID.Contains(ResourceStrings.SidePanelKeyB()) And match._target.MemberNum.Contains(ResourceStrings.MemberNumKeyB()))) Then
                        ' The reference members are updated only while the state is Grouped.
                        ' Suffix A updates D, suffix B updates B, and suffix C updates C.
                        If namingState = ResourceStrings.NamingStateGrouped() And refMemberD IsNot Nothing Then
                            refMemberD.DesignGroupData = match._target.DesignGroupData
                        End If
                        match._target.Name = lastPlsName & ResourceStrings.EndNameSuffixA()
                    ElseIf InStr(match._target.MemberNum, ResourceStrings.MemberNumKeyB()) <> 0 Then
                        If namingState = ResourceStrings.NamingStateGrouped() And refMemberB IsNot Nothing Then
                            refMemberB.DesignGroupData = match._target.DesignGroupData
                        End If
                        match._target.Name = lastPlsName & ResourceStrings.EndNameSuffixB()
                    ElseIf match._target.PanelID.Contains(ResourceStrings.SidePanelKeyA()) And isFourMemberCorner Then
                        ' Side panel A members of a four-member corner that matched none of the
                        ' earlier key tests take their name from a second info lookup. That lookup
                        ' also replaces lastPlsName and the design group data used by the members
                        ' that follow.
                        Dim variantInfo As MainViewModel.MemberInfo = memberInfos.FirstOrDefault(AddressOf match.MatchesPanelVariantA)
                        match._target.Name = variantInfo.PLSName & ResourceStrings.EndNameSuffixB()
                        lastPlsName = variantInfo.PLSName
                        match._target.DesignGroupData = variantInfo.DesignGroupData
                    ElseIf InStr(match._target.MemberNum, ResourceStrings.MemberNumKeyC()) <> 0 Then
                        If namingState = ResourceStrings.NamingStateGrouped() And refMemberC IsNot Nothing Then
                            refMemberC.DesignGroupData = match._target.DesignGroupData
                        End If
                        match._target.Name = lastPlsName & ResourceStrings.EndNameSuffixC()
                    ElseIf match._target.PanelID.Contains(ResourceStrings.SidePanelKeyB()) And isFourMemberCorner Then
                        Dim otherVariantInfo As MainViewModel.MemberInfo = memberInfos.FirstOrDefault(AddressOf match.MatchesPanelVariantB)
                        match._target.Name = otherVariantInfo.PLSName & ResourceStrings.EndNameSuffixC()
                        lastPlsName = otherVariantInfo.PLSName
                        match._target.DesignGroupData = otherVariantInfo.DesignGroupData
                    Else
                        ' A member that fits none of the naming rules stops the whole pass. The
                        ' message names its class, member number and panel.
                        Throw New Exception(String.Format(ResourceStrings.UnmatchedMemberFormat(), match._target.MClass, match._target.MemberNum, match._target.PanelID, ResourceStrings.MessageSuffix()))
                    End If
                End If
                ' Flange side comes from the quadrant of the member's start-to-end direction, and
                ' auxiliary arms use the mirrored mapping. For example, quadrant 1 gives side A
                ' for a normal arm and side B for an auxiliary arm, and quadrant 2 gives C or D in
                ' the same way. Any other quadrant value leaves FlangeSymmetrySide unchanged.
                If match._target.MClass = ResourceStrings.ArmClassKey() Or match._target.MClass = ResourceStrings.SecondArmClassKey() Then
                    Dim quadrant As Integer = Pat_Math.Get2DQuadrant(match._target.StartX, match._target.StartY, match._target.EndX, match._target.EndY)
                    If Not match._target.IsAuxilaryArm And quadrant = 1 Or match._target.IsAuxilaryArm And quadrant = 4 Then
                        match._target.FlangeSymmetrySide = ResourceStrings.FlangeSideA()
                    ElseIf Not match._target.IsAuxilaryArm And quadrant = 4 Or match._target.IsAuxilaryArm And quadrant = 1 Then
                        match._target.FlangeSymmetrySide = ResourceStrings.FlangeSideB()
                    ElseIf Not match._target.IsAuxilaryArm And quadrant = 2 Or match._target.IsAuxilaryArm And quadrant = 3 Then
                        match._target.FlangeSymmetrySide = ResourceStrings.FlangeSideC()
                    ElseIf Not match._target.IsAuxilaryArm And quadrant = 3 Or match._target.IsAuxilaryArm And quadrant = 2 Then
                        match._target.FlangeSymmetrySide = ResourceStrings.FlangeSideD()
                    End If
                End If
            Next
        Catch ex As Exception
            ' i still holds the index of the member being processed, so the log names the member
            ' that failed.
            AppGlobals.LoggerFor(ResourceStrings.AssignNamesLogSource()).Error(ex, String.Format(ResourceStrings.AssignNamesErrorFormat(), AppGlobals.ViewModel.TowerIFCMembers(i).PanelID, AppGlobals.ViewModel.TowerIFCMembers(i).MemberNum, ResourceStrings.MessageSuffix(), ex.Message))
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds without progress reporting, and logs any failure instead of passing it to the
    ''' caller.
    ''' </summary>
    Public Sub SetMemberProperties()
        Try
            RebuildTowerModel(Nothing, Nothing)
        Catch ex As Exception
            AppGlobals.LoggerFor(ResourceStrings.SetMemberPropertiesLogSource()).Error(ex, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Requires a progress callback. Unlike SetMemberProperties, it lets rebuild failures reach the
    ''' caller.
    ''' </summary>
    Friend Sub RebuildWithProgress(progress As Action(Of Integer, String, String))
        If progress Is Nothing Then
            Throw New ArgumentNullException(ResourceStrings.ProgressParameterName())
        End If
        RebuildTowerModel(progress, Nothing)
    End Sub

    ''' <summary>
    ''' With no canonicalSet, the current topology is captured for replay. With one, the projection,
    ''' model input and member list are first replaced from that set and the replay state is derived
    ''' from it. The steps after that run in a fixed order: topology IDs, bolt parameters, resolver
    ''' and solver setup, dependency graph, replay, processing, mark numbers, splice joints, and
    ''' then the incremental context.
    ''' </summary>
    Private Sub RebuildTowerModel(progress As Action(Of Integer, String, String), Optional canonicalSet As CanonicalMemberSet = Nothing)
        Dim logContext As New LogContext()
        logContext._window = Me
        logContext._logger = Nothing
        Dim replayState As LiveReplayState
        ' When no callback is given, _logger stays Nothing and every ?.Invoke below is skipped.
        ' The integers passed to it are progress percentages: 2, 85, 92, 94 and 95.
        If progress IsNot Nothing Then
            Dim reporter As New ProgressReporter(progress)
            logContext._logger = AddressOf reporter.Report
        End If
        replayState = Nothing
        Try
            Dim scope As New RebuildScope()
            scope._context = logContext
            If canonicalSet Is Nothing Then
                CaptureReplayState(replayState)
            Else
                RestoreProjection(canonicalSet, False)
                ToModelInput(canonicalSet)
                ReplaceTowerMembers(canonicalSet.CanonicalMembers)
                replayState = ToProjectionContext(canonicalSet)
            End If
            ' Topology IDs must exist before the resolver is built, and they are checked again
            ' before the incremental context serializes the topology.
            ConnectionBuilder.EnsureTopologyIds(AppGlobals.ViewModel.TowerIFCMembers)
            ApplyBoltParameters(AppGlobals.ViewModel.TowerIFCMembers)
            scope._context._logger?.Invoke(2, ResourceStrings.TopologyStepTitle(), ResourceStrings.TopologyStepDetail())
            Dim activeMembers As List(Of Pat_IFC_Member) = AppGlobals.ViewModel.TowerIFCMembers.Where(AddressOf DelegateCache.Instance.IsNotNullMember).ToList()
            ' The resolver sees only the filtered members. The solver is wired to it through
            ' callbacks and receives the flange clearance gap.
            scope._scope = New ConnectionResolver(activeMembers, AddressOf Pat_IFC_Member.ToMemberList, False)
            Dim solver As New OffsetSolver(scope._scope.TowerMembers, AddressOf scope.Resolve, AddressOf scope.GetOrderedMembers, scope._context._logger, AppGlobals.ViewModel.FlangeClearanceGap, AddressOf scope._scope.FindMemberByConnection, AddressOf scope._scope.GetMembersAt, Nothing)
            ' The Finally block logs the geometry pass diagnostics even if a reset throws.
            Try
                scope._scope.ResetPassCounts()
                solver.ResetGeometryPassReason()
            Finally
                LogIFCGeometryPassSummary(scope._scope.Diagnostics)
            End Try
            ' The graph is built before replay and passed to UpdateIncrementalContext, so it is
            ' not built a second time there.
            Dim dependencyGraph As MemberDependencyGraph = BuildDependencyGraph(scope._scope)
            Dim replayed As Boolean = TryReplayMemberTopology(replayState, scope._context._logger, canonicalSet)
            ' Bolt parameters are applied again after replay, before members are processed.
            ApplyBoltParameters(AppGlobals.ViewModel.TowerIFCMembers)
            scope._context._logger?.Invoke(85, ResourceStrings.ProcessStepTitle(), ResourceStrings.ProcessStepDetail())
            ProcessMembers(scope._context._logger, Nothing)
            scope._context._logger?.Invoke(92, ResourceStrings.MarkNumberStepTitle(), ResourceStrings.MarkNumberStepDetail())
            Pat_IFC_Member.AssignSylezaMark(AppGlobals.ViewModel.TowerIFCMembers, AppGlobals.ViewModel.FirstSylezaMarkNo)
            scope._context._logger?.Invoke(94, ResourceStrings.FinalizeStepTitle(), ResourceStrings.FinalizeStepDetail())
            Pat_IFC_Member.AssignSpliceJointToMember(AppGlobals.ViewModel.TowerIFCMembers)
            UpdateIncrementalContext(scope._scope, dependencyGraph)
            scope._context._logger?.Invoke(95, ResourceStrings.CompleteStepTitle(), ResourceStrings.CompleteStepDetail())
            ' Whether the replay succeeded decides what ClearStaleReplayState does with the
            ' captured state.
            ClearStaleReplayState(replayState, replayed)
        Catch ex As Exception
            ' On any failure the captured topology state is restored first, and Throw then
            ' rethrows the original exception with its stack trace.
            RestoreMemberTopologyState(replayState)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Stores a new incremental model together with signatures of the geometry settings, the
    ''' topology and the serialized projection, which are taken at the same moment. Failures are
    ''' never rethrown: whichever context is current at that point is invalidated with the error
    ''' message, and a warning is logged.
    ''' </summary>
    Private Sub UpdateIncrementalContext(resolver As ConnectionResolver, Optional graph As MemberDependencyGraph = Nothing)
        Try
            If resolver Is Nothing Then
                Throw New ArgumentNullException(ResourceStrings.ResolverParameterName())
            End If
            ' A graph passed in is reused. Otherwise one is built from the resolver.
            Dim dependencyGraph As MemberDependencyGraph = If(graph, BuildDependencyGraph(resolver))
            _MirilioIncrementalModelContext = New IncrementalModel(resolver.OrderedActiveMembers, dependencyGraph, resolver)
            _MirilioIncrementalSettingsSignature = CurrentGeometrySettingsSignature()
            _MirilioIncrementalTopologySignature = CurrentTopologySignature()
            ConnectionBuilder.EnsureTopologyIds(AppGlobals.ViewModel.TowerIFCMembers)
            _MirilioIncrementalProjectionSignature = IncrementalModel.SerializeTopology(AppGlobals.ViewModel.TowerIFCMembers)
        Catch ex As Exception
            If _MirilioIncrementalModelContext IsNot Nothing Then
                _MirilioIncrementalModelContext.Invalidate(ex.Message)
            End If
            AppGlobals.LoggerFor(ResourceStrings.IncrementalContextLogSource()).Warning(ResourceStrings.IncrementalContextWarningTemplate(), ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Every member from the resolver's ordered active list becomes a graph node. The
    ''' identity-based visited set limits owner, common-arm, offset and joined-group relations to
    ''' those members. Edges are added for raw connections, special surface anchors, logical
    ''' geometry owners and common arm bottoms. Atomic groups keep owner clusters, common points and
    ''' back-to-back pairs together, and the optional arm-top backmark edges are added only in IFC
    ''' connections mode.
    ''' </summary>
    Private Function BuildDependencyGraph(resolver As ConnectionResolver) As MemberDependencyGraph
        Dim scope As GraphBuildScope = Nothing
        scope = New GraphBuildScope(scope)
        scope._source = resolver
        If scope._source Is Nothing Then
            Throw New ArgumentNullException(ResourceStrings.GraphResolverParameterName())
        End If
        Dim graph As New MemberDependencyGraph()
        Dim orderedMembers As List(Of Pat_IFC_Member) = scope._source.OrderedActiveMembers
        ' Reference identity is used so that two distinct members that compare as equal stay
        ' separate nodes.
        scope._visited = New HashSet(Of Pat_IFC_Member)(orderedMembers, IdentityComparer(Of Pat_IFC_Member).Instance)
        Dim ownerClusters As Dictionary(Of Pat_IFC_Member, List(Of Pat_IFC_Member))
        For Each member As Pat_IFC_Member In orderedMembers
            graph.AddMember(member)
        Next
        ownerClusters = New Dictionary(Of Pat_IFC_Member, List(Of Pat_IFC_Member))(IdentityComparer(Of Pat_IFC_Member).Instance)
        For Each member As Pat_IFC_Member In orderedMembers
            AddRawConnectionEdges(graph, scope._source, member)
            AddSpecialSurfaceAnchorEdges(graph, member, scope._visited)
            Dim owner As Pat_IFC_Member = member.GetResolvedLogicalGeometryOwner()
            ' A member that is its own owner, or whose owner is outside the active set, gets no
            ' owner edge and joins no cluster.
            If owner IsNot Nothing AndAlso Not ReferenceEquals(owner, member) AndAlso scope._visited.Contains(owner) Then
                graph.AddEdge(owner, member, IFCMemberDependencyEdgeKind.LogicalGeometryOwner)
                Dim cluster As List(Of Pat_IFC_Member) = Nothing
                If Not ownerClusters.TryGetValue(owner, cluster) Then
                    ' Each cluster starts with its owner. For example, owner O with dependents M1
                    ' and M2 gives the cluster {O, M1, M2}.
                    cluster = New List(Of Pat_IFC_Member) From {owner}
                    ownerClusters.Add(owner, cluster)
                End If
                cluster.Add(member)
            End If
            If member.CommonArmBotMem IsNot Nothing AndAlso scope._visited.Contains(member.CommonArmBotMem) Then
                graph.AddEdge(member.CommonArmBotMem, member, IFCMemberDependencyEdgeKind.CommonArmBottom)
                graph.AddAtomicGroup(New List(Of Pat_IFC_Member) From {member.CommonArmBotMem, member}, IFCMemberDependencyGroupKind.CommonPoint)
            End If
        Next
        For Each cluster As List(Of Pat_IFC_Member) In ownerClusters.Values
            ' Distinct removes any repeated entries. Only clusters that still have more than one
            ' member become merge groups.
            Dim distinctMembers As List(Of Pat_IFC_Member) = cluster.Distinct(IdentityComparer(Of Pat_IFC_Member).Instance).ToList()
            If distinctMembers.Count > 1 Then
                graph.AddAtomicGroup(distinctMembers, IFCMemberDependencyGroupKind.MergeCluster)
            End If
        Next
        For Each connectedGroup As List(Of Pat_IFC_Member) In Pat_IFC_Member.FindJoinedMemberGroups(scope._source.TowerMembers, AddressOf scope.ConnectionsAtEnd)
            ' Joined groups are found from the resolver's full member list, so members outside the
            ' active set are dropped before the group is recorded.
            Dim connectedMembers As List(Of Pat_IFC_Member) = connectedGroup.Where(AddressOf scope.IsVisited).Distinct(IdentityComparer(Of Pat_IFC_Member).Instance).ToList()
            If connectedMembers.Count > 1 Then
                graph.AddConnectedMembers(connectedMembers)
            End If
        Next
        AddBackToBackEdges(graph, scope._source)
        AddOffsetSourceEdges(graph, orderedMembers, scope._visited)
        AddTowerGroupEdges(graph, scope._source, orderedMembers, scope._visited)
        If AppGlobals.ViewModel.IFC_ConnectionsMode Then
            ArmTopBackmarkAligner.AddArmTopBackmarkEdges(graph, scope._source)
        End If
        Return graph
    End Function

    ''' <summary>
    ''' Combines the connections stored at both member ends, with a null list treated as empty, with
    ''' those the resolver reports for the start (True) and end (False). Each resolved target other
    ''' than the member itself gets an edge from the target to the member.
    ''' </summary>
    Private Shared Sub AddRawConnectionEdges(graph As MemberDependencyGraph, resolver As ConnectionResolver, member As Pat_IFC_Member)
        Dim connections As IEnumerable(Of IFCMemConnect)
        If graph IsNot Nothing AndAlso resolver IsNot Nothing AndAlso member IsNot Nothing Then
            connections = If(DirectCast(member, Pat_Member).StartIFCMemConnect, New List(Of IFCMemConnect)()).Concat(If(DirectCast(member, Pat_Member).EndIFCMemConnect, New List(Of IFCMemConnect)())).Concat(resolver.GetConnections(member, True)).Concat(resolver.GetConnections(member, False))
            For Each connection As IFCMemConnect In connections
                Dim target As Pat_IFC_Member = resolver.FindMemberByConnection(connection)
                If target IsNot Nothing AndAlso Not ReferenceEquals(target, member) Then
                    graph.AddEdge(target, member, IFCMemberDependencyEdgeKind.RawConnectionTarget)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each end is checked against its own node and its own connections. Ends with no node are
    ''' skipped. A pair that IsBackToBackPair accepts at that node becomes one atomic group. The
    ''' same pair can be found again from the other member's side.
    ''' </summary>
    Private Shared Sub AddBackToBackEdges(graph As MemberDependencyGraph, resolver As ConnectionResolver)
        Dim memberEnds As List(Of Tuple(Of Pat_Node, IEnumerable(Of IFCMemConnect)))
        For Each member As Pat_IFC_Member In resolver.OrderedActiveMembers
            memberEnds = New List(Of Tuple(Of Pat_Node, IEnumerable(Of IFCMemConnect))) From {
                Tuple.Create(Of Pat_Node, IEnumerable(Of IFCMemConnect))(member.PG_StartNode, If(DirectCast(member, Pat_Member).StartIFCMemConnect, New List(Of IFCMemConnect)()).Concat(resolver.GetConnections(member, True))),
                Tuple.Create(Of Pat_Node, IEnumerable(Of IFCMemConnect))(member.PG_EndNode, If(DirectCast(member, Pat_Member).EndIFCMemConnect, New List(Of IFCMemConnect)()).Concat(resolver.GetConnections(member, False)))
            }
            For Each memberEnd As Tuple(Of Pat_Node, IEnumerable(Of IFCMemConnect)) In memberEnds
                If memberEnd.Item1 IsNot Nothing Then
                    For Each connection As IFCMemConnect In memberEnd.Item2
                        Dim other As Pat_IFC_Member = resolver.FindMemberByConnection(connection)
                        If other IsNot Nothing AndAlso member.IsBackToBackPair(other, memberEnd.Item1) Then
                            graph.AddAtomicGroup(New List(Of Pat_IFC_Member) From {member, other}, IFCMemberDependencyGroupKind.BackToBackPair)
                        End If
                    Next
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Runs only when TowerPanels is set. For each member that passes the class filter, it finds
    ''' the member's panel, the panel returned by FindPanelByPattern for that panel's ID, and the
    ''' same-side member in that panel. Here the edge runs from the member to its source, and the
    ''' two are also grouped atomically.
    ''' </summary>
    Private Sub AddOffsetSourceEdges(graph As MemberDependencyGraph, members As IEnumerable(Of Pat_IFC_Member), visited As HashSet(Of Pat_IFC_Member))
        Dim scope As OffsetScope = Nothing
        If TowerPanels IsNot Nothing Then
            For Each member As Pat_IFC_Member In members.Where(AddressOf DelegateCache.Instance.IsMemberOfClass)
                scope = New OffsetScope(scope)
                scope._member = member
                Dim panel As MainViewModel.PanelGrid = TowerPanels.FirstOrDefault(AddressOf scope.PanelIdContains)
                Dim sourcePanel As MainViewModel.PanelGrid = If(panel Is Nothing, Nothing, FindPanelByPattern(panel.PanelID))
                If sourcePanel?.IFC_Members IsNot Nothing Then
                    Dim sourceMember As Pat_IFC_Member = sourcePanel.IFC_Members.FirstOrDefault(AddressOf scope.IsSameSideMember)
                    If sourceMember IsNot Nothing AndAlso visited.Contains(sourceMember) Then
                        graph.AddEdge(scope._member, sourceMember, IFCMemberDependencyEdgeKind.OffsetSource)
                        graph.AddAtomicGroup(New List(Of Pat_IFC_Member) From {scope._member, sourceMember}, IFCMemberDependencyGroupKind.Other)
                    End If
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Equalizer dependencies come entirely from OffsetSolver.AddEqualizerDependencies, using the
    ''' resolver and the member list.
    ''' </summary>
    Private Shared Sub AddTowerGroupEdges(graph As MemberDependencyGraph, resolver As ConnectionResolver, members As IEnumerable(Of Pat_IFC_Member), visited As HashSet(Of Pat_IFC_Member))
        OffsetSolver.AddEqualizerDependencies(graph, resolver, members)
    End Sub

End Class
End Namespace
