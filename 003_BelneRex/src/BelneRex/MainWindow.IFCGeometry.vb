Imports System.Globalization
Imports MemberTopology
Imports AlreTor
Imports RuleCatalog

Namespace BelneRex
Partial Class MainWindow
    Inherits Fluent.RibbonWindow

    ' Purpose: Adds dependency edges from members that anchor a member's special-surface view.
    ' Inputs: Dependency graph, dependent member, and the set of members in scope.
    ' Outputs: Adds one edge per in-scope anchor member that differs from the dependent member.
    ' Failure behaviour: Returns immediately when the member has no special-surface anchors.
    Private Shared Sub AddSpecialSurfaceAnchorEdges(ByVal Graph As MemberDependencyGraph,
                                                    ByVal Member As Pat_IFC_Member,
                                                    ByVal ScopeMembers As HashSet(Of Pat_IFC_Member))
        ' A Nothing member or a member without anchors adds no edges.
        If Member?.SpecialSurfaceViewAnchors IsNot Nothing Then
            ' One visited set is shared by all three roots, so an anchor reachable from Point1 and
            ' Point2 is processed only once.
            Dim VisitedAnchors As New HashSet(Of SurfaceAnchors.SpecialSurfacePointAnchor)(IdentityComparer(Of SurfaceAnchors.SpecialSurfacePointAnchor).Instance)
            AddSpecialSurfaceAnchorEdges(Graph, Member, Member.SpecialSurfaceViewAnchors.Point1, ScopeMembers, VisitedAnchors)
            AddSpecialSurfaceAnchorEdges(Graph, Member, Member.SpecialSurfaceViewAnchors.Point2, ScopeMembers, VisitedAnchors)
            AddSpecialSurfaceAnchorEdges(Graph, Member, Member.SpecialSurfaceViewAnchors.Point3, ScopeMembers, VisitedAnchors)
        End If
    End Sub

    Private Shared Sub AddSpecialSurfaceAnchorEdges(ByVal Graph As MemberDependencyGraph,
                                                    ByVal Member As Pat_IFC_Member,
                                                    ByVal Anchor As SurfaceAnchors.SpecialSurfacePointAnchor,
                                                    ByVal ScopeMembers As HashSet(Of Pat_IFC_Member),
                                                    ByVal VisitedAnchors As HashSet(Of SurfaceAnchors.SpecialSurfacePointAnchor))
        ' The identity set stops the recursion on anchors that refer back to each other. It also
        ' makes an anchor shared between several roots contribute only once. Anchors that are
        ' equal but distinct instances are still each walked.
        If Anchor IsNot Nothing AndAlso VisitedAnchors.Add(Anchor) Then
            Dim AnchorMember As Pat_IFC_Member = If(Anchor.AnchorMember Is Nothing, Nothing, Anchor.AnchorMember.GetResolvedLogicalGeometryOwner())
            ' Only anchor members inside the scope get an edge, and a member never gets an edge to
            ' itself.
            If AnchorMember IsNot Nothing AndAlso ScopeMembers.Contains(AnchorMember) AndAlso Not Object.ReferenceEquals(AnchorMember, Member) Then
                Graph.AddEdge(AnchorMember, Member, IFCMemberDependencyEdgeKind.SpecialSurfaceAnchor)
            End If
            AddSpecialSurfaceAnchorEdges(Graph, Member, Anchor.FirstPoint, ScopeMembers, VisitedAnchors)
            AddSpecialSurfaceAnchorEdges(Graph, Member, Anchor.SecondPoint, ScopeMembers, VisitedAnchors)
            AddSpecialSurfaceAnchorEdges(Graph, Member, Anchor.Line1Start, ScopeMembers, VisitedAnchors)
            AddSpecialSurfaceAnchorEdges(Graph, Member, Anchor.Line1End, ScopeMembers, VisitedAnchors)
            AddSpecialSurfaceAnchorEdges(Graph, Member, Anchor.Line2Start, ScopeMembers, VisitedAnchors)
            AddSpecialSurfaceAnchorEdges(Graph, Member, Anchor.Line2End, ScopeMembers, VisitedAnchors)
        End If
    End Sub

    ' Purpose: Builds a signature of the view-model settings that affect IFC geometry.
    ' Inputs: None; reads the current view-model settings.
    ' Outputs: The settings joined in invariant culture.
    ' Failure behaviour: Has no side effects.
    Private Function CurrentGeometrySettingsSignature() As String
        ' Invariant culture keeps the signature stable across user locales, for example with
        ' decimal separators.
        Dim Culture As CultureInfo = CultureInfo.InvariantCulture
        ' The position of each value is part of the signature, so reordering or adding entries
        ' changes every signature produced.
        Return String.Join(Resources2.ResourceStrings.SignatureSeparator(), New String() {
            Convert.ToString(AppGlobals.ViewModel.IFC_ConnectionsMode, Culture),
            Convert.ToString(AppGlobals.ViewModel.ArmTipBendLength, Culture),
            Convert.ToString(AppGlobals.ViewModel.ArmTipPlateWidth, Culture),
            Convert.ToString(AppGlobals.ViewModel.PeakPlateWidth, Culture),
            Convert.ToString(AppGlobals.ViewModel.FlangeClearanceGap, Culture),
            Convert.ToString(AppGlobals.ViewModel.FirstSylezaMarkNo, Culture),
            AppGlobals.ViewModel.BoltParameterLibrary.Signature})
    End Function

    ' Purpose: Defines the shared orchestration order for full IFC topology and geometry refresh passes.
    ' Inputs: IFC transaction model, prepare-pass request snapshot, optional progress callback, and optional member-order override.
    ' Outputs: Rebuilt IFC topology, special-surface anchor relationships, IFC geometry, and post-geometry diagnostics.
    ' Failure behaviour: Propagates validation or builder errors from topology, prepare, or geometry runtimes.
    Private Function RefreshIFCGeometry(ByVal Model As ConnectionResolver,
                                        ByVal PrepareRequest As ProgressReport,
                                        ByVal ProgressIncrement As System.Action(Of Integer, String, String),
                                        Optional ByVal MemberOrder As IEnumerable(Of Pat_IFC_Member) = Nothing) As PassResult
        If Model Is Nothing Then Throw New ArgumentNullException(NameOf(Model))
        If PrepareRequest Is Nothing Then Throw New ArgumentNullException(NameOf(PrepareRequest))

        ' Null entries and repeated members are removed. Without MemberOrder, every tower member
        ' in model order is used.
        Dim OrderedMembers = If(MemberOrder, Model.TowerMembers).Where(Function(M) M IsNot Nothing).Distinct().ToList()
        ' Any supplied MemberOrder selects content mode, even an empty one. An empty one then
        ' scopes the reset, replay and geometry to no members.
        Dim ContentMode = MemberOrder IsNot Nothing
        Dim MemberScopeHash = New HashSet(Of Pat_IFC_Member)(OrderedMembers)
        ' MemberCount always counts every tower member, not just the scoped ones.
        Dim ConstructionReport As New PassResult With {.Reason = PrepareRequest.Reason, .MemberCount = Model.TowerMembers.Count}
        Dim TotalStopwatch = Stopwatch.StartNew()
        Dim LastProgressPercent As Integer = -1
        Dim LastProgressDetail = Resources2.ResourceStrings.DefaultText()
        Dim FullPreparationFellBack = False
        Dim FullPreparationFallbackMilliseconds As Long = 0
        Dim FailureStage = Resources2.ResourceStrings.ResetStage()
        Dim RestoredTopologySeedUnavailableReason = Resources2.ResourceStrings.DefaultText()
        Dim UseRestoredTopologySeed = False

        Dim TopologyProgress As System.Action(Of Integer, String, String) = Nothing
        If ProgressIncrement IsNot Nothing Then
            TopologyProgress = Sub(Percent As Integer, Header As String, Detail As String)
                                   ' A report is dropped only when both the percent and the detail
                                   ' repeat. LastProgressPercent starts at -1 and clamped percents
                                   ' are never negative, so the first report always passes.
                                   If Percent = LastProgressPercent AndAlso String.Equals(Detail, LastProgressDetail) Then Return
                                   LastProgressPercent = Percent
                                   LastProgressDetail = Detail
                                   ProgressIncrement(Percent, Header, Detail)
                               End Sub
        End If

        Try
            If PrepareRequest.PhysicalTopologyUnchanged Then
                ' For content-only edits, a successful seed replay skips the full
                ' topology rebuild and jumps straight to geometry. A seed failure
                ' promotes the run to a full topology rebuild before geometry.
                FailureStage = Resources2.ResourceStrings.SeedValidationStage()
                ' The seed is used only when the physical topology is unchanged and validation
                ' succeeds. Otherwise the reason text feeds the later error and fallback messages.
                UseRestoredTopologySeed = Model.TryValidate(RestoredTopologySeedUnavailableReason)
            End If

            ' Preserve-user-path commands should already supply a valid topology
            ' seed. Do not silently rebuild the whole tower here, because that would turn an edit such as
            ' sticker-group deletion into a full topology reset and hide the fact that the preserve-path
            ' prerequisite was not met.
            If PrepareRequest.PreserveUserTopologyPaths AndAlso Not PrepareRequest.PhysicalTopologyUnchanged Then
                ' Both preserve-path checks throw before any member state is reset, so the model
                ' is left exactly as it was. The failure is reported against the reset stage when
                ' no seed validation ran.
                Throw New InvalidOperationException(Resources2.ResourceStrings.PreservePathsRequireUnchangedTopology())
            End If

            If PrepareRequest.PreserveUserTopologyPaths AndAlso Not UseRestoredTopologySeed Then
                Throw New InvalidOperationException(String.Format(Resources2.ResourceStrings.SeedUnavailableFormat(), RestoredTopologySeedUnavailableReason).Trim())
            End If

            ' Reset stale derived geometry before rebuilding the topology and topology-ready member state.
            FailureStage = Resources2.ResourceStrings.ResetStage()
            Dim ResetStopwatch = Stopwatch.StartNew()
            Try
                PublishTopologyProgress(TopologyProgress, PrepareRequest.ProgressStart, PrepareRequest.ProgressEnd, 0, PrepareRequest.ProgressHeader, Resources2.ResourceStrings.ResetProgressText())
                For Each Member In OrderedMembers
                    Member.ResetAutomaticOffsets()
                Next
                CreateIFCSpecRowList(OrderedMembers)
            Finally
                ResetStopwatch.Stop()
                ' The reset time is recorded even when a member reset throws.
                ConstructionReport.ResetMilliseconds += ResetStopwatch.ElapsedMilliseconds
            End Try

            ConstructionReport.ResetMemberCount = OrderedMembers.Count
            FailureStage = Resources2.ResourceStrings.TopologyStage()

            Dim TopologyStopwatch = Stopwatch.StartNew()
            Try
                If UseRestoredTopologySeed Then
                    Try
                        PublishTopologyProgress(TopologyProgress, PrepareRequest.ProgressStart, PrepareRequest.ProgressEnd, 5, PrepareRequest.ProgressHeader, Resources2.ResourceStrings.SeedReplayProgressText())
                        ' Content mode commits only the scoped members. Full mode commits the
                        ' whole topology.
                        If ContentMode Then
                            Model.CommitRemovals(OrderedMembers)
                        Else
                            Model.CommitTopology()
                        End If
                        ConstructionReport.PreparationMode = IFCGeometryPreparationMode.RestoredTopologySeed
                        ConstructionReport.TopologyMemberCount = OrderedMembers.Count

                    Catch Ex As Exception
                        ' Content mode only covers the scoped members, so a failed replay cannot
                        ' widen into a full rebuild. The original exception is kept as the inner
                        ' exception.
                        If ContentMode Then
                            Throw New InvalidOperationException(Resources2.ResourceStrings.SeedReplayFailedMessage(), Ex)
                        End If

                        ' Record failed seed replay as completed timed work before discarding
                        ' partial child relationships and rebuilding the physical topology.
                        RestoredTopologySeedUnavailableReason = Ex.Message
                        Dim TopologySeedResetStopwatch = Stopwatch.StartNew()
                        Try
                            CreateIFCSpecRowList(Nothing)
                        Finally
                            TopologySeedResetStopwatch.Stop()
                            ConstructionReport.ResetMilliseconds += TopologySeedResetStopwatch.ElapsedMilliseconds
                            FullPreparationFallbackMilliseconds += TopologySeedResetStopwatch.ElapsedMilliseconds
                        End Try
                        ' This counts the second reset of every tower member, not just the scoped
                        ' ones.
                        ConstructionReport.ResetMemberCount += Model.TowerMembers.Count
                        FullPreparationFellBack = True
                        UseRestoredTopologySeed = False
                    End Try
                End If

                ' This is reached when no seed was attempted or when the seed replay failed in
                ' full mode.
                If Not UseRestoredTopologySeed Then
                    If ContentMode Then
                        Throw New InvalidOperationException(String.Format(Resources2.ResourceStrings.SeedRequiredFormat(), RestoredTopologySeedUnavailableReason).Trim())
                    End If

                    If PrepareRequest.PhysicalTopologyUnchanged Then
                        ConstructionReport.FallbackReason = RestoredTopologySeedUnavailableReason
                    End If

                    ' Model.Reset runs only after a seed path was attempted. A changed physical
                    ' topology goes straight to the full rebuild with no model reset here.
                    If PrepareRequest.PhysicalTopologyUnchanged Then
                        Model.Reset()
                        ConstructionReport.MemberCount = Model.TowerMembers.Count
                        ' This overwrites the earlier sums rather than adding to them. After a
                        ' failed seed replay every member has been reset twice, once by the
                        ' fallback spec-row rebuild and once by Model.Reset, so 400 members are
                        ' recorded as 800.
                        ConstructionReport.ResetMemberCount = Model.TowerMembers.Count * If(FullPreparationFellBack, 2, 1)
                    End If

                    ' Normal full preparation still consumes the full topology service
                    ' after unsafe or unrestorable recorded seed paths.
                    PublishTopologyProgress(TopologyProgress, PrepareRequest.ProgressStart, PrepareRequest.ProgressEnd, 5, PrepareRequest.ProgressHeader, Resources2.ResourceStrings.FullTopologyProgressText())
                    ' The full rebuild runs connect, then surface anchors, then slope angles, then
                    ' RebuildTopology. Stage progress rises through 5, 30 and 33.
                    ConnectIfcMembers(TopologyProgress, PrepareRequest.ProgressHeader, PrepareRequest.ProgressStart, PrepareRequest.ProgressEnd,
                                      ConstructionReport, Model, True)

                    PublishTopologyProgress(TopologyProgress, PrepareRequest.ProgressStart, PrepareRequest.ProgressEnd, 30, PrepareRequest.ProgressHeader, Resources2.ResourceStrings.SurfaceAnchorProgressText())
                    Pat_IFC_Member.BuildSpecialSurfaceAnchors(Model.TowerMembers)
                    PublishTopologyProgress(TopologyProgress, PrepareRequest.ProgressStart, PrepareRequest.ProgressEnd, 33, PrepareRequest.ProgressHeader, Resources2.ResourceStrings.SlopeProgressText())
                    ReassignSlopeAngles(TopologyProgress, Model, True)
                    Model.RebuildTopology()
                    ConstructionReport.PreparationMode = IFCGeometryPreparationMode.FullTopology
                    ConstructionReport.TopologyMemberCount = Model.TowerMembers.Count
                End If
            Finally
                TopologyStopwatch.Stop()
                ' ResetMilliseconds already holds the fallback reset time, so it is taken back out
                ' of the topology time to avoid counting it twice. For example, a 900 ms topology
                ' block with a 150 ms fallback reset records 750 ms here. Math.Max keeps the
                ' figure from going below zero.
                ConstructionReport.TopologyMilliseconds += Math.Max(0L, TopologyStopwatch.ElapsedMilliseconds - FullPreparationFallbackMilliseconds)
            End Try

            ' Refresh derived connection helpers and analytical geometry only after
            ' the validated topology structure is in place.
            CreateIFCSpecRowList(OrderedMembers)

            FailureStage = Resources2.ResourceStrings.GeometryStage()
            Dim GeometryStopwatch = Stopwatch.StartNew()
            ' Pass 0 is the first geometry build. Each solver callback increments the counter
            ' before rebuilding, so the later passes are numbered 1, 2 and so on.
            Dim GeometryPass = 0
            Try
                BuildIFCGeometryItems(Model, PrepareRequest, TopologyProgress,
                                      If(ContentMode, MemberScopeHash, Nothing), GeometryPass)
                If AppGlobals.ViewModel.IFC_ConnectionsMode Then
                    ConnectionSolver.SolveConnections(OrderedMembers,
                                                      AddressOf Model.FindMemberBySide,
                                                      AppGlobals.ViewModel.FlangeClearanceGap,
                                                      Sub()
                                                          GeometryPass += 1
                                                          BuildIFCGeometryItems(Model, PrepareRequest, TopologyProgress,
                                                                                If(ContentMode, MemberScopeHash, Nothing), GeometryPass)
                                                      End Sub)
                End If
                ' Preserve-topology refreshes may introduce bridge members after the
                ' initial reset loop above. Ensure those members receive parent
                ' initialisation before geometry rebuilds branch sight lines, otherwise
                ' teardown can fall back to an uninitialised sight-line list.
                If ContentMode AndAlso PrepareRequest.PreserveUserTopologyPaths Then
                    ' These are tower members outside the scope, such as bridge members added
                    ' after the reset loop. This step only runs in content mode with preserved
                    ' paths.
                    Dim InitialisedTopologyMembers = Model.TowerMembers.
                        Where(Function(Member) Not MemberScopeHash.Contains(Member)).
                        ToList()

                    If InitialisedTopologyMembers.Any Then Model.CommitRemovals(InitialisedTopologyMembers)
                End If

                If PrepareRequest.PreserveUserTopologyPaths Then
                    ' The finalise stage is only entered when user topology paths are preserved.
                    FailureStage = Resources2.ResourceStrings.FinaliseStage()
                    Model.ApplyTopologyCuts(If(ContentMode, MemberScopeHash, Nothing))
                End If

                PublishTopologyProgress(TopologyProgress, PrepareRequest.ProgressStart, PrepareRequest.ProgressEnd, 100, PrepareRequest.ProgressHeader, Resources2.ResourceStrings.CompleteProgressText())
            Finally
                GeometryStopwatch.Stop()
                ConstructionReport.GeometryMilliseconds += GeometryStopwatch.ElapsedMilliseconds
            End Try

            ' Content mode counts the scoped members. Full mode counts every active member.
            ConstructionReport.GeometryMemberCount += If(ContentMode, OrderedMembers.Count, Model.OrderedActiveMembers.Count)
            ConstructionReport.Succeeded = True
            Return ConstructionReport

        Catch Ex As Exception

            ' Leave the partially refreshed runtime state in place so any retry or
            ' recovery path can inspect the failed topology, rather than silently
            ' discarding the only derived state that shows which refresh stage failed.
            ConstructionReport.FailureStage = FailureStage
            ' The rethrow keeps the original stack. The Finally block still records and logs the
            ' failed report, with Succeeded left False.
            Throw
        Finally
            TotalStopwatch.Stop()
            ConstructionReport.TotalMilliseconds = TotalStopwatch.ElapsedMilliseconds
            ' Diagnostics and logging run on both success and failure, after TotalMilliseconds has
            ' been set.
            Model.Diagnostics.RecordPass(ConstructionReport)
            LogIFCGeometryConstruction(ConstructionReport)
        End Try
    End Function

    ' Purpose: Builds IFC geometry for the active members, either as a recorded-path pass or as a tracked geometry pass.
    ' Inputs: IFC transaction model, prepare request, optional progress callback, optional member scope, and pass number.
    ' Outputs: Rebuilt member geometry.
    ' Failure behaviour: Propagates geometry builder errors; a tracked pass is always closed.
    Private Sub BuildIFCGeometryItems(ByVal Model As ConnectionResolver,
                                      ByVal PrepareRequest As ProgressReport,
                                      ByVal ProgressIncrement As System.Action(Of Integer, String, String),
                                      ByVal MemberScope As ISet(Of Pat_IFC_Member),
                                      ByVal PassNumber As Integer)
        ' Preserve-path builds skip BeginPass and ResetAll, so PassNumber is not used on this
        ' path.
        If PrepareRequest.PreserveUserTopologyPaths Then
            BuildMemberGeometry(ProgressIncrement, PrepareRequest.ProgressHeader, PrepareRequest.ProgressStart, PrepareRequest.ProgressEnd, Model.OrderedActiveMembers, Model, MemberScope, True)
            Return
        End If

        Model.BeginPass(PrepareRequest.Reason, PassNumber, MemberScope)
        Try
            ' PreserveUserTopologyPaths is always False here, because the True case returned
            ' above.
            BuildMemberGeometry(ProgressIncrement, PrepareRequest.ProgressHeader, PrepareRequest.ProgressStart, PrepareRequest.ProgressEnd, Model.OrderedActiveMembers, Model, MemberScope, PrepareRequest.PreserveUserTopologyPaths)
        Finally
            ' ResetAll closes the tracked pass even when the geometry build throws.
            Model.ResetAll()
        End Try
    End Sub

    ' Purpose: Writes one geometry construction report to the debug log.
    ' Inputs: The construction report, which may be Nothing.
    ' Outputs: One debug log entry.
    ' Failure behaviour: Does nothing when no report is supplied.
    Private Shared Sub LogIFCGeometryConstruction(ByVal Report As PassResult)
        If Report IsNot Nothing Then
            ' Null failure stage and fallback reason are logged as the default text.
            DebugLog.WriteDebug(AppGlobals.LoggerFor(Resources2.ResourceStrings.ConstructionLogContext()), Resources2.ResourceStrings.ConstructionLogTemplate(), New Object() {
                Report.Reason.ToString(),
                Report.PreparationMode.ToString(),
                Report.Succeeded,
                If(Report.FailureStage, Resources2.ResourceStrings.DefaultText()),
                Report.MemberCount,
                Report.ResetMemberCount,
                Report.TopologyMemberCount,
                Report.GeometryMemberCount,
                Report.ResetMilliseconds,
                Report.TopologyMilliseconds,
                Report.GeometryMilliseconds,
                Report.TotalMilliseconds,
                Report.TopologyPairCheckCount,
                If(Report.FallbackReason, Resources2.ResourceStrings.DefaultText())})
        End If
    End Sub

    ' Purpose: Writes the accumulated geometry pass summary to the debug log.
    ' Inputs: The pass summary, which may be Nothing.
    ' Outputs: One debug log entry.
    ' Failure behaviour: Does nothing when no summary is supplied.
    Private Shared Sub LogIFCGeometryPassSummary(ByVal Summary As PassSummary)
        If Summary IsNot Nothing Then
            DebugLog.WriteDebug(AppGlobals.LoggerFor(Resources2.ResourceStrings.SummaryLogContext()), Resources2.ResourceStrings.SummaryLogTemplate(), New Object() {
                Summary.PassCount,
                Summary.FullTopologyPassCount,
                Summary.RestoredTopologySeedPassCount,
                Summary.FallbackPassCount,
                Summary.TotalMemberCount,
                Summary.TotalResetMemberCount,
                Summary.TotalTopologyMemberCount,
                Summary.TotalGeometryMemberCount,
                Summary.TotalTopologyPairCheckCount,
                Summary.TotalResetMilliseconds,
                Summary.TotalTopologyMilliseconds,
                Summary.TotalGeometryMilliseconds,
                Summary.TotalMilliseconds})
        End If
    End Sub

    ' Purpose: Maps a stage percentage onto the overall progress range and reports it.
    ' Inputs: Optional progress callback, overall range, stage percentage, header, and detail text.
    ' Outputs: One clamped progress report.
    ' Failure behaviour: Does nothing when no callback is supplied.
    Private Shared Sub PublishTopologyProgress(ByVal Progress As System.Action(Of Integer, String, String),
                                               ByVal ProgressStart As Integer,
                                               ByVal ProgressEnd As Integer,
                                               ByVal StagePercent As Integer,
                                               ByVal Header As String,
                                               ByVal Detail As String)
        If Progress IsNot Nothing Then
            Dim ClampedPercent = Math.Max(0, Math.Min(100, StagePercent))
            ' Maps the stage percent into the ProgressStart..ProgressEnd band using decimal
            ' arithmetic and away-from-zero rounding. For example, start 20, end 60 and stage 33
            ' give 20 + round(13.2) = 33. With a 0..50 band, stage 5 gives 2.5, which rounds to 3
            ' and not to the banker's 2.
            Dim OverallPercent = ProgressStart + CInt(Math.Round(CDec(ProgressEnd - ProgressStart) * (CDec(ClampedPercent) / 100D), MidpointRounding.AwayFromZero))
            ' The second clamp keeps the reported value within 0..100 even when the supplied band
            ' lies partly outside it.
            Progress(Math.Max(0, Math.Min(100, OverallPercent)), If(Header, Resources2.ResourceStrings.DefaultText()), If(Detail, Resources2.ResourceStrings.DefaultText()))
        End If
    End Sub

    ' Purpose: Recreates the IFC specification row for each member.
    ' Inputs: Optional members; all tower IFC members when omitted.
    ' Outputs: Updated member specification rows.
    ' Failure behaviour: Propagates member errors.
    Private Sub CreateIFCSpecRowList(Optional ByVal Members As IEnumerable(Of Pat_IFC_Member) = Nothing)
        ' Without a member list, every tower IFC member held by the view model is rebuilt.
        For Each Member As Pat_IFC_Member In If(Members, AppGlobals.ViewModel.TowerIFCMembers)
            Member.CreateIFCSpecRow()
        Next
    End Sub
End Class
End Namespace
