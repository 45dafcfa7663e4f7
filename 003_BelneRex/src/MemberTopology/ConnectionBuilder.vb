' Builds member topology operation plans, applies them to lists of Pat_IFC_Member, and moves
' design settings and offsets between members. MergeMembers, DivideMembers and
' ExecuteAndLogMemberOperation hand off to BuildTopologyOperation or ResolveConnection, while
' CreateTopologyOperation assembles a plan from descriptors by resolving node IDs to members.
' ExecuteOperations applies eligible plans in order to materialized copies and a cloned
' ParticipantStore. Only after every plan succeeds does it overwrite the caller's list and
' participant store. The remaining helpers snapshot and reapply member settings, restore axis
' offsets around an action, and keep design-group sharing intact when members are copied.
Imports Tekla.Structures.Geometry3d

Imports PG = AlreTor

Imports Serilog

Namespace MemberTopology
    Partial Friend NotInheritable Class ConnectionBuilder

        Private Const SmallOffsetStep As Decimal = 0.02D
        Private Const OffsetTolerance As Decimal = 0.0005D

        Private Shared ReadOnly ExcludedKeys As String() = {
            Settings.CapitalJoinOperationKey,
            Settings.SplitJoinOperationKey,
            Settings.ConnectedMemberJoinOperationKey,
            Settings.CapToSupportingMemberJoinOperationKey
            }

        ''' <summary>
        ''' The private empty constructor stops instances from being created, since every member
        ''' shown is Shared.
        ''' </summary>
        Private Sub New()
        End Sub

#Region " ++++++++++ SharedMethods ++++++++++ "
        ''' <summary>
        ''' Returns the plan from BuildTopologyOperation with the Merge kind unchanged; the debug
        ''' entry only records its eligibility, lane count and failure reason.
        ''' </summary>
        Friend Shared Function MergeMembers(sourceMembers As IEnumerable(Of PG.Pat_IFC_Member), targetMembers As IEnumerable(Of PG.Pat_IFC_Member), allowVerticalFlangeDown As Boolean) As OperationPlan

            Dim plan = BuildTopologyOperation(BelneRex.IFCMemberTopologyOperationKind.Merge, sourceMembers, targetMembers, allowVerticalFlangeDown)
            DebugLog.WriteDebug(AppGlobals.LoggerFor(Resources2.ResourceStrings.wB()), "Merge evaluation result. IsEligible: {@IsEligible}, AllowVerticalFlangeDown: {@AllowVerticalFlangeDown}, LaneCount: {@LaneCount}, FailureReason: {@FailureReason}", New Object() {plan.IsEligible, allowVerticalFlangeDown, plan.Lanes.Count, plan.FailureReason})
            Return plan

        End Function

        ''' <summary>
        ''' Same as MergeMembers but with the Divide kind, and it writes no debug entry.
        ''' </summary>
        Friend Shared Function DivideMembers(sourceMembers As IEnumerable(Of PG.Pat_IFC_Member), targetMembers As IEnumerable(Of PG.Pat_IFC_Member), allowVerticalFlangeDown As Boolean) As OperationPlan

            Return BuildTopologyOperation(BelneRex.IFCMemberTopologyOperationKind.Divide, sourceMembers, targetMembers, allowVerticalFlangeDown)

        End Function


        ''' <summary>
        ''' Resolves the plan for one member at the requested offset through ResolveConnection, then
        ''' logs the requested offset next to the plan's minimum, maximum and current offsets in
        ''' millimetres; a Nothing member is logged under Settings.NullKey.
        ''' </summary>
        Friend Shared Function ExecuteAndLogMemberOperation(member As PG.Pat_IFC_Member, sourceMembers As IEnumerable(Of PG.Pat_IFC_Member), targetMembers As IEnumerable(Of PG.Pat_IFC_Member), allowVerticalFlangeDown As Boolean, connectionOffset As Decimal, Optional participants As ParticipantStore = Nothing) As OperationPlan

            Dim plan = ResolveConnection(member, sourceMembers, targetMembers, allowVerticalFlangeDown, connectionOffset, participants)
            DebugLog.WriteDebug(AppGlobals.LoggerFor(Resources2.ResourceStrings.wC()), "Divide evaluation result. Name: {@Name}, Offset: {@NewConnectionOffset}, IsEligible: {@IsEligible}, AllowVerticalFlangeDown: {@AllowVerticalFlangeDown}, LaneCount: {@LaneCount}, MinimumConnectionOffsetMillimeters: {@MinimumConnectionOffsetMillimeters}, MaximumConnectionOffsetMillimeters: {@MaximumConnectionOffsetMillimeters}, CurrentConnectionOffsetMillimeters: {@CurrentConnectionOffsetMillimeters}, FailureReason: {@FailureReason}", New Object() {If(member?.Name, Settings.NullKey), connectionOffset, plan.IsEligible, allowVerticalFlangeDown, plan.Lanes.Count, plan.MinimumConnectionOffsetMillimeters, plan.MaximumConnectionOffsetMillimeters, plan.CurrentConnectionOffsetMillimeters, plan.FailureReason})
            Return plan

        End Function


        Friend Shared Function CreateTopologyOperation(
            kind As BelneRex.IFCMemberTopologyOperationKind,
            operationGroupID As String,
            descriptors As IEnumerable(Of TopologyDescriptor),
            members As IEnumerable(Of PG.Pat_IFC_Member),
            Optional _ConnectionOffsetMillimeters As Decimal = 0D) As OperationPlan

            ' Descriptor node IDs are only looked up among the members that pass
            ' FilterValidMembers.
            Dim validMembers = FilterValidMembers(members)

            ' A blank or whitespace group ID yields an ineligible plan with no lanes, the
            ' null-specification failure reason and all offsets zero.
            If String.IsNullOrWhiteSpace(operationGroupID) Then
                Return New OperationPlan(kind, Settings.NullKey, False, Nothing, Settings.EvaluationFailureReasonNullSpecification, True, Decimal.Zero, Decimal.Zero, Decimal.Zero, Decimal.Zero)
            End If

            Dim lanes = New List(Of TopologyView)

            ' A Nothing descriptor sequence is treated as empty, and Nothing entries are skipped.
            For Each op In If(descriptors, Enumerable.Empty(Of TopologyDescriptor))

                If op Is Nothing Then Continue For

                ' Node IDs that match no member are silently dropped, so three source IDs with one
                ' unknown give a lane with two source members.
                Dim source = op.SourceNodeIDs.Select(Function(s) FindMemberByName(validMembers, s)).Where(Function(m) m IsNot Nothing).ToList
                Dim steel = op.ParticipantNodeIDs.Select(Function(s) FindMemberByName(validMembers, s)).Where(Function(m) m IsNot Nothing).ToList
                lanes.Add(New TopologyView(op, source, steel))

            Next

            Dim failureReason = ValidateLanes(kind, lanes)

            ' Eligibility is simply more than one lane: zero or one non-null descriptor never
            ' makes an eligible plan, whatever ValidateLanes reports. The supplied offset is the
            ' only non-zero decimal.
            Return New OperationPlan(kind, If(operationGroupID, Settings.NullKey), lanes.Count > 1, lanes, failureReason, True, _ConnectionOffsetMillimeters, Decimal.Zero, Decimal.Zero, Decimal.Zero)

        End Function

        Friend Shared Function ExecuteOperation(
            plan As OperationPlan,
            members As IList(Of PG.Pat_IFC_Member),
            Optional participants As ParticipantStore = Nothing) As MemberChangeSet

            ' Wraps the single plan in an array with no settings lookup; a Nothing plan is
            ' filtered out downstream and so ends in the no-operations failure.
            Dim result = ExecuteOperations({plan}, members, Nothing, participants)
            DebugLog.WriteDebug(AppGlobals.LoggerFor(Resources2.ResourceStrings.wd()), "Accept topology operation result. OperationKey: {@OperationType}, OperationGroupID: {@OperationGroupID}, Succeeded: {@Succeeded}, AddedCount: {@AddedCount}, RemovedCount: {@RemovedCount}, ChangedCount: {@ChangedCount}, FailureReason: {@FailureReason}", New Object() {If(plan Is Nothing, Resources2.ResourceStrings.we(), plan.Kind.ToString), If(plan?.OperationGroupID, Settings.NullKey), result.Succeeded, result.AddedMembers.Count, result.RemovedMembers.Count, result.ChangedMembers.Count, result.FailureReason})
            Return result

        End Function

        Friend Shared Function ExecuteOperations(
            plans As IEnumerable(Of OperationPlan),
            members As IList(Of PG.Pat_IFC_Member),
            Optional settingsLookup As Func(Of String, MemberDesignSettings) = Nothing,
            Optional participants As ParticipantStore = Nothing) As MemberChangeSet

            '  1.a. Validate necessary references
            If members Is Nothing Then Return CreateMemberGroup(Resources2.ResourceStrings.aC(), Settings.NullKey, members)

            '  1.b. Restrict and validate operations
            Dim operations = (If(plans, Enumerable.Empty(Of OperationPlan)).Where(Function(op) op IsNot Nothing)).ToList

            ' After Nothing plans are removed, an empty set returns a failure change set under
            ' Settings.NullKey.
            If Not operations.Any Then Return CreateMemberGroup(Resources2.ResourceStrings.wF(), Settings.NullKey, members)

            ' Any ineligible plan aborts before anything is touched, reporting the first
            ' ineligible plan's reason with the first plan's group ID.
            If operations.Any(Function(op) Not op.IsEligible) Then Return CreateMemberGroup(operations.First(Function(op) Not op.IsEligible).FailureReason, operations.First.OperationGroupID, members)

            '  2.a. Translate and validate input member data. Make a local copy for processing - transmute later
            Dim inputMembers = members.Where(Function(m) m IsNot Nothing).ToList
            ' All processing works on materialized copies, so the caller's list is untouched
            ' unless every plan succeeds.
            Dim workMembers As List(Of PG.Pat_IFC_Member) = MaterializeMembers(inputMembers)
            ' IDs are ensured on the copies before any lane is processed.
            EnsureTopologyIds(workMembers)

            '  2.c. Initialize storage for source and participant members. Use the same mater topology list of unique members
            Dim addedIDs As New List(Of String)
            ' These ID lists are shared across all plans and fill in processing order.
            Dim removedIDs As New List(Of String)
            Dim changedIDs As New List(Of String)

            '  3.a. Accept topology operations in order.
            Dim session = If(participants?.Clone(), New ParticipantStore)

            ' Participants are cloned into the session, so a failed run leaves the caller's store
            ' unchanged. Any exception becomes a failure change set carrying its message and the
            ' last plan's group ID.
            Try

                For Each op In operations

                    ' Every plan works on the same workMembers, so later plans see the results of
                    ' earlier ones.
                    Dim _FailureReason = ProcessLanes(op, workMembers, addedIDs, removedIDs, changedIDs, settingsLookup, session)
                    '  4. Abort on failure
                    If _FailureReason <> Settings.NullKey Then
                        ' Any value other than Settings.NullKey is a failure; the original
                        ' non-null members are returned and the caller's list is not cleared.
                        Return CreateMemberGroup(_FailureReason, op.OperationGroupID, inputMembers)
                    End If

                Next

                ' Lookup is keyed by TopologyNodeID and runs only after all plans; a Nothing
                ' result leaves that member as it is.
                If settingsLookup IsNot Nothing Then

                    For Each m In workMembers
                        Dim li = settingsLookup(m.TopologyNodeID)
                        If li IsNot Nothing Then ApplyMemberData(li, m)
                    Next

                End If
                '  5.a. Transmute group members in members - Add items in processing order
                members.Clear()
                ' The caller's list is replaced with the work copies in processing order.
                For Each m In workMembers
                    members.Add(m)
                Next

                '  5.b. Collect ifcMember by TopologyNodeID in the order they were processed
                Dim added = (addedIDs.Select(Function(p) FindMemberByName(workMembers, p)).Where(Function(m) m IsNot Nothing)).ToList
                ' Removed IDs are resolved against the original inputs, added and changed IDs
                ' against the work copies; unmatched IDs are dropped.
                Dim removed = (removedIDs.Select(Function(p) FindMemberByName(inputMembers, p)).Where(Function(m) m IsNot Nothing)).ToList
                Dim changed = (changedIDs.Select(Function(p) FindMemberByName(workMembers, p)).Where(Function(m) m IsNot Nothing)).ToList

                '  6.a. Copy session change analysis
                If participants IsNot Nothing Then participants.CopyFrom(session)

                ' Success carries Settings.NullKey as its failure reason, and the last plan's
                ' group ID.
                Return New MemberChangeSet(True, Settings.NullKey, operations.Last.OperationGroupID, added, removed, inputMembers, changed)

            Catch ex As Exception
                '  6.a. Abort
                Return CreateMemberGroup(ex.Message, operations.Last.OperationGroupID, inputMembers)
            End Try

        End Function

        ''' <summary>
        ''' Does nothing if either argument is Nothing; otherwise it replaces the list with the
        ''' change set's unchanged members.
        ''' </summary>
        Friend Shared Sub CopyResultMembersTo(changeSet As MemberChangeSet, members As IList(Of PG.Pat_IFC_Member))

            If changeSet Is Nothing OrElse members Is Nothing Then Return

            ' Clearing first means the list ends up holding exactly the change set's members, with
            ' no leftovers.
            members.Clear()

            For Each m In changeSet.GetUnchangedMembers()
                members.Add(m)
            Next

        End Sub


        Friend Shared Function AnyHasUserTopologyPath(members As IEnumerable(Of PG.Pat_IFC_Member)) As Boolean

            ' A Nothing sequence gives False, and Nothing entries are ignored.
            Return If(members, Enumerable.Empty(Of PG.Pat_IFC_Member)).Any(Function(m) m IsNot Nothing AndAlso m.HasUserTopologyPath)

        End Function


        Friend Shared Function IsEligibleMember(member As PG.Pat_IFC_Member) As Boolean

            ' Needs a user topology path and a non-blank TopologyNodeID.
            Return member IsNot Nothing AndAlso member.HasUserTopologyPath AndAlso Not String.IsNullOrWhiteSpace(member.TopologyNodeID)

        End Function

        ''' <summary>
        ''' Snapshots the same fields ApplyMemberData writes back, so the two form a round trip; the
        ''' design group goes through CloneDesignGroup.
        ''' </summary>
        Friend Shared Function CreateMemberData(member As PG.Pat_IFC_Member) As MemberDesignSettings

            Return If(member Is Nothing, Nothing,
                      New MemberDesignSettings With {
                        .DesignGroupData = CloneDesignGroup(member.DesignGroupData),
                        .FlangeDirection = member.FlangeDirection,
                        .IsAutoAxisEndOffsetEnabled = member.IsAutoAxisEndOffsetEnabled,
                        .IsAutoAxisStartOffsetEnabled = member.IsAutoAxisStartOffsetEnabled,
                        .IsAutoEndThicknessOffsetEnabled = member.IsAutoEndThicknessOffsetEnabled,
                        .IsAutoStartThicknessOffsetEnabled = member.IsAutoStartThicknessOffsetEnabled,
                        .IsBackmarkEnabled = member.IsBackmarkEnabled,
                        .IsFlangeABSwapped = member.IsFlangeABSwapped,
                        .IsHiddenInViewer = member.IsHiddenInViewer,
                        .IsHorizontalFlangeDown = member.IsHorizontalFlangeDown,
                        .IsHorizontalFlangeDownUserDefined = member.IsHorizontalFlangeDownUserDefined,
                        .Material = member.Material,
                        .UIAngleSection = member.UI_AngleSection,
                        .UIAxisEndOffset = member.UI_AxisEndOffset,
                        .UIAxisStartOffset = member.UI_AxisStartOffset,
                        .UIEndThicknessOffset = member.UI_EndThicknessOffset,
                        .UIFlangeDirection = member.UI_FlangeDirection,
                        .UIStartThicknessOffset = member.UI_StartThicknessOffset
                }
                      )

        End Function

        Friend Shared Sub ApplyMemberData(data As MemberDesignSettings, member As PG.Pat_IFC_Member, Optional keepAppliedThicknessOffsets As Boolean = False)

            If data Is Nothing OrElse member Is Nothing Then Return

            ' A Nothing group in the data clears the member's group. A member without one receives
            ' a clone. Otherwise values are copied into the existing instance, so every member
            ' holding that same object sees the change.
            If data.DesignGroupData Is Nothing Then
                member.DesignGroupData = Nothing
            ElseIf member.DesignGroupData Is Nothing Then
                member.DesignGroupData = CloneDesignGroup(data.DesignGroupData)
            Else
                member.DesignGroupData.CopyValuesFrom(data.DesignGroupData)
            End If
            member.FlangeDirection = data.FlangeDirection
            member.IsAutoAxisEndOffsetEnabled = data.IsAutoAxisEndOffsetEnabled
            member.IsAutoAxisStartOffsetEnabled = data.IsAutoAxisStartOffsetEnabled
            member.IsAutoEndThicknessOffsetEnabled = data.IsAutoEndThicknessOffsetEnabled
            member.IsAutoStartThicknessOffsetEnabled = data.IsAutoStartThicknessOffsetEnabled
            member.IsBackmarkEnabled = data.IsBackmarkEnabled
            member.IsFlangeABSwapped = data.IsFlangeABSwapped
            member.IsHiddenInViewer = data.IsHiddenInViewer
            member.IsHorizontalFlangeDown = data.IsHorizontalFlangeDown
            member.IsHorizontalFlangeDownUserDefined = data.IsHorizontalFlangeDownUserDefined
            member.Material = data.Material
            member.UI_AngleSection = data.UIAngleSection
            member.UI_AxisEndOffset = data.UIAxisEndOffset
            member.UI_AxisStartOffset = data.UIAxisStartOffset
            ' The member's auto flag was just set from data, so with keepAppliedThicknessOffsets
            ' True and auto end enabled, an applied end offset of 5 stays 5 whatever data holds.
            member.UI_EndThicknessOffset = If(keepAppliedThicknessOffsets AndAlso member.IsAutoEndThicknessOffsetEnabled, member.AppliedEndThicknessOffset, data.UIEndThicknessOffset)
            member.UI_FlangeDirection = data.UIFlangeDirection
            member.UI_StartThicknessOffset = If(keepAppliedThicknessOffsets AndAlso member.IsAutoStartThicknessOffsetEnabled, member.AppliedStartThicknessOffset, data.UIStartThicknessOffset)

        End Sub


        Friend Shared Sub RunWithOffsetRestore(members As IEnumerable(Of PG.Pat_IFC_Member), action As Action, Optional resetDisabledOffsets As Boolean = False)

            ' A Nothing action throws before any offset is saved.
            If action Is Nothing Then Throw New ArgumentNullException(Resources2.ResourceStrings.wf())

            ' The identity comparer tracks each member object separately, even if two are equal by
            ' value.
            Dim savedOffsets As New Dictionary(Of PG.Pat_IFC_Member, Tuple(Of Decimal, Decimal, Boolean, Boolean))(RuleCatalog.IdentityComparer(Of PG.Pat_IFC_Member).Instance)

            For Each m In FilterValidMembers(members)
                savedOffsets.Item(m) = Tuple.Create(m.UI_AxisStartOffset, m.UI_AxisEndOffset, m.IsAutoAxisStartOffsetEnabled, m.IsAutoAxisEndOffsetEnabled)
            Next

            ' With no Try block, an exception from the action skips the restore.
            action.Invoke()

            ' Only members whose auto flag is on after the action are restored. With
            ' resetDisabledOffsets, a start flag that was off before and is on after gives 0
            ' instead of the saved value.
            For Each m In savedOffsets

                If m.Key.IsAutoAxisStartOffsetEnabled Then m.Key.UI_AxisStartOffset = If((resetDisabledOffsets AndAlso Not m.Value.Item3), Decimal.Zero, m.Value.Item1)
                If m.Key.IsAutoAxisEndOffsetEnabled Then m.Key.UI_AxisEndOffset = If((resetDisabledOffsets AndAlso Not m.Value.Item4), Decimal.Zero, m.Value.Item2)

            Next

        End Sub


        ''' <summary>
        ''' Each valid member is copied. The first copy seen for an original design group supplies
        ''' the group for all later copies that shared it. So if A and B share G, B's copy gets A's
        ''' copy's group, keeping the sharing.
        ''' </summary>
        Friend Shared Function MaterializeMembers(members As IEnumerable(Of PG.Pat_IFC_Member)) As List(Of PG.Pat_IFC_Member)

            Dim groupMap As New Dictionary(Of PG.DesignGroup, PG.DesignGroup)(RuleCatalog.IdentityComparer(Of PG.DesignGroup).Instance)
            Dim result As New List(Of PG.Pat_IFC_Member)

            For Each m In FilterValidMembers(members)

                Dim om = m.CreateTopologyMaterialization()
                If m.DesignGroupData IsNot Nothing Then
                    Dim dg As PG.DesignGroup = Nothing
                    If Not groupMap.TryGetValue(m.DesignGroupData, dg) Then
                        dg = om.DesignGroupData
                        groupMap.Add(m.DesignGroupData, dg)
                    End If
                    om.DesignGroupData = dg
                End If

                result.Add(om)
            Next
            Return result
        End Function

        ''' <summary>
        ''' Pairs originalGroups and copies by index up to the shorter list, with the first index
        ''' winning for a repeated original group.
        ''' </summary>
        Private Shared Sub RestoreDesignGroups(members As IEnumerable(Of PG.Pat_IFC_Member), copies As IReadOnlyList(Of PG.Pat_IFC_Member), originalGroups As IReadOnlyList(Of PG.DesignGroup))

            Dim groupMap As New Dictionary(Of PG.DesignGroup, PG.DesignGroup)(RuleCatalog.IdentityComparer(Of PG.DesignGroup).Instance)

            For i = 0 To Math.Min(copies.Count, originalGroups.Count) - 1
                Dim k = originalGroups(i)
                If k IsNot Nothing AndAlso Not groupMap.ContainsKey(k) Then groupMap.Add(k, copies(i).DesignGroupData)
            Next

            ' A non-zero count converts to True, so an empty map changes nothing.
            If groupMap.Count Then

                ' Members still pointing at an original group are switched to the mapped copy's
                ' group.
                For Each m In FilterValidMembers(members)
                    Dim dg As PG.DesignGroup = Nothing
                    If m.DesignGroupData IsNot Nothing AndAlso groupMap.TryGetValue(m.DesignGroupData, dg) Then
                        m.DesignGroupData = dg
                    End If
                Next

                ' Copies whose original group repeats are given the first copy's group, so copies
                ' that shared an original end up sharing one object.
                For i = 0 To Math.Min(copies.Count, originalGroups.Count) - 1
                    Dim dg As PG.DesignGroup = Nothing
                    If originalGroups(i) Is Nothing OrElse Not groupMap.TryGetValue(originalGroups(i), dg) Then Continue For
                    copies(i).DesignGroupData = dg

                Next

            End If

        End Sub
#End Region


    End Class
End Namespace
