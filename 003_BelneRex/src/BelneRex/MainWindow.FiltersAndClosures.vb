' Gathers the small predicate, selector and closure objects that MainWindow passes to LINQ queries
' and to calculation steps. Stateless filters are instance methods on DelegateCache, whose shared
' delegate fields are filled on first use so that later calls reuse one delegate. The other nested
' classes hold a reference value or a context in public fields, such as a member set, a reference
' member, a panel index, clearance names or calculation inputs, and the caller must assign these
' before passing the methods on as delegates. CalculationClosure and IncrementalClosure carry
' state between steps: callbacks such as StoreSnapshot and RecordPass write results into their
' fields, and CountAffectedMembers or the result callback read them later.
Imports System.Windows.Media.Media3D
Imports ClosedXML.Excel
Imports AlreTor
Imports Resources2

Namespace BelneRex
    Partial Public Class MainWindow
        Inherits Fluent.RibbonWindow

        Partial Friend NotInheritable Class DelegateCache
            ''' <summary>
            ''' Shared by every DelegateCache instance; SplitTrimmedNames assigns it on its first
            ''' call and reuses it after that.
            ''' </summary>
            Public Shared StringIdentitySelector01 As Func(Of String, String)
            ''' <summary>
            ''' Filled lazily by SplitTrimmedNames with IsNotReservedName; like the field above, it
            ''' is not replaced once set.
            ''' </summary>
            Public Shared NameFilterCache As Func(Of String, Boolean)

            ''' <summary>
            ''' Splits on commas, trims each piece and drops pieces equal to ResourceStrings.c().
            ''' Null, empty or whitespace-only input yields a new empty list, not Nothing. For
            ''' example, "A, B ,C" gives A, B and C in their original order, provided none of them
            ''' equals the reserved value.
            ''' </summary>
            Friend Function SplitTrimmedNames(value As String) As List(Of String)
                If Not String.IsNullOrWhiteSpace(value) Then
                    Dim parts As String() = value.Split(New Char() {","c})
                    If StringIdentitySelector01 Is Nothing Then
                        ' The delegate binds to the shared Instance, not to the object this method
                        ' runs on, so it does not matter which instance calls SplitTrimmedNames.
                        StringIdentitySelector01 = AddressOf Instance.TrimValue
                    End If
                    Dim trimmed As IEnumerable(Of String) = parts.Select(StringIdentitySelector01)
                    If NameFilterCache Is Nothing Then
                        NameFilterCache = AddressOf Instance.IsNotReservedName
                    End If
                    ' ToList materializes the query here, so trimming and filtering run once,
                    ' before the method returns.
                    Return trimmed.Where(NameFilterCache).ToList()
                End If
                Return New List(Of String)()
            End Function

            Friend Function TrimValue(value As String) As String
                Return value.Trim()
            End Function

            ''' <summary>
            ''' Exact, case-sensitive comparison; a value that differs only by case or by
            ''' surrounding spaces is kept, which is why SplitTrimmedNames trims first.
            ''' </summary>
            Friend Function IsNotReservedName(value As String) As Boolean
                Return value <> ResourceStrings.c()
            End Function

            ''' <summary>
            ''' The test is strictly greater, so a 75-character value counts as not over length and
            ''' a 76-character value counts as over. A Nothing value throws.
            ''' </summary>
            Friend Function IsOverLength(value As String) As Boolean
                Return value.Length > 75
            End Function

            ''' <summary>
            ''' Trims before formatting; the False flag goes to FormatDisplayValue unchanged.
            ''' </summary>
            Friend Function TrimAndNormalize(value As String) As String
                Return MainWindow.FormatDisplayValue(value.Trim(), False)
            End Function

            ''' <summary>
            ''' Plain null check, suited to Where calls that must skip Nothing entries in member
            ''' sequences.
            ''' </summary>
            Friend Function IsNotNullMember(member As Pat_IFC_Member) As Boolean
                Return member IsNot Nothing
            End Function

            ''' <summary>
            ''' The class is compared only for non-Nothing members because AndAlso short-circuits;
            ''' the comparison with ResourceStrings.LN() is exact and case-sensitive.
            ''' </summary>
            Friend Function IsMemberOfClass(member As Pat_IFC_Member) As Boolean
                Return member IsNot Nothing AndAlso member.MClass = ResourceStrings.LN()
            End Function

            Friend Function HasMemberValue(member As Pat_IFC_Member) As Boolean
                Return member IsNot Nothing
            End Function

            ''' <summary>
            ''' Unlike the null-checking predicates, this selector and the member tests that follow
            ''' dereference the member directly, so callers must remove Nothing entries first, for
            ''' example with IsNotNullMember.
            ''' </summary>
            Friend Function GetPanelId2(member As Pat_IFC_Member) As String
                Return member.PanelID
            End Function

            Friend Function IsLegSlopeChanged(member As Pat_IFC_Member) As Boolean
                Return member.IsLegSlopeChange
            End Function

            Friend Function IsNotLegSlopeChange(member As Pat_IFC_Member) As Boolean
                Return Not member.IsLegSlopeChange
            End Function

            ''' <summary>
            ''' Because of the AndAlso order, IsSinglePeakLegOrArmTopMember is called only for
            ''' members that are not leg slope changes.
            ''' </summary>
            Friend Function IsNotLegSlopeAndSinglePeak(member As Pat_IFC_Member) As Boolean
                Return Not member.IsLegSlopeChange AndAlso member.IsSinglePeakLegOrArmTopMember()
            End Function

            ''' <summary>
            ''' Keeps members that are not slope changes, whose class is not ResourceStrings.LQ()
            ''' and that are not single-peak leg or arm-top members. A slope-change member is
            ''' rejected before the other two tests run.
            ''' </summary>
            Friend Function IsPlainNonSinglePeakMember(member As Pat_IFC_Member) As Boolean
                Return Not member.IsLegSlopeChange AndAlso member.MClass <> ResourceStrings.LQ() AndAlso Not member.IsSinglePeakLegOrArmTopMember()
            End Function

            Friend Function IsSinglePeakLegOrArmTop(member As Pat_IFC_Member) As Boolean
                Return member.IsSinglePeakLegOrArmTopMember()
            End Function

            Friend Function HasNonMatchingClass(member As Pat_IFC_Member) As Boolean
                Return member.MClass <> ResourceStrings.LQ()
            End Function

            Friend Function IsNotSinglePeak(member As Pat_IFC_Member) As Boolean
                Return Not member.IsSinglePeakLegOrArmTopMember()
            End Function

            Friend Function IsStableLeg(member As Pat_IFC_Member) As Boolean
                Return Not member.IsLegSlopeChange
            End Function

            ''' <summary>
            ''' The tests run in short-circuit order: a Nothing member, a Nothing name, a name equal
            ''' to ResourceStrings.c(), or MergeContinuos being set each reject the member.
            ''' </summary>
            Friend Function IsNamedUnmergedMember(member As Pat_IFC_Member) As Boolean
                Return member IsNot Nothing AndAlso member.Name IsNot Nothing AndAlso member.Name <> ResourceStrings.c() AndAlso Not member.MergeContinuos
            End Function

            ''' <summary>
            ''' Reads the view model's current AngleBackmarkGroup on every call, so changing it
            ''' affects queries that are still being enumerated. The comparison is ordinal and
            ''' ignores case, and two Nothing values count as equal.
            ''' </summary>
            Friend Function MatchesAngleBackmarkGroup(value As String) As Boolean
                Return String.Equals(value, MemberTopology.AppGlobals.ViewModel.AngleBackmarkGroup, StringComparison.OrdinalIgnoreCase)
            End Function

            Friend Function MatchesGroupName(value As String) As Boolean
                Return String.Equals(value, ResourceStrings.aEU(), StringComparison.OrdinalIgnoreCase)
            End Function

            ''' <summary>
            ''' Key selector for grouping conductor samples by bundle; used with GetGroupKey2 and
            ''' GetGroupFirstPosition to take one position per bundle.
            ''' </summary>
            Friend Function GetBundleIndex(sample As ConductorGeometrySample) As Integer
                Return sample.BundleIndex
            End Function

            Friend Function GetGroupKey2(group As IGrouping(Of Integer, ConductorGeometrySample)) As Integer
                Return group.Key
            End Function

            ''' <summary>
            ''' Takes the first sample in the group's own order; a group made by GroupBy always has
            ''' at least one element, so First does not throw there.
            ''' </summary>
            Friend Function GetGroupFirstPosition(group As IGrouping(Of Integer, ConductorGeometrySample)) As Vector3D
                Return group.First().Position
            End Function

            ''' <summary>
            ''' This conversion and the next both delegate to MainWindow.ToSharpDXVector3 and give
            ''' identical results.
            ''' </summary>
            Friend Function ToSharpVector(vector As Vector3D) As SharpDX.Vector3
                Return MainWindow.ToSharpDXVector3(vector)
            End Function

            Friend Function ToSharpVectorFromMedia(vector As Vector3D) As SharpDX.Vector3
                Return MainWindow.ToSharpDXVector3(vector)
            End Function

            ''' <summary>
            ''' Exact, case-sensitive match of the node name against a resource value; a Nothing
            ''' node throws.
            ''' </summary>
            Friend Function IsFirstNodeName(node As Pat_Node) As Boolean
                Return node.Name = ResourceStrings.kC()
            End Function

            Friend Function IsSecondNodeName(node As Pat_Node) As Boolean
                Return node.Name = ResourceStrings.kb()
            End Function

            ''' <summary>
            ''' Sheet names are compared ordinally and ignoring case, so a sheet whose name differs
            ''' only in capitalization still matches.
            ''' </summary>
            Friend Function IsFirstWorksheet(sheet As IXLWorksheet) As Boolean
                Return String.Equals(sheet.Name, ResourceStrings.GK(), StringComparison.OrdinalIgnoreCase)
            End Function

            Friend Function IsSecondWorksheet(sheet As IXLWorksheet) As Boolean
                Return String.Equals(sheet.Name, ResourceStrings.Gj(), StringComparison.OrdinalIgnoreCase)
            End Function

            ''' <summary>
            ''' A Nothing panel entry counts as not rendered instead of throwing.
            ''' </summary>
            Friend Function IsRenderedPanel(panel As MainViewModel.PanelGrid) As Boolean
                Return panel IsNot Nothing AndAlso panel.Render
            End Function

            Friend Function IsPanelRendered(panel As MainViewModel.PanelGrid) As Boolean
                Return panel IsNot Nothing AndAlso panel.Render
            End Function
        End Class

        ''' <summary>
        ''' Holds a member set so its methods can be passed as predicates over dependency edges and
        ''' groups; the predicate fields are per-instance caches.
        ''' </summary>
        Friend NotInheritable Class MemberSetFilter
            Public MemberSet As HashSet(Of Pat_IFC_Member)
            Public LinkPredicate As Func(Of RuleCatalog.DependencyEdge, Boolean)
            Public MemberPredicate As Func(Of Pat_IFC_Member, Boolean)
            Public GroupPredicate As Func(Of RuleCatalog.DependencyGroup, Boolean)

            ''' <summary>
            ''' Copies only MemberSet, so each copy starts with empty predicate caches and builds
            ''' its own lambda bound to its own set. With a Nothing source, MemberSet must be
            ''' assigned before any method runs.
            ''' </summary>
            Public Sub New(source As MemberSetFilter)
                If source IsNot Nothing Then
                    MemberSet = source.MemberSet
                End If
            End Sub

            ''' <summary>
            ''' An edge passes only when both its source and its dependent member are in the set; an
            ''' edge with one end outside the set is rejected.
            ''' </summary>
            Friend Function IsLinkInSet(edge As RuleCatalog.DependencyEdge) As Boolean
                Return MemberSet.Contains(edge.SourceMember) AndAlso MemberSet.Contains(edge.DependentMember)
            End Function

            ''' <summary>
            ''' A group passes when at least one of its members is in the set; an empty group never
            ''' passes because Any returns False for it.
            ''' </summary>
            Friend Function IsGroupTouchingSet(group As RuleCatalog.DependencyGroup) As Boolean
                Dim members As IReadOnlyList(Of Pat_IFC_Member) = group.Members
                If MemberPredicate Is Nothing Then
                    ' The lambda reads the MemberSet field at call time, so if MemberSet is
                    ' reassigned later, the cached predicate tests the new set.
                    MemberPredicate = Function(member As Pat_IFC_Member) MemberSet.Contains(member)
                End If
                Return members.Any(MemberPredicate)
            End Function
        End Class

        ''' <summary>
        ''' Holds the inputs and outputs of one calculation run; the caller must set Owner, Options,
        ''' BaseSnapshot and ProgressReporter before calling its methods.
        ''' </summary>
        Friend NotInheritable Class CalculationClosure
            Public ProgressReporter As Action(Of Integer, String, String)
            Public BaseSnapshot As RuleCatalog.CalculationPlan
            Public Options As CanonicalMemberSet
            Public ResultSnapshot As RuleCatalog.CalculationPlan
            Public Owner As MainWindow
            Public SnapshotCallback As Action(Of RuleCatalog.CalculationPlan)
            Public PrefixedReporter As Action(Of Integer, String, String)

            ''' <summary>
            ''' Runs the incremental recalculation and, if the run stays incremental, returns a
            ''' signature set of the tower members in their state after the run.
            ''' </summary>
            Friend Function ExecuteAndCollect() As MemberTopology.MemberSignatureSet
                ' Reports 1 percent before the calculation starts.
                ProgressReporter.Invoke(1, ResourceStrings.amu(), ResourceStrings.amV())
                If SnapshotCallback Is Nothing Then
                    ' StoreSnapshot writes the plan it receives into ResultSnapshot, which
                    ' CountAffectedMembers reads later.
                    SnapshotCallback = AddressOf StoreSnapshot
                End If
                Dim result As RuleCatalog.RecalculationResult = Owner.RunIncrementalCalculation(BaseSnapshot, Options, Nothing, False, SnapshotCallback)
                ' A run that succeeds but falls back to Full mode is also treated as a failure, so
                ' a result comes back only from a truly incremental run. The message is the
                ' fallback reason when one is given, otherwise a resource string.
                If Not result.Succeeded OrElse result.EffectiveMode = IFCIncrementalCalculationMode.Full Then
                    Throw New InvalidOperationException(If(result.FallbackReason, ResourceStrings.amv()))
                End If
                ' The signatures come from the view model's current members with a tolerance of
                ' 0.001, not from the plan, so they reflect whatever the calculation wrote back.
                Return MemberTopology.MemberSignatureSet.Create(Pat_IFC_Member.ToMemberList(MemberTopology.AppGlobals.ViewModel.TowerIFCMembers), 0.001D)
            End Function

            Friend Sub StoreSnapshot(plan As RuleCatalog.CalculationPlan)
                ResultSnapshot = plan
            End Sub

            ''' <summary>
            ''' Rebuilds the tower model with every progress message prefixed, then takes a member
            ''' signature set in the same way as ExecuteAndCollect.
            ''' </summary>
            Friend Function RunWithPrefixedProgress() As MemberTopology.MemberSignatureSet
                If PrefixedReporter Is Nothing Then
                    PrefixedReporter = AddressOf ReportPrefixed
                End If
                Dim reporter As Action(Of Integer, String, String) = PrefixedReporter
                Owner.RebuildTowerModel(reporter, Options)
                Return MemberTopology.MemberSignatureSet.Create(Pat_IFC_Member.ToMemberList(MemberTopology.AppGlobals.ViewModel.TowerIFCMembers), 0.001D)
            End Function

            Friend Sub ReportPrefixed(percent As Integer, message As String, detail As String)
                ' Only the message gets the prefix; percent and detail pass through unchanged.
                ProgressReporter.Invoke(percent, ResourceStrings.amW() & message, detail)
            End Sub

            ''' <summary>
            ''' The context reset sits in Finally, so it runs even when RestoreProjection throws;
            ''' the exception still propagates after the reset.
            ''' </summary>
            Friend Sub RunFinalizeAndReset()
                Try
                    Owner.RestoreProjection(Options, True)
                Finally
                    Owner.ResetMirilioContext(ResourceStrings.amw())
                End Try
            End Sub

            ''' <summary>
            ''' Gives 0 when no snapshot was stored, for example when StoreSnapshot was never called
            ''' back.
            ''' </summary>
            Friend Function CountAffectedMembers() As Integer
                Return If(ResultSnapshot?.AffectedMembers.Count, 0)
            End Function
        End Class

        ''' <summary>
        ''' Carries solver state across the passes of an incremental geometry refresh; RecordPass
        ''' accumulates the results and, when a callback is set, publishes a partial plan after each
        ''' pass.
        ''' </summary>
        Friend NotInheritable Class IncrementalClosure
            Public SolveSpec As RuleCatalog.ConnectionResolver
            Public ProgressSink As Action(Of Integer, String, String)
            Public Solver As MemberTopology.OffsetSolver
            ''' <summary>
            ''' PassCount counts RecordPass calls; ResolvedMembers must be assigned before the first
            ''' RecordPass, because it is updated and read there.
            ''' </summary>
            Public PassCount As Integer
            Public ResolvedMembers As HashSet(Of Pat_IFC_Member)
            Public Observer As RuleCatalog.DependencyExpansionBuilder
            Public ResultCallback As Action(Of RuleCatalog.CalculationPlan)
            Public ResultBase As RuleCatalog.CalculationPlan
            Public OrderedMembers As List(Of Pat_IFC_Member)
            Public Host As MainWindow
            Public ResolvedFilter As Func(Of Pat_IFC_Member, Boolean)

            Friend Function RunSolve(report As RuleCatalog.ProgressReport) As RuleCatalog.PassResult
                ' Passes Nothing as the member list, while RunSolveWithMembers passes the members
                ' given to it.
                Return Host.RefreshIFCGeometry(SolveSpec, report, ProgressSink, Nothing)
            End Function

            Friend Function GetOrderedActiveMembers(members As IEnumerable(Of Pat_IFC_Member)) As List(Of Pat_IFC_Member)
                Return SolveSpec.OrderedActiveMembers
            End Function

            Friend Function RunSolveWithMembers(report As RuleCatalog.ProgressReport, members As IReadOnlyList(Of Pat_IFC_Member)) As RuleCatalog.PassResult
                Return Host.RefreshIFCGeometry(SolveSpec, report, ProgressSink, members)
            End Function

            ''' <summary>
            ''' Resets the resolver's pass counts, then solves only the affected members. A fallback
            ''' to a full equalizer pass or to a full geometry pass is turned into an exception
            ''' instead of being accepted.
            ''' </summary>
            Friend Sub SolveAndValidate(members As IReadOnlyList(Of Pat_IFC_Member))
                SolveSpec.ResetPassCounts()
                Dim report As MemberTopology.FallbackReport = Solver.TrySolveAffectedMembers(New BoltExport.MemberClosure(members, True), False)
                If report.UsedFullEqualizerFallback OrElse report.UsedFullGeometryPassFallback Then
                    ' Uses the equalizer reason unless it is Nothing, empty or whitespace, in
                    ' which case it uses the geometry-pass reason.
                    Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(report.FullEqualizerFallbackReason), report.GeometryPassFallbackReason, report.FullEqualizerFallbackReason))
                End If
            End Sub

            Friend Sub RecordPass(passMembers As IReadOnlyList(Of Pat_IFC_Member), groupMembers As IReadOnlyList(Of Pat_IFC_Member))
                ' The count is incremented before logging, so the first pass is logged as pass 1.
                PassCount += 1
                ' UnionWith ignores duplicates, so a member resolved in several passes is counted
                ' once in ResolvedMembers.Count.
                ResolvedMembers.UnionWith(passMembers)
                Observer?.RecordGroupMembers(passMembers, groupMembers)
                Dim logger As Serilog.ILogger = MemberTopology.AppGlobals.LoggerFor(ResourceStrings.X())
                Dim template As String = ResourceStrings.amX()
                ' Four format arguments: the pass number, the pass member names, the group member
                ' names and the running count of resolved members.
                Dim args As Object() = New Object(3) {}
                args(0) = PassCount
                ' Both name selectors are shared DelegateCache delegates created on first use.
                If DelegateCache.MemberNameSelector Is Nothing Then
                    DelegateCache.MemberNameSelector = AddressOf DelegateCache.Instance.GetMemberName
                End If
                args(1) = String.Join(ResourceStrings.u(), passMembers.Select(DelegateCache.MemberNameSelector))
                If DelegateCache.MemberNameSelectorAlt Is Nothing Then
                    DelegateCache.MemberNameSelectorAlt = AddressOf DelegateCache.Instance.GetMemberNameAlt
                End If
                args(2) = String.Join(ResourceStrings.u(), groupMembers.Select(DelegateCache.MemberNameSelectorAlt))
                args(3) = ResolvedMembers.Count
                MemberTopology.DebugLog.WriteDebug(logger, template, args)
                Dim callback As Action(Of RuleCatalog.CalculationPlan) = ResultCallback
                ' Without a callback, only the log entry is written and no partial plan is built.
                If callback Is Nothing Then
                    Return
                End If
                Dim basePlan As RuleCatalog.CalculationPlan = ResultBase
                Dim ordered As List(Of Pat_IFC_Member) = OrderedMembers
                If ResolvedFilter Is Nothing Then
                    ' The lambda reads ResolvedMembers at call time, so the cached filter reflects
                    ' members added in later passes.
                    ResolvedFilter = Function(member As Pat_IFC_Member) ResolvedMembers.Contains(member)
                End If
                ' Keeps the order of OrderedMembers while limiting it to resolved members: with
                ' order A, B, C and resolved set {C, A}, the plan receives A and then C. The
                ' observer snapshot is Nothing when no Observer is set.
                callback.Invoke(MainWindow.WithDependencyExpansion(basePlan, ordered.Where(ResolvedFilter), Observer?.CreateSnapshot()))
            End Sub

            Friend Function BuildResult() As MemberTopology.MemberDependencyGraph
                Return Host.BuildDependencyGraph(SolveSpec)
            End Function
        End Class

        ''' <summary>
        ''' Clearances must be assigned before use; each method matches non-ghost nodes against one
        ''' clearance point name.
        ''' </summary>
        Friend NotInheritable Class ClearanceFilter
            Public Clearances As Pat_Arm.ClearanceData

            Friend Function IsClearance1Node(node As Pat_Node) As Boolean
                ' Rejects Nothing and ghost nodes before comparing names; the name match is exact
                ' and case-sensitive.
                Return node IsNot Nothing AndAlso Not node.IsGhost AndAlso node.Name = Clearances.Clearance1P
            End Function

            Friend Function IsClearance2Node(node As Pat_Node) As Boolean
                Return node IsNot Nothing AndAlso Not node.IsGhost AndAlso node.Name = Clearances.Clearance2P
            End Function

            Friend Function IsClearance3Node(node As Pat_Node) As Boolean
                Return node IsNot Nothing AndAlso Not node.IsGhost AndAlso node.Name = Clearances.Clearance3P
            End Function
        End Class

        ''' <summary>
        ''' Holds a panel index and a reference member for queries over tower members; the
        ''' base-level tests read the panel's BaseHeightZ through Owner.OwnerWindow.TowerPanels, and
        ''' the cache fields hold delegates built from these methods.
        ''' </summary>
        Friend NotInheritable Class TowerPanelFilter
            Public PanelIndex As Integer
            Public ReferenceMember As Pat_IFC_Member
            Public Owner As NodeZRangeFilter
            Public LowerLeftCache As Func(Of Pat_IFC_Member, Boolean)
            Public LowerRightCache As Func(Of Pat_IFC_Member, Boolean)
            Public UpperLeftCache As Func(Of Pat_IFC_Member, Boolean)
            Public UpperRightCache As Func(Of Pat_IFC_Member, Boolean)
            Public BaseLevelCache As Func(Of Pat_IFC_Member, Boolean)
            Public SuffixACache As Func(Of Pat_IFC_Member, Boolean)
            Public SuffixBCache As Func(Of Pat_IFC_Member, Boolean)
            Public SuffixCCache As Func(Of Pat_IFC_Member, Boolean)

            ''' <summary>
            ''' Copies only the panel index and the reference member; Owner and all caches stay
            ''' Nothing, so Owner must be set before the base-level tests are used.
            ''' </summary>
            Public Sub New(source As TowerPanelFilter)
                If source IsNot Nothing Then
                    PanelIndex = source.PanelIndex
                    ReferenceMember = source.ReferenceMember
                End If
            End Sub

            ''' <summary>
            ''' A member passes when its class contains ResourceStrings.bI(), its start point lies
            ''' at negative X and negative Y, and one end sits exactly at the panel base height
            ''' times 1000 while the other end is strictly above it. For example, with BaseHeightZ
            ''' 12.5 the level is 12500, so StartZ 12500 with EndZ 15000 passes, but a member with
            ''' both ends at 12500 fails.
            ''' </summary>
            Friend Function IsLowerLeftBaseMember(member As Pat_IFC_Member) As Boolean
                Return InStr(member.MClass, ResourceStrings.bI()) <> 0 AndAlso
                    (member.StartX < 0D And member.StartY < 0D) AndAlso
                    ((member.StartZ = Owner.OwnerWindow.TowerPanels(PanelIndex).BaseHeightZ * 1000D And member.EndZ > Owner.OwnerWindow.TowerPanels(PanelIndex).BaseHeightZ * 1000D) Or
                     (member.EndZ = Owner.OwnerWindow.TowerPanels(PanelIndex).BaseHeightZ * 1000D And member.StartZ > Owner.OwnerWindow.TowerPanels(PanelIndex).BaseHeightZ * 1000D))
            End Function

            ''' <summary>
            ''' Same height test as the lower-left filter, with the start point at positive X and
            ''' negative Y; a start coordinate of exactly zero fails every quadrant filter.
            ''' </summary>
            Friend Function IsLowerRightBaseMember(member As Pat_IFC_Member) As Boolean
                Return InStr(member.MClass, ResourceStrings.bI()) <> 0 AndAlso
                    (member.StartX > 0D And member.StartY < 0D) AndAlso
                    ((member.StartZ = Owner.OwnerWindow.TowerPanels(PanelIndex).BaseHeightZ * 1000D And member.EndZ > Owner.OwnerWindow.TowerPanels(PanelIndex).BaseHeightZ * 1000D) Or
                     (member.EndZ = Owner.OwnerWindow.TowerPanels(PanelIndex).BaseHeightZ * 1000D And member.StartZ > Owner.OwnerWindow.TowerPanels(PanelIndex).BaseHeightZ * 1000D))
            End Function

            ''' <summary>
            ''' Same height test, with the start point at negative X and positive Y.
            ''' </summary>
            Friend Function IsUpperLeftBaseMember(member As Pat_IFC_Member) As Boolean
                Return InStr(member.MClass, ResourceStrings.bI()) <> 0 AndAlso
                    (member.StartX < 0D And member.StartY > 0D) AndAlso
                    ((member.StartZ = Owner.OwnerWindow.TowerPanels(PanelIndex).BaseHeightZ * 1000D And member.EndZ > Owner.OwnerWindow.TowerPanels(PanelIndex).BaseHeightZ * 1000D) Or
                     (member.EndZ = Owner.OwnerWindow.TowerPanels(PanelIndex).BaseHeightZ * 1000D And member.StartZ > Owner.OwnerWindow.TowerPanels(PanelIndex).BaseHeightZ * 1000D))
            End Function

            ''' <summary>
            ''' Same height test, with the start point at positive X and positive Y.
            ''' </summary>
            Friend Function IsUpperRightBaseMember(member As Pat_IFC_Member) As Boolean
                Return InStr(member.MClass, ResourceStrings.bI()) <> 0 AndAlso
                    (member.StartX > 0D And member.StartY > 0D) AndAlso
                    ((member.StartZ = Owner.OwnerWindow.TowerPanels(PanelIndex).BaseHeightZ * 1000D And member.EndZ > Owner.OwnerWindow.TowerPanels(PanelIndex).BaseHeightZ * 1000D) Or
                     (member.EndZ = Owner.OwnerWindow.TowerPanels(PanelIndex).BaseHeightZ * 1000D And member.StartZ > Owner.OwnerWindow.TowerPanels(PanelIndex).BaseHeightZ * 1000D))
            End Function

            ''' <summary>
            ''' Same class and height test as the quadrant filters but without the X/Y condition, so
            ''' it also accepts members with a zero start coordinate.
            ''' </summary>
            Friend Function IsBaseLevelMember(member As Pat_IFC_Member) As Boolean
                Return InStr(member.MClass, ResourceStrings.bI()) <> 0 AndAlso
                    ((member.StartZ = Owner.OwnerWindow.TowerPanels(PanelIndex).BaseHeightZ * 1000D And member.EndZ > Owner.OwnerWindow.TowerPanels(PanelIndex).BaseHeightZ * 1000D) Or
                     (member.EndZ = Owner.OwnerWindow.TowerPanels(PanelIndex).BaseHeightZ * 1000D And member.StartZ > Owner.OwnerWindow.TowerPanels(PanelIndex).BaseHeightZ * 1000D))
            End Function

            ''' <summary>
            ''' Matches the reference number with a suffix appended: A uses bk, B uses bj and C uses
            ''' bl. The comparison is exact, and a Nothing ReferenceMember throws.
            ''' </summary>
            Friend Function IsNumberSuffixA(member As Pat_IFC_Member) As Boolean
                Return member.MemberNum = ReferenceMember.MemberNum & ResourceStrings.bk()
            End Function

            Friend Function IsNumberSuffixB(member As Pat_IFC_Member) As Boolean
                Return member.MemberNum = ReferenceMember.MemberNum & ResourceStrings.bj()
            End Function

            Friend Function IsNumberSuffixC(member As Pat_IFC_Member) As Boolean
                Return member.MemberNum = ReferenceMember.MemberNum & ResourceStrings.bl()
            End Function
        End Class

        ''' <summary>
        ''' Holds a reference member for Pat_Member queries that match both the number and the
        ''' class.
        ''' </summary>
        Friend NotInheritable Class ClassAndNumberFilter
            Public ReferenceMember As Pat_Member

            Public Sub New(source As ClassAndNumberFilter)
                If source IsNot Nothing Then
                    ReferenceMember = source.ReferenceMember
                End If
            End Sub

            Friend Function IsSameNumberInClass(member As Pat_Member) As Boolean
                ' And does not short-circuit, so InStr runs even when the numbers differ; InStr
                ' returns 0 for a Nothing MClass, so such a member is rejected.
                Return member.MemberNum = ReferenceMember.MemberNum And InStr(member.MClass, ResourceStrings.bI()) <> 0
            End Function
        End Class

        ''' <summary>
        ''' Holds a reference member for exact and suffixed member-number matches over
        ''' Pat_IFC_Member.
        ''' </summary>
        Friend NotInheritable Class MemberNumberFilter
            Public ReferenceMember As Pat_Member

            Public Sub New(source As MemberNumberFilter)
                If source IsNot Nothing Then
                    ReferenceMember = source.ReferenceMember
                End If
            End Sub

            Friend Function IsReferenceNumber(member As Pat_IFC_Member) As Boolean
                Return member.MemberNum = ReferenceMember.MemberNum
            End Function

            ''' <summary>
            ''' Here the first suffix is bl, the second bk and the third bj, an order that differs
            ''' from the A, B and C methods of TowerPanelFilter.
            ''' </summary>
            Friend Function IsFirstSuffixNumber(member As Pat_IFC_Member) As Boolean
                Return member.MemberNum = ReferenceMember.MemberNum & ResourceStrings.bl()
            End Function

            Friend Function IsSecondSuffixNumber(member As Pat_IFC_Member) As Boolean
                Return member.MemberNum = ReferenceMember.MemberNum & ResourceStrings.bk()
            End Function

            Friend Function IsThirdSuffixNumber(member As Pat_IFC_Member) As Boolean
                Return member.MemberNum = ReferenceMember.MemberNum & ResourceStrings.bj()
            End Function

            Friend Function MatchesReferenceNumber(member As Pat_IFC_Member) As Boolean
                Return member.MemberNum = ReferenceMember.MemberNum
            End Function

            ''' <summary>
            ''' Uses the same suffix order as the Is methods above: bl, then bk, then bj.
            ''' </summary>
            Friend Function MatchesFirstSuffixNumber(member As Pat_IFC_Member) As Boolean
                Return member.MemberNum = ReferenceMember.MemberNum & ResourceStrings.bl()
            End Function

            Friend Function MatchesSecondSuffixNumber(member As Pat_IFC_Member) As Boolean
                Return member.MemberNum = ReferenceMember.MemberNum & ResourceStrings.bk()
            End Function

            Friend Function MatchesThirdSuffixNumber(member As Pat_IFC_Member) As Boolean
                Return member.MemberNum = ReferenceMember.MemberNum & ResourceStrings.bj()
            End Function
        End Class

        ''' <summary>
        ''' Holds a reference member for a number-and-class test over Pat_Member.
        ''' </summary>
        Friend NotInheritable Class ClassAndNumberScan
            Public ReferenceMember As Pat_Member

            Public Sub New(source As ClassAndNumberScan)
                If source IsNot Nothing Then
                    ReferenceMember = source.ReferenceMember
                End If
            End Sub

            Friend Function HasSameNumberInClass(member As Pat_Member) As Boolean
                ' The number must match exactly and the class must contain ResourceStrings.bI();
                ' both sides are evaluated because And does not short-circuit.
                Return member.MemberNum = ReferenceMember.MemberNum And InStr(member.MClass, ResourceStrings.bI()) <> 0
            End Function
        End Class

        Partial Friend NotInheritable Class MemberNumberMatcher
            ''' <summary>
            ''' The reference member must be assigned, either directly or through the constructor,
            ''' before any match method runs.
            ''' </summary>
            Public ReferenceMember As Pat_Member

            Public Sub New(source As MemberNumberMatcher)
                If source IsNot Nothing Then
                    ReferenceMember = source.ReferenceMember
                End If
            End Sub

            Friend Function IsSameNumber(member As Pat_IFC_Member) As Boolean
                Return member.MemberNum = ReferenceMember.MemberNum
            End Function

            ''' <summary>
            ''' Suffix order matches MemberNumberFilter: first bl, second bk, third bj.
            ''' </summary>
            Friend Function HasFirstSuffixNumber(member As Pat_IFC_Member) As Boolean
                Return member.MemberNum = ReferenceMember.MemberNum & ResourceStrings.bl()
            End Function

            Friend Function HasSecondSuffixNumber(member As Pat_IFC_Member) As Boolean
                Return member.MemberNum = ReferenceMember.MemberNum & ResourceStrings.bk()
            End Function

            Friend Function HasThirdSuffixNumber(member As Pat_IFC_Member) As Boolean
                Return member.MemberNum = ReferenceMember.MemberNum & ResourceStrings.bj()
            End Function

            Friend Function MatchesReferenceNumber(member As Pat_IFC_Member) As Boolean
                Return member.MemberNum = ReferenceMember.MemberNum
            End Function

            Friend Function MatchesFirstSuffixNumber(member As Pat_IFC_Member) As Boolean
                Return member.MemberNum = ReferenceMember.MemberNum & ResourceStrings.bl()
            End Function
        End Class

    End Class
End Namespace
