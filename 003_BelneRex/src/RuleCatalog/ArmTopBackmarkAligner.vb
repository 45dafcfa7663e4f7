' Aligns arm-top body back-mark members to a bolt centre on the girder they connect to, and
' registers matching dependency edges in a member graph. A member qualifies when its MClass is
' BodyBackMark, its PanelID contains A1 or B1, and it has no user topology path. Its girder comes
' from the connection at the end chosen by IsReverseFlange. Both entry points share this selection
' and the same girder checks. Alignment reports a rejected target by writing the reason to that
' member's warning property and moving on to the next target.
Imports AlreTor

Namespace RuleCatalog
Friend NotInheritable Class ArmTopBackmarkAligner

    ''' <summary>
    ''' This is the largest allowed difference between a candidate bolt's z and the target's scaled
    ''' node elevation for the candidate to count as level with the target.
    ''' </summary>
    Private Const ElevationTolerance As Double = 0.1

    ''' <summary>
    ''' Null entries in orderedMembers are dropped, and a null authorizedMembers set admits every
    ''' qualifying member. logCreated receives the target count only when at least one target
    ''' exists. Targets are handled one by one in list order, and w1 and t1 are passed unchanged to
    ''' each member's alignment call.
    ''' </summary>
    Friend Shared Sub AlignArmTopBackmarks(ByVal dependencyDictionary As ConnectionResolver, ByVal orderedMembers As IEnumerable(Of Pat_IFC_Member), ByVal authorizedMembers As ISet(Of Pat_IFC_Member), ByVal w1 As Decimal, ByVal t1 As Decimal, Optional ByVal logCreated As Action(Of Integer) = Nothing)

        Dim _members As List(Of AlreTor.Pat_IFC_Member) = (If(orderedMembers, Enumerable.Empty(Of AlreTor.Pat_IFC_Member)())).Where(Function(member As AlreTor.Pat_IFC_Member) member IsNot Nothing).ToList()
        Dim _targets As List(Of AlreTor.Pat_IFC_Member) = _members.Where(Function(member As AlreTor.Pat_IFC_Member) (authorizedMembers Is Nothing OrElse authorizedMembers.Contains(member)) AndAlso IsArmTopBackmark(member) AndAlso member.HasUserTopologyPath = False) _
            .ToList()

        If _targets.Count = 0 Then Return
        If logCreated IsNot Nothing Then logCreated.Invoke(_targets.Count)

        For Each _target As AlreTor.Pat_IFC_Member In _targets

            ' Clearing the warning first means a target that now aligns successfully loses any
            ' warning left from an earlier run.
            _target.ArmTopBackmarkAlignmentWarning = String.Empty
            Dim _targetConnection As AlreTor.IFCMemConnect = GetGirderConnection(_target)

            If _targetConnection Is Nothing Then

                _target.ArmTopBackmarkAlignmentWarning = "ArmTop揃えに必要な接続情報が存在しないため警告対象として扱いました。"
                Continue For
            End If

            ' With a null resolver, the girder is looked up in the filtered member list instead.
            Dim _girder As AlreTor.Pat_IFC_Member = FindGirder(dependencyDictionary, _members, _targetConnection)

            If _girder Is Nothing Then

                _target.ArmTopBackmarkAlignmentWarning = "ArmTop揃えの補助ガーダーを特定できないため警告対象として扱いました。"
                Continue For
            End If

            ' Rejects a girder that is the target itself, has a blank PanelID, or has a PanelID
            ' containing ORDER in any letter case.
            If ReferenceEquals(_girder, _target) OrElse String.IsNullOrWhiteSpace(_girder.PanelID) OrElse _girder.PanelID.IndexOf("ORDER", StringComparison.OrdinalIgnoreCase) >= 0 Then

                _target.ArmTopBackmarkAlignmentWarning = "ArmTop揃えの補助ガーダーが有効なパネルではないため警告対象として扱いました。"
                Continue For

            End If

            Dim _targetBoltTop As AlreTor.Point3 = Nothing
            Dim _warningMessage As String = String.Empty

            ' On failure, the helper supplies the specific warning text to record.
            If TryFindTargetBoltTop(_members, _target, _girder, _targetBoltTop, _warningMessage) = False Then

                _target.ArmTopBackmarkAlignmentWarning = _warningMessage
                Continue For

            End If

            ' The last two arguments are fixed values. A Nothing result is handled like a failure
            ' below.
            Dim _alignmentResult As AlreTor.ArmTopBackmarkAlignmentResult = _target.AlignArmTopBodyBackmarkToTargetXZ(_girder, _targetBoltTop, w1, t1, 0.1D, 50D)

            If _alignmentResult Is Nothing OrElse _alignmentResult.IsSuccess = False Then

                ' The result's own message is used when present. The fixed text applies only when
                ' there is no result or its Message is Nothing.
                _target.ArmTopBackmarkAlignmentWarning = If(_alignmentResult?.Message, "ArmTop本体／背板の位置合わせ処理が失敗しました。")
                Continue For

            End If

        Next

    End Sub

    ''' <summary>
    ''' Adds ArmTopBackmarkTarget edges from the girder, and from every girder-face back mark on the
    ''' girder's panel, to each qualifying target. Nothing happens when either argument is Nothing.
    ''' Unlike alignment, a rejected target is skipped silently and no warning is written.
    ''' </summary>
    Friend Shared Sub AddArmTopBackmarkEdges(ByVal cachedCalculationResult As MemberTopology.MemberDependencyGraph, ByVal dependencyDictionary As ConnectionResolver)

        If cachedCalculationResult Is Nothing OrElse dependencyDictionary Is Nothing Then Return

        Dim _members As List(Of AlreTor.Pat_IFC_Member) = dependencyDictionary.OrderedActiveMembers

        For Each _target As AlreTor.Pat_IFC_Member In _members

            If IsArmTopBackmark(_target) = False OrElse _target.HasUserTopologyPath Then Continue For
            Dim _targetConnection As AlreTor.IFCMemConnect = GetGirderConnection(_target)

            If _targetConnection Is Nothing Then Continue For

            Dim _girder As AlreTor.Pat_IFC_Member = FindGirder(dependencyDictionary, _members, _targetConnection)

            ' This applies the same girder validation as alignment, so a target that alignment
            ' would warn about gets no girder edges.
            If _girder Is Nothing OrElse ReferenceEquals(_girder, _target) OrElse String.IsNullOrWhiteSpace(_girder.PanelID) OrElse _girder.PanelID.IndexOf("ORDER", StringComparison.OrdinalIgnoreCase) >= 0 Then Continue For

            cachedCalculationResult.AddEdge(_girder, _target, BelneRex.IFCMemberDependencyEdgeKind.ArmTopBackmarkTarget)

            For Each _connectedMember As AlreTor.Pat_IFC_Member In _members
                ' The target itself is excluded, so no self-edge is added even if it matches as a
                ' face back mark.
                If ReferenceEquals(_connectedMember, _target) OrElse IsGirderFaceBackmark(_connectedMember, _girder) = False Then Continue For
                cachedCalculationResult.AddEdge(_connectedMember, _target, BelneRex.IFCMemberDependencyEdgeKind.ArmTopBackmarkTarget)
            Next
        Next

    End Sub

    ''' <summary>
    ''' MClass must match exactly, including letter case. A1 or B1 may appear anywhere in PanelID in
    ''' any case; for example, "xa1y" qualifies.
    ''' </summary>
    Private Shared Function IsArmTopBackmark(ByVal member As AlreTor.Pat_IFC_Member) As Boolean

        Return member IsNot Nothing AndAlso String.Equals(If(member.MClass, String.Empty), "BodyBackMark", StringComparison.Ordinal) AndAlso String.IsNullOrWhiteSpace(member.PanelID) = False _
            AndAlso (member.PanelID.IndexOf("A1", StringComparison.OrdinalIgnoreCase) >= 0 OrElse member.PanelID.IndexOf("B1", StringComparison.OrdinalIgnoreCase) >= 0)

    End Function

    ''' <summary>
    ''' A reversed flange takes the start-side connection, otherwise the end-side one.
    ''' TryFindTargetBoltTop uses the same side choice to pick the reference node and coordinates.
    ''' </summary>
    Private Shared Function GetGirderConnection(ByVal member As AlreTor.Pat_IFC_Member) As AlreTor.IFCMemConnect

        Return If(member Is Nothing, Nothing, If(member.IsReverseFlange, member.PrimStartConnBeamID, member.PrimEndConnBeamID))

    End Function

    ''' <summary>
    ''' When a resolver is given, its answer is final, even if it is Nothing. The list scan runs
    ''' only without a resolver and returns the first member whose PanelID and MemberNum both equal
    ''' the connection's, compared case-sensitively with Nothing treated as empty.
    ''' </summary>
    Private Shared Function FindGirder(ByVal dependencyDictionary As ConnectionResolver, ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member), ByVal _girderConnectID As AlreTor.IFCMemConnect) As AlreTor.Pat_IFC_Member

        Dim _connection As AlreTor.IFCMemConnect = _girderConnectID

        If _connection Is Nothing Then Return Nothing
        If dependencyDictionary IsNot Nothing Then Return dependencyDictionary.FindMemberByConnection(_connection)

        Return (If(members, Enumerable.Empty(Of AlreTor.Pat_IFC_Member)())).FirstOrDefault(Function(member As AlreTor.Pat_IFC_Member) member IsNot Nothing AndAlso String.Equals(If(member.PanelID, String.Empty), If(_connection.PanelID, String.Empty), StringComparison.Ordinal) AndAlso String.Equals(If(member.MemberNum, String.Empty), If(_connection.MemberNum, String.Empty), StringComparison.Ordinal))

    End Function

    ''' <summary>
    ''' A face back mark has exactly the girder's PanelID, a Surface containing FA in any case, and
    ''' a trimmed MemDirection other than Length. MClass is not checked here.
    ''' </summary>
    Private Shared Function IsGirderFaceBackmark(ByVal backmarkMember As AlreTor.Pat_IFC_Member, ByVal girder As AlreTor.Pat_IFC_Member) As Boolean

        Return (backmarkMember IsNot Nothing) AndAlso (girder IsNot Nothing) AndAlso String.Equals(If(backmarkMember.PanelID, String.Empty), girder.PanelID, StringComparison.Ordinal) AndAlso (String.IsNullOrWhiteSpace(backmarkMember.Surface) = False AndAlso backmarkMember.Surface.IndexOf("FA", StringComparison.OrdinalIgnoreCase) >= 0) AndAlso String.Equals(If(backmarkMember.MemDirection, String.Empty).Trim(), "Length", StringComparison.OrdinalIgnoreCase) = False

    End Function

    ''' <summary>
    ''' Collects bolt centres from every girder-face back mark, prefers those level with the target,
    ''' and then picks the nearest in the XZ plane.
    ''' </summary>
    Private Shared Function TryFindTargetBoltTop(ByVal members As IReadOnlyList(Of AlreTor.Pat_IFC_Member), ByVal targetMember As AlreTor.Pat_IFC_Member, ByVal girderMember As AlreTor.Pat_IFC_Member, ByRef targetBoltTopXZ As AlreTor.Point3, ByRef warningMessage As String) As Boolean

        targetBoltTopXZ = Nothing
        warningMessage = String.Empty

        Dim _isReversed As Boolean = targetMember.IsReverseFlange
        Dim _targetNode As AlreTor.Pat_Node = If(_isReversed, targetMember.PG_StartNode, targetMember.PG_EndNode)

        If _targetNode Is Nothing Then

            warningMessage = "ArmTop本体／背板を動かす基準ノードが存在しないため警告対象として扱いました。"
            Return False

        End If

        ' The node elevation is scaled by 1000 before being compared with candidate z values,
        ' while X and Z are used as stored.
        Dim _targetY As Double = Convert.ToDouble(_targetNode.z) * 1000.0R
        Dim _targetX As Double = Convert.ToDouble(If(_isReversed, targetMember.StartX, targetMember.EndX))
        Dim _targetZ As Double = Convert.ToDouble(If(_isReversed, targetMember.StartZ, targetMember.EndZ))
        Dim _candidates As New List(Of BoltCandidate)()

        For _memberIndex As Integer = 0 To members.Count - 1

            Dim _candidateMember As AlreTor.Pat_IFC_Member = members(_memberIndex)

            If IsGirderFaceBackmark(_candidateMember, girderMember) = False Then Continue For
            ' Each back mark is queried for both sides: index 0 passes True and index 1 passes
            ' False. The index is kept as the last tie-breaker.
            For _isTopFlangeBottom As Integer = 0 To 1 Step 1

                Dim _point As AlreTor.Point3 = Nothing

                If _candidateMember.TryGetElevationFlangeBoltCenterAtSide(_isTopFlangeBottom = 0, _point) Then _candidates.Add(New BoltCandidate(_point, _memberIndex, _isTopFlangeBottom))

            Next

        Next

        If _candidates.Count = 0 Then

            warningMessage = "ArmTop揃えに必要なガーダー中央ボルト位置が取得できないため警告対象として扱いました。"
            Return False

        End If

        ' Example: a target node z of 3.0 gives 3000. A candidate at z 3000.05 is within 0.1 and
        ' kept, while one at 2999.8 is not.
        Dim _sameYCandidates As List(Of BoltCandidate) = _candidates.Where(Function(candidate As BoltCandidate) Math.Abs(Convert.ToDouble(candidate.Center.z) - _targetY) <= ElevationTolerance).ToList()
        ' If no candidate is level with the target, all candidates compete. Candidates are ordered
        ' by squared XZ distance, then list index, then side, so ties resolve deterministically;
        ' for example, two candidates at equal distance from member indices 4 and 2 resolve to
        ' index 2.
        Dim _targetBoltTop As BoltCandidate = If(_sameYCandidates.Count > 0, _sameYCandidates, _candidates).OrderBy(Function(candidate As BoltCandidate) DistanceSquaredXZ(candidate.Center, _targetX, _targetZ)).ThenBy(Function(candidate As BoltCandidate) candidate.MemberOrder).ThenBy(Function(candidate As BoltCandidate) candidate.SideOrder).First()

        targetBoltTopXZ = New AlreTor.Point3(_targetBoltTop.Center)
        Return True

    End Function

    ''' <summary>
    ''' The y coordinate is ignored, and the square root is skipped because only the ordering
    ''' matters. For example, a point with x 3 and z 4 against a target of (0, 0) gives 25.
    ''' </summary>
    Private Shared Function DistanceSquaredXZ(ByVal point As AlreTor.Point3, ByVal targetX As Double, ByVal targetZ As Double) As Double

        Dim _dx As Double = Convert.ToDouble(point.x) - targetX
        Dim _dz As Double = Convert.ToDouble(point.z) - targetZ

        Return _dx * _dx + _dz * _dz

    End Function

    ''' <summary>
    ''' Pairs a bolt centre with its member's list index and its side index, which serve as the two
    ''' tie-breakers after distance.
    ''' </summary>
    Private NotInheritable Class BoltCandidate

        Public ReadOnly Property Center As AlreTor.Point3

        Public ReadOnly Property MemberOrder As Integer

        Public ReadOnly Property SideOrder As Integer

        Public Sub New(ByVal centerPoint As AlreTor.Point3, ByVal memberIndex As Integer, ByVal sideIndex As Integer)

            Center = centerPoint
            MemberOrder = memberIndex
            SideOrder = sideIndex

        End Sub

    End Class

End Class
End Namespace
