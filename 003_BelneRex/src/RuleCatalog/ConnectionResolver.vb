' Keeps one working set of Pat_IFC_Member objects together with lookup indexes, a connection
' topology and the bookkeeping for geometry passes. The constructor or Reset copies the input
' members, orders them through the supplied function and builds the key, side, panel and order
' indexes; RebuildTopology or RemoveMembers then builds the MemberConnectionSet and the owner
' index read by GetMembersAt. Inside a pass opened by BeginPass, RecordPhaseMapping stores member
' mappings per pass and phase, and SetReferencePhases picks the phase that MapToPhase uses. From
' then on, members outside the pass participants are redirected to those mapped objects by the
' Find and Get methods. Snapshot clones the prepared state, but only while no pass is open.
Imports AlreTor
Imports BelneRex

Namespace RuleCatalog
    ''' <summary>
    ''' Owns independent AlreTor member objects for the lifetime of one IFC operation.
    ''' </summary>
    Friend NotInheritable Class ConnectionResolver

        ''' <summary>
        ''' Used only by Snapshot. The input sequence, order function, flag and connection set
        ''' object are shared with the source, while the member lists are copied. Pass state, pass
        ''' counts and diagnostics start fresh, so the first root pass of each reason in the copy
        ''' gets index 0 again.
        ''' </summary>
        Private Sub New(currentSession As ConnectionResolver)
            _inputMembers = currentSession._inputMembers
            _towerMembers = New List(Of Pat_IFC_Member)(currentSession._towerMembers)
            _orderedActiveMembers = New List(Of Pat_IFC_Member)(currentSession._orderedActiveMembers)
            _orderMembers = currentSession._orderMembers
            _applyTopologyWhenComplete = currentSession._applyTopologyWhenComplete
            _connectionSet = currentSession._connectionSet
            ' RebuildIndexes clears _connectionOwners, so the owners must be copied after it has
            ' run or they would be lost.
            RebuildIndexes()
            ' Each owner list is copied into a new list so that neither instance reads the other's
            ' list objects.
            For Each connectionOwner In currentSession._connectionOwners
                _connectionOwners.Add(connectionOwner.Key, New List(Of Pat_IFC_Member)(connectionOwner.Value))
            Next

            For Each phaseMapping In currentSession._phaseMappings
                ' Mappings go through Pat_IFC_Member.CreateTopologyCopies rather than being shared
                ' with the source instance.
                _phaseMappings.Add(phaseMapping.Key, Pat_IFC_Member.CreateTopologyCopies(phaseMapping.Value))
            Next
        End Sub

        ''' <summary>
        ''' A Nothing member sequence is treated as empty, while a missing order function is
        ''' rejected. Reset then does the actual loading and indexing.
        ''' </summary>
        Friend Sub New(
           members As IEnumerable(Of Pat_IFC_Member),
           captureMembersTransform As Func(Of IEnumerable(Of Pat_IFC_Member), List(Of Pat_IFC_Member)),
           Optional applyTopologyWhenComplete As Boolean = False)

            If captureMembersTransform Is Nothing Then Throw New ArgumentNullException(Resources2.ResourceStrings.OrderFunctionParamName())
            ' The sequence is stored as given and enumerated again on every Reset, so a lazy query
            ' is evaluated again each time.
            _inputMembers = If(members, Enumerable.Empty(Of Pat_IFC_Member)())
            _towerMembers = New List(Of Pat_IFC_Member)
            _orderedActiveMembers = New List(Of Pat_IFC_Member)
            _orderMembers = captureMembersTransform
            _applyTopologyWhenComplete = applyTopologyWhenComplete
            Me.Reset()
        End Sub

        ''' <summary>
        ''' Refuses while a pass is open or after a failed mapping has set the invalid message.
        ''' </summary>
        Friend Function Snapshot() As ConnectionResolver
            If _passReason.HasValue Then
                Throw New InvalidOperationException(Resources2.ResourceStrings.PassInProgressMessage())
            End If

            '  Capture the strongest prepared state for reuse without mutating the prepared-only base session.
            If _invalidMessage <> Resources2.ResourceStrings.EmptyText() Then Throw New InvalidOperationException(Resources2.ResourceStrings.InvalidStatePrefix() & _invalidMessage)

            Return New ConnectionResolver(Me)
        End Function


        ''' <summary>
        ''' Restarts the per-reason root counters so the next depth-0 BeginPass of each reason gets
        ''' index 0. Refuses while a pass is open.
        ''' </summary>
        Friend Sub ResetPassCounts()
            If _passReason.HasValue Then
                Throw New InvalidOperationException(Resources2.ResourceStrings.PassInProgressMessage())
            End If
            _passReasonCounts.Clear()

            _passIndex = 0
        End Sub

        ''' <summary>
        ''' Opens a pass and derives _passIndex from the per-reason root count. With reason R and no
        ''' earlier passes, a depth-0 pass gets index 0 and count 1, and a second one gets index 1
        ''' and count 2. A later depth-2 pass of R gets index 1 (count minus 1), so nested passes
        ''' share the key of the latest root pass. A nested pass before any root pass of its reason
        ''' throws. Passing no participants leaves redirection off, but an empty sequence makes
        ''' every member a non-participant.
        ''' </summary>
        Friend Sub BeginPass(passReason As IFCGeometryPassReason, passDepth As Integer, Optional participantMembers As IEnumerable(Of Pat_IFC_Member) = Nothing)
            If _passReason.HasValue Then
                Throw New InvalidOperationException(Resources2.ResourceStrings.PassAlreadyActiveMessage())
            End If

            If passDepth < 0 Then Throw New ArgumentOutOfRangeException(Resources2.ResourceStrings.PassDepthParamName())

            Dim participantMemberSet As HashSet(Of Pat_IFC_Member) = Nothing
            If participantMembers IsNot Nothing Then
                ' The identity comparer keeps distinct objects apart even if Pat_IFC_Member
                ' defines value equality.
                participantMemberSet = New HashSet(Of Pat_IFC_Member)(participantMembers, IdentityComparer(Of Pat_IFC_Member).Instance)
                ' Participants must be non-null and already indexed in _memberIndexes, meaning
                ' they were in the ordered or tower lists at the last rebuild.
                If participantMemberSet.Any(Function(participantMember) participantMember Is Nothing OrElse Not _memberIndexes.ContainsKey(participantMember)) Then
                    Throw New InvalidOperationException(Resources2.ResourceStrings.UnknownParticipantMessage())
                End If
            End If

            Dim passReasonDepth As Integer
            _passReasonCounts.TryGetValue(passReason, passReasonDepth)
            If passDepth = 0 Then
                _passIndex = passReasonDepth
                _passReasonCounts(passReason) = passReasonDepth + 1
            Else
                If passReasonDepth = 0 Then Throw New InvalidOperationException(Resources2.ResourceStrings.MissingRootPassMessage())
                _passIndex = passReasonDepth - 1
            End If

            _passReason = passReason
            _passDepth = passDepth
            _passParticipants = participantMemberSet
            ' Drops the traversal phase, candidate and order left by the previous pass, so
            ' redirection stays off until SetReferencePhases runs.
            Me.ClearPhaseState()
        End Sub

        ''' <summary> Captures a member-object mapping that translates later pass visibility to this traversal reference phase. </summary>
        Friend Sub RecordPhaseMapping(geometryReferencePhase As IFCGeometryReferencePhase)
            ' Outside a pass this does nothing. In the invalid state, participant passes fail
            ' loudly while passes without participants skip quietly.
            If Not _passReason.HasValue Then Exit Sub
            If _invalidMessage <> Resources2.ResourceStrings.EmptyText() Then
                If _passParticipants IsNot Nothing Then Throw New InvalidOperationException(Resources2.ResourceStrings.InvalidStatePrefix() & _invalidMessage)
                Exit Sub
            End If

            ' The key combines reason, pass index, depth and phase, so the same phase in different
            ' passes gets separate mappings.
            Dim geometryReferenceKey As String = Me.GetPhaseKey(geometryReferencePhase)
            Dim previousPhaseMembers As IReadOnlyDictionary(Of Pat_IFC_Member, Pat_IFC_Member) = Nothing
            ' A participant pass can only record a phase that already has a mapping under the same
            ' key, because non-participants take their objects from it. Without participants
            ' previousPhaseMembers stays Nothing, and the check below never reads it.
            If _passParticipants IsNot Nothing AndAlso Not _phaseMappings.TryGetValue(geometryReferenceKey, previousPhaseMembers) Then _
                Throw New InvalidOperationException(String.Format(Resources2.ResourceStrings.MissingPhaseMappingFormat(), _passReason.Value, _passIndex, _passDepth, geometryReferencePhase))

            Dim referencedMembers As New Dictionary(Of Pat_IFC_Member, Pat_IFC_Member)(IdentityComparer(Of Pat_IFC_Member).Instance)
            ' A participant, or any member when no participant set exists, maps to itself. A
            ' non-participant keeps the object it mapped to in the earlier mapping, and a missing
            ' or Nothing entry throws.
            For Each activeMember In _towerMembers
                If activeMember Is Nothing Then Continue For

                Dim referencedMember = activeMember
                If _passParticipants IsNot Nothing AndAlso Not _passParticipants.Contains(activeMember) Then
                    If Not previousPhaseMembers.TryGetValue(activeMember, referencedMember) OrElse referencedMember Is Nothing Then _
                        Throw New InvalidOperationException(String.Format(Resources2.ResourceStrings.MissingReferencedMemberFormat(), geometryReferencePhase, activeMember.Name))
                End If

                ' The dictionary uses identity, so a member object that appears twice in
                ' _towerMembers makes Add throw ArgumentException.
                referencedMembers.Add(activeMember, referencedMember)
            Next

            ' The new mapping replaces any earlier one for the key. If CreateTopologyCopies throws
            ' InvalidOperationException in a pass without participants, the message is kept and
            ' every mapping is dropped. The filter lets the exception propagate in participant
            ' passes.
            Try
                _phaseMappings(geometryReferenceKey) = Pat_IFC_Member.CreateTopologyCopies(referencedMembers)
            Catch ex As InvalidOperationException When _passParticipants Is Nothing
                _invalidMessage = ex.Message
                _phaseMappings.Clear()
            End Try
        End Sub

        ''' <summary>
        ''' GetPhaseKey throws when no pass is open, so _passReason.Value in the message is only
        ''' read during a pass.
        ''' </summary>
        Friend Function GetPhaseMapping(geometryReferencePhase As IFCGeometryReferencePhase) As IReadOnlyDictionary(Of Pat_IFC_Member, Pat_IFC_Member)
            Dim geometryReferenceMembers As IReadOnlyDictionary(Of Pat_IFC_Member, Pat_IFC_Member) = Nothing
            If Not _phaseMappings.TryGetValue(Me.GetPhaseKey(geometryReferencePhase), geometryReferenceMembers) Then Throw New InvalidOperationException(String.Format(Resources2.ResourceStrings.MissingPhaseMappingFormat(), _passReason.Value, _passIndex, _passDepth, geometryReferencePhase))

            Return geometryReferenceMembers
        End Function

        ''' <summary>
        ''' Outside a pass this does nothing. In a participant pass both phases must already be
        ''' recorded; the two GetPhaseMapping calls are made only for their exceptions. Member order
        ''' defaults to _memberIndexes. A candidate order replaces it with positions 0, 1, 2… in the
        ''' given sequence, and its entries must be known, non-null and unique. Members missing from
        ''' a candidate order get no index, so MapToPhase keeps them in the traversal phase.
        ''' </summary>
        Friend Sub SetReferencePhases(currentTraversalPhase As IFCGeometryReferencePhase, currentGeometryReferencePhase As IFCGeometryReferencePhase,
                    Optional candidateMember As Pat_IFC_Member = Nothing,
                    Optional candidateOrderedMembers As IEnumerable(Of Pat_IFC_Member) = Nothing)
            If Not _passReason.HasValue Then Exit Sub
            If _passParticipants IsNot Nothing Then
                Me.GetPhaseMapping(currentTraversalPhase)
                Me.GetPhaseMapping(currentGeometryReferencePhase)
            End If

            _memberOrderIndexes = _memberIndexes
            If candidateOrderedMembers IsNot Nothing Then
                Dim candidateOrderedMemberIndexes As New Dictionary(Of Pat_IFC_Member, Integer)(IdentityComparer(Of Pat_IFC_Member).Instance)
                For Each candidateOrderedMember In candidateOrderedMembers
                    If candidateOrderedMember Is Nothing OrElse Not _memberIndexes.ContainsKey(candidateOrderedMember) OrElse candidateOrderedMemberIndexes.ContainsKey(candidateOrderedMember) Then _
                        Throw New InvalidOperationException(Resources2.ResourceStrings.InvalidCandidateOrderMessage())
                    candidateOrderedMemberIndexes.Add(candidateOrderedMember, candidateOrderedMemberIndexes.Count)
                Next

                _memberOrderIndexes = candidateOrderedMemberIndexes
            End If

            _traversalPhase = currentTraversalPhase
            _candidateReferencePhase = currentGeometryReferencePhase
            Me.SetCurrentMember(candidateMember)
        End Sub


        ''' <summary>
        ''' Nothing clears the candidate, and a member unknown to _memberIndexes is rejected.
        ''' Outside a pass the call is ignored.
        ''' </summary>
        Friend Sub SetCurrentMember(candidateMember As Pat_IFC_Member)
            If _passReason.HasValue = False Then Exit Sub
            If candidateMember Is Nothing OrElse _memberIndexes.ContainsKey(candidateMember) Then
                _candidateMember = candidateMember
            Else
                Throw New InvalidOperationException(Resources2.ResourceStrings.UnknownCandidateMessage())
            End If
        End Sub

        ''' <summary>
        ''' Clearing _traversalPhase switches off redirection in MapToPhase, GetMembersAt and
        ''' GetPanelMembers.
        ''' </summary>
        Friend Sub ClearPhaseState()
            _traversalPhase = Nothing
            _candidateReferencePhase = Nothing
            _candidateMember = Nothing
            _memberOrderIndexes = Nothing
        End Sub

        ''' <summary>
        ''' Ends the open pass but keeps pass counts, phase mappings and the invalid message.
        ''' </summary>
        Friend Sub ResetAll()
            Me.ClearPhaseState()
            _passReason = Nothing
            _passDepth = 0
            _passParticipants = Nothing
        End Sub

        ''' <summary>
        ''' Returns the member unchanged when it is Nothing, when there are no participants, when no
        ''' traversal phase is set, or when it is a participant. Otherwise it looks the member up in
        ''' the traversal phase mapping, or in the candidate reference phase mapping when the member
        ''' comes before the current candidate. With order A=0, B=1, C=2 and candidate B, A uses the
        ''' candidate phase, while B and C use the traversal phase. A missing or Nothing mapping
        ''' entry throws.
        ''' </summary>
        Friend Function MapToPhase(currentMember As Pat_IFC_Member) As Pat_IFC_Member
            If currentMember Is Nothing _
                OrElse _passParticipants Is Nothing _
                OrElse _traversalPhase Is Nothing _
                OrElse _passParticipants.Contains(currentMember) Then Return currentMember

            Dim referencePhase = _traversalPhase.Value

            Dim candidateMemberIndex As Integer
            Dim candidateReferenceMemberIndex As Integer
            ' _memberOrderIndexes and _candidateReferencePhase are always set together with
            ' _traversalPhase by SetReferencePhases and cleared together, so both are present
            ' here.
            If _candidateMember IsNot Nothing _
                AndAlso _memberOrderIndexes.TryGetValue(currentMember, candidateMemberIndex) _
                AndAlso _memberOrderIndexes.TryGetValue(_candidateMember, candidateReferenceMemberIndex) _
                AndAlso candidateMemberIndex < candidateReferenceMemberIndex Then _
                referencePhase = _candidateReferencePhase.Value

            Dim referencedMember As Pat_IFC_Member = Nothing
            If Me.GetPhaseMapping(referencePhase).TryGetValue(currentMember, referencedMember) = False _
                OrElse referencedMember Is Nothing Then _
                Throw New InvalidOperationException(String.Format(Resources2.ResourceStrings.MissingPhaseMemberFormat(), referencePhase, currentMember.Name))

            Return referencedMember
        End Function

        ''' <summary>
        ''' The key uses the integer values of both enums with the current pass index and depth. It
        ''' is valid only while a pass is open.
        ''' </summary>
        Private Function GetPhaseKey(geometryReferencePhase As IFCGeometryReferencePhase) As String
            If _passReason.HasValue = False Then Throw New InvalidOperationException(Resources2.ResourceStrings.NoActivePassMessage())

            Return String.Format(Resources2.ResourceStrings.PhaseKeyFormat(), CInt(_passReason.Value), _passIndex, _passDepth, CInt(geometryReferencePhase))
        End Function

        ''' <summary>
        ''' Builds the complete non-arc topology graph for active IFC members before conflict evaluation.
        ''' </summary>
        Friend Sub RebuildTopology()
            ' Nothing as the changed set builds the topology for all tower members. The owner
            ' index is then rebuilt from the members' connection lists.
            _connectionSet = MemberConnectionSet.Create(_towerMembers, Nothing)
            RebuildConnectionOwners()
        End Sub

        ''' <summary> Applies fault-tolerant non-arc topology and traversal ordering for changed wrapper members. </summary>
        Friend Sub RemoveMembers(changedMembers As IEnumerable(Of Pat_IFC_Member))
            ' Unlike the other member sets, this one uses the default equality of Pat_IFC_Member.
            ' Nothing entries are dropped, and an empty result throws.
            Dim changedMemberSet As New HashSet(Of Pat_IFC_Member)(If(changedMembers, Enumerable.Empty(Of Pat_IFC_Member)()))
            changedMemberSet.RemoveWhere(Function(changedMember) changedMember Is Nothing)
            If Not changedMemberSet.Any() Then Throw New InvalidOperationException(Resources2.ResourceStrings.NoChangedMembersMessage())
            ' The set built before any endpoint edits receives the changed members in the Finally
            ' block, whether or not the edits and the rebuild succeed. The owner index is rebuilt
            ' only on success.
            Dim preparedTopologySnapshot = MemberConnectionSet.Create(_towerMembers, Nothing)
            Try
                For Each changedMember In changedMemberSet
                    ApplyUserEndpoints(changedMember)
                Next

                _connectionSet = MemberConnectionSet.Create(_towerMembers, changedMemberSet)
            Finally
                preparedTopologySnapshot.ApplyTo(changedMemberSet)
            End Try
            RebuildConnectionOwners()
        End Sub

        ''' <summary>
        ''' oError always starts empty. A deferred-topology session never validates, and a session
        ''' without a connection set fails. Otherwise the result comes from the connection set
        ''' checked against the original input members, not the current tower list.
        ''' </summary>
        Friend Function TryValidate(ByRef oError As String) As Boolean
            oError = Resources2.ResourceStrings.EmptyText()
            If _applyTopologyWhenComplete Then
                oError = Resources2.ResourceStrings.TopologyDeferredMessage()
                Return False
            ElseIf _connectionSet Is Nothing Then
                oError = Resources2.ResourceStrings.TopologyNotBuiltMessage()
                Return False
            Else
                Return _connectionSet.Validate(_inputMembers, oError)
            End If
        End Function

        ''' <summary>
        ''' A Nothing member gives an empty list. The connection set answers first. When there is no
        ''' set, or it returns Nothing, a copy of the member's own start or end list is returned.
        ''' </summary>
        Friend Function GetConnections(currentMember As Pat_IFC_Member, isStartNode As Boolean) As IReadOnlyList(Of IFCMemConnect)
            If currentMember Is Nothing Then Return New List(Of IFCMemConnect)().AsReadOnly()

            Dim preparedMemberConnections = _connectionSet?.GetConnections(currentMember, isStartNode)
            If preparedMemberConnections IsNot Nothing Then Return preparedMemberConnections

            If isStartNode Then
                Return TopologySnapshot.CopyConnections(currentMember.StartIFCMemConnect).AsReadOnly()
            Else
                Return TopologySnapshot.CopyConnections(currentMember.EndIFCMemConnect).AsReadOnly()
            End If

        End Function

        ''' <summary>
        ''' Owner keys compare case-insensitively, unlike the ordinal key index. Without redirection
        ''' the stored owner list itself is returned as a read-only view, so it reflects later
        ''' rebuilds of that list.
        ''' </summary>
        Friend Function GetMembersAt(currentIFCMemConnect As IFCMemConnect) As IReadOnlyList(Of Pat_IFC_Member)
            If currentIFCMemConnect Is Nothing Then Return New List(Of Pat_IFC_Member)().AsReadOnly()

            Dim currentMembers As List(Of Pat_IFC_Member) = Nothing
            If _connectionOwners.TryGetValue(BuildMemberKey(currentIFCMemConnect.PanelID, currentIFCMemConnect.MemberNum), currentMembers) = False Then
                Return New List(Of Pat_IFC_Member)().AsReadOnly()
            ElseIf _passParticipants Is Nothing OrElse _traversalPhase Is Nothing Then
                Return currentMembers.AsReadOnly()
            End If

            Return (From member In currentMembers Select Me.MapToPhase(member)).ToList.AsReadOnly
        End Function

        ''' <summary>
        ''' _membersByKey holds the first tower member registered for each key. An unknown key gives
        ''' Nothing, which MapToPhase returns unchanged.
        ''' </summary>
        Friend Function FindMember(panelId As String, memberNum As String) As Pat_IFC_Member
            Dim currentMember As Pat_IFC_Member = Nothing
            _membersByKey.TryGetValue(BuildMemberKey(panelId, memberNum), currentMember)
            Return Me.MapToPhase(currentMember)
        End Function

        Friend Function FindMemberByConnection(currentIFCMemConnect As IFCMemConnect) As Pat_IFC_Member
            If currentIFCMemConnect Is Nothing Then
                Return Nothing
            End If

            Return Me.FindMember(currentIFCMemConnect.PanelID, currentIFCMemConnect.MemberNum)
        End Function

        ''' <summary>
        ''' A Nothing side falls back to a plain key lookup. Otherwise it takes the first member
        ''' under the key, in tower order, whose FlangeSymmetrySide matches ordinally, with a
        ''' Nothing side treated as empty text. With no match it returns Nothing.
        ''' </summary>
        Friend Function FindMemberBySide(currentIFCMemConnect As IFCMemConnect, flangeSymmetrySide As String) As Pat_IFC_Member
            Dim requestedFlangeSymmetrySide As String = flangeSymmetrySide
            If currentIFCMemConnect Is Nothing Then
                Return Nothing
            ElseIf requestedFlangeSymmetrySide Is Nothing Then
                Return Me.FindMemberByConnection(currentIFCMemConnect)
            End If

            Dim sameObjectPartMembers As List(Of Pat_IFC_Member) = Nothing
            If _sideMembers.TryGetValue(BuildMemberKey(currentIFCMemConnect.PanelID, currentIFCMemConnect.MemberNum), sameObjectPartMembers) = False Then
                Return Nothing
            End If

            Return Me.MapToPhase(
                sameObjectPartMembers.FirstOrDefault(
                    Function(sameObjectPartMember) String.Equals(CStr(If(sameObjectPartMember.FlangeSymmetrySide, Resources2.ResourceStrings.EmptyText())), requestedFlangeSymmetrySide, StringComparison.Ordinal)))
        End Function

        ''' <summary>
        ''' A Nothing mark is looked up as empty text, the same key RebuildIndexes uses for members
        ''' whose PanelID is Nothing. The member returned is the panel's first one in tower order.
        ''' </summary>
        Friend Function FindFirstInPanel(mainDetailsMark As String) As Pat_IFC_Member
            Dim sameDetailsMembers As List(Of Pat_IFC_Member) = Nothing
            If _panelMembers.TryGetValue(If(mainDetailsMark, Resources2.ResourceStrings.EmptyText()), sameDetailsMembers) = False _
                OrElse Not sameDetailsMembers.Any Then Return Nothing

            Return Me.MapToPhase(sameDetailsMembers(0))
        End Function

        ''' <summary>
        ''' Without redirection the stored list is exposed as a live read-only view; with it, a
        ''' mapped copy is returned.
        ''' </summary>
        Friend Function GetPanelMembers(mainDetailsMark As String) As IReadOnlyList(Of Pat_IFC_Member)
            Dim sameDetailsMembers As List(Of Pat_IFC_Member) = Nothing
            If _panelMembers.TryGetValue(If(mainDetailsMark, Resources2.ResourceStrings.EmptyText()), sameDetailsMembers) = False Then Return New List(Of Pat_IFC_Member)().AsReadOnly()
            If _passParticipants Is Nothing OrElse _traversalPhase Is Nothing Then Return sameDetailsMembers.AsReadOnly()

            Return (From sameDetailsMember In sameDetailsMembers Select Me.MapToPhase(sameDetailsMember)).ToList().AsReadOnly()
        End Function

        ''' <summary>
        ''' Each of the three commit or cut calls requires a connection set from RebuildTopology or
        ''' RemoveMembers.
        ''' </summary>
        Friend Sub CommitTopology()
            If _connectionSet Is Nothing Then Throw New InvalidOperationException(Resources2.ResourceStrings.TopologyNotBuiltMessage())
            _connectionSet.ApplyToAll()
        End Sub

        Friend Sub CommitRemovals(changedMembers As IEnumerable(Of Pat_IFC_Member))
            If _connectionSet Is Nothing Then Throw New InvalidOperationException(Resources2.ResourceStrings.TopologyNotBuiltMessage())
            _connectionSet.ApplyTo(changedMembers)
        End Sub

        ''' <summary>
        ''' A Nothing argument is passed through unchanged to PrepareMembers.
        ''' </summary>
        Friend Sub ApplyTopologyCuts(Optional ordinaryMembers As IEnumerable(Of Pat_IFC_Member) = Nothing)
            If _connectionSet Is Nothing Then Throw New InvalidOperationException(Resources2.ResourceStrings.TopologyNotBuiltMessage())
            _connectionSet.PrepareMembers(ordinaryMembers)
        End Sub

        ''' <summary> Builds the wrapper path once from current topology and user node topology. </summary>
        Private Shared Sub ApplyUserEndpoints(currentMember As Pat_IFC_Member)
            ' The ?. makes a Nothing member count as missing nodes, and OrElse short-circuits
            ' before EndNode is read.
            If currentMember?.StartNode Is Nothing OrElse currentMember.EndNode Is Nothing Then _
                Throw New InvalidOperationException(Resources2.ResourceStrings.MissingNodesMessage())

            Dim orderedSegments = currentMember.GetOrderedIFCPath()
            If orderedSegments Is Nothing OrElse Not orderedSegments.Any Then _
                Throw New InvalidOperationException(Resources2.ResourceStrings.EmptyPathMessage())

            If currentMember.IsLegSlopeChange AndAlso currentMember.HasUserTopologyPath Then Exit Sub

            Dim userStartPoint = New Point3(currentMember.StartNode.x * 1000D, currentMember.StartNode.y * 1000D, currentMember.StartNode.z * 1000D, Resources2.ResourceStrings.EmptyText())
            Dim userEndPoint = New Point3(currentMember.EndNode.x * 1000D, currentMember.EndNode.y * 1000D, currentMember.EndNode.z * 1000D, Resources2.ResourceStrings.EmptyText())

            ' The first segment takes the start point and the last takes the end point. A
            ' single-segment path receives both.
            ApplyWrapperEndpoint(orderedSegments.First, True, userStartPoint)
            ApplyWrapperEndpoint(orderedSegments.Last, False, userEndPoint)

            currentMember.StartX = userStartPoint.x
            currentMember.StartY = userStartPoint.y
            currentMember.StartZ = userStartPoint.z
            currentMember.EndX = userEndPoint.x
            currentMember.EndY = userEndPoint.y
            currentMember.EndZ = userEndPoint.z
            ' The direction vector is in the scaled units, unlike Length3D.
            currentMember.Member_DirVector = userEndPoint - userStartPoint

            Dim memberLength3D As Decimal
            For Each currentSegmentTraversal In orderedSegments
                Dim segmentStartPoint = currentSegmentTraversal.GetStartPoint
                Dim segmentEndPoint = currentSegmentTraversal.GetEndPoint
                If segmentStartPoint Is Nothing OrElse segmentEndPoint Is Nothing Then _
                    Throw New InvalidOperationException(Resources2.ResourceStrings.MissingSegmentPointsMessage())
                ' The length is measured after the endpoints are set, so it includes the moved
                ' ends.
                memberLength3D += segmentStartPoint.Distance(segmentEndPoint.x, segmentEndPoint.y, segmentEndPoint.z)
            Next

            currentMember.Length3D = memberLength3D / 1000D
        End Sub

        ''' <summary> Applies one wrapper endpoint to the native segment endpoint used by the current traversal. </summary>
        Private Shared Sub ApplyWrapperEndpoint(currentSegmentTraversal As IFCMemberSegmentTraversal,
                                       appliesToPathStart As Boolean,
                                       wrapperPoint As Point3)
            If currentSegmentTraversal?.Segment Is Nothing Then _
                Throw New InvalidOperationException(Resources2.ResourceStrings.MissingSegmentMessage())

            ' The path start falls on the topology start of a forward segment but the topology end
            ' of a reversed one. The path end does the opposite.
            Dim setsTopologyStartEndpoint =
                If(appliesToPathStart, Not currentSegmentTraversal.IsReversed, currentSegmentTraversal.IsReversed)
            currentSegmentTraversal.Segment.SetTopologyEndpoint(setsTopologyStartEndpoint, wrapperPoint)
        End Sub

        ''' <summary>
        ''' ResetAll must run first because ResetPassCounts throws while a pass is open. An order
        ''' function that returns Nothing leaves the ordered list empty. RebuildIndexes also empties
        ''' the owner index, while _connectionSet is kept, so GetMembersAt finds nothing until the
        ''' topology is rebuilt.
        ''' </summary>
        Friend Sub Reset()
            ResetAll()
            ResetPassCounts()
            _invalidMessage = Resources2.ResourceStrings.EmptyText()
            _phaseMappings.Clear()
            _towerMembers.Clear()
            _towerMembers.AddRange(_inputMembers)

            _orderedActiveMembers.Clear()
            Dim currentOrderedMembers As List(Of Pat_IFC_Member) = _orderMembers(_towerMembers)
            If currentOrderedMembers IsNot Nothing Then _orderedActiveMembers.AddRange(currentOrderedMembers)
            RebuildIndexes()
        End Sub

        ''' <summary>
        ''' Nothing parts become empty text, and the control character ChrW(31) is passed between
        ''' them as a format argument.
        ''' </summary>
        Private Shared Function BuildMemberKey(panelId As String, memberNum As String) As String
            Return String.Format(Resources2.ResourceStrings.MemberKeyFormat(), If(panelId, Resources2.ResourceStrings.EmptyText()), ChrW(31), If(memberNum, Resources2.ResourceStrings.EmptyText()))
        End Function

        ''' <summary>
        ''' Order positions go to the ordered members first, skipping Nothing and duplicates, then
        ''' to tower members not yet listed. Ordered [B, A] with tower [A, B, C] gives B=0, A=1,
        ''' C=2. Key, side and panel indexes come only from tower members, and _panelIds records
        ''' each panel in first-seen order.
        ''' </summary>
        Private Sub RebuildIndexes()
            _connectionOwners.Clear()
            _membersByKey.Clear()
            _sideMembers.Clear()
            _panelMembers.Clear()
            _panelIds.Clear()
            _memberIndexes.Clear()

            For Each orderedMember In _orderedActiveMembers
                If orderedMember Is Nothing OrElse _memberIndexes.ContainsKey(orderedMember) Then Continue For
                _memberIndexes.Add(orderedMember, _memberIndexes.Count)
            Next

            For Each activeMember In _towerMembers
                If activeMember Is Nothing Then Continue For

                If _memberIndexes.ContainsKey(activeMember) = False Then _memberIndexes.Add(activeMember, _memberIndexes.Count)

                Dim memberKey As String = BuildMemberKey(activeMember.PanelID, activeMember.MemberNum)
                If _membersByKey.ContainsKey(memberKey) = False Then _membersByKey.Add(memberKey, activeMember)
                Dim sameObjectPartMembers As List(Of Pat_IFC_Member) = Nothing
                If _sideMembers.TryGetValue(memberKey, sameObjectPartMembers) = False Then
                    sameObjectPartMembers = New List(Of Pat_IFC_Member)()
                    _sideMembers.Add(memberKey, sameObjectPartMembers)
                End If
                sameObjectPartMembers.Add(activeMember)
                Dim mainDetailsMark As String = If(activeMember.PanelID, Resources2.ResourceStrings.EmptyText())
                Dim sameDetailsMembers As List(Of Pat_IFC_Member) = Nothing
                If _panelMembers.TryGetValue(mainDetailsMark, sameDetailsMembers) = False Then
                    sameDetailsMembers = New List(Of Pat_IFC_Member)()
                    _panelMembers.Add(mainDetailsMark, sameDetailsMembers)
                    _panelIds.Add(mainDetailsMark)
                End If
                sameDetailsMembers.Add(activeMember)
            Next
        End Sub

        ''' <summary>
        ''' Only members in the ordered list become owners, in that order. Each member registers
        ''' once per distinct key across its start and end connections, using the same
        ''' case-insensitive rule as the dictionary.
        ''' </summary>
        Private Sub RebuildConnectionOwners()
            _connectionOwners.Clear()

            For Each currentTowerMember In _orderedActiveMembers
                If currentTowerMember Is Nothing Then Continue For

                Dim registeredMemberNumbers As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
                For Each currentIFCMemConnect In (If(currentTowerMember.StartIFCMemConnect, New List(Of IFCMemConnect)())).Concat(
                                                 If(currentTowerMember.EndIFCMemConnect, New List(Of IFCMemConnect)()))
                    If currentIFCMemConnect Is Nothing Then Continue For

                    Dim memberKey As String = BuildMemberKey(currentIFCMemConnect.PanelID, currentIFCMemConnect.MemberNum)
                    If registeredMemberNumbers.Add(memberKey) = False Then Continue For

                    Dim currentMembers As List(Of Pat_IFC_Member) = Nothing
                    If _connectionOwners.TryGetValue(memberKey, currentMembers) = False Then
                        currentMembers = New List(Of Pat_IFC_Member)()
                        _connectionOwners.Add(memberKey, currentMembers)
                    End If

                    currentMembers.Add(currentTowerMember)
                Next
            Next
        End Sub

        ''' <summary>
        ''' Each instance creates its own counters, so a snapshot does not share them with its
        ''' source.
        ''' </summary>
        Private ReadOnly _diagnostics As New PassSummary

        ''' <summary>Gets the shared diagnostic counter store for the IFC session.</summary>
        Friend ReadOnly Property Diagnostics As PassSummary
            Get
                Return _diagnostics
            End Get
        End Property

        ''' <summary>
        ''' Returns the live list. Changes made through it reach the indexes only at the next
        ''' RebuildIndexes or RebuildConnectionOwners.
        ''' </summary>
        Friend ReadOnly Property OrderedActiveMembers As List(Of Pat_IFC_Member)
            Get
                Return _orderedActiveMembers
            End Get
        End Property

        ''' <summary>
        ''' A read-only view over the live panel list, which is refilled by every RebuildIndexes.
        ''' </summary>
        Friend ReadOnly Property PanelIDs As IReadOnlyList(Of String)
            Get
                Return _panelIds.AsReadOnly()
            End Get
        End Property

        ''' <summary>
        ''' Returns the live list that topology builds and index rebuilds read.
        ''' </summary>
        Friend ReadOnly Property TowerMembers As List(Of Pat_IFC_Member)
            Get
                Return _towerMembers
            End Get
        End Property

        ''' <summary>
        ''' When True, TryValidate always reports the deferred-topology message.
        ''' </summary>
        Private ReadOnly _applyTopologyWhenComplete As Boolean

        ''' <summary>
        ''' Keyed by connection panel and member number. The lists hold the ordered members that
        ''' reference that key.
        ''' </summary>
        Private ReadOnly _connectionOwners As New Dictionary(Of String, List(Of Pat_IFC_Member))(System.StringComparer.OrdinalIgnoreCase)

        ''' <summary>
        ''' All members per key in tower order, searched by FindMemberBySide.
        ''' </summary>
        Private ReadOnly _sideMembers As New Dictionary(Of String, List(Of Pat_IFC_Member))(System.StringComparer.Ordinal)
        Private ReadOnly _membersByKey As New Dictionary(Of String, Pat_IFC_Member)(System.StringComparer.Ordinal)
        Private ReadOnly _panelMembers As New Dictionary(Of String, List(Of Pat_IFC_Member))(System.StringComparer.Ordinal)
        Private ReadOnly _orderedActiveMembers As List(Of Pat_IFC_Member)
        Private ReadOnly _panelIds As New List(Of String)

        Private ReadOnly _inputMembers As IEnumerable(Of Pat_IFC_Member)
        Private ReadOnly _towerMembers As List(Of Pat_IFC_Member)
        Private _connectionSet As MemberConnectionSet
        ''' <summary>
        ''' Keyed by GetPhaseKey, each value maps a tower member to the object lookups should return
        ''' for that pass and phase.
        ''' </summary>
        Private ReadOnly _phaseMappings As New Dictionary(Of String, IReadOnlyDictionary(Of Pat_IFC_Member, Pat_IFC_Member))(System.StringComparer.Ordinal)
        ''' <summary>
        ''' Identity-keyed order positions, also used to check that participants and candidates are
        ''' known members.
        ''' </summary>
        Private ReadOnly _memberIndexes As New Dictionary(Of Pat_IFC_Member, Integer)(IdentityComparer(Of Pat_IFC_Member).Instance)
        Private ReadOnly _passReasonCounts As New Dictionary(Of IFCGeometryPassReason, Integer)
        ''' <summary>
        ''' Index of the latest root pass of the current reason, as set by BeginPass.
        ''' </summary>
        Private _passIndex As Integer
        Private _passReason As IFCGeometryPassReason?
        Private _passDepth As Integer
        Private _passParticipants As HashSet(Of Pat_IFC_Member)
        Private _traversalPhase As IFCGeometryReferencePhase?
        Private ReadOnly _orderMembers As Func(Of IEnumerable(Of Pat_IFC_Member), List(Of Pat_IFC_Member))
        Private _candidateReferencePhase As IFCGeometryReferencePhase?
        ''' <summary>
        ''' Non-empty after a failed mapping. It blocks Snapshot and participant mapping until
        ''' Reset.
        ''' </summary>
        Private _invalidMessage As String = Resources2.ResourceStrings.EmptyText()
        Private _candidateMember As Pat_IFC_Member
        ''' <summary>
        ''' Either _memberIndexes or the candidate order from SetReferencePhases; Nothing outside
        ''' phase selection.
        ''' </summary>
        Private _memberOrderIndexes As IReadOnlyDictionary(Of Pat_IFC_Member, Integer)
    End Class
End Namespace
