' Equalizes the endpoint lengths of mirrored member families by shifting the axis offset where
' each member meets its leg, while keeping bolt pitch, end clearance and flange clearance on that
' leg. RunEqualizer does the work: it resets automatic offsets, runs a baseline geometry pass
' through the injected delegate, finds symmetry families, builds a ClearancePlan per correctable
' family, snapshots the offsets and then runs probe, solve, apply, evaluate and refine steps,
' rerunning geometry after every change. Rejected plans are restored one subset at a time, retried
' greedily or rolled back from the snapshot. TrySolveAffectedMembers limits this work to a closure
' of members and sets _scopedMembers for that run only. The shared FindSymmetryFamilies and
' AddEqualizerDependencies let other code see the same families and their dependencies.
Imports System.Windows.Media.Media3D
Imports AlreTor
Imports Resources2
Imports RuleCatalog

Namespace MemberTopology
    ''' <summary>
    ''' RunGeometryPass reads the mutable _scopedMembers field, and the solve writes offsets onto
    ''' shared member objects, so calls on one instance must not overlap.
    ''' </summary>
    Friend NotInheritable Class OffsetSolver
#Region "Fields"
        ''' <summary>
        ''' Passed unchanged to FlangeClearanceCalculator as the required gap and shown in clearance
        ''' failure messages; the constructor clamps it to zero or more.
        ''' </summary>
        Private ReadOnly _flangeClearanceGap As Decimal
        ''' <summary>
        ''' When null, GetMembersAtConnection scans _solverMembers for members whose start or end
        ''' connection list names the connection.
        ''' </summary>
        Private ReadOnly _connectedMembersResolver As Func(Of IFCMemConnect, IReadOnlyList(Of Pat_IFC_Member))
        ''' <summary>
        ''' Required geometry rebuild, rerun after each batch of offset changes so segments, working
        ''' points and endpoint lengths read by later steps reflect the new offsets.
        ''' </summary>
        Private ReadOnly _geometryPass As Func(Of ProgressReport, PassResult)
        ''' <summary>
        ''' When null, ResolveMember searches _members with Pat_IFC_Member.GetIFCMemberByConnection.
        ''' </summary>
        Private ReadOnly _memberResolver As Func(Of IFCMemConnect, Pat_IFC_Member)
        ''' <summary>
        ''' Result of the memberBuilder delegate, fixed for the instance's lifetime; family
        ''' detection and the default neighbour search use this list, not _members.
        ''' </summary>
        Private ReadOnly _solverMembers As List(Of Pat_IFC_Member)
        ''' <summary>
        ''' Optional sink for (percent, title, detail); ReportProgress clamps percent to 0..100 and
        ''' replaces null text before calling it.
        ''' </summary>
        Private ReadOnly _progress As Action(Of Integer, String, String)
        ''' <summary>
        ''' Geometry rebuild limited to a member list; used only while _scopedMembers is set,
        ''' otherwise _geometryPass runs.
        ''' </summary>
        Private ReadOnly _scopedGeometryPass As Func(Of ProgressReport, IReadOnlyList(Of Pat_IFC_Member), PassResult)
        ''' <summary>
        ''' Whole imported model: reset on full runs, used to reject unknown closure members,
        ''' searched by the default resolver and used to size the iteration limit of
        ''' TrySolveCommonAxisOffset.
        ''' </summary>
        Private ReadOnly _members As List(Of Pat_IFC_Member)
        ''' <summary>
        ''' Set only inside TrySolveAffectedMembers around a scoped RunEqualizer and cleared in its
        ''' Finally block, so outside that call it is Nothing and every geometry pass covers the
        ''' full model.
        ''' </summary>
        Private _scopedMembers As IReadOnlyList(Of Pat_IFC_Member)
#End Region

#Region "Constructors"
        ''' <summary>
        ''' Only geometryPass and memberBuilder are required. A null member sequence becomes an
        ''' empty list, a null builder result becomes an empty solver list, and a negative clearance
        ''' gap is clamped, so -2 becomes 0 and 1.5 stays 1.5.
        ''' </summary>
        Friend Sub New(ByVal members As IEnumerable(Of Pat_IFC_Member), ByVal geometryPass As Func(Of ProgressReport, PassResult), ByVal memberBuilder As Func(Of IEnumerable(Of Pat_IFC_Member), List(Of Pat_IFC_Member)), Optional ByVal progress As Action(Of Integer, String, String) = Nothing, Optional ByVal _FlangeClearanceGapValue As Decimal = 1D, Optional ByVal memberResolver As Func(Of IFCMemConnect, Pat_IFC_Member) = Nothing, Optional ByVal connectedMembersResolver As Func(Of IFCMemConnect, IReadOnlyList(Of Pat_IFC_Member)) = Nothing, Optional ByVal scopedGeometryPass As Func(Of ProgressReport, IReadOnlyList(Of Pat_IFC_Member), PassResult) = Nothing)
            If geometryPass Is Nothing Then Throw New ArgumentNullException(ResourceStrings.xT())
            If memberBuilder Is Nothing Then Throw New ArgumentNullException(ResourceStrings.td())

            ' A sequence that already is a List is kept as the same instance rather than copied,
            ' so members the caller later adds to or removes from it are seen by the solver.
            Dim memberList As List(Of Pat_IFC_Member) = TryCast(members, List(Of Pat_IFC_Member))
            Me._members = If(memberList, If(members, Enumerable.Empty(Of Pat_IFC_Member)()).ToList())
            Me._geometryPass = geometryPass
            ' The builder runs once here with the member list; the solver list is not rebuilt when
            ' members change later.
            Me._solverMembers = If(memberBuilder.Invoke(Me._members), New List(Of Pat_IFC_Member)())
            Me._memberResolver = memberResolver
            Me._connectedMembersResolver = connectedMembersResolver
            Me._scopedGeometryPass = scopedGeometryPass
            Me._progress = progress
            Me._flangeClearanceGap = Math.Max(0D, _FlangeClearanceGapValue)
        End Sub
#End Region

#Region "Methods"
        ''' <summary>
        ''' Runs the full equalizer over the whole model with no scoping; the failure reason and
        ''' family count it returns through its ByRef arguments are discarded.
        ''' </summary>
        Friend Sub ResetGeometryPassReason()
            Dim failureReason As String = ResourceStrings.c()
            Dim familyCount As Integer = 0
            Me.RunEqualizer(Nothing, failureReason, familyCount)
        End Sub

        ''' <summary>
        ''' Tries a solve limited to the closure's members. A closure that fails the checks in
        ''' TryGetScopedFamilies goes to ApplyFullFallback. A missing scoped geometry delegate is
        ''' recorded on the report and, when runFullFallback is False, ends the call before any
        ''' offset changes. The report carries counts, flags and reasons for whichever path ran.
        ''' </summary>
        Friend Function TrySolveAffectedMembers(ByVal closure As SolveCallback, Optional ByVal runFullFallback As Boolean = True) As FallbackReport
            If closure Is Nothing Then Throw New ArgumentNullException(ResourceStrings.xt())

            Dim report As New FallbackReport()
            Dim affectedMembers As IReadOnlyList(Of Pat_IFC_Member) = Nothing
            Dim families As List(Of List(Of Pat_IFC_Member)) = Nothing
            Dim reason As String = ResourceStrings.c()

            ' Fails for an incomplete closure, a null member list, a null or unknown member, or a
            ' family that has members outside the closure.
            If Not Me.TryGetScopedFamilies(closure, affectedMembers, families, reason) Then
                Me.ApplyFullFallback(report, reason, runFullFallback)
                Return report
            End If

            ' Counts are taken from the closure before solving; the family count is replaced after
            ' a successful scoped run.
            report.AffectedMemberCount = affectedMembers.Count
            report.AffectedFamilyCount = families.Count

            ' Without a scoped delegate, RunGeometryPass falls back to the full _geometryPass even
            ' while _scopedMembers is set, so the report marks the geometry as not scoped.
            If Me._scopedGeometryPass Is Nothing Then
                report.UsedFullGeometryPassFallback = True
                report.GeometryPassFallbackReason = ResourceStrings.xU()
                ' With full fallback disabled, the caller gets only the counts and the fallback
                ' reason; RunEqualizer is not called and no offsets change.
                If Not runFullFallback Then
                    Return report
                End If
            Else
                report.GeometryPassesWereScoped = True
            End If

            Dim failure As String = ResourceStrings.c()
            Dim familyCount As Integer = 0
            ' The baseline geometry pass and family search in RunEqualizer run outside its own Try
            ' block, so this Finally is what clears _scopedMembers if they throw.
            Try
                Me._scopedMembers = affectedMembers
                Me.RunEqualizer(families, failure, familyCount)
            Finally
                Me._scopedMembers = Nothing
            End Try

            ' Scoped renders can fail on geometry we cannot reproduce safely. In that case, fall back to the
            ' existing full-model pass so export still renders.
            If failure <> ResourceStrings.c() Then
                ' RunEqualizer sets a failure reason only when the families found after the
                ' baseline pass differ from the closure's families; in that case the whole model
                ' is solved again without scoping.
                Me.ApplyFullFallback(report, failure, runFullFallback)
            Else
                ' The count from the run replaces the closure's count; FamilySetsMatch has already
                ' required the two to be equal.
                report.AffectedFamilyCount = familyCount
            End If

            Return report
        End Function

        ''' <summary>
        ''' Marks the report as a full fallback and clears the scoped flag. A geometry fallback
        ''' reason already set, such as the one for a missing scoped delegate, is kept. When
        ''' runFullPass is False only the flags and reasons change and the counts stay as they were.
        ''' </summary>
        Private Sub ApplyFullFallback(ByVal report As FallbackReport, ByVal reason As String, ByVal runFullPass As Boolean)
            report.UsedFullEqualizerFallback = True
            report.FullEqualizerFallbackReason = If(reason, ResourceStrings.c())
            report.GeometryPassesWereScoped = False
            report.UsedFullGeometryPassFallback = True

            If String.IsNullOrWhiteSpace(report.GeometryPassFallbackReason) Then
                report.GeometryPassFallbackReason = ResourceStrings.xu()
            End If

            If Not runFullPass Then
                Return
            End If

            ' The full-model pass runs over the whole imported model, so recount it here to keep the
            ' telemetry aligned with the member set actually processed.
            report.AffectedMemberCount = Me._members.Count
            Dim failure As String = ResourceStrings.c()
            Dim familyCount As Integer = 0
            ' Clearing the scope here makes RunGeometryPass use the full delegate even on the
            ' early-fallback path that never set _scopedMembers.
            Me._scopedMembers = Nothing
            ' With Nothing for the families, RunEqualizer never assigns its failure reason, so
            ' only the family count is used.
            Me.RunEqualizer(Nothing, failure, familyCount)
            report.AffectedFamilyCount = familyCount
        End Sub

        ''' <summary>
        ''' Runs one equalizer cycle and reports progress in bands: 3 for reset, 5-35 baseline,
        ''' 36-40 family search, 41-55 probe and solve, 56-64 corrected pass, 64-66 refinement,
        ''' 67-84 evaluation, partial restore or rollback. Passing families puts it in scoped mode,
        ''' where it may stop with failureReason set; familyCount counts every family found,
        ''' including those that only got a warning. Solver exceptions are logged and lead to
        ''' rollback instead of escaping.
        ''' </summary>
        Private Sub RunEqualizer(ByVal scopedFamilies As List(Of List(Of Pat_IFC_Member)), ByRef failureReason As String, ByRef familyCount As Integer)
            failureReason = ResourceStrings.c()
            familyCount = 0

            Me.ReportProgress(3, ResourceStrings.Rd(), ResourceStrings.xV())
            ' A full run clears automatic offsets on every model member; a scoped run clears them
            ' only on members of the given families, so members outside the closure keep their
            ' state.
            If scopedFamilies Is Nothing Then
                For Each member As Pat_IFC_Member In Me._members
                    member?.ResetAutomaticOffsets()
                Next
            Else
                ' Identity comparison means a member listed in two families is reset once, while
                ' distinct instances that compare equal are each reset.
                Dim resetMembers As New HashSet(Of Pat_IFC_Member)(IdentityComparer(Of Pat_IFC_Member).Instance)
                For Each member As Pat_IFC_Member In scopedFamilies.SelectMany(Function(family As List(Of Pat_IFC_Member)) family)
                    If member IsNot Nothing AndAlso resetMembers.Add(member) Then member.ResetAutomaticOffsets()
                Next
            End If
            ' The baseline pass runs after the reset so that families, lengths and side
            ' corrections below are measured on geometry without previously generated automatic
            ' offsets.
            Me.RunGeometryPass(BelneRex.IFCGeometryPassReason.Baseline, ResourceStrings.xv(), 5, 35, scopedFamilies IsNot Nothing)

            Me.ReportProgress(36, ResourceStrings.xW(), ResourceStrings.xw())
            Dim families As List(Of List(Of Pat_IFC_Member)) = FindSymmetryFamilies(Me._solverMembers)
            If scopedFamilies IsNot Nothing Then
                ' The scoped run keeps only families that touch the closure and requires them to
                ' match the closure's families exactly. On a mismatch it returns before any
                ' snapshot or plan is applied, so the caller can fall back to a full run from this
                ' state.
                Dim currentFamilies As List(Of List(Of Pat_IFC_Member)) = FilterFamiliesContaining(families, Me._scopedMembers)
                If Not FamilySetsMatch(scopedFamilies, currentFamilies) Then
                    failureReason = ResourceStrings.xX()
                    Return
                End If

                families = currentFamilies
            End If
            familyCount = families.Count

            ' BuildClearancePlans writes EqualLengthCorrectionWarning onto each family it cannot
            ' correct, so those families get a warning but no plan.
            Dim plans As List(Of ClearancePlan) = Me.BuildClearancePlans(families)
            If Not plans.Any() Then
                Me.ReportProgress(40, ResourceStrings.xW(), ResourceStrings.xx())
                Return
            End If

            Me.ReportProgress(40, ResourceStrings.xW(), String.Format(ResourceStrings.xY(), plans.Count))

            ' Taken before any plan is applied, this snapshot holds each plan member's UI axis
            ' start and end offsets; every restore path below writes these values back.
            Dim snapshot As List(Of OffsetSnapshot) = TakeSnapshot(plans)
            Dim succeeded As Boolean = False

            Try
                Me.ReportProgress(41, ResourceStrings.xy(), ResourceStrings.xZ())
                ' In the probe, sides whose members all have generated offsets are routed with
                ' offset 0, while sides with manual offsets get their fixed value, so the probe
                ' geometry shows the unshifted generated members.
                ApplyPlansForProbe(plans)
                ' SolveClearanceOffsets measures flange clearance on the segments this probe pass
                ' builds.
                Me.RunGeometryPass(BelneRex.IFCGeometryPassReason.ClearanceProbe, ResourceStrings.xz(), 43, 54, True)
                ' Updates AxisOffset only for side groups that are entirely generated; manual
                ' sides keep the offset set when the plan was built.
                Me.SolveClearanceOffsets(plans)
                Me.ReportProgress(55, ResourceStrings.YA(), ResourceStrings.Ya())
                ' Checked against the probe state before ApplyPlans replaces it. True means the
                ' probe already carried the final offsets, so its geometry is current and the
                ' corrected geometry pass can be skipped if every plan is accepted at once.
                Dim applied As Boolean = PlansAreApplied(plans)
                ApplyPlans(plans)

                If applied Then
                    ' Evaluation here runs on the probe geometry, which matches the applied
                    ' offsets because PlansAreApplied returned True.
                    Dim probeResults As List(Of PlanResult) = Me.EvaluatePlans(plans)
                    applied = probeResults.Count = plans.Count AndAlso probeResults.All(Function(result As PlanResult) result.IsAccepted)
                End If

                If Not applied Then
                    ' The corrected pass rebuilds geometry with the solved offsets before
                    ' RefineClearanceOffsets measures any remaining flange overlap and runs up to
                    ' three more passes.
                    Me.RunGeometryPass(BelneRex.IFCGeometryPassReason.Corrected, ResourceStrings.YB(), 56, 64, True)
                    Me.RefineClearanceOffsets(plans)
                Else
                    Me.ReportProgress(64, ResourceStrings.YA(), ResourceStrings.Yb())
                End If

                ' Reached only when no step above threw; after an exception allAccepted stays
                ' False and the code goes straight to the full rollback below.
                succeeded = True
            Catch ex As Exception
                AppGlobals.LoggerFor(ResourceStrings.YC()).Error(ex, String.Format(ResourceStrings.Yc(), ResourceStrings.aV(), ex.Message))
                Me.ReportProgress(68, ResourceStrings.YD(), ResourceStrings.Yd())
            End Try

            ' If the corrected solve fails, first try the accepted chains and restore only rejected chains.
            ' A full original restore is used when the subset restoration cannot be proven.
            Dim results As New List(Of PlanResult)()
            ' Starts as every plan, so when all plans are accepted at first evaluation the success
            ' message counts all of them with zero restored.
            Dim acceptedPlans As List(Of ClearancePlan) = plans
            Dim allAccepted As Boolean = False
            Dim restoredCount As Integer = 0
            If succeeded Then
                Me.ReportProgress(67, ResourceStrings.YD(), ResourceStrings.YE())
                results = Me.EvaluatePlans(plans)
                allAccepted = results.Count = plans.Count AndAlso results.All(Function(result As PlanResult) result.IsAccepted)
                If Not allAccepted Then
                    Dim rejectedPlans As List(Of ClearancePlan) = results.Where(Function(result As PlanResult) Not result.IsAccepted).Select(Function(result As PlanResult) result.Plan).ToList()
                    acceptedPlans = results.Where(Function(result As PlanResult) result.IsAccepted).Select(Function(result As PlanResult) result.Plan).ToList()

                    Dim canRecover As Boolean = True
                    ' The loop runs only when some plans pass and some fail. Each round restores
                    ' the rejected plans, rebuilds geometry, refines the accepted ones and
                    ' evaluates only those, which never grows the retry set, so it ends. Example:
                    ' 5 plans with 2 rejected gives restoredCount 2 and retries 3; if 1 of those
                    ' fails it becomes 3 and retries 2; if both pass, allAccepted is True and the
                    ' message reports 2 accepted and 3 restored.
                    If acceptedPlans.Any() AndAlso rejectedPlans.Any() Then
                        Try
                            While acceptedPlans.Any() AndAlso rejectedPlans.Any()
                                ' Adds the rejected plans of this round before they are restored;
                                ' the total feeds the final progress message.
                                restoredCount += rejectedPlans.Count
                                Dim retryPlans As List(Of ClearancePlan) = acceptedPlans
                                Me.ReportProgress(69, ResourceStrings.Ye(), ResourceStrings.YF())
                                RestoreOriginal(rejectedPlans, snapshot, ResourceStrings.Yf())
                                Me.RunGeometryPass(BelneRex.IFCGeometryPassReason.PartialRestore, ResourceStrings.YG(), 70, 84, True)
                                Me.RefineClearanceOffsets(retryPlans)
                                results = Me.EvaluatePlans(retryPlans)
                                rejectedPlans = results.Where(Function(result As PlanResult) Not result.IsAccepted).Select(Function(result As PlanResult) result.Plan).ToList()
                                acceptedPlans = results.Where(Function(result As PlanResult) result.IsAccepted).Select(Function(result As PlanResult) result.Plan).ToList()
                                allAccepted = rejectedPlans.Count = 0 AndAlso results.Count = acceptedPlans.Count
                            End While
                        Catch ex As Exception
                            AppGlobals.LoggerFor(ResourceStrings.YC()).Error(ex, String.Format(ResourceStrings.Yg(), ResourceStrings.aV(), ex.Message))
                            allAccepted = False
                            ' An exception during partial restore also disables
                            ' TryRecoverCompatiblePlans, so any fault here ends in the full
                            ' rollback.
                            canRecover = False
                        End Try
                    End If

                    If Not allAccepted Then
                        If canRecover Then
                            Try
                                ' Reached when all plans were rejected at once or the partial loop
                                ' ended with some rejected. Through its ByRef arguments it
                                ' replaces acceptedPlans with the greedily built compatible
                                ' subset, so the restored count is the plans left out.
                                allAccepted = Me.TryRecoverCompatiblePlans(plans, snapshot, acceptedPlans, results)
                                If allAccepted Then
                                    restoredCount = plans.Count - acceptedPlans.Count
                                End If
                            Catch ex As Exception
                                AppGlobals.LoggerFor(ResourceStrings.YC()).Error(ex, String.Format(ResourceStrings.YH(), ResourceStrings.aV(), ex.Message))
                                allAccepted = False
                            End Try
                        End If
                    End If
                End If
            End If

            ' Rollback restores every plan's members from the snapshot, writes the rollback
            ' warning on them and rebuilds geometry so later readers see the original offsets.
            If Not allAccepted Then
                Me.ReportProgress(69, ResourceStrings.Yh(), ResourceStrings.YI())
                RestoreOriginal(plans, snapshot, ResourceStrings.Yi())
                Me.RunGeometryPass(BelneRex.IFCGeometryPassReason.Rollback, ResourceStrings.YJ(), 70, 84, True)
                Me.ReportProgress(84, ResourceStrings.YJ(), ResourceStrings.Yj())
                Return
            End If

            ' With no restores a fixed success text is shown at 68 percent; otherwise the text
            ' gives the accepted and restored counts at 84 percent, the end of the restore band.
            Dim message As String = If(restoredCount = 0, ResourceStrings.Yk(), String.Format(ResourceStrings.YK(), acceptedPlans.Count, restoredCount))
            Me.ReportProgress(If(restoredCount = 0, 68, 84), ResourceStrings.YD(), message)
        End Sub

        ''' <summary>
        ''' Validates the closure and returns its members, deduplicated by identity in first-seen
        ''' order, with the symmetry families they touch. The families must lie wholly inside the
        ''' closure: RunEqualizer resets and applies offsets to every member of a family, while the
        ''' scoped geometry pass rebuilds only the closure's members.
        ''' </summary>
        Private Function TryGetScopedFamilies(ByVal closure As SolveCallback, ByRef affectedMembers As IReadOnlyList(Of Pat_IFC_Member), ByRef families As List(Of List(Of Pat_IFC_Member)), ByRef reason As String) As Boolean
            affectedMembers = Nothing
            families = Nothing
            reason = ResourceStrings.c()

            If Not closure.IsClosureComplete Then
                reason = ResourceStrings.YL()
                Return False
            End If
            If closure.AffectedMembers Is Nothing Then
                reason = ResourceStrings.Yl()
                Return False
            End If

            ' Membership is by reference identity, so an equal but different instance from
            ' elsewhere counts as unknown and forces the full fallback.
            Dim knownMembers As New HashSet(Of Pat_IFC_Member)(Me._members.Where(Function(candidate As Pat_IFC_Member) candidate IsNot Nothing), IdentityComparer(Of Pat_IFC_Member).Instance)
            Dim affectedSet As New HashSet(Of Pat_IFC_Member)(IdentityComparer(Of Pat_IFC_Member).Instance)
            Dim orderedMembers As New List(Of Pat_IFC_Member)()
            For Each member As Pat_IFC_Member In closure.AffectedMembers
                If member Is Nothing Then
                    reason = ResourceStrings.YM()
                    Return False
                End If
                If Not knownMembers.Contains(member) Then
                    reason = ResourceStrings.Ym()
                    Return False
                End If
                ' Duplicates in the closure are dropped without error; only the first occurrence
                ' keeps its place in the order.
                If affectedSet.Add(member) Then orderedMembers.Add(member)
            Next

            ' Families are found in the solver list but filtered against the closure, so a family
            ' that touches the closure with even one member is included and must then be complete.
            Dim scopedFamilies As List(Of List(Of Pat_IFC_Member)) = FilterFamiliesContaining(FindSymmetryFamilies(Me._solverMembers), orderedMembers)

            For Each family As List(Of Pat_IFC_Member) In scopedFamilies
                If family.Any(Function(candidate As Pat_IFC_Member) Not affectedSet.Contains(candidate)) Then
                    reason = ResourceStrings.YN()
                    Return False
                End If
            Next

            affectedMembers = orderedMembers.AsReadOnly()
            families = scopedFamilies
            Return True
        End Function

        ''' <summary>
        ''' Keeps, in their original order, the families with at least one member from the given
        ''' set, compared by identity; null families are skipped and a null member set keeps none.
        ''' </summary>
        Private Shared Function FilterFamiliesContaining(ByVal families As IEnumerable(Of List(Of Pat_IFC_Member)), ByVal members As IEnumerable(Of Pat_IFC_Member)) As List(Of List(Of Pat_IFC_Member))
            Dim memberSet As New HashSet(Of Pat_IFC_Member)(If(members, Enumerable.Empty(Of Pat_IFC_Member)()), IdentityComparer(Of Pat_IFC_Member).Instance)
            Return If(families, Enumerable.Empty(Of List(Of Pat_IFC_Member))()).Where(Function(family As List(Of Pat_IFC_Member)) family IsNot Nothing AndAlso family.Any(Function(member As Pat_IFC_Member) memberSet.Contains(member))).ToList()
        End Function

        ''' <summary>
        ''' Compares two family lists as unordered collections of unordered sets, using each actual
        ''' family at most once. Example: [[A,B],[C,D]] matches [[D,C],[B,A]]; [[A,B],[A,B]] does
        ''' not match [[A,B],[C,D]] because the second [A,B] finds no unused partner. SetEquals
        ''' ignores repeated members inside one family.
        ''' </summary>
        Private Shared Function FamilySetsMatch(ByVal expected As IEnumerable(Of List(Of Pat_IFC_Member)), ByVal actual As IEnumerable(Of List(Of Pat_IFC_Member))) As Boolean
            Dim expectedList As List(Of List(Of Pat_IFC_Member)) = If(expected, Enumerable.Empty(Of List(Of Pat_IFC_Member))()).ToList()
            Dim actualList As List(Of List(Of Pat_IFC_Member)) = If(actual, Enumerable.Empty(Of List(Of Pat_IFC_Member))()).ToList()
            If expectedList.Count <> actualList.Count Then Return False

            Dim remaining As New List(Of List(Of Pat_IFC_Member))(actualList)
            For Each family As List(Of Pat_IFC_Member) In expectedList
                Dim familySet As New HashSet(Of Pat_IFC_Member)(If(family, New List(Of Pat_IFC_Member)()), IdentityComparer(Of Pat_IFC_Member).Instance)
                Dim index As Integer = remaining.FindIndex(Function(candidate As List(Of Pat_IFC_Member)) familySet.SetEquals(If(candidate, New List(Of Pat_IFC_Member)())))
                If index < 0 Then Return False
                remaining.RemoveAt(index)
            Next
            Return True
        End Function

        ''' <summary>
        ''' Builds a compatible subset greedily in plan order. For each plan, all plans are restored
        ''' from the snapshot, the subset so far plus that plan is applied, geometry is rebuilt and
        ''' refined, and the plan is kept if the whole trial passes. Example: P1 passes, P1+P2
        ''' fails, P1+P3 passes, giving [P1,P3]. Each plan costs at least one geometry pass, and a
        ''' final pass reapplies the chosen subset.
        ''' </summary>
        Private Function TryRecoverCompatiblePlans(ByVal plans As List(Of ClearancePlan), ByVal snapshot As List(Of OffsetSnapshot), ByRef compatiblePlans As List(Of ClearancePlan), ByRef results As List(Of PlanResult)) As Boolean
            compatiblePlans = New List(Of ClearancePlan)()
            results = New List(Of PlanResult)()

            If plans Is Nothing OrElse Not plans.Any() Then Return False

            For index As Integer = 0 To plans.Count - 1
                ' Restoring every plan first makes each trial start from the original offsets
                ' rather than from the previous trial's refined values.
                RestoreOriginal(plans, snapshot, ResourceStrings.Yn())

                Dim plan As ClearancePlan = plans(index)
                Dim trialPlans As New List(Of ClearancePlan)(compatiblePlans)
                trialPlans.Add(plan)
                ' ApplyPlans clears the warning that RestoreOriginal just wrote on the trial
                ' plans' members; the other plans keep the restore warning.
                ApplyPlans(trialPlans)
                Me.ReportProgress(69, ResourceStrings.YO(), String.Format(ResourceStrings.Yo(), index + 1, plans.Count))
                Me.RunGeometryPass(BelneRex.IFCGeometryPassReason.CompatibilityTrial, ResourceStrings.YP(), 70, 84, True)
                Me.RefineClearanceOffsets(trialPlans)

                Dim trialResults As List(Of PlanResult) = Me.EvaluatePlans(trialPlans)
                If trialResults.Count = trialPlans.Count AndAlso trialResults.All(Function(result As PlanResult) result.IsAccepted) Then
                    compatiblePlans = trialPlans
                End If
            Next

            ' When no plan is compatible the members are left at snapshot values without a new
            ' geometry pass; the caller's rollback then reruns one.
            RestoreOriginal(plans, snapshot, ResourceStrings.Yp())
            If Not compatiblePlans.Any() Then Return False

            ApplyPlans(compatiblePlans)
            Me.RunGeometryPass(BelneRex.IFCGeometryPassReason.RecoveredFinal, ResourceStrings.YQ(), 70, 84, True)
            Me.RefineClearanceOffsets(compatiblePlans)
            results = Me.EvaluatePlans(compatiblePlans)
            Return results.Count = compatiblePlans.Count AndAlso results.All(Function(result As PlanResult) result.IsAccepted)
        End Function

        ''' <summary>
        ''' Creates the ProgressReport for this pass and picks the delegate: the scoped one only
        ''' when a scope is active and a scoped delegate was given, otherwise the full-model pass.
        ''' </summary>
        Private Function RunGeometryPass(ByVal reason As BelneRex.IFCGeometryPassReason, ByVal title As String, ByVal startPercent As Integer, ByVal endPercent As Integer, Optional ByVal isScoped As Boolean = True) As PassResult
            Dim report As New ProgressReport(reason, title, startPercent, endPercent, isScoped, False)
            If Me._scopedMembers IsNot Nothing AndAlso Me._scopedGeometryPass IsNot Nothing Then Return Me._scopedGeometryPass.Invoke(report, Me._scopedMembers)

            Return Me._geometryPass.Invoke(report)
        End Function

        ''' <summary>
        ''' A null connection gives Nothing; otherwise the injected resolver is used when present,
        ''' and the member list is searched when it is not.
        ''' </summary>
        Private Function ResolveMember(ByVal connection As IFCMemConnect) As Pat_IFC_Member
            If connection Is Nothing Then Return Nothing

            If Me._memberResolver IsNot Nothing Then
                Return Me._memberResolver.Invoke(connection)
            End If

            Return Pat_IFC_Member.GetIFCMemberByConnection(Me._members, connection)
        End Function

        ''' <summary>
        ''' Without an injected resolver this scans _solverMembers for members whose start or end
        ''' connection list has an entry that SameConnection matches. The DirectCast calls require
        ''' each member to be a Pat_Member instance and throw InvalidCastException otherwise.
        ''' </summary>
        Private Function GetMembersAtConnection(ByVal connection As IFCMemConnect) As IReadOnlyList(Of Pat_IFC_Member)
            If connection Is Nothing Then Return New List(Of Pat_IFC_Member)()

            If Me._connectedMembersResolver IsNot Nothing Then
                Return Me._connectedMembersResolver.Invoke(connection)
            End If

            Return Me._solverMembers.Where(Function(member As Pat_IFC_Member) member IsNot Nothing AndAlso ((DirectCast(member, Pat_Member).StartIFCMemConnect IsNot Nothing AndAlso DirectCast(member, Pat_Member).StartIFCMemConnect.Any(Function(item As IFCMemConnect) SameConnection(item, connection))) OrElse (DirectCast(member, Pat_Member).EndIFCMemConnect IsNot Nothing AndAlso DirectCast(member, Pat_Member).EndIFCMemConnect.Any(Function(item As IFCMemConnect) SameConnection(item, connection))))).ToList()
        End Function

        ''' <summary>
        ''' True only when at least one plan is present and every non-null plan has sides whose
        ''' members already carry a routing offset from the same leg connection and a UI axis offset
        ''' within 0.000001 of the planned AxisOffset.
        ''' </summary>
        Private Shared Function PlansAreApplied(ByVal plans As IEnumerable(Of ClearancePlan)) As Boolean
            If plans Is Nothing Then Return False

            Dim validPlans As List(Of ClearancePlan) = plans.Where(Function(item As ClearancePlan) item IsNot Nothing).ToList()
            If Not validPlans.Any() Then Return False

            For Each plan As ClearancePlan In validPlans
                If plan.SidePlans Is Nothing OrElse Not plan.SidePlans.Any() Then Return False

                For Each side As SidePlan In plan.SidePlans
                    If side?.Member Is Nothing OrElse side.LegConnection Is Nothing Then Return False
                    If Not side.Member.HasResolvedThicknessRoutingOffset(side.IsStartSide) Then Return False
                    If Not SameConnection(side.Member.GetResolvedThicknessRoutingSource(side.IsStartSide), side.LegConnection) Then Return False
                    If Math.Abs(If(side.IsStartSide, side.Member.UI_AxisStartOffset, side.Member.UI_AxisEndOffset) - side.AxisOffset) > 0.000001D Then Return False
                Next
            Next

            Return True
        End Function

        ''' <summary>
        ''' Example: 120 is reported as 100 and -5 as 0; null title or detail is replaced before the
        ''' delegate call.
        ''' </summary>
        Private Sub ReportProgress(ByVal percent As Integer, ByVal title As String, ByVal detail As String)
            Me._progress?.Invoke(Math.Max(0, Math.Min(100, percent)), If(title, ResourceStrings.c()), If(detail, ResourceStrings.c()))
        End Sub

        ''' <summary>
        ''' Strips one symmetry suffix so mirrored names share a key: two characters when the
        ''' trimmed name ends with bN, otherwise one character when it ends with EX, bO or bo, all
        ''' matched case-insensitively. bN is checked first. The length guards leave a name that is
        ''' only a suffix unchanged.
        ''' </summary>
        Friend Shared Function NormalizeFamilyKey(ByVal memberName As String) As String
            Dim trimmed As String = If(memberName, ResourceStrings.c()).Trim()
            If trimmed.Length > 2 AndAlso trimmed.EndsWith(ResourceStrings.bN(), StringComparison.OrdinalIgnoreCase) Then Return trimmed.Substring(0, trimmed.Length - 2)
            If trimmed.Length > 1 AndAlso (trimmed.EndsWith(ResourceStrings.EX(), StringComparison.OrdinalIgnoreCase) OrElse trimmed.EndsWith(ResourceStrings.bO(), StringComparison.OrdinalIgnoreCase) OrElse trimmed.EndsWith(ResourceStrings.bo(), StringComparison.OrdinalIgnoreCase)) Then Return trimmed.Substring(0, trimmed.Length - 1)
            Return trimmed
        End Function

        ''' <summary>
        ''' Members that have design-group data, grouped by that design group
        ''' (the IFC viewer widens a selection to the whole design group through it).
        ''' </summary>
        Friend Shared Function GroupByDesignGroup(ByVal members As IEnumerable(Of Pat_IFC_Member)) As IEnumerable(Of IGrouping(Of DesignGroup, Pat_IFC_Member))
            ' Members whose DesignGroupData is null are dropped; grouping uses the default
            ' equality of DesignGroup.
            Return If(members, Enumerable.Empty(Of Pat_IFC_Member)()).Where(Function(item As Pat_IFC_Member) item?.DesignGroupData IsNot Nothing).GroupBy(Function(item As Pat_IFC_Member) item.DesignGroupData)
        End Function

        ''' <summary>
        ''' Builds mirror families: it keeps named primary symmetry members that have both nodes,
        ''' groups them by normalized name, class and direction (upper-cased, case-insensitive key),
        ''' then splits each group into chains of members whose nodes mirror each other. Only chains
        ''' of at least two members with pairwise distinct suffixes are returned, sorted by suffix,
        ''' PanelID and MemberNum so the order does not depend on input order.
        ''' </summary>
        Friend Shared Function FindSymmetryFamilies(ByVal members As IEnumerable(Of Pat_IFC_Member)) As List(Of List(Of Pat_IFC_Member))
            Dim families As New List(Of List(Of Pat_IFC_Member))()
            If members Is Nothing Then Return families

            ' Distinct uses the member type's default equality, not the identity comparer used
            ' elsewhere in this class.
            Dim candidates As List(Of Pat_IFC_Member) = members.Where(Function(item As Pat_IFC_Member) item IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(item.Name) AndAlso IsPrimarySymmetryMember(item) AndAlso item.PG_StartNode IsNot Nothing AndAlso item.PG_EndNode IsNot Nothing).Distinct().ToList()
            Dim memberGroups As IEnumerable(Of IGrouping(Of String, Pat_IFC_Member)) = candidates.GroupBy(Function(item As Pat_IFC_Member) String.Format(ResourceStrings.[of](), NormalizeFamilyKey(item.Name).ToUpperInvariant(), If(item.MClass, ResourceStrings.c()).ToUpperInvariant(), If(DirectCast(item, Pat_Member).MemDirection, ResourceStrings.c()).ToUpperInvariant()), StringComparer.OrdinalIgnoreCase)
            For Each memberGroup As IGrouping(Of String, Pat_IFC_Member) In memberGroups
                Dim chains As New List(Of List(Of Pat_IFC_Member))()
                For Each member As Pat_IFC_Member In memberGroup
                    ' A member is compared only with the first member of each existing chain, so
                    ' which chain it joins depends on which member arrived first in the group.
                    Dim chain As List(Of Pat_IFC_Member) = chains.FirstOrDefault(Function(existing As List(Of Pat_IFC_Member)) AreSymmetricCounterparts(existing.First(), member))
                    If chain Is Nothing Then
                        chain = New List(Of Pat_IFC_Member)()
                        chains.Add(chain)
                    End If
                    chain.Add(member)
                Next

                For Each chain As List(Of Pat_IFC_Member) In chains
                    Dim ordered As List(Of Pat_IFC_Member) = chain.OrderBy(Function(item As Pat_IFC_Member) GetSymmetrySuffix(item.Name)).ThenBy(Function(item As Pat_IFC_Member) If(item.PanelID, ResourceStrings.c())).ThenBy(Function(item As Pat_IFC_Member) If(item.MemberNum, ResourceStrings.c())).ToList()
                    ' A chain with a repeated suffix is dropped whole rather than trimmed, so such
                    ' a family gets neither a plan nor a warning.
                    If ordered.Count >= 2 Then
                        If ordered.Select(Function(item As Pat_IFC_Member) GetSymmetrySuffix(item.Name)).Distinct(StringComparer.OrdinalIgnoreCase).Count() = ordered.Count Then families.Add(ordered)
                    End If
                Next
            Next

            Return families
        End Function

        ''' <summary>
        ''' Adds equalizer dependencies to the graph in two phases. First it indexes, for every
        ''' connected member whose class contains bI, which member sides connect to it. Then each
        ''' family becomes a SymmetryFamily group, and a family whose members are all equalizer
        ''' candidates also becomes a LengthEqualizerFamily group and receives EqualizerWorkingPoint
        ''' edges from its thickness sources, its legs and the same-leg members it depends on.
        ''' </summary>
        Friend Shared Sub AddEqualizerDependencies(ByVal graph As MemberDependencyGraph, ByVal resolver As ConnectionResolver, ByVal members As IEnumerable(Of Pat_IFC_Member))
            If graph Is Nothing Then
                Throw New ArgumentNullException(ResourceStrings.xj())
            End If
            If resolver Is Nothing Then
                Throw New ArgumentNullException(ResourceStrings.RK())
            End If

            Dim validMembers As List(Of Pat_IFC_Member) = If(members, Enumerable.Empty(Of Pat_IFC_Member)()).Where(Function(item As Pat_IFC_Member) item IsNot Nothing).ToList()
            Dim memberSet As New HashSet(Of Pat_IFC_Member)(validMembers, IdentityComparer(Of Pat_IFC_Member).Instance)
            Dim legEntries As New Dictionary(Of Pat_IFC_Member, List(Of Tuple(Of Pat_IFC_Member, Boolean, IFCMemConnect)))(IdentityComparer(Of Pat_IFC_Member).Instance)
            For Each member As Pat_IFC_Member In validMembers
                For Each isStart As Boolean In {True, False}
                    For Each connection As IFCMemConnect In GetSideConnections(resolver, member, isStart)
                        Dim leg As Pat_IFC_Member = resolver.FindMemberByConnection(connection)
                        If leg IsNot Nothing Then
                            ' Only connections resolving to a member whose class contains bI are
                            ' indexed; these are the legs the equalizer routes offsets onto.
                            If If(leg.MClass, ResourceStrings.c()).IndexOf(ResourceStrings.bI(), StringComparison.OrdinalIgnoreCase) >= 0 Then
                                Dim entries As List(Of Tuple(Of Pat_IFC_Member, Boolean, IFCMemConnect)) = Nothing
                                If Not legEntries.TryGetValue(leg, entries) Then
                                    entries = New List(Of Tuple(Of Pat_IFC_Member, Boolean, IFCMemConnect))()
                                    legEntries.Add(leg, entries)
                                End If

                                ' Each entry records the member, which end it is and the
                                ' connection used, so phase two can locate that end's working
                                ' point on the leg.
                                entries.Add(Tuple.Create(member, isStart, connection))
                            End If
                        End If
                    Next
                Next
            Next

            For Each family As List(Of Pat_IFC_Member) In FindSymmetryFamilies(validMembers)
                graph.AddAtomicGroup(family, BelneRex.IFCMemberDependencyGroupKind.SymmetryFamily)
                ' Reads as "no member fails IsEqualizerCandidate", so only fully correctable
                ' families get the length group and its edges.
                If Not family.Any(Function(candidate As Pat_IFC_Member) Not IsEqualizerCandidate(candidate)) Then
                    graph.AddAtomicGroup(family, BelneRex.IFCMemberDependencyGroupKind.LengthEqualizerFamily)

                    Dim familySet As New HashSet(Of Pat_IFC_Member)(family, IdentityComparer(Of Pat_IFC_Member).Instance)
                    For Each member As Pat_IFC_Member In family
                        For Each isStart As Boolean In {True, False}
                            Dim source As Pat_IFC_Member = If(isStart, member.StartHorizontalThicknessContributionSource, member.EndHorizontalThicknessContributionSource)
                            If source IsNot Nothing AndAlso Not memberSet.Contains(source) Then
                                ' A thickness source outside the member set is looked up again
                                ' through the resolver by its panel, number, class, surface and
                                ' flange symmetry side, so an instance that is in the set can
                                ' stand in for it.
                                source = resolver.FindMemberBySide(New IFCMemConnect(source.PanelID, source.MemberNum, source.MClass, DirectCast(source, Pat_Member).Surface), CStr(source.FlangeSymmetrySide))
                            End If
                            ' Sources inside the same family get no edge, so a family never
                            ' depends on itself.
                            If source IsNot Nothing AndAlso memberSet.Contains(source) AndAlso Not familySet.Contains(source) Then
                                graph.AddEdge(source, member, BelneRex.IFCMemberDependencyEdgeKind.EqualizerWorkingPoint)
                            End If

                            For Each connection As IFCMemConnect In GetSideConnections(resolver, member, isStart)
                                Dim leg As Pat_IFC_Member = resolver.FindMemberByConnection(connection)
                                Dim entries As List(Of Tuple(Of Pat_IFC_Member, Boolean, IFCMemConnect)) = Nothing
                                If leg IsNot Nothing AndAlso legEntries.TryGetValue(leg, entries) Then
                                    ' The leg gets an edge only when it is itself one of the given
                                    ' members; its indexed entries are checked either way.
                                    If memberSet.Contains(leg) Then graph.AddEdge(leg, member, BelneRex.IFCMemberDependencyEdgeKind.EqualizerWorkingPoint)

                                    ' A connection without a surface uses the leg's surface, and
                                    ' that surface decides neighbour matching and the flange
                                    ' checks below.
                                    Dim surface As String = If(String.IsNullOrWhiteSpace(connection.Surface), DirectCast(leg, Pat_Member).Surface, connection.Surface)
                                    For Each entry As Tuple(Of Pat_IFC_Member, Boolean, IFCMemConnect) In entries
                                        Dim other As Pat_IFC_Member = entry.Item1
                                        If Not familySet.Contains(other) Then
                                            ' A member at the same leg becomes a dependency when
                                            ' it shares the direction or when
                                            ' IsWorkingPointDependency finds it on the same facing
                                            ' flange.
                                            If SharesDirection(member, other) OrElse IsWorkingPointDependency(member, isStart, other, entry.Item2, entry.Item3, leg, surface) Then
                                                graph.AddEdge(other, member, BelneRex.IFCMemberDependencyEdgeKind.EqualizerWorkingPoint)
                                            End If
                                        End If
                                    Next
                                End If
                            Next
                        Next
                    Next
                End If
            Next
        End Sub

        ''' <summary>
        ''' Joins the member's own connection list for that end with the resolver's connections and
        ''' removes nulls; duplicates are kept, so the same entry or edge may be added more than
        ''' once.
        ''' </summary>
        Private Shared Function GetSideConnections(ByVal resolver As ConnectionResolver, ByVal member As Pat_IFC_Member, ByVal isStart As Boolean) As IEnumerable(Of IFCMemConnect)
            Dim connections As IEnumerable(Of IFCMemConnect) = If(isStart, DirectCast(member, Pat_Member).StartIFCMemConnect, DirectCast(member, Pat_Member).EndIFCMemConnect)
            If connections Is Nothing Then
                connections = Enumerable.Empty(Of IFCMemConnect)()
            End If
            Return connections.Concat(resolver.GetConnections(member, isStart)).Where(Function(connection As IFCMemConnect) connection IsNot Nothing)
        End Function

        ''' <summary>
        ''' A candidate neighbour depends on the member when both ends face the same leg flange. If
        ''' either facing flange cannot be worked out, it returns True, so uncertain cases still get
        ''' a dependency edge.
        ''' </summary>
        Private Shared Function IsWorkingPointDependency(ByVal member As Pat_IFC_Member, ByVal isStart As Boolean, ByVal other As Pat_IFC_Member, ByVal otherIsStart As Boolean, ByVal otherConnection As IFCMemConnect, ByVal leg As Pat_IFC_Member, ByVal surface As String) As Boolean
            If Not IsCandidateNeighbor(member, isStart, other, otherConnection, leg, surface) Then Return False

            Dim memberSegment As IFCMemberSegment = FindNearestSegment(leg, GetWorkingPoint(member, isStart))
            Dim otherSegment As IFCMemberSegment = FindNearestSegment(leg, GetWorkingPoint(other, otherIsStart))
            Dim memberFlange As String = ResourceStrings.c()
            Dim otherFlange As String = ResourceStrings.c()
            Dim failure As String = ResourceStrings.c()
            If Not TryGetFacingFlange(member, isStart, surface, memberSegment, memberFlange, failure) Then Return True
            If Not TryGetFacingFlange(other, otherIsStart, surface, otherSegment, otherFlange, failure) Then Return True
            Return String.Equals(memberFlange, otherFlange, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Rejects the member itself and the leg (matched by PanelID and MemberNum), members the
        ''' member connects to, and back-to-back pairs at the member's node for that end; the rest
        ''' must match the leg surface, using the neighbour's own surface or else its connection's
        ''' surface.
        ''' </summary>
        Private Shared Function IsCandidateNeighbor(ByVal member As Pat_IFC_Member, ByVal isStart As Boolean, ByVal other As Pat_IFC_Member, ByVal otherConnection As IFCMemConnect, ByVal leg As Pat_IFC_Member, ByVal surface As String) As Boolean
            If SameMember(other, member) OrElse SameMember(other, leg) Then Return False
            If AreConnected(other, member) Then Return False
            If member.IsBackToBackPair(other, If(isStart, member.PG_StartNode, member.PG_EndNode)) Then Return False

            Dim otherSurface As String = If(String.IsNullOrWhiteSpace(DirectCast(other, Pat_Member).Surface), otherConnection.Surface, DirectCast(other, Pat_Member).Surface)
            Return Pat_IFC_Member.SurfacesMatch(surface, otherSurface)
        End Function

        ''' <summary>
        ''' Returns the matched suffix token in the same priority as NormalizeFamilyKey, or the
        ''' value IsPrimarySymmetryMember treats as having no suffix.
        ''' </summary>
        Private Shared Function GetSymmetrySuffix(ByVal memberName As String) As String
            Dim trimmed As String = If(memberName, ResourceStrings.c()).Trim()
            If trimmed.Length > 2 AndAlso trimmed.EndsWith(ResourceStrings.bN(), StringComparison.OrdinalIgnoreCase) Then Return ResourceStrings.bN()
            If trimmed.Length > 1 AndAlso trimmed.EndsWith(ResourceStrings.EX(), StringComparison.OrdinalIgnoreCase) Then Return ResourceStrings.EX()
            If trimmed.Length > 1 AndAlso trimmed.EndsWith(ResourceStrings.bO(), StringComparison.OrdinalIgnoreCase) Then Return ResourceStrings.bO()
            If trimmed.Length > 1 AndAlso trimmed.EndsWith(ResourceStrings.bo(), StringComparison.OrdinalIgnoreCase) Then Return ResourceStrings.bo()
            Return ResourceStrings.c()
        End Function

        ''' <summary>
        ''' A named member is primary when its name suffix matches the suffix implied by the end of
        ''' its MemberNum: bl means bN, bk means bO, bj means bo, anything else means EX. The checks
        ''' at the end also accept three name-suffix and MemberNum pairs when PanelID contains bW or
        ''' bX.
        ''' </summary>
        Private Shared Function IsPrimarySymmetryMember(ByVal member As Pat_IFC_Member) As Boolean
            If member Is Nothing Then Return False

            Dim suffix As String = GetSymmetrySuffix(member.Name)
            If suffix = ResourceStrings.c() Then Return False

            Dim memberNumber As String = If(member.MemberNum, ResourceStrings.c()).Trim()
            Dim expectedSuffix As String = ResourceStrings.EX()
            If memberNumber.EndsWith(ResourceStrings.bl(), StringComparison.OrdinalIgnoreCase) Then
                expectedSuffix = ResourceStrings.bN()
            ElseIf memberNumber.EndsWith(ResourceStrings.bk(), StringComparison.OrdinalIgnoreCase) Then
                expectedSuffix = ResourceStrings.bO()
            ElseIf memberNumber.EndsWith(ResourceStrings.bj(), StringComparison.OrdinalIgnoreCase) Then
                expectedSuffix = ResourceStrings.bo()
            End If

            If String.Equals(suffix, expectedSuffix, StringComparison.OrdinalIgnoreCase) Then Return True

            Dim panelId As String = If(member.PanelID, ResourceStrings.c())
            If suffix = ResourceStrings.bO() AndAlso expectedSuffix = ResourceStrings.EX() AndAlso panelId.IndexOf(ResourceStrings.bW(), StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            If suffix = ResourceStrings.bo() AndAlso expectedSuffix = ResourceStrings.EX() AndAlso panelId.IndexOf(ResourceStrings.bX(), StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
            If suffix = ResourceStrings.bN() AndAlso ((expectedSuffix = ResourceStrings.bo() AndAlso panelId.IndexOf(ResourceStrings.bW(), StringComparison.OrdinalIgnoreCase) >= 0) OrElse (expectedSuffix = ResourceStrings.bO() AndAlso panelId.IndexOf(ResourceStrings.bX(), StringComparison.OrdinalIgnoreCase) >= 0)) Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Treats two members as mirror images when, after sign flips chosen by suffix (bO or bN
        ''' negate X, bo or bN negate Y), start matches start and end matches end within 0.00002 on
        ''' each axis. Example: an EX member starting at (1, 2, 3) and a bO member starting at (-1,
        ''' 2, 3) both give X = 1. A member drawn in the opposite direction does not match.
        ''' </summary>
        Private Shared Function AreSymmetricCounterparts(ByVal first As Pat_IFC_Member, ByVal second As Pat_IFC_Member) As Boolean
            If first?.PG_StartNode Is Nothing OrElse first.PG_EndNode Is Nothing OrElse second?.PG_StartNode Is Nothing OrElse second.PG_EndNode Is Nothing Then Return False

            Dim firstSuffix As String = GetSymmetrySuffix(first.Name)
            Dim secondSuffix As String = GetSymmetrySuffix(second.Name)
            Dim firstSignX As Decimal = If(firstSuffix = ResourceStrings.bO() OrElse firstSuffix = ResourceStrings.bN(), -1D, 1D)
            Dim firstSignY As Decimal = If(firstSuffix = ResourceStrings.bo() OrElse firstSuffix = ResourceStrings.bN(), -1D, 1D)
            Dim secondSignX As Decimal = If(secondSuffix = ResourceStrings.bO() OrElse secondSuffix = ResourceStrings.bN(), -1D, 1D)
            Dim secondSignY As Decimal = If(secondSuffix = ResourceStrings.bo() OrElse secondSuffix = ResourceStrings.bN(), -1D, 1D)
            Return Math.Abs(firstSignX * first.PG_StartNode.x - secondSignX * second.PG_StartNode.x) < 0.00002D AndAlso
                Math.Abs(firstSignY * first.PG_StartNode.y - secondSignY * second.PG_StartNode.y) < 0.00002D AndAlso
                Math.Abs(first.PG_StartNode.z - second.PG_StartNode.z) < 0.00002D AndAlso
                Math.Abs(firstSignX * first.PG_EndNode.x - secondSignX * second.PG_EndNode.x) < 0.00002D AndAlso
                Math.Abs(firstSignY * first.PG_EndNode.y - secondSignY * second.PG_EndNode.y) < 0.00002D AndAlso
                Math.Abs(first.PG_EndNode.z - second.PG_EndNode.z) < 0.00002D
        End Function

        ''' <summary>
        ''' Goes through each family in turn and stops at the first check that fails. Families with
        ''' non-candidates, unequal node lengths, differing profiles, no side to correct,
        ''' inconsistent orientation or a side plan that cannot be built get a warning and no plan.
        ''' A family whose endpoint lengths are already equal falls through every branch and gets
        ''' neither a plan nor a warning.
        ''' </summary>
        Private Function BuildClearancePlans(ByVal families As IEnumerable(Of List(Of Pat_IFC_Member))) As List(Of ClearancePlan)
            Dim plans As New List(Of ClearancePlan)()
            For Each family As List(Of Pat_IFC_Member) In If(families, Enumerable.Empty(Of List(Of Pat_IFC_Member))())
                If family.Any(Function(item As Pat_IFC_Member) Not IsEqualizerCandidate(item)) Then
                    SetEqualLengthWarning(family, ResourceStrings.Yq())
                ElseIf Not HaveEqualNodeLengths(family) Then
                    SetEqualLengthWarning(family, ResourceStrings.YR())
                ElseIf Not HaveEqualEndpointLengths(family) Then
                    If Not HaveMatchingProfiles(family) Then
                        SetEqualLengthWarning(family, ResourceStrings.Yr())
                    Else
                        ' Each end is corrected only if its thickness contribution comes from
                        ' another member and the members disagree on applied offsets there; see
                        ' NeedsSideCorrection.
                        Dim correctStart As Boolean = NeedsSideCorrection(family, True)
                        Dim correctEnd As Boolean = NeedsSideCorrection(family, False)
                        If Not correctStart AndAlso Not correctEnd Then
                            SetEqualLengthWarning(family, ResourceStrings.YS())
                        Else
                            Dim reason As String = ResourceStrings.c()
                            If Not TryValidateFamilyOrientation(family, correctStart, correctEnd, reason) Then
                                SetEqualLengthWarning(family, reason)
                            Else
                                Dim plan As New ClearancePlan() With {.Members = family, .SidePlans = New List(Of SidePlan)()}
                                Dim failure As String = ResourceStrings.c()
                                If correctStart Then
                                    ' Side plans for start and end share one list; if either side
                                    ' fails, Continue For drops the whole plan, including sides
                                    ' already added.
                                    If Not Me.TryBuildSidePlans(family, True, plan.SidePlans, failure) Then
                                        SetEqualLengthWarning(family, failure)
                                        Continue For
                                    End If
                                End If
                                If correctEnd Then
                                    If Not Me.TryBuildSidePlans(family, False, plan.SidePlans, failure) Then
                                        SetEqualLengthWarning(family, failure)
                                        Continue For
                                    End If
                                End If
                                ' A plan is kept only when at least one side plan exists.
                                If plan.SidePlans.Any() Then
                                    plans.Add(plan)
                                End If
                            End If
                        End If
                    End If
                End If
            Next
            Return plans
        End Function

        ''' <summary>
        ''' An equalizer candidate is a member that is not merged and not an auxiliary arm, whose
        ''' Surface contains bJ, whose PanelID does not contain So, whose direction is bK or bL,
        ''' which IsDiagonalOrRedundantMember accepts and which has exactly one IFC segment.
        ''' </summary>
        Private Shared Function IsEqualizerCandidate(ByVal member As Pat_IFC_Member) As Boolean
            If member Is Nothing OrElse member.MergeContinuos OrElse member.IsAuxilaryArm Then Return False
            If Not DirectCast(member, Pat_Member).Surface.Contains(ResourceStrings.bJ()) Then Return False
            If If(member.PanelID, ResourceStrings.c()).IndexOf(ResourceStrings.So()) >= 0 Then Return False
            If DirectCast(member, Pat_Member).MemDirection <> ResourceStrings.bK() And DirectCast(member, Pat_Member).MemDirection <> ResourceStrings.bL() Then Return False
            If Not member.IsDiagonalOrRedundantMember() Then Return False
            Return member.IFCSegments IsNot Nothing AndAlso member.IFCSegments.Count = 1
        End Function

        ''' <summary>
        ''' Each member's node-to-node length is compared with the first member's length, which must
        ''' be positive, within a tolerance of 0.00002 mm; fewer than two members fails.
        ''' </summary>
        Private Shared Function HaveEqualNodeLengths(ByVal members As List(Of Pat_IFC_Member)) As Boolean
            If members Is Nothing OrElse members.Count < 2 Then Return False

            Dim firstLength As Decimal = GetNodeLengthMillimeters(members.First())
            Return firstLength > 0D AndAlso members.All(Function(item As Pat_IFC_Member) Pat_Math.EqualApprox(firstLength, GetNodeLengthMillimeters(item), 0.00002D))
        End Function

        ''' <summary>
        ''' Node coordinates are scaled by 1000 to millimetres and the square root is taken in
        ''' Double. Example: nodes (0,0,0) and (3,4,0) give 3000 and 4000, so the length is 5000; a
        ''' missing node gives 0.
        ''' </summary>
        Private Shared Function GetNodeLengthMillimeters(ByVal member As Pat_IFC_Member) As Decimal
            If member?.PG_StartNode Is Nothing OrElse member.PG_EndNode Is Nothing Then Return 0D

            Dim dx As Decimal = (member.PG_EndNode.x - member.PG_StartNode.x) * 1000D
            Dim dy As Decimal = (member.PG_EndNode.y - member.PG_StartNode.y) * 1000D
            Dim dz As Decimal = (member.PG_EndNode.z - member.PG_StartNode.z) * 1000D
            Return CDec(Math.Sqrt(CDbl(dx * dx + dy * dy + dz * dz)))
        End Function

        ''' <summary>
        ''' Uses GetEndpointLengthMillimeters, the length the equalizer tries to make equal; a first
        ''' length of 0 or less fails, as do fewer than two members.
        ''' </summary>
        Private Shared Function HaveEqualEndpointLengths(ByVal members As List(Of Pat_IFC_Member)) As Boolean
            If members Is Nothing OrElse members.Count < 2 Then Return False

            Dim firstLength As Decimal = members.First().GetEndpointLengthMillimeters()
            Return firstLength > 0D AndAlso members.All(Function(item As Pat_IFC_Member) Pat_Math.EqualApprox(firstLength, item.GetEndpointLengthMillimeters(), 0.00002D))
        End Function

        ''' <summary>
        ''' Every member needs a TGProfile that matches the first member's angle type and size
        ''' (case-insensitive) and whose widths, thickness and FirstBM agree within 0.00002.
        ''' </summary>
        Private Shared Function HaveMatchingProfiles(ByVal members As List(Of Pat_IFC_Member)) As Boolean
            If members Is Nothing OrElse Not members.Any() Then Return False

            Dim profile As AnglesDB = members.First().DesignGroupData?.TGProfile
            If profile Is Nothing Then Return False

            For Each member As Pat_IFC_Member In members
                Dim otherProfile As AnglesDB = member.DesignGroupData?.TGProfile
                If otherProfile Is Nothing Then Return False
                If Not String.Equals(If(profile.AngleType, ResourceStrings.c()), If(otherProfile.AngleType, ResourceStrings.c()), StringComparison.OrdinalIgnoreCase) Then Return False
                If Not (String.Equals(If(profile.AngleSize, ResourceStrings.c()), If(otherProfile.AngleSize, ResourceStrings.c()), StringComparison.OrdinalIgnoreCase) AndAlso Pat_Math.EqualApprox(profile.WidthA, otherProfile.WidthA, 0.00002D) AndAlso Pat_Math.EqualApprox(profile.WidthB, otherProfile.WidthB, 0.00002D) AndAlso Pat_Math.EqualApprox(profile.Thickness, otherProfile.Thickness, 0.00002D) AndAlso Pat_Math.EqualApprox(profile.FirstBM, otherProfile.FirstBM, 0.00002D)) Then Return False
            Next

            Return True
        End Function

        ''' <summary>
        ''' An end needs correction when at least one member there has a horizontal thickness
        ''' contribution, every such contribution comes from a member other than the primary
        ''' connection, and the members' rounded thickness and vertical offset pairs differ.
        ''' Example: pairs (5, 0) and (5, 0) need nothing; (5, 0) and (8, 0) need correction.
        ''' </summary>
        Private Shared Function NeedsSideCorrection(ByVal members As List(Of Pat_IFC_Member), ByVal isStart As Boolean) As Boolean
            If members Is Nothing Then Return False

            Dim contributing As List(Of Pat_IFC_Member) = members.Where(Function(item As Pat_IFC_Member) If(isStart, item.StartHasHorizontalThicknessContribution, item.EndHasHorizontalThicknessContribution)).ToList()
            If Not contributing.Any() OrElse contributing.Any(Function(item As Pat_IFC_Member) Not HasForeignThicknessSource(item, isStart)) Then Return False

            Return members.Select(Function(item As Pat_IFC_Member) If(isStart, String.Format(ResourceStrings.cH(), Math.Round(item.AppliedStartThicknessOffset, 6), Math.Round(item.AppliedStartVerticalOffset, 6)), String.Format(ResourceStrings.cH(), Math.Round(item.AppliedEndThicknessOffset, 6), Math.Round(item.AppliedEndVerticalOffset, 6)))).Distinct(StringComparer.OrdinalIgnoreCase).Count() > 1
        End Function

        ''' <summary>
        ''' True when the thickness source differs from the primary connection in PanelID or
        ''' MemberNum, compared case-insensitively; a missing source or primary connection gives
        ''' False.
        ''' </summary>
        Private Shared Function HasForeignThicknessSource(ByVal member As Pat_IFC_Member, ByVal isStart As Boolean) As Boolean
            If member Is Nothing Then Return False

            Dim source As Pat_IFC_Member = If(isStart, member.StartHorizontalThicknessContributionSource, member.EndHorizontalThicknessContributionSource)
            Dim primary As IFCMemConnect = If(isStart, member.PrimStartConnBeamID, member.PrimEndConnBeamID)
            If source Is Nothing OrElse primary Is Nothing Then Return False

            Return Not String.Equals(If(source.PanelID, ResourceStrings.c()), If(primary.PanelID, ResourceStrings.c()), StringComparison.OrdinalIgnoreCase) OrElse Not String.Equals(If(source.MemberNum, ResourceStrings.c()), If(primary.MemberNum, ResourceStrings.c()), StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Rejects families with fewer than two members, mixed flange A/B swap or mixed flange-down
        ''' flags, inconsistent thickness offset modes per end, or unequal axis offsets on an end
        ''' that will not be corrected, since that end stays fixed and must already match.
        ''' </summary>
        Private Shared Function TryValidateFamilyOrientation(ByVal members As List(Of Pat_IFC_Member), ByVal correctStart As Boolean, ByVal correctEnd As Boolean, ByRef reason As String) As Boolean
            reason = ResourceStrings.c()
            If members Is Nothing OrElse members.Count < 2 Then
                reason = ResourceStrings.Ys()
                Return False
            End If

            If members.Select(Function(item As Pat_IFC_Member) item.IsFlangeABSwapped).Distinct().Count() > 1 OrElse members.Select(Function(item As Pat_IFC_Member) item.IsHorizontalFlangeDown).Distinct().Count() > 1 Then
                reason = ResourceStrings.YT()
                Return False
            End If

            If Not ThicknessOffsetsConsistent(members, True, correctStart) Then
                reason = ResourceStrings.Yt()
                Return False
            End If
            If Not ThicknessOffsetsConsistent(members, False, correctEnd) Then
                reason = ResourceStrings.YU()
                Return False
            End If
            If Not correctStart AndAlso Not AxisOffsetsEqual(members, True) Then
                reason = ResourceStrings.Yu()
                Return False
            End If
            If Not correctEnd AndAlso Not AxisOffsetsEqual(members, False) Then
                reason = ResourceStrings.YV()
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' An end being corrected needs automatic thickness offset on every member. An uncorrected
        ''' end passes when all members are automatic, or all are manual with UI thickness offsets
        ''' within 0.000001 of the first; mixed modes fail.
        ''' </summary>
        Private Shared Function ThicknessOffsetsConsistent(ByVal members As List(Of Pat_IFC_Member), ByVal isStart As Boolean, ByVal isCorrected As Boolean) As Boolean
            Dim autoFlags As List(Of Boolean) = members.Select(Function(item As Pat_IFC_Member) If(isStart, item.IsAutoStartThicknessOffsetEnabled, item.IsAutoEndThicknessOffsetEnabled)).Distinct().ToList()
            If isCorrected Then Return autoFlags.Count = 1 AndAlso autoFlags.First()
            If autoFlags.Count <> 1 Then Return False
            If autoFlags.First() Then Return True

            Dim offsets As List(Of Decimal) = members.Select(Function(item As Pat_IFC_Member) If(isStart, item.UI_StartThicknessOffset, item.UI_EndThicknessOffset)).ToList()
            Return offsets.All(Function(offset As Decimal) Math.Abs(offsets.First() - offset) <= 0.000001D)
        End Function

        ''' <summary>
        ''' True when every member's UI axis offset for that end is within 0.000001 of the first
        ''' member's.
        ''' </summary>
        Private Shared Function AxisOffsetsEqual(ByVal members As List(Of Pat_IFC_Member), ByVal isStart As Boolean) As Boolean
            Dim offsets As List(Of Decimal) = members.Select(Function(item As Pat_IFC_Member) If(isStart, item.UI_AxisStartOffset, item.UI_AxisEndOffset)).ToList()
            Return offsets.All(Function(offset As Decimal) Math.Abs(offsets.First() - offset) <= 0.000001D)
        End Function

        ''' <summary>
        ''' ApplyPlans calls this with the default reason value to clear the warning before offsets
        ''' are applied.
        ''' </summary>
        Private Shared Sub SetEqualLengthWarning(ByVal members As IEnumerable(Of Pat_IFC_Member), ByVal warning As String)
            If members Is Nothing Then Return

            For Each member As Pat_IFC_Member In members
                If member IsNot Nothing Then member.EqualLengthCorrectionWarning = If(warning, ResourceStrings.c())
            Next
        End Sub

        ''' <summary>
        ''' Builds one SidePlan per member for one end, all sharing one axis offset. Each member
        ''' needs exactly one leg connection, and the design groups involved need a positive bolt
        ''' diameter. Pitch and end clearance are the largest values across groups. Manual members
        ''' fix the offset, which is then checked for every member; otherwise
        ''' TrySolveCommonAxisOffset chooses it.
        ''' </summary>
        Private Function TryBuildSidePlans(ByVal members As List(Of Pat_IFC_Member), ByVal isStart As Boolean, ByRef sidePlans As List(Of SidePlan), ByRef reason As String) As Boolean
            Dim targets As New List(Of SideOffsetTarget)()
            reason = ResourceStrings.c()

            For Each member As Pat_IFC_Member In members
                Dim legConnection As IFCMemConnect = Nothing
                If Not Me.TryGetLegConnection(member, isStart, legConnection) Then
                    reason = String.Format(ResourceStrings.Yv(), If(isStart, ResourceStrings.ap(), ResourceStrings.aQ()))
                    Return False
                End If
                targets.Add(New SideOffsetTarget() With {.Member = member, .LegConnection = legConnection})
            Next

            Dim designGroups As List(Of DesignGroup) = Me.GetDesignGroups(members, targets, isStart)
            If Not designGroups.Any(Function(groupData As DesignGroup) groupData.BoltDia > 0D) Then
                reason = ResourceStrings.YW()
                Return False
            End If

            ' Named as minimums because they are lower bounds for spacing; the largest group value
            ' wins, e.g. pitches 60 and 70 give 70.
            Dim minimumPitch As Decimal = designGroups.Max(Function(groupData As DesignGroup) groupData.BoltParameters.Pitch)
            Dim minimumEndClearance As Decimal = designGroups.Max(Function(groupData As DesignGroup) groupData.BoltParameters.ShearEdgeDistance)
            Dim manualMembers As List(Of Pat_IFC_Member) = members.Where(Function(item As Pat_IFC_Member) Not If(isStart, item.IsAutoAxisStartOffsetEnabled, item.IsAutoAxisEndOffsetEnabled)).ToList()
            Dim fixedOffset As Decimal? = Nothing
            If manualMembers.Any() Then
                Dim manualOffsets As List(Of Decimal) = manualMembers.Select(Function(item As Pat_IFC_Member) If(isStart, item.UI_AxisStartOffset, item.UI_AxisEndOffset)).ToList()
                ' Manual offsets must be nonzero and agree within 0.000001: 80 and 80 pass, while
                ' 0 fails and 80 with -80 fails.
                If manualOffsets.Any(Function(offset As Decimal) Math.Abs(offset) <= 0.000001D) OrElse manualOffsets.Any(Function(offset As Decimal) Math.Abs(manualOffsets.First() - offset) > 0.000001D) Then
                    reason = String.Format(ResourceStrings.Yw(), If(isStart, ResourceStrings.ap(), ResourceStrings.aQ()))
                    Return False
                End If
                fixedOffset = manualOffsets.First()
            End If

            Dim axisOffset As Decimal
            If fixedOffset.HasValue Then
                axisOffset = fixedOffset.Value
                For Each target As SideOffsetTarget In targets
                    Dim minimumOffset As Decimal
                    ' Every target is checked against the fixed offset, including its sign,
                    ' neighbour pitch and end clearance, with no minimum magnitude and no prior
                    ' offset.
                    If Not Me.TrySolveAxisOffset(target.Member, isStart, target.LegConnection, members, minimumPitch, minimumEndClearance, fixedOffset, 0D, minimumOffset, 0D) Then
                        reason = String.Format(ResourceStrings.YX(), If(isStart, ResourceStrings.ap(), ResourceStrings.aQ()))
                        Return False
                    End If
                    target.MinimumAxisOffset = minimumOffset
                Next
            ElseIf Not Me.TrySolveCommonAxisOffset(targets, isStart, members, minimumPitch, minimumEndClearance, axisOffset, 0D, 0D) Then
                reason = String.Format(ResourceStrings.Yx(), If(isStart, ResourceStrings.ap(), ResourceStrings.aQ()))
                Return False
            End If

            For Each target As SideOffsetTarget In targets
                Dim isGenerated As Boolean = If(isStart, target.Member.IsAutoAxisStartOffsetEnabled, target.Member.IsAutoAxisEndOffsetEnabled)
                ' IsGeneratedOffset comes from each member's auto axis flag and decides whether
                ' later solving may move this side. StructuralAxisOffset keeps the initial value
                ' that TryGetMoveDirection takes its sign from.
                sidePlans.Add(New SidePlan() With {
                    .AxisOffset = axisOffset,
                    .StructuralAxisOffset = axisOffset,
                    .IsGeneratedOffset = isGenerated,
                    .IsStartSide = isStart,
                    .LegConnection = target.LegConnection,
                    .Member = target.Member,
                    .MinimumEndClearance = minimumEndClearance,
                    .MinimumPitch = minimumPitch
                })
            Next
            Return True
        End Function

        ''' <summary>
        ''' Finds one offset valid for every target by fixed-point iteration. It starts at the
        ''' larger of pitch and the requested minimum magnitude, solves each target at that
        ''' magnitude, requires every result to share one nonzero sign, and raises the magnitude to
        ''' the largest result until it stops changing. Example: pitch 70, target A gives 70 and B
        ''' gives 95 past a neighbour; the next round gives 95 for both, so the result is ±95.
        ''' </summary>
        Private Function TrySolveCommonAxisOffset(ByVal targets As List(Of SideOffsetTarget), ByVal isStart As Boolean, ByVal members As List(Of Pat_IFC_Member), ByVal minimumPitch As Decimal, ByVal minimumEndClearance As Decimal, ByRef axisOffset As Decimal, Optional ByVal _MinimumGeneratedMagnitude As Decimal = 0D, Optional ByVal _ExistingAppliedAxisOffset As Decimal = 0D) As Boolean
            Dim targetOffset As Decimal
            axisOffset = 0D
            If targets Is Nothing OrElse Not targets.Any() Then Return False

            Dim magnitude As Decimal = Math.Max(minimumPitch, Math.Abs(_MinimumGeneratedMagnitude))
            Dim direction As Integer = 0
            ' The bound grows with model size and target count; e.g. 100 members and 2 targets
            ' allow 405 rounds before giving up.
            For iteration As Integer = 0 To Me._members.Count * 2 * targets.Count + 4
                Dim requiredMagnitude As Decimal = magnitude
                For Each target As SideOffsetTarget In targets
                    If Not Me.TrySolveAxisOffset(target.Member, isStart, target.LegConnection, members, minimumPitch, minimumEndClearance, Nothing, magnitude, targetOffset, _ExistingAppliedAxisOffset) Then
                        Return False
                    End If
                    Dim sign As Integer = Math.Sign(targetOffset)
                    If sign = 0 Then
                        Return False
                    End If
                    If direction = 0 Then
                        direction = sign
                    ElseIf direction <> sign Then
                        Return False
                    End If
                    requiredMagnitude = Math.Max(requiredMagnitude, Math.Abs(targetOffset))
                Next

                ' Converged when no target needed more than the current magnitude; every target's
                ' MinimumAxisOffset records the shared result.
                If Math.Abs(requiredMagnitude - magnitude) <= 0.000001D Then
                    axisOffset = direction * magnitude
                    For Each target As SideOffsetTarget In targets
                        target.MinimumAxisOffset = axisOffset
                    Next
                    Return True
                End If
                magnitude = requiredMagnitude
            Next
            Return False
        End Function

        ''' <summary>
        ''' Looks at the member's own connections at that end that resolve to a member whose class
        ''' contains bI, deduplicated by PanelID and MemberNum; exactly one such leg is required, so
        ''' none or two distinct legs fail.
        ''' </summary>
        Private Function TryGetLegConnection(ByVal member As Pat_IFC_Member, ByVal isStart As Boolean, ByRef legConnection As IFCMemConnect) As Boolean
            legConnection = Nothing
            If member Is Nothing Then Return False

            Dim connections As List(Of IFCMemConnect) = If(isStart, DirectCast(member, Pat_Member).StartIFCMemConnect, DirectCast(member, Pat_Member).EndIFCMemConnect)
            If connections Is Nothing Then Return False

            Dim legs As New List(Of IFCMemConnect)()
            Dim keys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each connection As IFCMemConnect In connections
                If connection IsNot Nothing Then
                    Dim leg As Pat_IFC_Member = Me.ResolveMember(connection)
                    If leg IsNot Nothing Then
                        If If(leg.MClass, ResourceStrings.c()).IndexOf(ResourceStrings.bI(), StringComparison.OrdinalIgnoreCase) >= 0 Then
                            Dim key As String = String.Format(ResourceStrings.cH(), If(connection.PanelID, ResourceStrings.c()), If(connection.MemberNum, ResourceStrings.c()))
                            If keys.Add(key) Then legs.Add(connection)
                        End If
                    End If
                End If
            Next

            If legs.Count <> 1 Then Return False
            legConnection = legs.First()
            Return True
        End Function

        ''' <summary>
        ''' Gathers design groups from the family members, their thickness sources on that end and
        ''' their resolved legs, deduplicated by default equality.
        ''' </summary>
        Private Function GetDesignGroups(ByVal members As List(Of Pat_IFC_Member), ByVal targets As List(Of SideOffsetTarget), ByVal isStart As Boolean) As List(Of DesignGroup)
            Dim groups As New List(Of DesignGroup)()
            For Each member As Pat_IFC_Member In members
                If member.DesignGroupData IsNot Nothing Then groups.Add(member.DesignGroupData)
                Dim source As Pat_IFC_Member = If(isStart, member.StartHorizontalThicknessContributionSource, member.EndHorizontalThicknessContributionSource)
                If source?.DesignGroupData IsNot Nothing Then groups.Add(source.DesignGroupData)
            Next

            For Each target As SideOffsetTarget In targets
                Dim leg As Pat_IFC_Member = Me.ResolveMember(target.LegConnection)
                If leg?.DesignGroupData IsNot Nothing Then groups.Add(leg.DesignGroupData)
            Next

            Return groups.Distinct().ToList()
        End Function

        ''' <summary>
        ''' Places one member end along its leg in millimetres. The shift direction is the side of
        ''' the working point toward which the far node lies along the nearest leg segment. A fixed
        ''' offset is checked against pitch and neighbours; otherwise the smallest distance past
        ''' pitch, the minimum magnitude, end clearance and neighbours is found. The final position
        ''' must stay within the end clearance zone.
        ''' </summary>
        Private Function TrySolveAxisOffset(ByVal member As Pat_IFC_Member, ByVal isStart As Boolean, ByVal legConnection As IFCMemConnect, ByVal members As List(Of Pat_IFC_Member), ByVal minimumPitch As Decimal, ByVal minimumEndClearance As Decimal, ByVal fixedOffset As Decimal?, ByVal minimumMagnitude As Decimal, ByRef axisOffset As Decimal, Optional ByVal _ExistingAppliedAxisOffset As Decimal = 0D) As Boolean
            axisOffset = 0D
            Dim leg As Pat_IFC_Member = Me.ResolveMember(legConnection)
            Dim nearNode As Pat_Node = If(isStart, member.PG_StartNode, member.PG_EndNode)
            Dim farNode As Pat_Node = If(isStart, member.PG_EndNode, member.PG_StartNode)
            If leg Is Nothing OrElse nearNode Is Nothing OrElse farNode Is Nothing Then Return False

            Dim workingPoint As Point3 = If(isStart, member.StartBraceCommonWorkingPoint, member.EndBraceCommonWorkingPoint)
            If workingPoint Is Nothing Then
                ' Without a common working point the near node is used, scaled from node units by
                ' 1000 as elsewhere in this class.
                workingPoint = New Point3(nearNode.x * 1000D, nearNode.y * 1000D, nearNode.z * 1000D, ResourceStrings.c())
            End If
            Dim farPoint As New Point3(farNode.x * 1000D, farNode.y * 1000D, farNode.z * 1000D, ResourceStrings.c())

            Dim segment As IFCMemberSegment = FindNearestSegment(leg, workingPoint)
            If segment Is Nothing Then Return False

            Dim legAxis As Vector3D = segment.EndP - segment.StartP
            Dim legLength As Double = legAxis.Length
            If legLength <= 0.001R Then Return False

            legAxis.Normalize()
            Dim projection As Double = Vector3D.DotProduct(farPoint - workingPoint, legAxis)
            If Math.Abs(projection) <= 0.001R Then Return False

            ' Example: if the far node projects 350 along the leg axis, the offset is positive; a
            ' projection within 0.001 of zero cannot pick a side and fails above.
            Dim direction As Decimal = If(projection > 0R, 1D, -1D)
            ' During refinement the current offset is already applied, so it is subtracted along
            ' the leg to measure from the unshifted working point.
            If Math.Abs(_ExistingAppliedAxisOffset) > 0.001D Then
                Dim applied As Vector3D = legAxis * CDbl(_ExistingAppliedAxisOffset)
                workingPoint = New Point3(CDec(CDbl(workingPoint.x) - applied.X), CDec(CDbl(workingPoint.y) - applied.Y), CDec(CDbl(workingPoint.z) - applied.Z), ResourceStrings.c())
            End If

            ' The result of Pat_IFC_Member.ComputeProjectionRatio is compared with 0..1 and scaled by
            ' legLength, so it is used as a fraction along the segment. The 0.001 slack is converted to
            ' that scale: a 2000 long segment gives a tolerance of 0.0000005.
            Dim parameter As Double = Pat_IFC_Member.ComputeProjectionRatio(workingPoint, segment.StartP, segment.EndP, ResourceStrings.c())
            Dim tolerance As Double = 0.001R / legLength
            If parameter < -tolerance OrElse parameter > 1.0R + tolerance Then Return False

            ' Clamping after the tolerance check keeps a point up to 0.001 outside the segment on
            ' its end.
            parameter = Math.Max(0R, Math.Min(1.0R, parameter))
            Dim position As Double = parameter * legLength
            Dim neighbors As List(Of Tuple(Of Double, Decimal)) = Me.GetNeighborPositions(member, members, legConnection, workingPoint, legAxis, CDbl(direction), minimumPitch)
            Dim distance As Double
            If fixedOffset.HasValue Then
                ' A fixed offset that points against the member's direction along the leg is
                ' rejected instead of being flipped.
                If Math.Sign(fixedOffset.Value) <> Math.Sign(direction) Then Return False
                distance = Math.Abs(CDbl(fixedOffset.Value))
                If distance + 0.001R < CDbl(minimumPitch) Then Return False

                For Each neighbor As Tuple(Of Double, Decimal) In neighbors
                    If Math.Abs(distance - neighbor.Item1) < CDbl(neighbor.Item2) - 0.001R Then Return False
                Next
            Else
                ' This is how far the point must move to reach the end clearance zone. Example
                ' moving forward: position 20 with clearance 50 needs 30. Example moving backward:
                ' length 2000, clearance 50, position 1990 needs 40. It is negative when the point
                ' is already inside.
                Dim edgeDistance As Double = If(direction > 0D, CDbl(minimumEndClearance) - position, position - (legLength - CDbl(minimumEndClearance)))
                distance = Math.Max(Math.Max(CDbl(minimumPitch), CDbl(minimumMagnitude)), edgeDistance)
                ' Moves forward past any neighbour closer than its required pitch, never back.
                ' Example: distance 70 with a neighbour at 100 needing 70 conflicts (30 < 70) and
                ' moves to 170, where the gap of 70 is enough, so the next round changes nothing
                ' and the loop exits.
                For iteration As Integer = 0 To neighbors.Count + 4
                    Dim nextDistance As Double = distance
                    For Each neighbor As Tuple(Of Double, Decimal) In neighbors
                        If Math.Abs(distance - neighbor.Item1) < CDbl(neighbor.Item2) - 0.001R Then
                            nextDistance = Math.Max(nextDistance, neighbor.Item1 + CDbl(neighbor.Item2))
                        End If
                    Next
                    If nextDistance <= distance + 0.001R Then Exit For
                    distance = nextDistance
                Next
            End If

            Dim finalPosition As Double = position + CDbl(direction) * distance
            ' Example: position 20, direction +1, distance 70 gives 90, which lies inside 50..1950
            ' on a 2000 leg with clearance 50, so the offset is +70.
            If finalPosition < CDbl(minimumEndClearance) - 0.001R OrElse finalPosition > legLength - CDbl(minimumEndClearance) + 0.001R Then Return False

            axisOffset = CDec(CDbl(direction) * distance)
            Return True
        End Function

        ''' <summary>
        ''' Lists the same-direction non-family members that meet this leg connection, as signed
        ''' distances along the move direction from the member's working point, each paired with the
        ''' larger of the given pitch and its own bolt pitch. Neighbours far enough behind that
        ''' forward movement cannot come within their pitch are left out; the list is sorted nearest
        ''' first.
        ''' </summary>
        Private Function GetNeighborPositions(ByVal member As Pat_IFC_Member, ByVal members As List(Of Pat_IFC_Member), ByVal legConnection As IFCMemConnect, ByVal workingPoint As Point3, ByVal legAxis As Vector3D, ByVal direction As Double, ByVal minimumPitch As Decimal) As List(Of Tuple(Of Double, Decimal))
            Dim positions As New List(Of Tuple(Of Double, Decimal))()
            ' This set uses default equality, not the identity comparer used for family checks
            ' elsewhere.
            Dim familyMembers As New HashSet(Of Pat_IFC_Member)(members)
            For Each neighbor As Pat_IFC_Member In Me.GetMembersAtConnection(legConnection)
                If neighbor IsNot Nothing AndAlso Not familyMembers.Contains(neighbor) AndAlso SharesDirection(member, neighbor) Then
                    For Each isStart As Boolean In {True, False}
                        Dim connections As List(Of IFCMemConnect) = If(isStart, DirectCast(neighbor, Pat_Member).StartIFCMemConnect, DirectCast(neighbor, Pat_Member).EndIFCMemConnect)
                        If connections IsNot Nothing Then
                            If connections.Any(Function(connection As IFCMemConnect) SameConnection(connection, legConnection)) Then
                                Dim neighborPoint As Point3 = If(isStart, neighbor.StartBraceCommonWorkingPoint, neighbor.EndBraceCommonWorkingPoint)
                                If neighborPoint Is Nothing Then
                                    Dim node As Pat_Node = If(isStart, neighbor.PG_StartNode, neighbor.PG_EndNode)
                                    If node Is Nothing Then
                                        Continue For
                                    End If
                                    neighborPoint = New Point3(node.x * 1000D, node.y * 1000D, node.z * 1000D, ResourceStrings.c())
                                End If

                                Dim offset As Vector3D = neighborPoint - workingPoint
                                Dim position As Double = direction * Vector3D.DotProduct(offset, legAxis)
                                Dim pitch As Decimal = If(neighbor.DesignGroupData Is Nothing, 0D, neighbor.DesignGroupData.BoltParameters.Pitch)
                                Dim requiredPitch As Decimal = Math.Max(minimumPitch, pitch)
                                ' Example with pitch 70: a neighbour at -50 is kept because moving
                                ' forward 0..20 would conflict, while one at -100 is dropped.
                                If position + CDbl(requiredPitch) >= -0.001R Then
                                    positions.Add(Tuple.Create(position, requiredPitch))
                                End If
                            End If
                        End If
                    Next
                End If
            Next

            Return positions.OrderBy(Function(item As Tuple(Of Double, Decimal)) item.Item1).ToList()
        End Function

        ''' <summary>
        ''' The check is one-sided: besides equal directions, only the other member's direction is
        ''' tested against RW.
        ''' </summary>
        Private Shared Function SharesDirection(ByVal member As Pat_IFC_Member, ByVal other As Pat_IFC_Member) As Boolean
            If member Is Nothing OrElse other Is Nothing Then Return False

            Dim otherDirection As String = If(DirectCast(other, Pat_Member).MemDirection, ResourceStrings.c())
            Return String.Equals(If(DirectCast(member, Pat_Member).MemDirection, ResourceStrings.c()), otherDirection, StringComparison.OrdinalIgnoreCase) OrElse String.Equals(otherDirection, ResourceStrings.RW(), StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' Picks the non-null segment nearest the point; OrderBy is stable, so ties go to the
        ''' earlier segment. A missing member, segment list or point gives Nothing.
        ''' </summary>
        Private Shared Function FindNearestSegment(ByVal member As Pat_IFC_Member, ByVal point As Point3) As IFCMemberSegment
            If member?.IFCSegments Is Nothing OrElse Not member.IFCSegments.Any() OrElse point Is Nothing Then Return Nothing

            Return member.IFCSegments.Where(Function(segment As IFCMemberSegment) segment IsNot Nothing).OrderBy(Function(segment As IFCMemberSegment) SquaredDistanceToSegment(point, segment.StartP, segment.EndP)).FirstOrDefault()
        End Function

        ''' <summary>
        ''' The projection ratio is clamped to 0..1, so a point past an end measures to that
        ''' endpoint. Example: point (5,5,0) and segment (0,0,0)-(10,0,0) give ratio 0.5, closest
        ''' point (5,0,0) and 25.
        ''' </summary>
        Private Shared Function SquaredDistanceToSegment(ByVal point As Point3, ByVal segmentStart As Point3, ByVal segmentEnd As Point3) As Double
            Dim parameter As Double = Math.Max(0R, Math.Min(1.0R, Pat_IFC_Member.ComputeProjectionRatio(point, segmentStart, segmentEnd, ResourceStrings.c())))
            Dim closestX As Double = CDbl(segmentStart.x) + parameter * CDbl(segmentEnd.x - segmentStart.x)
            Dim closestY As Double = CDbl(segmentStart.y) + parameter * CDbl(segmentEnd.y - segmentStart.y)
            Dim closestZ As Double = CDbl(segmentStart.z) + parameter * CDbl(segmentEnd.z - segmentStart.z)
            Return Math.Pow(closestX - CDbl(point.x), 2.0R) + Math.Pow(closestY - CDbl(point.y), 2.0R) + Math.Pow(closestZ - CDbl(point.z), 2.0R)
        End Function

        ''' <summary>
        ''' Connections match on PanelID and MemberNum, case-insensitively, with null fields
        ''' replaced by the default value; surface and class are ignored, and a null connection
        ''' never matches.
        ''' </summary>
        Private Shared Function SameConnection(ByVal first As IFCMemConnect, ByVal second As IFCMemConnect) As Boolean
            Return If(first IsNot Nothing AndAlso second IsNot Nothing, String.Equals(If(first.PanelID, ResourceStrings.c()), If(second.PanelID, ResourceStrings.c()), StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(If(first.MemberNum, ResourceStrings.c()), If(second.MemberNum, ResourceStrings.c()), StringComparison.OrdinalIgnoreCase), False)
        End Function

        ''' <summary>
        ''' Applies each side for the probe. A start or end group that is entirely generated gets
        ''' offset 0, so the probe geometry shows it unshifted; groups with any manual side get
        ''' their planned offsets.
        ''' </summary>
        Private Shared Sub ApplyPlansForProbe(ByVal plans As IEnumerable(Of ClearancePlan))
            If plans Is Nothing Then Return

            For Each plan As ClearancePlan In plans
                If plan?.SidePlans Is Nothing Then Continue For

                For Each sideGroup As IGrouping(Of Boolean, SidePlan) In plan.SidePlans.GroupBy(Function(item As SidePlan) item.IsStartSide)
                    Dim allGenerated As Boolean = sideGroup.All(Function(item As SidePlan) item IsNot Nothing AndAlso item.IsGeneratedOffset)
                    For Each side As SidePlan In sideGroup
                        If side?.Member Is Nothing Then Continue For
                        Dim offset As Decimal = If(allGenerated, 0D, side.AxisOffset)
                        side.Member.ApplyResolvedThicknessRoutingOffset(side.IsStartSide, side.LegConnection, offset, side.IsGeneratedOffset)
                    Next
                Next
            Next
        End Sub

        ''' <summary>
        ''' For each wholly generated end, measures the translation each side needs to clear
        ''' same-flange neighbours on the probe geometry, then solves a shared offset of at least
        ''' the largest translation. Example: translations 40 and 85 with pitch 70 start the search
        ''' at 85. Any failure is stored on every side of that group.
        ''' </summary>
        Private Sub SolveClearanceOffsets(ByVal plans As IEnumerable(Of ClearancePlan))
            Dim solvedOffset As Decimal
            Dim translation As Decimal
            If plans Is Nothing Then Return

            For Each plan As ClearancePlan In plans
                If plan?.SidePlans Is Nothing OrElse plan.Members Is Nothing Then Continue For

                For Each sideGroup As IGrouping(Of Boolean, SidePlan) In plan.SidePlans.GroupBy(Function(item As SidePlan) item.IsStartSide)
                    Dim sides As List(Of SidePlan) = sideGroup.Where(Function(item As SidePlan) item IsNot Nothing).ToList()
                    If Not sides.Any() OrElse Not sides.All(Function(item As SidePlan) item.IsGeneratedOffset) Then Continue For

                    Dim requiredTranslation As Decimal = 0D
                    Dim failure As String = ResourceStrings.c()
                    For Each side As SidePlan In sides
                        Dim sideFailure As String = ResourceStrings.c()
                        If Not Me.TryGetRequiredTranslation(side, translation, sideFailure) Then
                            failure = sideFailure
                            Exit For
                        End If
                        requiredTranslation = Math.Max(requiredTranslation, translation)
                    Next

                    If Not String.IsNullOrWhiteSpace(failure) Then
                        SetClearanceFailure(sides, failure)
                        Continue For
                    End If

                    ' Generated offsets on one endpoint are solved together as one packet; manual offsets stay fixed.
                    Dim targets As List(Of SideOffsetTarget) = sides.Select(Function(item As SidePlan) New SideOffsetTarget() With {.LegConnection = item.LegConnection, .Member = item.Member}).ToList()
                    Dim firstSide As SidePlan = sides.First()
                    ' The prior offset is passed as 0 because the probe placed generated sides
                    ' unshifted, so no subtraction is needed.
                    If Not Me.TrySolveCommonAxisOffset(targets, firstSide.IsStartSide, plan.Members, firstSide.MinimumPitch, firstSide.MinimumEndClearance, solvedOffset, requiredTranslation, 0D) Then
                        SetClearanceFailure(sides, String.Format(ResourceStrings.YY(), Me._flangeClearanceGap))
                    Else
                        For Each side As SidePlan In sides
                            side.AxisOffset = solvedOffset
                        Next
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Up to three rounds on the current geometry: each end that is wholly generated, not
        ''' failed and still more than 0.001 short of clearance gets a larger offset; any change is
        ''' then applied and geometry rebuilt. Example: current -80 with 15 still needed asks for
        ''' magnitude 95, passing -80 as the applied offset so the working point is measured
        ''' unshifted.
        ''' </summary>
        Private Sub RefineClearanceOffsets(ByVal plans As IEnumerable(Of ClearancePlan))
            Dim solvedOffset As Decimal
            Dim translation As Decimal
            Dim validPlans As List(Of ClearancePlan) = If(plans, Enumerable.Empty(Of ClearancePlan)()).Where(Function(item As ClearancePlan) item IsNot Nothing).ToList()
            If Not validPlans.Any() Then Return

            For pass As Integer = 1 To 3
                Dim changed As Boolean = False
                For Each plan As ClearancePlan In validPlans
                    If plan.SidePlans Is Nothing Then Continue For
                    For Each sideGroup As IGrouping(Of Boolean, SidePlan) In plan.SidePlans.GroupBy(Function(item As SidePlan) item.IsStartSide)
                        Dim sides As List(Of SidePlan) = sideGroup.Where(Function(item As SidePlan) item IsNot Nothing).ToList()
                        ' Ends with a recorded clearance failure are skipped in every later round,
                        ' so the first failure on an end is final.
                        If Not sides.Any() OrElse Not sides.All(Function(item As SidePlan) item.IsGeneratedOffset) OrElse sides.Any(Function(item As SidePlan) Not String.IsNullOrWhiteSpace(item.FlangeClearanceFailureReason)) Then Continue For

                        Dim requiredTranslation As Decimal = 0D
                        Dim failure As String = ResourceStrings.c()
                        For Each side As SidePlan In sides
                            Dim sideFailure As String = ResourceStrings.c()
                            If Not Me.TryGetRequiredTranslation(side, translation, sideFailure) Then
                                failure = sideFailure
                                Exit For
                            End If
                            requiredTranslation = Math.Max(requiredTranslation, translation)
                        Next

                        If Not String.IsNullOrWhiteSpace(failure) Then
                            SetClearanceFailure(sides, failure)
                            Continue For
                        End If

                        If requiredTranslation <= 0.001D Then Continue For

                        Dim currentOffset As Decimal = sides.First().AxisOffset
                        If Math.Sign(currentOffset) = 0 Then
                            SetClearanceFailure(sides, ResourceStrings.Yy())
                            Continue For
                        End If

                        Dim targetMagnitude As Decimal = Math.Abs(currentOffset) + requiredTranslation
                        Dim targets As List(Of SideOffsetTarget) = sides.Select(Function(item As SidePlan) New SideOffsetTarget() With {.LegConnection = item.LegConnection, .Member = item.Member}).ToList()
                        Dim firstSide As SidePlan = sides.First()
                        If Not Me.TrySolveCommonAxisOffset(targets, firstSide.IsStartSide, plan.Members, firstSide.MinimumPitch, firstSide.MinimumEndClearance, solvedOffset, targetMagnitude, currentOffset) Then
                            SetClearanceFailure(sides, String.Format(ResourceStrings.YZ(), Me._flangeClearanceGap))
                            Continue For
                        End If

                        For Each side As SidePlan In sides
                            side.AxisOffset = solvedOffset
                        Next
                        changed = True
                    Next
                Next

                ' Stops as soon as a round changes nothing, avoiding a needless geometry pass;
                ' after any round that changed offsets the geometry has been rebuilt.
                If Not changed Then Exit For
                ApplyPlans(validPlans)
                Me.ReportProgress(64, ResourceStrings.Yz(), String.Format(ResourceStrings.yA(), pass, 3))
                Me.RunGeometryPass(BelneRex.IFCGeometryPassReason.Refinement, ResourceStrings.ya(), 64, 66, True)
            Next
        End Sub

        ''' <summary>
        ''' Gets the move direction, finds same-flange targets at the leg and collects their
        ''' segments, deduplicated by default equality, then asks FlangeClearanceCalculator how far
        ''' to move along the direction to keep the configured gap. No targets means zero
        ''' translation and success; a target with missing or null segments fails.
        ''' </summary>
        Private Function TryGetRequiredTranslation(ByVal side As SidePlan, ByRef translation As Decimal, ByRef reason As String) As Boolean
            Dim moveDirection As Vector3D
            Dim wasBlocking As Boolean
            translation = 0D
            reason = ResourceStrings.c()
            If side?.Member Is Nothing Then
                reason = ResourceStrings.yB()
                Return False
            End If

            If Not Me.TryGetMoveDirection(side, moveDirection, reason) Then Return False

            Dim targets As List(Of MemberRef) = Nothing
            If Not Me.TryGetClearanceTargets(side, targets, reason) Then Return False

            Dim targetSegments As New List(Of IFCMemberSegment)()
            Dim seenSegments As New HashSet(Of IFCMemberSegment)()
            For Each target As MemberRef In targets
                If target?.Member?.IFCSegments Is Nothing OrElse Not target.Member.IFCSegments.Any() OrElse target.Member.IFCSegments.Any(Function(part As IFCMemberSegment) part Is Nothing) Then
                    reason = String.Format(ResourceStrings.yb(), Describe(target?.Member))
                    Return False
                End If

                For Each segment As IFCMemberSegment In target.Member.IFCSegments
                    If seenSegments.Add(segment) Then targetSegments.Add(segment)
                Next
            Next

            If Not targetSegments.Any() Then Return True

            Dim calculationFailure As String = ResourceStrings.c()
            If Not FlangeClearanceCalculator.TryCalculateRequiredTranslation(side.Member.IFCSegments, targetSegments, moveDirection, Me._flangeClearanceGap, translation, wasBlocking, calculationFailure, Nothing, 0.001D) Then
                reason = String.Format(ResourceStrings.yC(), calculationFailure)
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' Accepts a side only if no clearance failure is recorded and every same-flange target at
        ''' the leg keeps the configured gap at the current geometry. Otherwise the reason names the
        ''' target and the distinct blocking flange pairs.
        ''' </summary>
        Private Function CheckFlangeClearance(ByVal side As SidePlan, ByRef reason As String) As Boolean
            Dim hasClearance As Boolean
            reason = ResourceStrings.c()
            If side Is Nothing Then
                reason = ResourceStrings.yc()
                Return False
            End If
            If Not String.IsNullOrWhiteSpace(side.FlangeClearanceFailureReason) Then
                reason = side.FlangeClearanceFailureReason
                Return False
            End If

            Dim targets As List(Of MemberRef) = Nothing
            If Not Me.TryGetClearanceTargets(side, targets, reason) Then Return False

            For Each target As MemberRef In targets
                Dim checkFailure As String = ResourceStrings.c()
                Dim pairs As New List(Of FlangeClearancePairResult)()
                If Not FlangeClearanceCalculator.TryCheckClearance(side.Member.IFCSegments, target.Member.IFCSegments, Me._flangeClearanceGap, hasClearance, checkFailure, pairs, 0.001D) Then
                    reason = String.Format(ResourceStrings.yD(), Describe(target.Member), checkFailure)
                    Return False
                End If

                If Not hasClearance Then
                    Dim blocking As String = String.Join(ResourceStrings.u(), pairs.Where(Function(pair As FlangeClearancePairResult) pair.IsBlockingAtCurrentPosition).Select(Function(pair As FlangeClearancePairResult) String.Format(ResourceStrings.aNE(), pair.MovingFlange, pair.TargetFlange)).Distinct())
                    reason = String.Format(ResourceStrings.yd(), Describe(target.Member), Me._flangeClearanceGap, blocking)
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Finds the member's facing flange on the leg, then collects neighbours at the same leg
        ''' connection that pass IsCandidateNeighbor and face the same flange, one entry per
        ''' neighbour end. Unlike IsWorkingPointDependency, a neighbour whose flange cannot be found
        ''' fails the whole side; finding no targets succeeds.
        ''' </summary>
        Private Function TryGetClearanceTargets(ByVal side As SidePlan, ByRef targets As List(Of MemberRef), ByRef reason As String) As Boolean
            targets = New List(Of MemberRef)()
            reason = ResourceStrings.c()
            Dim member As Pat_IFC_Member = side?.Member
            Dim legConnection As IFCMemConnect = side?.LegConnection
            Dim leg As Pat_IFC_Member = Me.ResolveMember(legConnection)
            If member Is Nothing OrElse legConnection Is Nothing OrElse leg Is Nothing Then
                reason = ResourceStrings.yE()
                Return False
            End If

            Dim surface As String = If(String.IsNullOrWhiteSpace(legConnection.Surface), DirectCast(leg, Pat_Member).Surface, legConnection.Surface)
            Dim workingPoint As Point3 = GetWorkingPoint(member, side.IsStartSide)
            Dim segment As IFCMemberSegment = FindNearestSegment(leg, workingPoint)
            Dim memberFlange As String = ResourceStrings.c()
            If Not TryGetFacingFlange(member, side.IsStartSide, surface, segment, memberFlange, reason) Then Return False

            Dim keys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each neighbor As Pat_IFC_Member In Me.GetMembersAtConnection(legConnection)
                If neighbor Is Nothing Then Continue For
                For Each isStart As Boolean In {True, False}
                    Dim connections As List(Of IFCMemConnect) = If(isStart, DirectCast(neighbor, Pat_Member).StartIFCMemConnect, DirectCast(neighbor, Pat_Member).EndIFCMemConnect)
                    If connections Is Nothing Then Continue For
                    Dim neighborConnection As IFCMemConnect = connections.FirstOrDefault(Function(connection As IFCMemConnect) SameConnection(connection, legConnection))
                    If neighborConnection Is Nothing OrElse Not IsCandidateNeighbor(member, side.IsStartSide, neighbor, neighborConnection, leg, surface) Then Continue For

                    Dim neighborPoint As Point3 = GetWorkingPoint(neighbor, isStart)
                    Dim neighborSegment As IFCMemberSegment = FindNearestSegment(leg, neighborPoint)
                    Dim neighborFlange As String = ResourceStrings.c()
                    Dim neighborFailure As String = ResourceStrings.c()
                    If Not TryGetFacingFlange(neighbor, isStart, surface, neighborSegment, neighborFlange, neighborFailure) Then
                        reason = String.Format(ResourceStrings.ye(), Describe(neighbor), neighborFailure)
                        Return False
                    End If
                    If String.Equals(neighborFlange, memberFlange, StringComparison.OrdinalIgnoreCase) Then
                        ' The key holds PanelID, MemberNum and the end, so a neighbour meeting
                        ' this leg at both ends is still added once.
                        Dim key As String = String.Format(ResourceStrings.[of](), If(neighbor.PanelID, ResourceStrings.c()), If(neighbor.MemberNum, ResourceStrings.c()), If(isStart, ResourceStrings.gX(), ResourceStrings.gl()))
                        If keys.Add(key) Then targets.Add(New MemberRef() With {.Member = neighbor})
                    End If
                Next
            Next

            Return True
        End Function

        ''' <summary>
        ''' Works out which leg flange the member's end faces. It takes the member segment nearest
        ''' its working point, picks the member flange vector from the surface, builds the member's
        ''' plane normal and both leg flange plane normals, and picks the flange whose normal is
        ''' more parallel to the member's. Example: alignments 0.98 for A and 0.17 for B choose A; a
        ''' difference within 0.0001 fails.
        ''' </summary>
        Private Shared Function TryGetFacingFlange(ByVal member As Pat_IFC_Member, ByVal isStart As Boolean, ByVal surface As String, ByVal legSegment As IFCMemberSegment, ByRef flange As String, ByRef reason As String) As Boolean
            flange = ResourceStrings.c()
            reason = ResourceStrings.c()

            If member?.IFCSegments Is Nothing OrElse Not member.IFCSegments.Any() OrElse legSegment Is Nothing Then
                reason = ResourceStrings.yF()
                Return False
            End If

            Dim workingPoint As Point3 = GetWorkingPoint(member, isStart)
            Dim memberSegment As IFCMemberSegment = member.IFCSegments.Where(Function(segment As IFCMemberSegment) segment IsNot Nothing).OrderBy(Function(segment As IFCMemberSegment) SquaredDistanceToSegment(workingPoint, segment.StartP, segment.EndP)).FirstOrDefault()
            If memberSegment Is Nothing Then
                reason = ResourceStrings.yf()
                Return False
            End If

            Dim memberAxis As Vector3D = memberSegment.EndP - memberSegment.StartP
            Dim legAxis As Vector3D = legSegment.EndP - legSegment.StartP
            ' InStr with CompareMethod.Text matches bJ case-insensitively; a surface containing it
            ' uses flange E, any other uses flange H.
            Dim memberFlange As Vector3D = If(InStr(If(surface, ResourceStrings.c()), ResourceStrings.bJ(), CompareMethod.Text) > 0, memberSegment.FlangeE_DirVector, memberSegment.FlangeH_DirVector)
            ' Vectors with squared length within 1e-12 of zero would make the normals undefined,
            ' so they fail early.
            If memberAxis.LengthSquared <= 0.000000000001R OrElse legAxis.LengthSquared <= 0.000000000001R OrElse memberFlange.LengthSquared <= 0.000000000001R OrElse legSegment.FlangeA_DirVector.LengthSquared <= 0.000000000001R OrElse legSegment.FlangeB_DirVector.LengthSquared <= 0.000000000001R Then
                reason = ResourceStrings.yG()
                Return False
            End If

            memberAxis.Normalize()
            legAxis.Normalize()
            memberFlange.Normalize()
            Dim memberNormal As Vector3D = Vector3D.CrossProduct(memberAxis, memberFlange)
            Dim flangeANormal As Vector3D = Vector3D.CrossProduct(legAxis, legSegment.FlangeA_DirVector)
            Dim flangeBNormal As Vector3D = Vector3D.CrossProduct(legAxis, legSegment.FlangeB_DirVector)
            If memberNormal.LengthSquared <= 0.000000000001R OrElse flangeANormal.LengthSquared <= 0.000000000001R OrElse flangeBNormal.LengthSquared <= 0.000000000001R Then
                reason = ResourceStrings.yg()
                Return False
            End If

            memberNormal.Normalize()
            flangeANormal.Normalize()
            flangeBNormal.Normalize()
            Dim alignmentA As Double = Math.Abs(Vector3D.DotProduct(memberNormal, flangeANormal))
            Dim alignmentB As Double = Math.Abs(Vector3D.DotProduct(memberNormal, flangeBNormal))
            If Math.Abs(alignmentA - alignmentB) <= 0.0001R Then
                reason = String.Format(ResourceStrings.yH(), alignmentA, alignmentB)
                Return False
            End If

            flange = If(alignmentA > alignmentB, ResourceStrings.[do](), ResourceStrings.gk())
            Return True
        End Function

        ''' <summary>
        ''' The move direction is the unit axis of the leg segment nearest the working point, signed
        ''' by StructuralAxisOffset, or by AxisOffset when that is zero. Only TryBuildSidePlans sets
        ''' StructuralAxisOffset, so solving and refining do not change the direction. Callers must
        ''' pass a side with a member.
        ''' </summary>
        Private Function TryGetMoveDirection(ByVal side As SidePlan, ByRef direction As Vector3D, ByRef reason As String) As Boolean
            direction = New Vector3D()
            reason = ResourceStrings.c()

            Dim leg As Pat_IFC_Member = Me.ResolveMember(side.LegConnection)
            Dim workingPoint As Point3 = GetWorkingPoint(side.Member, side.IsStartSide)
            Dim segment As IFCMemberSegment = FindNearestSegment(leg, workingPoint)
            If segment Is Nothing Then
                reason = ResourceStrings.yh()
                Return False
            End If

            direction = segment.EndP - segment.StartP
            If direction.LengthSquared <= 0.000000000001R Then
                reason = ResourceStrings.yI()
                Return False
            End If

            direction.Normalize()
            Dim sign As Integer = Math.Sign(side.StructuralAxisOffset)
            If sign = 0 Then sign = Math.Sign(side.AxisOffset)
            If sign = 0 Then
                reason = ResourceStrings.yi()
                Return False
            End If

            direction = direction * CDbl(sign)
            Return True
        End Function

        ''' <summary>
        ''' The common working point comes first; otherwise the node is scaled by 1000 to
        ''' millimetres; a missing member or node gives Nothing.
        ''' </summary>
        Private Shared Function GetWorkingPoint(ByVal member As Pat_IFC_Member, ByVal isStart As Boolean) As Point3
            If member Is Nothing Then Return Nothing

            Dim workingPoint As Point3 = If(isStart, member.StartBraceCommonWorkingPoint, member.EndBraceCommonWorkingPoint)
            If workingPoint IsNot Nothing Then Return workingPoint

            Dim node As Pat_Node = If(isStart, member.PG_StartNode, member.PG_EndNode)
            Return If(node Is Nothing, Nothing, New Point3(node.x * 1000D, node.y * 1000D, node.z * 1000D, ResourceStrings.c()))
        End Function

        ''' <summary>
        ''' A stored reason makes RefineClearanceOffsets skip the group and CheckFlangeClearance
        ''' reject the side, so the plan fails evaluation.
        ''' </summary>
        Private Shared Sub SetClearanceFailure(ByVal sides As IEnumerable(Of SidePlan), ByVal failure As String)
            For Each side As SidePlan In If(sides, Enumerable.Empty(Of SidePlan)())
                If side IsNot Nothing Then side.FlangeClearanceFailureReason = If(failure, ResourceStrings.c())
            Next
        End Sub

        Private Shared Function Describe(ByVal member As Pat_IFC_Member) As String
            If member Is Nothing Then Return ResourceStrings.yJ()
            Return String.Format(ResourceStrings.yj(), If(member.Name, ResourceStrings.c()), If(member.PanelID, ResourceStrings.c()), If(member.MemberNum, ResourceStrings.c()))
        End Function

        ''' <summary>
        ''' Matches by PanelID and MemberNum case-insensitively, so two distinct instances can be
        ''' the same member here.
        ''' </summary>
        Private Shared Function SameMember(ByVal first As Pat_IFC_Member, ByVal second As Pat_IFC_Member) As Boolean
            Return If(first IsNot Nothing AndAlso second IsNot Nothing, String.Equals(If(first.PanelID, ResourceStrings.c()), If(second.PanelID, ResourceStrings.c()), StringComparison.OrdinalIgnoreCase) AndAlso String.Equals(If(first.MemberNum, ResourceStrings.c()), If(second.MemberNum, ResourceStrings.c()), StringComparison.OrdinalIgnoreCase), False)
        End Function

        Private Shared Function AreConnected(ByVal member As Pat_IFC_Member, ByVal other As Pat_IFC_Member) As Boolean
            If member Is Nothing OrElse other Is Nothing Then Return False
            ' Only the first member's connection lists are searched, and PanelID and MemberNum are
            ' compared case-sensitively here, unlike SameConnection and SameMember.
            Return If(DirectCast(member, Pat_Member).StartIFCMemConnect, New List(Of IFCMemConnect)()).Concat(If(DirectCast(member, Pat_Member).EndIFCMemConnect, New List(Of IFCMemConnect)())).Any(Function(connection As IFCMemConnect) connection IsNot Nothing AndAlso String.Equals(connection.PanelID, other.PanelID) AndAlso String.Equals(connection.MemberNum, other.MemberNum))
        End Function

        ''' <summary>
        ''' Records each distinct plan member's UI axis start and end offsets once; only these two
        ''' values are restored later.
        ''' </summary>
        Private Shared Function TakeSnapshot(ByVal plans As List(Of ClearancePlan)) As List(Of OffsetSnapshot)
            Dim snapshot As New List(Of OffsetSnapshot)()
            Dim seen As New HashSet(Of Pat_IFC_Member)()

            For Each member As Pat_IFC_Member In plans.SelectMany(Function(item As ClearancePlan) item.Members)
                If member Is Nothing OrElse Not seen.Add(member) Then Continue For

                snapshot.Add(New OffsetSnapshot() With {
                    .Member = member,
                    .StartOffset = member.UI_AxisStartOffset,
                    .EndOffset = member.UI_AxisEndOffset
                })
            Next

            Return snapshot
        End Function

        ''' <summary>
        ''' Returns one result per plan in input order; callers compare counts and filter by
        ''' IsAccepted to split plans.
        ''' </summary>
        Private Function EvaluatePlans(ByVal plans As IEnumerable(Of ClearancePlan)) As List(Of PlanResult)
            Dim results As New List(Of PlanResult)()
            If plans Is Nothing Then Return results

            For Each plan As ClearancePlan In plans
                Dim reason As String = ResourceStrings.c()
                Dim accepted As Boolean = Me.TryValidatePlan(plan, reason)
                results.Add(New PlanResult() With {
                    .FailureReason = reason,
                    .IsAccepted = accepted,
                    .Plan = plan
                })
            Next

            Return results
        End Function

        ''' <summary>
        ''' Checks in order: equal endpoint lengths across the family, then for each side a routing
        ''' offset from the planned leg, an applied offset within 0.000001 of the plan, end
        ''' clearance and pitch spacing, and flange clearance. The first failure's reason is
        ''' returned.
        ''' </summary>
        Private Function TryValidatePlan(ByVal plan As ClearancePlan, ByRef reason As String) As Boolean
            reason = ResourceStrings.c()
            ' The length failure message lists every non-null member's endpoint length so the
            ' differences are visible.
            If plan?.Members Is Nothing OrElse Not HaveEqualEndpointLengths(plan.Members) Then
                Dim lengths As List(Of Decimal) = If(plan?.Members, New List(Of Pat_IFC_Member)()).Where(Function(item As Pat_IFC_Member) item IsNot Nothing).Select(Function(item As Pat_IFC_Member) item.GetEndpointLengthMillimeters()).ToList()
                reason = String.Format(ResourceStrings.yK(), String.Join(ResourceStrings.u(), lengths.Select(Function(length As Decimal) length.ToString(ResourceStrings.QH()))))
                Return False
            End If

            For Each side As SidePlan In plan.SidePlans
                If side?.Member Is Nothing Then
                    reason = ResourceStrings.yk()
                    Return False
                End If
                Dim description As String = String.Format(ResourceStrings.yL(), If(side.Member.Name, ResourceStrings.c()), If(side.Member.PanelID, ResourceStrings.c()), If(side.Member.MemberNum, ResourceStrings.c()), If(side.IsStartSide, ResourceStrings.ap(), ResourceStrings.aQ()))
                If Not side.Member.HasResolvedThicknessRoutingOffset(side.IsStartSide) Then
                    reason = String.Format(ResourceStrings.yl(), description)
                    Return False
                End If
                If Not SameConnection(side.Member.GetResolvedThicknessRoutingSource(side.IsStartSide), side.LegConnection) Then
                    reason = String.Format(ResourceStrings.yM(), description)
                    Return False
                End If
                Dim appliedOffset As Decimal = If(side.IsStartSide, side.Member.UI_AxisStartOffset, side.Member.UI_AxisEndOffset)
                If Math.Abs(appliedOffset - side.AxisOffset) > 0.000001D Then
                    reason = String.Format(ResourceStrings.ym(), description, side.AxisOffset, appliedOffset)
                    Return False
                End If

                Dim endFailure As String = ResourceStrings.c()
                If Not Me.TryValidateEndClearance(side, endFailure) Then
                    reason = String.Format(ResourceStrings.yN(), description, endFailure)
                    Return False
                End If

                Dim clearanceFailure As String = ResourceStrings.c()
                If Not Me.CheckFlangeClearance(side, clearanceFailure) Then
                    reason = String.Format(ResourceStrings.yn(), description, clearanceFailure)
                    Return False
                End If
            Next

            Return True
        End Function

        ''' <summary>
        ''' Requires the member's common working point, with no node fallback here, to lie on its
        ''' nearest leg segment at least the end clearance from both ends. Every other
        ''' same-direction end on the same segment must be at least the required pitch away.
        ''' Example: positions 500 and 560 with pitch 70 are 60 apart and fail.
        ''' </summary>
        Private Function TryValidateEndClearance(ByVal side As SidePlan, ByRef reason As String) As Boolean
            reason = ResourceStrings.c()
            If side Is Nothing OrElse side.Member Is Nothing OrElse side.LegConnection Is Nothing Then
                reason = ResourceStrings.yO()
                Return False
            End If

            Dim workingPoint As Point3 = If(side.IsStartSide, side.Member.StartBraceCommonWorkingPoint, side.Member.EndBraceCommonWorkingPoint)
            Dim leg As Pat_IFC_Member = Me.ResolveMember(side.LegConnection)
            If workingPoint Is Nothing OrElse leg Is Nothing Then
                reason = ResourceStrings.yo()
                Return False
            End If

            Dim segment As IFCMemberSegment = FindNearestSegment(leg, workingPoint)
            If segment Is Nothing Then
                reason = ResourceStrings.yP()
                Return False
            End If

            Dim legLength As Double = (segment.EndP - segment.StartP).Length
            If legLength <= 0.001R Then
                reason = ResourceStrings.yp()
                Return False
            End If

            Dim parameter As Double = Pat_IFC_Member.ComputeProjectionRatio(workingPoint, segment.StartP, segment.EndP, ResourceStrings.c())
            Dim tolerance As Double = 0.001R / legLength
            If parameter < -tolerance OrElse parameter > 1.0R + tolerance Then
                reason = String.Format(ResourceStrings.yQ(), parameter)
                Return False
            End If

            Dim position As Double = Math.Max(0R, Math.Min(1.0R, parameter)) * legLength
            If position < CDbl(side.MinimumEndClearance) - 0.001R OrElse position > legLength - CDbl(side.MinimumEndClearance) + 0.001R Then
                reason = String.Format(ResourceStrings.yq(), position, legLength, side.MinimumEndClearance)
                Return False
            End If

            For Each neighbor As Pat_IFC_Member In Me.GetMembersAtConnection(side.LegConnection)
                If neighbor Is Nothing OrElse Not SharesDirection(side.Member, neighbor) Then Continue For

                For Each isStart As Boolean In {True, False}
                    ' Only the same end of the same member is skipped; its other end is still
                    ' checked if it meets this leg.
                    If ReferenceEquals(neighbor, side.Member) AndAlso isStart = side.IsStartSide Then
                        Continue For
                    End If

                    Dim connections As List(Of IFCMemConnect) = If(isStart, DirectCast(neighbor, Pat_Member).StartIFCMemConnect, DirectCast(neighbor, Pat_Member).EndIFCMemConnect)
                    If connections Is Nothing OrElse Not connections.Any(Function(connection As IFCMemConnect) SameConnection(connection, side.LegConnection)) Then
                        Continue For
                    End If

                    Dim neighborPoint As Point3 = If(isStart, neighbor.StartBraceCommonWorkingPoint, neighbor.EndBraceCommonWorkingPoint)
                    If neighborPoint Is Nothing Then
                        Dim node As Pat_Node = If(isStart, neighbor.PG_StartNode, neighbor.PG_EndNode)
                        If node Is Nothing Then
                            Continue For
                        End If

                        neighborPoint = New Point3(node.x * 1000D, node.y * 1000D, node.z * 1000D, ResourceStrings.c())
                    End If

                    ' Positions are compared only on one segment, so neighbours nearer another
                    ' segment of the leg are ignored.
                    If Not ReferenceEquals(FindNearestSegment(leg, neighborPoint), segment) Then
                        Continue For
                    End If

                    Dim neighborParameter As Double = Pat_IFC_Member.ComputeProjectionRatio(neighborPoint, segment.StartP, segment.EndP, ResourceStrings.c())
                    ' A neighbour projecting outside the segment by more than the tolerance is
                    ' ignored rather than reported.
                    If Not (neighborParameter < -tolerance) AndAlso Not (neighborParameter > 1.0R + tolerance) Then
                        Dim neighborPosition As Double = Math.Max(0R, Math.Min(1.0R, neighborParameter)) * legLength
                        Dim pitch As Decimal = If(neighbor.DesignGroupData Is Nothing, 0D, neighbor.DesignGroupData.BoltParameters.Pitch)
                        Dim requiredPitch As Decimal = Math.Max(side.MinimumPitch, pitch)
                        Dim spacing As Double = Math.Abs(position - neighborPosition)
                        If spacing < CDbl(requiredPitch) - 0.001R Then
                            reason = String.Format(ResourceStrings.yR(), If(neighbor.Name, ResourceStrings.c()), If(neighbor.PanelID, ResourceStrings.c()), If(neighbor.MemberNum, ResourceStrings.c()), If(isStart, ResourceStrings.ap(), ResourceStrings.aQ()), spacing, requiredPitch)
                            Return False
                        End If
                    End If
                Next
            Next

            Return True
        End Function

        ''' <summary>
        ''' Clears each plan's warning, then routes every side's AxisOffset onto its leg, marked as
        ''' generated or manual; plans, side lists and sides must be non-null.
        ''' </summary>
        Private Shared Sub ApplyPlans(ByVal plans As List(Of ClearancePlan))
            For Each plan As ClearancePlan In plans
                SetEqualLengthWarning(plan.Members, ResourceStrings.c())
                For Each side As SidePlan In plan.SidePlans
                    side.Member.ApplyResolvedThicknessRoutingOffset(side.IsStartSide, side.LegConnection, side.AxisOffset, side.IsGeneratedOffset)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Resets only members of the given plans: routing offsets are cleared, then UI axis
        ''' offsets are copied back from the snapshot, and the warning is written on those plans'
        ''' members. Members of other plans keep their state, which allows partial restores. No
        ''' geometry pass runs here, so callers rebuild geometry afterwards.
        ''' </summary>
        Private Shared Sub RestoreOriginal(ByVal plans As List(Of ClearancePlan), ByVal snapshot As List(Of OffsetSnapshot), Optional ByVal warning As String = "Unsuccessful corrected solve: original geometry was restored.")
            Dim restoredPlans As List(Of ClearancePlan) = If(plans, New List(Of ClearancePlan)())
            Dim restoredMembers As New HashSet(Of Pat_IFC_Member)()
            For Each member As Pat_IFC_Member In restoredPlans.SelectMany(Function(item As ClearancePlan) If(item.Members, New List(Of Pat_IFC_Member)()))
                If member IsNot Nothing Then
                    restoredMembers.Add(member)
                End If
            Next

            For Each entry As OffsetSnapshot In snapshot
                If entry?.Member IsNot Nothing AndAlso restoredMembers.Contains(entry.Member) Then
                    entry.Member.ClearThicknessRoutingOffsets(True)
                    entry.Member.UI_AxisStartOffset = entry.StartOffset
                    entry.Member.UI_AxisEndOffset = entry.EndOffset
                End If
            Next

            For Each plan As ClearancePlan In restoredPlans
                SetEqualLengthWarning(plan.Members, warning)
            Next
        End Sub
#End Region

#Region "Models"
        ''' <summary>
        ''' One member's end in a plan. AxisOffset changes while solving and refining,
        ''' StructuralAxisOffset keeps the first value for the move direction, IsGeneratedOffset
        ''' decides whether solving may move it, and the pitch and clearance limits are shared
        ''' across its end.
        ''' </summary>
        Private Class SidePlan
            Public Property AxisOffset As Decimal
            Public Property IsGeneratedOffset As Boolean
            Public Property IsStartSide As Boolean
            Public Property LegConnection As IFCMemConnect
            Public Property Member As Pat_IFC_Member
            Public Property MinimumEndClearance As Decimal
            Public Property MinimumPitch As Decimal
            Public Property StructuralAxisOffset As Decimal
            ''' <summary>
            ''' Any value other than the initial one marks the side as failed for refinement and
            ''' evaluation.
            ''' </summary>
            Public Property FlangeClearanceFailureReason As String = ResourceStrings.c()
        End Class

        ''' <summary>
        ''' A family and the side plans for the ends being corrected; a plan may hold start sides,
        ''' end sides or both.
        ''' </summary>
        Private Class ClearancePlan
            Public Property Members As List(Of Pat_IFC_Member)
            Public Property SidePlans As List(Of SidePlan)
        End Class

        ''' <summary>
        ''' Outcome of TryValidatePlan for one plan, with the plan kept so accepted and rejected
        ''' plans can be split apart.
        ''' </summary>
        Private Class PlanResult
            Public Property FailureReason As String
            Public Property IsAccepted As Boolean
            Public Property Plan As ClearancePlan
        End Class

        ''' <summary>
        ''' UI axis offsets of one member taken before any plan was applied; RestoreOriginal copies
        ''' them back.
        ''' </summary>
        Private Class OffsetSnapshot
            Public Property EndOffset As Decimal
            Public Property Member As Pat_IFC_Member
            Public Property StartOffset As Decimal
        End Class

        ''' <summary>
        ''' A member end and its leg connection while an offset is solved; MinimumAxisOffset
        ''' receives the solved offset.
        ''' </summary>
        Private Class SideOffsetTarget
            Public Property LegConnection As IFCMemConnect
            Public Property Member As Pat_IFC_Member
            Public Property MinimumAxisOffset As Decimal
        End Class

        ''' <summary>
        ''' Wraps a neighbour member chosen as a flange clearance target.
        ''' </summary>
        Private Class MemberRef
            Public Property Member As Pat_IFC_Member
        End Class
#End Region
    End Class
End Namespace
