' Decides, for each batch of member edits, whether the selected tower can be recalculated
' incrementally or must be rebuilt in full, and then runs that path. ApplyChanges builds a model
' signature and asks GetDisabledReason for the first reason incremental work is blocked. Otherwise
' it builds a CanonicalMemberSet from the working topology plus copies of the saved canonical,
' replay and pending-node state, and routes the incremental model's plan to RunFullCalculation,
' RunVerifiedCalculation or RunIncrementalCalculation. If CalculateCore or
' RunIncrementalCalculation throws, the exception message becomes the reason in a replacement
' plan, and RestoreProjection uses the saved copies to put the per-variant state back.
Imports System.Windows.Media
Imports MemberTopology
Imports AlreTor
Imports RuleCatalog

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow


    ''' <summary>
    ''' Shared, so every window uses the one frozen-colour brush instance rather than allocating a
    ''' new one.
    ''' </summary>
    Private Shared ReadOnly PanelHighlightBrush As Brush = New SolidColorBrush(Color.FromRgb(255, 234, 138))
    Private Shared ReadOnly _SpliceConnectionLibrary As New SpliceConnectionLibrary()

    ''' <summary>
    ''' Alpha 235 of 255 keeps the pick colour nearly opaque; the selected variant below differs
    ''' only in its RGB part.
    ''' </summary>
    Private Shared ReadOnly _BodyNodePickColor As Color = Color.FromArgb(235, 72, 148, 255)
    Private Shared ReadOnly _BodyNodePickSelectedColor As Color = Color.FromArgb(235, 51, 196, 102)



    ''' <summary>
    ''' Builds the context for one incremental run on the selected tower and stores copies of the
    ''' per-variant state it may later need to roll back. The pending node list and canonical
    ''' members are copied with ToList, the replay dictionary is rebuilt and the replay context is
    ''' cloned. Later changes to the live fields therefore cannot alter what RestoreProjection puts
    ''' back. Each optional prior value stays Nothing when the variant has no entry yet.
    ''' </summary>
    Private Function CreateIncrementalInput(ByVal topologySnapshot As RuleCatalog.MemberChangeSet, ByVal projectedMembers As IEnumerable(Of Pat_IFC_Member)) As CanonicalMemberSet
        Dim targetVariantKey As String = GetSelectedTowerId()
        Dim context As New CanonicalMemberSet(targetVariantKey, _mirilioInputSession.GetWorkingTopology(targetVariantKey), projectedMembers, AppGlobals.ViewModel.TowerIFCMembers, topologySnapshot)
        context.PriorPendingChangedNodeIDs = _pendingIFCMemberTopologyChangedNodeIDs.ToList().AsReadOnly()
        Dim priorCanonicalMembers As List(Of Pat_IFC_Member) = Nothing
        If _ifcMemberTopologyCanonicalMembersByVariant.TryGetValue(targetVariantKey, priorCanonicalMembers) Then context.PriorCanonicalMembers = priorCanonicalMembers.ToList().AsReadOnly()
        Dim priorReplayMembers As Dictionary(Of String, Pat_IFC_Member) = Nothing
        ' The copy keeps case-insensitive node ID lookups, so "N1" and "n1" still hit the same
        ' replay member after a restore.
        If _ifcMemberTopologyReplayMembersByVariant.TryGetValue(targetVariantKey, priorReplayMembers) Then context.PriorReplayMembersByNodeID = New Dictionary(Of String, Pat_IFC_Member)(priorReplayMembers, StringComparer.OrdinalIgnoreCase)
        Dim priorReplayContext As ParticipantStore = Nothing
        If _ifcMemberTopologyReplayContextsByVariant.TryGetValue(targetVariantKey, priorReplayContext) Then context.PriorReplayContext = priorReplayContext.Clone()
        Return context
    End Function

    ''' <summary>
    ''' Turns the context into the change set the incremental model consumes, using the view model's
    ''' angle profile list for section lookups. A null context fails fast with an argument
    ''' exception.
    ''' </summary>
    Private Function ToModelInput(ByVal context As CanonicalMemberSet) As RuleCatalog.MemberChangeSet
        If context Is Nothing Then Throw New ArgumentNullException(Resources2.ResourceStrings.ContextArgumentName())
        Return context.BuildVariantInputs(AppGlobals.ViewModel.AllAngleProfilesList)
    End Function

    ''' <summary>
    ''' Copies the context into the state used for live topology replay. The replay context is
    ''' cloned again and the replay dictionary is rebuilt, so whatever the replay does to them
    ''' leaves the rollback copies held in the original context untouched.
    ''' </summary>
    Private Shared Function ToProjectionContext(ByVal context As CanonicalMemberSet) As LiveReplayState
        If context Is Nothing Then Throw New ArgumentNullException(Resources2.ResourceStrings.ContextArgumentName())
        Dim projectionContext As New LiveReplayState(context.VariantKey, context.TopologySnapshot, context.ProjectedMembers)
        projectionContext.LiveInputSnapshots = context.LiveInputSnapshots
        projectionContext.PriorCanonicalMembers = context.PriorCanonicalMembers
        projectionContext.PriorPendingChangedNodeIDs = context.PriorPendingChangedNodeIDs
        projectionContext.PriorReplayContext = context.PriorReplayContext?.Clone()
        projectionContext.PriorReplayMembersByNodeID = If(context.PriorReplayMembersByNodeID Is Nothing, Nothing, New Dictionary(Of String, Pat_IFC_Member)(context.PriorReplayMembersByNodeID, StringComparer.OrdinalIgnoreCase))
        ' The projection counts as replaced only when the context reports a topology, so a context
        ' without one replays onto the existing projection.
        projectionContext.ReplacedProjection = context.HasTopology
        Return projectionContext
    End Function

    ''' <summary>
    ''' Stores members back into the context as variant inputs. When returnMirilioProjection is set,
    ''' the context is also asked to give back its projection.
    ''' </summary>
    Private Sub ApplyMembers(ByVal context As CanonicalMemberSet, ByVal members As IEnumerable(Of Pat_IFC_Member), Optional ByVal returnMirilioProjection As Boolean = False)
        If context Is Nothing Then Throw New ArgumentNullException(Resources2.ResourceStrings.ContextArgumentName())
        context.StoreVariantInputs(members, AppGlobals.ViewModel.AllAngleProfilesList, returnMirilioProjection)
    End Sub

    ''' <summary>
    ''' Undoes an incremental attempt from the copies taken in CreateIncrementalInput. A null
    ''' context is a no-op, so callers on failure paths need no guard. With restoreMirilioProjection
    ''' True the tower gets the rollback projection; with False it gets the projected members the
    ''' run started from.
    ''' </summary>
    Private Sub RestoreProjection(ByVal context As CanonicalMemberSet, Optional ByVal restoreMirilioProjection As Boolean = True)
        If context Is Nothing Then Return
        context.RestoreMemberStates()
        ReplaceTowerMembers(If(restoreMirilioProjection, context.RollbackProjectedMembers, context.ProjectedMembers))
        SetCanonicalMembers(context.VariantKey, context.PriorCanonicalMembers)
        ' A variant that had no replay members before the run loses its entry instead of keeping
        ' an empty map, so later TryGetValue calls still see it as absent.
        If context.PriorReplayMembersByNodeID Is Nothing Then _ifcMemberTopologyReplayMembersByVariant.Remove(context.VariantKey) Else _ifcMemberTopologyReplayMembersByVariant(context.VariantKey) = New Dictionary(Of String, Pat_IFC_Member)(context.PriorReplayMembersByNodeID, StringComparer.OrdinalIgnoreCase)
        If context.PriorReplayContext Is Nothing Then _ifcMemberTopologyReplayContextsByVariant.Remove(context.VariantKey) Else _ifcMemberTopologyReplayContextsByVariant(context.VariantKey) = context.PriorReplayContext.Clone()
        ' The pending list is emptied and refilled from the saved copy instead of being replaced,
        ' so every holder of the list object sees the restored IDs.
        _pendingIFCMemberTopologyChangedNodeIDs.Clear()
        _pendingIFCMemberTopologyChangedNodeIDs.AddRange(context.PriorPendingChangedNodeIDs)
    End Sub

    ''' <summary>
    ''' Serializes the selected tower's working topology. GetDisabledReason compares the result with
    ''' the signature stored for the incremental model, and ApplyChanges joins it with the geometry
    ''' settings signature to form the model signature.
    ''' </summary>
    Private Function CurrentTopologySignature() As String
        Dim variantKey As String = GetSelectedTowerId()
        Return CanonicalMemberSet.SerializeTopology(variantKey, _mirilioInputSession.GetWorkingTopology(variantKey))
    End Function

    ''' <summary>
    ''' Entry point for applying a change snapshot. It returns a result for every input, using the
    ''' full rebuild as the fallback whenever the incremental route is not allowed or fails. Both
    ''' arguments are required, and the progress callback receives a percentage and two message
    ''' strings.
    ''' </summary>
    Friend Function ApplyChanges(ByVal topologySnapshot As ChangeSnapshot, ByVal progressAction As Action(Of Integer, String, String)) As RecalculationResult
        If topologySnapshot Is Nothing Then Throw New ArgumentNullException(Resources2.ResourceStrings.ChangesArgumentName())
        If progressAction Is Nothing Then Throw New ArgumentNullException(Resources2.ResourceStrings.ProgressArgumentName())
        ' Edits that change no geometry skip all calculation and return a plan with no affected
        ' members, zero revisions and an empty fallback reason, carrying only the members to
        ' display.
        If Not topologySnapshot.Changes.HasGeometryChanges Then
            Dim noOpSnapshot As New CalculationPlan(topologySnapshot.CalculationMode, topologySnapshot.CalculationMode, topologySnapshot.Changes, Nothing, topologySnapshot.Changes.DisplayChangedMembers, 0L, 0L, Resources2.ResourceStrings.EmptyValue(), Nothing, Nothing, Nothing)
            Return New RecalculationResult(noOpSnapshot, True, Nothing, topologySnapshot.Changes.DisplayChangedMembers, False, Resources2.ResourceStrings.EmptyValue(), Nothing)
        End If
        ' Changed node IDs are collected before any calculation, so the pending list
        ' RestoreProjection saves and restores already includes this batch.
        CollectPendingChangedNodeIDs(topologySnapshot.Changes.GeometryChangedMembers)
        ConnectionBuilder.EnsureTopologyIds(AppGlobals.ViewModel.TowerIFCMembers)
        ' This copy of the live members is taken before the canonical members replace the tower
        ' members. Every fallback plan below is built from it.
        Dim freshMembers As List(Of Pat_IFC_Member) = Pat_IFC_Member.ToMemberList(AppGlobals.ViewModel.TowerIFCMembers)
        Dim modelSignature As String = CurrentTopologySignature() & Resources2.ResourceStrings.SignatureSeparator() & CurrentGeometrySettingsSignature()
        ' A disable is tied to the model signature it was recorded for. Once the topology or
        ' geometry settings change, the stored signature and reason are cleared and incremental
        ' calculation gets another chance.
        If Not String.Equals(_MirilioIncrementalDisabledModelSignature, modelSignature, StringComparison.Ordinal) Then
            _MirilioIncrementalDisabledModelSignature = Resources2.ResourceStrings.EmptyValue()
            _MirilioIncrementalDisabledReason = Resources2.ResourceStrings.EmptyValue()
        End If
        LogChangedMembers(topologySnapshot.Changes)
        Dim disabledReason As String = GetDisabledReason(topologySnapshot.CalculationMode, modelSignature)
        ' A full request, or any non-empty disabled reason, takes the full route with no
        ' incremental context, so RunFullCalculation builds its own rollback context.
        If topologySnapshot.CalculationMode = IFCIncrementalCalculationMode.Full OrElse Not String.IsNullOrEmpty(disabledReason) Then
            Dim fullResult As CalculationPlan = CreateIncrementalCalculation(topologySnapshot, freshMembers, disabledReason)
            LogCalculationSummary(fullResult, freshMembers.Count)
            Return RunFullCalculation(fullResult, progressAction, Nothing)
        Else
            Dim canonicalMembers As List(Of Pat_IFC_Member) = GetCanonicalMembers(GetSelectedTowerId())
            Dim projectionContext As CanonicalMemberSet = CreateIncrementalInput(topologySnapshot.Changes, canonicalMembers)
            Dim incrementalSnapshot As CalculationPlan = Nothing
            Try
                Dim calculationState As New CalculationState()
                Dim modelProjection As RuleCatalog.MemberChangeSet = ToModelInput(projectionContext)
                ' The tower members are swapped to the canonical members before the core
                ' calculation runs, so the live model matches the member list passed to it.
                ReplaceTowerMembers(projectionContext.CanonicalMembers)
                calculationState.Members = Pat_IFC_Member.ToMemberList(projectionContext.CanonicalMembers)
                ' The expander delegate lets the model widen its member set by design group
                ' through the calculation state, which shares the same member list.
                incrementalSnapshot = _MirilioIncrementalModelContext.CalculateCore(modelProjection, topologySnapshot.CalculationMode, calculationState.Members, New MemberExpander(AddressOf calculationState.FilterByDesignGroup), projectionContext.ProjectedMemberNamesByCanonicalNodeID)
                LogCalculationSummary(incrementalSnapshot, calculationState.Members.Count)
            Catch ex As Exception
                ' Only the projection swap is undone here, using the starting projected members.
                ' The incremental plan is then replaced by one built from the fresh members with
                ' the exception message as its reason.
                RestoreProjection(projectionContext, False)
                incrementalSnapshot = CreateIncrementalCalculation(topologySnapshot, freshMembers, ex.Message)
                LogCalculationSummary(incrementalSnapshot, freshMembers.Count)
            End Try
            ' The plan's mode, not the requested mode, decides the route. The model may downgrade
            ' an incremental request to full or to compare.
            If incrementalSnapshot.Mode = IFCIncrementalCalculationMode.Full Then Return RunFullCalculation(incrementalSnapshot, progressAction, projectionContext)
            If incrementalSnapshot.Mode = IFCIncrementalCalculationMode.Compare Then Return RunVerifiedCalculation(incrementalSnapshot, projectionContext, progressAction)
            Try
                ' The commit flag is True, so a successful run also updates the incremental model
                ' context and replay state.
                Return RunIncrementalCalculation(incrementalSnapshot, projectionContext, progressAction, True, Nothing)
            Catch ex As Exception
                ' A failed incremental apply is only logged as a warning. The caller still gets a
                ' result, from a full rebuild that receives the same context for rollback.
                AppGlobals.LoggerFor(Resources2.ResourceStrings.IncrementalApplyLogContext()).Warning(Resources2.ResourceStrings.IncrementalApplyFailedTemplate(), ex.Message)
                Dim fullSnapshot As CalculationPlan = CreateIncrementalCalculation(topologySnapshot, freshMembers, ex.Message)
                LogCalculationSummary(fullSnapshot, freshMembers.Count)
                Return RunFullCalculation(fullSnapshot, progressAction, projectionContext)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Returns the first reason incremental calculation is blocked, or an empty string when it is
    ''' allowed. Checks run from cheapest to most expensive: the recorded disable, a missing model,
    ''' changed settings, changed topology, changed projection, missing canonical members and
    ''' finally model validation. A full request always returns empty because no incremental work is
    ''' planned.
    ''' </summary>
    Private Function GetDisabledReason(ByVal calculationMode As IFCIncrementalCalculationMode, ByVal modelSignature As String) As String
        If calculationMode = IFCIncrementalCalculationMode.Full Then Return Resources2.ResourceStrings.EmptyValue()
        ' Reaching here with equal signatures means ApplyChanges kept the disable because the
        ' model is unchanged, so the recorded reason is reused without running the later checks.
        If String.Equals(_MirilioIncrementalDisabledModelSignature, modelSignature, StringComparison.Ordinal) Then Return _MirilioIncrementalDisabledReason
        If _MirilioIncrementalModelContext Is Nothing Then Return Resources2.ResourceStrings.MissingModelContextReason()
        If Not String.Equals(_MirilioIncrementalSettingsSignature, CurrentGeometrySettingsSignature(), StringComparison.Ordinal) Then Return Resources2.ResourceStrings.SettingsChangedReason()
        If Not String.Equals(_MirilioIncrementalTopologySignature, CurrentTopologySignature(), StringComparison.Ordinal) Then Return Resources2.ResourceStrings.TopologyChangedReason()
        Try
            ' Serializing the live members can throw InvalidOperationException. Its message then
            ' becomes the disabled reason instead of escaping to the caller.
            If Not String.Equals(_MirilioIncrementalProjectionSignature, IncrementalModel.SerializeTopology(AppGlobals.ViewModel.TowerIFCMembers), StringComparison.Ordinal) Then Return Resources2.ResourceStrings.ProjectionChangedReason()
        Catch ex As InvalidOperationException
            Return ex.Message
        End Try
        Dim canonicalMembers As List(Of Pat_IFC_Member) = GetCanonicalMembers(GetSelectedTowerId())
        If canonicalMembers Is Nothing Then Return Resources2.ResourceStrings.MissingCanonicalMembersReason()
        Dim validationError As String = Resources2.ResourceStrings.EmptyValue()
        ' Validation runs last because it needs both the model context and the canonical members
        ' confirmed above. The model fills validationError when it rejects the members.
        If Not _MirilioIncrementalModelContext.TryValidate(Pat_IFC_Member.ToMemberList(canonicalMembers), validationError) Then Return validationError
        Return Resources2.ResourceStrings.EmptyValue()
    End Function

    ''' <summary>
    ''' Writes one debug line per changed member with its field masks, the auto flags and values for
    ''' axis and thickness offsets, its angle section and the flange swap flag.
    ''' </summary>
    Private Shared Sub LogChangedMembers(ByVal changes As RuleCatalog.MemberChangeSet)
        For Each member As Pat_IFC_Member In changes.ChangedMembers
            DebugLog.WriteDebug(AppGlobals.LoggerFor(Resources2.ResourceStrings.ChangedMembersLogContext()), Resources2.ResourceStrings.ChangedMemberTemplate(), New Object() {member.Name, member.TopologyNodeID, changes.GetFields(member).ToString(), changes.GetOffsetFields(member).ToString(), member.IsAutoAxisStartOffsetEnabled, member.UI_AxisStartOffset, member.IsAutoAxisEndOffsetEnabled, member.UI_AxisEndOffset, member.IsAutoStartThicknessOffsetEnabled, member.UI_StartThicknessOffset, member.IsAutoEndThicknessOffsetEnabled, member.UI_EndThicknessOffset, member.UI_AngleSection, member.IsFlangeABSwapped})
        Next
    End Sub

    ''' <summary>
    ''' Logs one summary line per plan, including whether a model context exists and is valid. A
    ''' fallback from a non-full request to full is logged as a warning and the method stops there.
    ''' Otherwise, when a model exists, it logs the dependency edges and atomic groups that touch
    ''' the affected members, grouped by kind.
    ''' </summary>
    Private Sub LogCalculationSummary(ByVal snapshot As CalculationPlan, ByVal liveTopologyCount As Integer)
        Dim hasModelContext As Boolean = _MirilioIncrementalModelContext IsNot Nothing
        Dim contextIsValid As Boolean = hasModelContext AndAlso _MirilioIncrementalModelContext.IsValid
        DebugLog.WriteDebug(AppGlobals.LoggerFor(Resources2.ResourceStrings.CalculationLogContext()), Resources2.ResourceStrings.CalculationSummaryTemplate(), New Object() {snapshot.RequestedMode.ToString(), snapshot.Mode.ToString(), snapshot.Changes.Count, snapshot.Changes.AggregateFields.ToString(), snapshot.Changes.GeometryChangedMembers.Count, snapshot.AffectedMembers.Count, liveTopologyCount, hasModelContext, contextIsValid, snapshot.FallbackReason})
        If snapshot.Mode = IFCIncrementalCalculationMode.Full AndAlso snapshot.RequestedMode <> IFCIncrementalCalculationMode.Full Then
            AppGlobals.LoggerFor(Resources2.ResourceStrings.CalculationLogContext()).Warning(Resources2.ResourceStrings.CalculationFallbackTemplate(), snapshot.RequestedMode.ToString(), snapshot.FallbackReason)
            Return
        End If
        If hasModelContext Then
            Dim affectedFilter As New MemberSetFilter(Nothing)
            ' Identity comparison makes membership depend on the object instance, so two members
            ' that compare equal in another way are still told apart.
            affectedFilter.MemberSet = New HashSet(Of Pat_IFC_Member)(snapshot.AffectedMembers, IdentityComparer(Of Pat_IFC_Member).Instance)
            Dim edgeFilter As New Func(Of DependencyEdge, Boolean)(AddressOf affectedFilter.IsLinkInSet)
            Dim edgeKindSelector As New Func(Of DependencyEdge, IFCMemberDependencyEdgeKind)(AddressOf DelegateCache.Instance.GetEdgeKind)
            Dim dependentIdSelector As New Func(Of DependencyEdge, String)(AddressOf DelegateCache.Instance.GetDependentTopologyId)
            For Each edgeGroup As IGrouping(Of IFCMemberDependencyEdgeKind, DependencyEdge) In _MirilioIncrementalModelContext.DependencyGraph.Edges.Where(edgeFilter).GroupBy(edgeKindSelector)
                ' Each edge group logs its kind, its edge count and its distinct dependent
                ' topology IDs, with case ignored. For example, edges to "A", "a" and "B" list two
                ' IDs.
                DebugLog.WriteDebug(AppGlobals.LoggerFor(Resources2.ResourceStrings.CalculationLogContext()), Resources2.ResourceStrings.EdgeGroupTemplate(), New Object() {edgeGroup.Key.ToString(), edgeGroup.Count(), String.Join(Resources2.ResourceStrings.ListSeparator(), edgeGroup.Select(dependentIdSelector).Distinct(StringComparer.OrdinalIgnoreCase))})
            Next
            Dim groupFilter As New Func(Of DependencyGroup, Boolean)(AddressOf affectedFilter.IsGroupTouchingSet)
            Dim groupKindSelector As New Func(Of DependencyGroup, IFCMemberDependencyGroupKind)(AddressOf DelegateCache.Instance.GetGroupKind)
            Dim groupMembersSelector As New Func(Of DependencyGroup, IEnumerable(Of Pat_IFC_Member))(AddressOf DelegateCache.Instance.GetGroupMembers)
            For Each groupByKind As IGrouping(Of IFCMemberDependencyGroupKind, DependencyGroup) In _MirilioIncrementalModelContext.DependencyGraph.AtomicGroups.Where(groupFilter).GroupBy(groupKindSelector)
                ' Each group kind logs how many groups touch the affected set and how many
                ' distinct member instances those groups hold together. A member shared by two
                ' groups counts once.
                DebugLog.WriteDebug(AppGlobals.LoggerFor(Resources2.ResourceStrings.CalculationLogContext()), Resources2.ResourceStrings.AtomicGroupTemplate(), New Object() {groupByKind.Key.ToString(), groupByKind.Count(), groupByKind.SelectMany(groupMembersSelector).Distinct(IdentityComparer(Of Pat_IFC_Member).Instance).Count()})
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the whole tower model and returns the resulting live members. When the caller
    ''' passes no context, a rollback context is built from the canonical members, or from the
    ''' current tower members if the variant has none. The rebuild itself still receives the
    ''' caller's context, which may be Nothing.
    ''' </summary>
    Private Function RunFullCalculation(ByVal snapshot As CalculationPlan, ByVal progressAction As Action(Of Integer, String, String), Optional ByVal context As CanonicalMemberSet = Nothing) As RecalculationResult
        Dim resultContext As CanonicalMemberSet = context
        If context Is Nothing Then resultContext = CreateIncrementalInput(snapshot.Changes, If(GetCanonicalMembers(GetSelectedTowerId()), AppGlobals.ViewModel.TowerIFCMembers.ToList()))
        Dim rebuildStopwatch As Stopwatch = Stopwatch.StartNew()
        Try
            ' On any failure the projection is rolled back to its saved state. The incremental
            ' model is then reset even if the rollback throws, and the original exception is
            ' rethrown.
            RebuildTowerModel(progressAction, context)
        Catch
            Try
                RestoreProjection(resultContext, True)
            Finally
                ResetMirilioContext(Resources2.ResourceStrings.RebuildFailedReason())
            End Try
            Throw
        Finally
            rebuildStopwatch.Stop()
        End Try
        Dim compareResult As RuleCatalog.VerificationResult = Nothing
        ' A compare request that ended in a full rebuild still reports a verification result,
        ' marked NotCompared and carrying the rebuild time. Its member count comes from the
        ' model's ordered members, or the plan's affected members when no model exists.
        If snapshot.RequestedMode = IFCIncrementalCalculationMode.Compare Then
            compareResult = New RuleCatalog.VerificationResult(IFCApplyVerificationStatus.NotCompared, Nothing, New Nullable(Of Long)(rebuildStopwatch.ElapsedMilliseconds), 0, If(_MirilioIncrementalModelContext?.OrderedMembers.Count, snapshot.AffectedMembers.Count), snapshot.FallbackReason)
            LogReplayReport(compareResult, Nothing, Nothing)
        End If
        Return New RecalculationResult(snapshot, True, Pat_IFC_Member.ToMemberList(AppGlobals.ViewModel.TowerIFCMembers), snapshot.DisplayChangedMembers, True, snapshot.FallbackReason, compareResult)
    End Function

    ''' <summary>
    ''' Runs a fresh full calculation and an incremental one through the verification runner and
    ''' compares them. The closure carries the plan, context, progress callback and any result plan
    ''' between the three delegates: the fresh run, the incremental run and the final live write. A
    ''' mismatch disables the incremental model for the current model signature.
    ''' </summary>
    Private Function RunVerifiedCalculation(ByVal snapshot As CalculationPlan, ByVal context As CanonicalMemberSet, ByVal progressAction As Action(Of Integer, String, String)) As RecalculationResult
        Dim baseSnapshot As New CalculationClosure()
        baseSnapshot.Owner = Me
        baseSnapshot.BaseSnapshot = snapshot
        baseSnapshot.Options = context
        baseSnapshot.ProgressReporter = progressAction
        baseSnapshot.ResultSnapshot = Nothing
        Dim freshAction As Func(Of MemberSignatureSet) = New Func(Of MemberSignatureSet)(AddressOf baseSnapshot.ExecuteAndCollect)
        Dim incrementalAction As Func(Of MemberSignatureSet) = New Func(Of MemberSignatureSet)(AddressOf baseSnapshot.RunWithPrefixedProgress)
        Dim liveWriteAction As Action = New Action(AddressOf baseSnapshot.RunFinalizeAndReset)
        ' The step total passed to the runner is the number of canonical members in the context.
        Dim totalSteps As Integer = Pat_IFC_Member.ToMemberList(baseSnapshot.Options.CanonicalMembers).Count
        Dim verification As VerificationOutcome = VerificationRunner.Run(freshAction, incrementalAction, liveWriteAction, 0, totalSteps, New Func(Of Integer)(AddressOf baseSnapshot.CountAffectedMembers))
        Dim applyVerification As RuleCatalog.VerificationResult = verification.Verification
        If applyVerification.Status = IFCApplyVerificationStatus.Mismatch Then DisableIncrementalModel(applyVerification.Detail)
        LogReplayReport(applyVerification, verification.MismatchNodeIDs, verification)
        ' If no delegate stored a result plan, the base plan is used, with a dependency expansion
        ' marked unavailable that carries the verification detail.
        Dim freshSnapshot As CalculationPlan = If(baseSnapshot.ResultSnapshot, WithDependencyExpansion(baseSnapshot.BaseSnapshot, Nothing, IFCDependencyExpansionSnapshot.CreateUnavailable(Resources2.ResourceStrings.VerificationUnavailablePrefix() & applyVerification.Detail, totalSteps)))
        ' When no comparison happened, the display plan is rebuilt as full mode, keeping the base
        ' plan's changes and revisions but the fresh plan's affected members and expansion.
        Dim displaySnapshot As CalculationPlan = If(applyVerification.Status = IFCApplyVerificationStatus.NotCompared, New CalculationPlan(baseSnapshot.BaseSnapshot.RequestedMode, IFCIncrementalCalculationMode.Full, baseSnapshot.BaseSnapshot.Changes, freshSnapshot.AffectedMembers, baseSnapshot.BaseSnapshot.DisplayChangedMembers, baseSnapshot.BaseSnapshot.ContextRevision, baseSnapshot.BaseSnapshot.GraphRevision, applyVerification.Detail, freshSnapshot.DependencyExpansion, Nothing, Nothing), freshSnapshot)
        Return New RecalculationResult(displaySnapshot, True, verification.FullSnapshot.Members, Nothing, True, applyVerification.Detail, applyVerification)
    End Function

    ''' <summary>
    ''' Applies the plan incrementally. It checks the model and geometry session, solves offsets
    ''' member by member along the dependency graph, replays the topology onto the live members and
    ''' reruns the bolt, mark and splice steps. Every rejection throws InvalidOperationException,
    ''' which ApplyChanges turns into a full rebuild. The model context and replay state are updated
    ''' only when commitResult is True.
    ''' </summary>
    Private Function RunIncrementalCalculation(ByVal snapshot As CalculationPlan, ByVal context As CanonicalMemberSet, ByVal progressAction As Action(Of Integer, String, String), ByVal commitResult As Boolean, Optional ByVal commitProgressAction As Action(Of CalculationPlan) = Nothing) As RecalculationResult
        Dim applySnapshot As New IncrementalClosure()
        applySnapshot.Host = Me
        applySnapshot.ResultBase = snapshot
        applySnapshot.ProgressSink = progressAction
        applySnapshot.ResultCallback = commitProgressAction
        Dim rejectionReason As String = Resources2.ResourceStrings.EmptyValue()
        applySnapshot.OrderedMembers = Pat_IFC_Member.ToMemberList(context.CanonicalMembers)
        ' The model must accept the plan for this exact member order, otherwise the run stops
        ' before any live member is replaced.
        If Not _MirilioIncrementalModelContext.IsResultValid(applySnapshot.ResultBase, applySnapshot.OrderedMembers, rejectionReason) Then Throw New InvalidOperationException(rejectionReason)
        Dim seedSession As ConnectionResolver = _MirilioIncrementalModelContext.GeometrySession
        If seedSession Is Nothing Then Throw New InvalidOperationException(Resources2.ResourceStrings.MissingGeometrySessionMessage())
        ' The solver works on a snapshot of the geometry session, and the snapshot must validate
        ' before the tower members are swapped to the canonical ones.
        applySnapshot.SolveSpec = seedSession.Snapshot()
        If Not applySnapshot.SolveSpec.TryValidate(rejectionReason) Then Throw New InvalidOperationException(rejectionReason)
        ReplaceTowerMembers(context.CanonicalMembers)
        ' The solver gets its solve passes, member ordering and connection lookups as delegates
        ' into the closure and snapshot, so all passes share the closure's state, including the
        ' resolved set and the pass count reset below.
        applySnapshot.Solver = New OffsetSolver(applySnapshot.SolveSpec.TowerMembers, New Func(Of ProgressReport, PassResult)(AddressOf applySnapshot.RunSolve), New Func(Of IEnumerable(Of Pat_IFC_Member), List(Of Pat_IFC_Member))(AddressOf applySnapshot.GetOrderedActiveMembers), applySnapshot.ProgressSink, AppGlobals.ViewModel.FlangeClearanceGap, New Func(Of IFCMemConnect, Pat_IFC_Member)(AddressOf applySnapshot.SolveSpec.FindMemberByConnection), New Func(Of IFCMemConnect, IReadOnlyList(Of Pat_IFC_Member))(AddressOf applySnapshot.SolveSpec.GetMembersAt), New Func(Of ProgressReport, IReadOnlyList(Of Pat_IFC_Member), PassResult)(AddressOf applySnapshot.RunSolveWithMembers))
        applySnapshot.Observer = New DependencyExpansionBuilder(applySnapshot.ResultBase.Changes, applySnapshot.OrderedMembers, applySnapshot.ResultBase.DesignGroupRootParents, context.ProjectedMemberNamesByCanonicalNodeID)
        applySnapshot.ResolvedMembers = New HashSet(Of Pat_IFC_Member)(IdentityComparer(Of Pat_IFC_Member).Instance)
        applySnapshot.PassCount = 0
        Dim publishRealizedIFCTopology As Action(Of IReadOnlyList(Of Pat_IFC_Member)) = New Action(Of IReadOnlyList(Of Pat_IFC_Member))(AddressOf applySnapshot.SolveAndValidate)
        Dim cloneRealizedIFCMember As Action(Of IReadOnlyList(Of Pat_IFC_Member), IReadOnlyList(Of Pat_IFC_Member)) = New Action(Of IReadOnlyList(Of Pat_IFC_Member), IReadOnlyList(Of Pat_IFC_Member))(AddressOf applySnapshot.RecordPass)
        Dim applyNamingResult As DependencyLinkHandler = Nothing
        If applySnapshot.Observer IsNot Nothing Then applyNamingResult = New DependencyLinkHandler(AddressOf applySnapshot.Observer.AddMemberNode)
        ' Walks the dependency graph from the plan's roots through its affected members, using the
        ' accepted dependency signatures. Each pass is solved and validated, then recorded. The
        ' final flag is True only for incremental requests, not compare runs.
        Dim handler As MemberPassResult = DependencyResolver.ResolveMembers(_MirilioIncrementalModelContext.DependencyGraph, applySnapshot.OrderedMembers, applySnapshot.ResultBase.CalculationRoots, applySnapshot.ResultBase.AffectedMembers, _MirilioIncrementalModelContext.AcceptedDependencySignatures, publishRealizedIFCTopology, New Func(Of MemberDependencyGraph)(AddressOf applySnapshot.BuildResult), applyNamingResult, cloneRealizedIFCMember, True, applySnapshot.ResultBase.RequestedMode = IFCIncrementalCalculationMode.Incremental)
        Dim dependencyGraph As MemberDependencyGraph = handler.DependencyGraph
        ' The live plan keeps the original plan's fields but takes the members the resolver
        ' calculated and the observer's expansion snapshot. The optional callback receives it
        ' before the live model is touched.
        Dim liveApplySnapshot As CalculationPlan = WithDependencyExpansion(applySnapshot.ResultBase, handler.CalculatedMembers, applySnapshot.Observer?.CreateSnapshot())
        applySnapshot.ResultCallback?.Invoke(liveApplySnapshot)
        Dim liveContext As LiveReplayState = ToProjectionContext(context)
        ' Replay uses a separate copy of the context, so the rollback copies in the original
        ' context survive whatever the replay does.
        Dim liveProjectionReady As Boolean = TryReplayMemberTopology(liveContext, applySnapshot.ProgressSink, context)
        ApplyBoltParameters(AppGlobals.ViewModel.TowerIFCMembers)
        ProcessMembers(applySnapshot.ProgressSink, Nothing)
        ' Marks are numbered from the view model's first mark number after processing, followed by
        ' assigning splice joints to the members.
        Pat_IFC_Member.AssignSylezaMark(AppGlobals.ViewModel.TowerIFCMembers, AppGlobals.ViewModel.FirstSylezaMarkNo)
        Pat_IFC_Member.AssignSpliceJointToMember(AppGlobals.ViewModel.TowerIFCMembers)
        If commitResult Then
            ' Committing stores the solved snapshot and new dependency graph as the model's
            ' baseline, then clears replay state that no longer applies, depending on whether the
            ' live replay succeeded.
            UpdateIncrementalContext(applySnapshot.SolveSpec, dependencyGraph)
            ClearStaleReplayState(liveContext, liveProjectionReady)
        End If
        DebugLog.WriteDebug(AppGlobals.LoggerFor(Resources2.ResourceStrings.IncrementalResultLogContext()), Resources2.ResourceStrings.IncrementalResultTemplate(), New Object() {handler.CalculatedMembers.Count, applySnapshot.ResultBase.AffectedMembers.Count, handler.PassCount, applySnapshot.OrderedMembers.Count, liveProjectionReady, commitResult})
        Return New RecalculationResult(liveApplySnapshot, True, Pat_IFC_Member.ToMemberList(AppGlobals.ViewModel.TowerIFCMembers), Nothing, True, Resources2.ResourceStrings.EmptyValue(), Nothing)
    End Function

    ''' <summary>
    ''' Copies a plan and replaces only its affected members and dependency expansion. Modes,
    ''' changes, revisions, fallback reason, roots and design group parents are carried over
    ''' unchanged.
    ''' </summary>
    Private Shared Function WithDependencyExpansion(ByVal snapshot As CalculationPlan, ByVal affectedMembers As IEnumerable(Of Pat_IFC_Member), ByVal dependencyExpansion As IFCDependencyExpansionSnapshot) As CalculationPlan
        Return New CalculationPlan(snapshot.RequestedMode, snapshot.Mode, snapshot.Changes, affectedMembers, snapshot.DisplayChangedMembers, snapshot.ContextRevision, snapshot.GraphRevision, snapshot.FallbackReason, dependencyExpansion, snapshot.CalculationRoots, snapshot.DesignGroupRootParents)
    End Function

End Class
End Namespace
