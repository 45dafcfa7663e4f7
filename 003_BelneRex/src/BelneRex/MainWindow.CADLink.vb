' Replays member topology operations against the selected tower's live member list and lets them
' be undone. Before a replay changes anything, ReplayMemberTopology copies the input session's
' working topology, the per-variant replay member map, the replay context and the canonical
' members. It runs the operation through ConnectionBuilder and, for move-connection operations,
' refits geometry while checking that unaffected members stay unchanged. It then reprocesses
' members and stores a RollbackState under the operation's OperationGroupID, which
' RollBackMemberTopology later consumes and ClearRollbackState discards. CaptureReplayState copies
' the same per-variant dictionaries into a LiveReplayState and rebuilds the live members from
' canonical members when operations or user topology paths exist.
Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' Writes one information entry with the status, timings, member counts, detail and changed
    ''' node IDs. A null ID sequence is joined as empty. Warnings follow only when a comparison with
    ''' at least one mismatch is supplied. For example, 35 mismatches produce a header reporting 35
    ''' and 20, then detail for the first 20 mismatches.
    ''' </summary>
    Private Shared Sub LogReplayReport(
        ByVal result As RuleCatalog.VerificationResult,
        ByVal meshChangedNodeIDs As IEnumerable(Of String),
        Optional ByVal fullMeshComparison As RuleCatalog.VerificationOutcome = Nothing)
        MemberTopology.AppGlobals.LoggerFor(Resources2.ResourceStrings.Y()).Information(Resources2.ResourceStrings.y(),
                             result.Status.ToString(),
                             result.CandidateMilliseconds,
                             result.FullMilliseconds,
                             result.AffectedMemberCount,
                             result.TotalMemberCount,
                             result.Detail,
                             String.Join(Resources2.ResourceStrings.u(), If(meshChangedNodeIDs, Enumerable.Empty(Of String))))
        ' A missing comparison and an empty mismatch list both skip all warning output.
        If fullMeshComparison IsNot Nothing AndAlso fullMeshComparison.MismatchDetails.Count <> 0 Then
            MemberTopology.AppGlobals.LoggerFor(Resources2.ResourceStrings.Y()).Warning(Resources2.ResourceStrings.Z(), fullMeshComparison.MismatchDetails.Count, fullMeshComparison.MismatchFieldCount, Math.Min(20, fullMeshComparison.MismatchDetails.Count))
            ' Take(20) keeps this loop in line with the Math.Min(20, ...) figure reported in the
            ' header above.
            For Each mismatch In fullMeshComparison.MismatchDetails.Take(20)
                MemberTopology.AppGlobals.LoggerFor(Resources2.ResourceStrings.Y()).Warning(
                    Resources2.ResourceStrings.z(),
                    mismatch.MemberNodeID,
                    mismatch.MemberIdentity,
                    mismatch.DifferenceCount,
                    mismatch.Fields.Count,
                    mismatch.CandidateCoordinateTolerance,
                    mismatch.FullCoordinateTolerance)
                ' Fields are not capped, so every field of each of the first 20 mismatches is
                ' logged.
                For Each field In mismatch.Fields
                    MemberTopology.AppGlobals.LoggerFor(Resources2.ResourceStrings.Y()).Warning(
                        Resources2.ResourceStrings.aA(),
                        mismatch.MemberNodeID,
                        field.FieldName,
                        field.CandidateFieldPresent,
                        field.FullFieldPresent,
                        System.Text.Json.JsonSerializer.Serialize(field.CandidateValue),
                        System.Text.Json.JsonSerializer.Serialize(field.FullValue))
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a plan that keeps the requested calculation mode, passes
    ''' IFCIncrementalCalculationMode.Full as the second mode and uses zero for both counts. The
    ''' request's changes, display members and the caller's detail are carried through unchanged.
    ''' </summary>
    Private Shared Function CreateIncrementalCalculation(
        ByVal request As RuleCatalog.ChangeSnapshot,
        ByVal changedMembers As IEnumerable(Of AlreTor.Pat_IFC_Member),
        ByVal detail As String) As RuleCatalog.CalculationPlan
        ' The expansion snapshot stays Nothing unless the mode is Compare or Incremental. In those
        ' modes it is marked unavailable, with the detail appended to a resource prefix.
        Dim expansionSnapshot As IFCDependencyExpansionSnapshot = Nothing
        If request.CalculationMode = IFCIncrementalCalculationMode.Compare OrElse
           request.CalculationMode = IFCIncrementalCalculationMode.Incremental Then
            expansionSnapshot = IFCDependencyExpansionSnapshot.CreateUnavailable(Resources2.ResourceStrings.aa() & detail, 0)
        End If

        Return New RuleCatalog.CalculationPlan(request.CalculationMode,
                        IFCIncrementalCalculationMode.Full,
                        request.Changes,
                        changedMembers,
                        request.Changes.DisplayChangedMembers,
                        0,
                        0,
                        detail,
                        expansionSnapshot,
                        Nothing,
                        Nothing)
    End Function

    ''' <summary>
    ''' Records which model signature the incremental path was disabled for and why. A blank or
    ''' whitespace reason is replaced by a resource default before it is stored and passed on.
    ''' </summary>
    Private Sub DisableIncrementalModel(ByVal reason As String)
        _MirilioIncrementalDisabledModelSignature = CurrentTopologySignature() & Resources2.ResourceStrings.n() & T()
        _MirilioIncrementalDisabledReason = If(
            String.IsNullOrWhiteSpace(reason),
            Resources2.ResourceStrings.aB(),
            reason)

        ' Without an existing context only the two fields change; with one, the context is
        ' invalidated with the same reason.
        If _MirilioIncrementalModelContext IsNot Nothing Then
            _MirilioIncrementalModelContext.Invalidate(_MirilioIncrementalDisabledReason)
        End If
    End Sub

    ''' <summary>
    ''' Delegates entirely to ExecuteAndLogMemberOperation. GetOrCreateReplayContext may add a
    ''' replay context for the selected tower even though nothing is replayed yet.
    ''' </summary>
    Friend Function CreateTopologyOperation(
        ByVal member As AlreTor.Pat_IFC_Member,
        ByVal globalIFCMembers As IEnumerable(Of AlreTor.Pat_IFC_Member),
        ByVal affectedGeometryMembers As IEnumerable(Of AlreTor.Pat_IFC_Member),
        ByVal includeVisualNetworks As Boolean,
        ByVal tolerance As Decimal) As MemberTopology.OperationPlan

        Return MemberTopology.ConnectionBuilder.ExecuteAndLogMemberOperation(member,
                      globalIFCMembers,
                      affectedGeometryMembers,
                      includeVisualNetworks,
                      tolerance,
                      GetOrCreateReplayContext(GetSelectedTowerId()))
    End Function

    ''' <summary>
    ''' Applies a prepared operation to the live members. On failure it restores the pre-call state
    ''' and returns an unsuccessful change set instead of throwing.
    ''' </summary>
    Friend Function ReplayMemberTopology(
        ByVal transformation As MemberTopology.OperationPlan,
        ByVal progressUpdate As Action(Of Integer, String, String)) As MemberTopology.MemberChangeSet

        ' A null or ineligible plan returns before any state is read or changed, falling back to
        ' resource text for the reason and group ID.
        If transformation Is Nothing OrElse Not transformation.IsEligible Then
            Return New MemberTopology.MemberChangeSet(False,
                            If(transformation?.FailureReason, Resources2.ResourceStrings.ab()),
                            If(transformation?.OperationGroupID, Resources2.ResourceStrings.c()),
                            Nothing,
                            Nothing,
                            MemberTopology.AppGlobals.ViewModel?.TowerIFCMembers,
                            Nothing)
        End If

        Dim liveMembers = MemberTopology.AppGlobals.ViewModel?.TowerIFCMembers
        If liveMembers Is Nothing Then
            Return New MemberTopology.MemberChangeSet(False,
                            Resources2.ResourceStrings.aC(),
                            transformation.OperationGroupID,
                            Nothing,
                            Nothing,
                            Nothing,
                            Nothing)
        End If

        ' Everything the rollback needs is captured here, before any step below mutates members or
        ' per-variant dictionaries.
        Dim currentOperationKey = GetSelectedTowerId()
        Dim priorInputSnapshot = _mirilioInputSession.GetWorkingTopology(currentOperationKey)
        Dim priorReplayMembers As Dictionary(Of String, AlreTor.Pat_IFC_Member) = Nothing
        ' The saved replay map is a new case-insensitive dictionary, so later writes to the stored
        ' map cannot alter this saved map.
        If _ifcMemberTopologyReplayMembersByVariant.ContainsKey(currentOperationKey) Then
            priorReplayMembers = New Dictionary(Of String, AlreTor.Pat_IFC_Member)(
                _ifcMemberTopologyReplayMembersByVariant(currentOperationKey),
                StringComparer.OrdinalIgnoreCase)
        End If

        ' This must be read before GetOrCreateReplayContext, which would create an entry.
        ' Otherwise the failure paths could not tell whether to restore the context or remove a
        ' newly created one.
        Dim hadReplayContext = _ifcMemberTopologyReplayContextsByVariant.ContainsKey(currentOperationKey)
        Dim replayContext = GetOrCreateReplayContext(currentOperationKey)
        Dim priorReplayState = replayContext.Clone()
        Dim priorCanonicalMembers As List(Of AlreTor.Pat_IFC_Member) = Nothing
        ' ToList gives an independent list, so SetCanonicalMembers on rollback restores the
        ' earlier membership even if the stored list is replaced or changed.
        If _ifcMemberTopologyCanonicalMembersByVariant.TryGetValue(currentOperationKey, priorCanonicalMembers) Then
            priorCanonicalMembers = priorCanonicalMembers.ToList()
        End If

        ' These calls run before the snapshot, so rollbackSnapshot and the node-ID lookups below
        ' see members as they are after both calls.
        EnsureCanonicalMembers(currentOperationKey)
        MemberTopology.ConnectionBuilder.EnsureTopologyIds(MemberTopology.AppGlobals.ViewModel.TowerIFCMembers)
        Dim rollbackSnapshot = MemberTopology.AppGlobals.ViewModel.TowerIFCMembers.ToList()
        Dim topologyResult As MemberTopology.MemberChangeSet = Nothing
        Try
            progressUpdate?.Invoke(
                10,
                Resources2.ResourceStrings.ac(),
                String.Format(Resources2.ResourceStrings.aD(), transformation.Lanes.Count))

            topologyResult = MemberTopology.ConnectionBuilder.ExecuteOperation(transformation,
                                    MemberTopology.AppGlobals.ViewModel.TowerIFCMembers,
                                    replayContext)
            ' A missing or failed result restores the replay context and canonical members and
            ' returns the result, or a new failure carrying rollbackSnapshot when the result is
            ' null. No rollback state has been stored at this point.
            If topologyResult Is Nothing OrElse Not topologyResult.Succeeded Then
                Dim failedResult = If(topologyResult,
                                      New MemberTopology.MemberChangeSet(False,
                                               Resources2.ResourceStrings.ad(),
                                               transformation.OperationGroupID,
                                               Nothing,
                                               Nothing,
                                               rollbackSnapshot,
                                               Nothing))
                If hadReplayContext Then
                    replayContext.CopyFrom(priorReplayState)
                Else
                    _ifcMemberTopologyReplayContextsByVariant.Remove(currentOperationKey)
                End If
                SetCanonicalMembers(currentOperationKey, priorCanonicalMembers)
                Return failedResult
            End If

            ' Only move-connection operations refit geometry here. The affected node IDs from all
            ' lanes are merged case-insensitively and matched against each member's
            ' TopologyNodeID.
            If transformation.Kind = IFCMemberTopologyOperationKind.MoveConnection Then
                Dim affectedNodeIDs = New HashSet(Of String)(
                    transformation.Lanes.SelectMany(Function(lane) lane.AffectedMemberNodeIDs),
                    StringComparer.OrdinalIgnoreCase)
                Dim affectedMembers = MemberTopology.AppGlobals.ViewModel.TowerIFCMembers.
                    Where(Function(member) affectedNodeIDs.Contains(member.TopologyNodeID)).
                    ToList()
                ' If the lanes name 3 distinct node IDs but only 2 members match, or one ID
                ' matches two members, the counts differ. The throw then goes to the catch below.
                If affectedMembers.Count <> affectedNodeIDs.Count Then
                    Throw New InvalidOperationException(Resources2.ResourceStrings.aE())
                End If

                ' Members outside the affected set form the boundary evidence, membership being
                ' decided by RuleCatalog.IdentityComparer rather than by node ID.
                Dim preservedBoundaryMembers = New HashSet(Of AlreTor.Pat_IFC_Member)(
                    affectedMembers,
                    RuleCatalog.IdentityComparer(Of AlreTor.Pat_IFC_Member).Instance)
                Dim boundaryEvidenceMembers = MemberTopology.AppGlobals.ViewModel.TowerIFCMembers.
                    Where(Function(member) Not preservedBoundaryMembers.Contains(member)).
                    ToList()
                ' Signatures at a tolerance of 0.001 are taken before and after the refit. The
                ' refit may move only affected members, so any other change outside the signature
                ' tolerance aborts the replay.
                Dim boundaryEvidenceBeforeFit = MemberTopology.MemberSignatureSet.Create(boundaryEvidenceMembers, 0.001D)
                Dim mainGeometryOptions = New RuleCatalog.ConnectionResolver(
                    MemberTopology.AppGlobals.ViewModel.TowerIFCMembers,
                    AddressOf AlreTor.Pat_IFC_Member.ToMemberList,
                    False)
                ' The resolver is built over all live members, then the affected ones are removed
                ' before RefreshIFCGeometry runs with the progress band 28 to 72.
                mainGeometryOptions.RemoveMembers(affectedMembers)
                RefreshIFCGeometry(
                    mainGeometryOptions,
                    New RuleCatalog.ProgressReport(
                        IFCGeometryPassReason.MemberTopologyReplay,
                        Resources2.ResourceStrings.ae(),
                        28,
                        72,
                        True,
                        True),
                    progressUpdate,
                    affectedMembers)
                Dim boundaryEvidenceAfterFit = MemberTopology.MemberSignatureSet.Create(boundaryEvidenceMembers, 0.001D)
                If Not boundaryEvidenceBeforeFit.IsEquivalentTo(boundaryEvidenceAfterFit) Then
                    Throw New InvalidOperationException(Resources2.ResourceStrings.aF())
                End If
            End If

            ' After a refit, progress resumes at 74 just past the refit's band; other kinds jump
            ' from 10 to 45.
            progressUpdate?.Invoke(
                If(transformation.Kind = IFCMemberTopologyOperationKind.MoveConnection, 74, 45),
                Resources2.ResourceStrings.af(),
                Resources2.ResourceStrings.aG())

            ProcessMembers(progressUpdate, Nothing)

            progressUpdate?.Invoke(92, Resources2.ResourceStrings.ag(), Resources2.ResourceStrings.aH())

            AlreTor.Pat_IFC_Member.AssignSylezaMark(MemberTopology.AppGlobals.ViewModel.TowerIFCMembers, MemberTopology.AppGlobals.ViewModel.FirstSylezaMarkNo)
            AlreTor.Pat_IFC_Member.AssignSpliceJointToMember(MemberTopology.AppGlobals.ViewModel.TowerIFCMembers)

            ' The replay map starts from pre-operation members and is then overwritten by current
            ' ones. For example, before A, B, C and after A', D, it gives A→A', B, C, D, so node
            ' IDs that disappeared still resolve.
            Dim mergedByNodeID = BuildMemberLookupByNodeID(rollbackSnapshot)
            Dim replayMembers = mergedByNodeID.ToDictionary(
                Function(entry) entry.Key,
                Function(entry) entry.Value,
                StringComparer.OrdinalIgnoreCase)

            For Each member In BuildMemberLookupByNodeID(MemberTopology.AppGlobals.ViewModel.TowerIFCMembers)
                replayMembers(member.Key) = member.Value
            Next

            Dim topologyOperation = ToTopologyOperation(transformation)
            Dim replayNodeEntries = CollectReplayNodeEntries(transformation, topologyResult)
            ' The operation and the resulting member list are recorded in the input session before
            ' the rollback state is saved.
            _mirilioInputSession.AddTopologyOperation(
                currentOperationKey,
                topologyOperation,
                replayNodeEntries,
                AlreTor.Pat_IFC_Member.ToMemberList(MemberTopology.AppGlobals.ViewModel.TowerIFCMembers))
            ' The rollback state is stored only once every step above has succeeded. An earlier
            ' entry under the same OperationGroupID is overwritten.
            _ifcMemberTopologyRollbackStates(transformation.OperationGroupID) = New RollbackState(
                currentOperationKey,
                priorInputSnapshot,
                priorReplayMembers,
                priorReplayState,
                priorCanonicalMembers)
            _ifcMemberTopologyReplayMembersByVariant(currentOperationKey) = replayMembers
            ResetMirilioContext(Resources2.ResourceStrings.ah())
            RefreshMirilioDirtyState()
            progressUpdate?.Invoke(
                95,
                Resources2.ResourceStrings.aI(),
                Resources2.ResourceStrings.ai())

            Return topologyResult
        Catch ex As Exception
            If topologyResult IsNot Nothing AndAlso
               topologyResult.Succeeded AndAlso
               _ifcMemberTopologyRollbackStates.ContainsKey(transformation.OperationGroupID) Then
                RollBackMemberTopology(topologyResult)
            ElseIf topologyResult IsNot Nothing AndAlso topologyResult.Succeeded Then
                MemberTopology.ConnectionBuilder.CopyResultMembersTo(topologyResult, MemberTopology.AppGlobals.ViewModel.TowerIFCMembers)
                _mirilioInputSession.SetVariantTopology(
                    currentOperationKey,
                    priorInputSnapshot,
                    AlreTor.Pat_IFC_Member.ToMemberList(MemberTopology.AppGlobals.ViewModel.TowerIFCMembers))
            Else
                ReplaceTowerMembers(rollbackSnapshot)
            End If
            ' This runs whenever no state is stored for the group at this point, including right
            ' after RollBackMemberTopology has removed it.
            If Not _ifcMemberTopologyRollbackStates.ContainsKey(transformation.OperationGroupID) Then
                If hadReplayContext Then
                    replayContext.CopyFrom(priorReplayState)
                Else
                    _ifcMemberTopologyReplayContextsByVariant.Remove(currentOperationKey)
                End If
            End If
            SetCanonicalMembers(currentOperationKey, priorCanonicalMembers)
            ResetMirilioContext(ex.Message)
            Return New MemberTopology.MemberChangeSet(False,
                            ex.Message,
                            transformation.OperationGroupID,
                            Nothing,
                            Nothing,
                            rollbackSnapshot,
                            Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Once this is called, the operation can no longer be rolled back. A null result or blank
    ''' group ID is ignored.
    ''' </summary>
    Friend Sub ClearRollbackState(ByVal result As MemberTopology.MemberChangeSet)
        If result Is Nothing OrElse
           String.IsNullOrWhiteSpace(result.OperationGroupID) Then
            Return
        End If

        _ifcMemberTopologyRollbackStates.Remove(result.OperationGroupID)
    End Sub

    ''' <summary>
    ''' Returns False without changing anything when the result, the live member list, the group ID
    ''' or the stored state is missing.
    ''' </summary>
    Friend Function RollBackMemberTopology(ByVal result As MemberTopology.MemberChangeSet) As Boolean
        If result Is Nothing OrElse
           MemberTopology.AppGlobals.ViewModel?.TowerIFCMembers Is Nothing OrElse
           String.IsNullOrWhiteSpace(result.OperationGroupID) Then
            Return False
        End If

        Dim rollbackState As RollbackState = Nothing
        If Not _ifcMemberTopologyRollbackStates.TryGetValue(result.OperationGroupID, rollbackState) Then
            Return False
        End If

        ' The result's members are copied into the live list first, so the session's topology is
        ' reset against the restored members.
        MemberTopology.ConnectionBuilder.CopyResultMembersTo(result, MemberTopology.AppGlobals.ViewModel.TowerIFCMembers)
        _mirilioInputSession.SetVariantTopology(
            rollbackState.VariantKey,
            rollbackState.TopologySnapshot,
            AlreTor.Pat_IFC_Member.ToMemberList(MemberTopology.AppGlobals.ViewModel.TowerIFCMembers))
        ' A map that did not exist before the operation is removed rather than left as an empty
        ' entry.
        If rollbackState.ReplayMembersByNodeID Is Nothing Then
            _ifcMemberTopologyReplayMembersByVariant.Remove(rollbackState.VariantKey)
        Else
            _ifcMemberTopologyReplayMembersByVariant(rollbackState.VariantKey) =
                New Dictionary(Of String, AlreTor.Pat_IFC_Member)(rollbackState.ReplayMembersByNodeID,
                                                                  StringComparer.OrdinalIgnoreCase)
        End If
        ' Without a saved context the variant's entry is removed; otherwise the saved state is
        ' copied into the existing or a newly created context.
        If rollbackState.ReplayContext Is Nothing Then
            _ifcMemberTopologyReplayContextsByVariant.Remove(rollbackState.VariantKey)
        Else
            GetOrCreateReplayContext(rollbackState.VariantKey).CopyFrom(rollbackState.ReplayContext)
        End If
        SetCanonicalMembers(rollbackState.VariantKey, rollbackState.CanonicalMembers)
        ' Removing the state means a second call for the same result returns False.
        _ifcMemberTopologyRollbackStates.Remove(result.OperationGroupID)
        ResetMirilioContext(Resources2.ResourceStrings.aJ())
        RefreshMirilioDirtyState()
        Return True
    End Function

    ''' <summary>
    ''' Fills the caller's LiveReplayState with copies of the per-variant state, then rebuilds the
    ''' live members from canonical members when the variant has operations or user topology paths.
    ''' </summary>
    Private Sub CaptureReplayState(
        ByRef progress As LiveReplayState)
        Dim analysisVariantKey = GetSelectedTowerId()
        Dim workingTopology = _mirilioInputSession.GetWorkingTopology(analysisVariantKey)
        ' Null members are dropped, and a missing ViewModel gives an empty snapshot rather than
        ' Nothing.
        Dim newSnapshot = If(MemberTopology.AppGlobals.ViewModel?.TowerIFCMembers, Enumerable.Empty(Of AlreTor.Pat_IFC_Member)).
            Where(Function(member) member IsNot Nothing).
            ToList()
        progress = New LiveReplayState(analysisVariantKey, workingTopology, newSnapshot)
        ' The pending IDs are copied before either branch below clears the set.
        progress.PriorPendingChangedNodeIDs = _pendingIFCMemberTopologyChangedNodeIDs.
            ToList().AsReadOnly()

        Dim priorReplayMembers As Dictionary(Of String, AlreTor.Pat_IFC_Member) = Nothing
        If _ifcMemberTopologyReplayMembersByVariant.TryGetValue(
            analysisVariantKey,
            priorReplayMembers) Then
            progress.PriorReplayMembersByNodeID =
                New Dictionary(Of String, AlreTor.Pat_IFC_Member)(
                    priorReplayMembers,
                    StringComparer.OrdinalIgnoreCase)
        End If

        Dim replayContext As MemberTopology.ParticipantStore = Nothing
        If _ifcMemberTopologyReplayContextsByVariant.TryGetValue(
            analysisVariantKey,
            replayContext) Then
            progress.PriorReplayContext = replayContext.Clone()
        End If
        Dim priorCanonicalMembers As List(Of AlreTor.Pat_IFC_Member) = Nothing
        If _ifcMemberTopologyCanonicalMembersByVariant.TryGetValue(
            analysisVariantKey,
            priorCanonicalMembers) Then
            progress.PriorCanonicalMembers = priorCanonicalMembers.ToList().AsReadOnly()
        End If
        ' With no live member list, the copies above are kept and nothing is rebuilt.
        If MemberTopology.AppGlobals.ViewModel?.TowerIFCMembers Is Nothing Then
            Return
        End If

        Dim hasOperations = workingTopology?.Operations IsNot Nothing AndAlso
                            workingTopology.Operations.Any()
        Dim geometryReplaced = MemberTopology.ConnectionBuilder.AnyHasUserTopologyPath(MemberTopology.AppGlobals.ViewModel.TowerIFCMembers)
        Dim replacedProjection = hasOperations OrElse geometryReplaced
        ' Because replacedProjection combines both flags, this condition holds exactly when there
        ' are no operations and no user topology path. In that case the new snapshot simply
        ' becomes canonical.
        If Not hasOperations AndAlso Not replacedProjection Then
            _pendingIFCMemberTopologyChangedNodeIDs.Clear()
            _ifcMemberTopologyCanonicalMembersByVariant(analysisVariantKey) = newSnapshot
        Else
            progress.ReplacedProjection = replacedProjection
            If geometryReplaced Then
                ' The settings are propagated using the pending IDs, so this must run before they
                ' are cleared on the next line.
                progress.LiveInputSnapshots =
                    PropagateReplayedSettings(
                        BuildNodeSettingsByID(newSnapshot),
                        workingTopology,
                        _pendingIFCMemberTopologyChangedNodeIDs)
            End If
            _pendingIFCMemberTopologyChangedNodeIDs.Clear()
            ' With user topology paths present, the existing canonical list is kept, so the
            ' replaced geometry never becomes canonical.
            If Not geometryReplaced Then
                _ifcMemberTopologyCanonicalMembersByVariant(analysisVariantKey) =
                    newSnapshot
            End If
            Dim canonicalMembers = GetCanonicalMembers(analysisVariantKey)
            ' Rebuilding from a missing or empty canonical list would empty the tower, so this
            ' case throws instead.
            If canonicalMembers Is Nothing OrElse Not canonicalMembers.Any() Then
                Throw New InvalidOperationException(Resources2.ResourceStrings.aj())
            End If

            MemberTopology.ConnectionBuilder.EnsureTopologyIds(canonicalMembers)
            ReplaceTowerMembers(canonicalMembers)
            ' ProcessMembers is rerun only when operations exist and replay is not suppressed.
            ' RunWithOffsetRestore wraps the call.
            If hasOperations AndAlso Not _suppressIFCMemberTopologyReplay Then
                MemberTopology.ConnectionBuilder.RunWithOffsetRestore(
                    canonicalMembers,
                    Sub()
                        ProcessMembers(Nothing, Nothing)
                    End Sub,
                    True)
            End If
        End If
    End Sub

End Class
End Namespace
