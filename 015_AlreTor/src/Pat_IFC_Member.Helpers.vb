' Members of Pat_IFC_Member that its files call. Where a
' member stands under another name in the class, the called name hands over to it; the rest does
' what the callers expect.
Imports System.Collections.ObjectModel
Imports System.Windows.Media.Media3D

Partial Public Class Pat_IFC_Member

#Region "State read and copied by the callers"
    Public Property PrimaryVectors As New List(Of Vector3D)
    Public Property SecondaryVectors As New List(Of Vector3D)
    Public Property StartRefPoint As Point3
    Public Property EndRefPoint As Point3
    Public Property StartOffsetPoint As Point3
    Public Property EndOffsetPoint As Point3
    Public Property StartConnectState As IFCMemConnect
    Public Property EndConnectState As IFCMemConnect
    Public Property PartnerMem As Pat_IFC_Member
    Public Property StartRefMem As Pat_IFC_Member
    Public Property EndRefMem As Pat_IFC_Member
    Public Property AttachedMembers As New HashSet(Of Pat_IFC_Member)
    Public Property SupportingMembers As New HashSet(Of Pat_IFC_Member)
    Public Property StartSharedSegments As New List(Of IFCMemberSegment)
    Public Property EndSharedSegments As New List(Of IFCMemberSegment)
    Public Property ReverseStartEndNodeOrder As Boolean
    Public Property IsStudArm As Boolean
    Public Property IsExtended As Boolean
    Public Property IsCriticalMember As Boolean
    Public Property TeklaID As Integer
    Public Property Sections As New List(Of IFCMemConnect)
    Public Property StartConnResolved As Boolean
    Public Property EndConnResolved As Boolean
    Public Property ResolvedStartConn As IFCMemConnect
    Public Property ResolvedEndConn As IFCMemConnect

    ''' <summary>
    ''' Thickness routing found for the start end (PrimaryDetail) and the end end (SecondaryDetail).
    ''' </summary>
    Friend ReadOnly Property PrimaryDetail As ThicknessOffsetResult
        Get
            If dn Is Nothing Then dn = New ThicknessOffsetResult()
            Return dn
        End Get
    End Property
    Friend ReadOnly Property SecondaryDetail As ThicknessOffsetResult
        Get
            If [dO] Is Nothing Then [dO] = New ThicknessOffsetResult()
            Return [dO]
        End Get
    End Property

    ''' <summary>
    ''' Identity of the member within the tower: its topology node ID.
    ''' </summary>
    Public ReadOnly Property Key As String
        Get
            Return TopologyNodeID
        End Get
    End Property

    ''' <summary>
    ''' Text class of the member for the CAD host: its Syleza mark number.
    ''' </summary>
    Private ReadOnly Property ClassNumber As String
        Get
            Return SylezaMarkNo.ToString(Globalization.CultureInfo.InvariantCulture)
        End Get
    End Property

    Public Sub SetExtended(ByVal value As Boolean)
        IsExtended = value
    End Sub

    ''' <summary>
    ''' A virtual member is one built only to carry a connection: it has no node at either end.
    ''' </summary>
    Public Function IsVirtualIFC_Member() As Boolean
        Return PG_StartNode Is Nothing OrElse PG_EndNode Is Nothing
    End Function
#End Region

#Region "Names the class holds under another name"
    Friend Function GetPrimary() As Pat_IFC_Member
        Return If(GetResolvedLogicalGeometryOwner(), Me)
    End Function

    Friend Function GetOrderedPathPoints() As List(Of Point3)
        Return GetOrderedIFCPathPoints()
    End Function

    Private Function GetEndSegment(ByVal isStart As Boolean) As IFCMemberSegment
        Return FindIFCSegmentAtSide(isStart)
    End Function

    Private Function GetFallbackIfcStart(ByVal atStart As Boolean) As IFCMemberSegment
        Return FindIFCSegmentAtSide(atStart)
    End Function

    Friend Function GetSegment(ByVal point As Point3) As IFCMemberSegment
        Return FindNearestSegment(point)
    End Function

    Friend Function GetSegmentAtPoint(ByVal point As Point3) As IFCMemberSegment
        Return FindNearestSegment(point)
    End Function

    Friend Function GetSupportSegmentAtDistance(ByVal point As Point3) As IFCMemberSegment
        Return FindNearestSegment(point)
    End Function

    Friend Function GetBackmarkDirection(ByVal atStart As Boolean) As Vector3D
        Return GetEndFlangeVector(atStart)
    End Function

    Private Function GetRatioAtNode(ByVal target As Pat_IFC_Member, ByVal node As Pat_Node) As Decimal
        Return GetProjectionRatio(target, node)
    End Function

    Private Function GetVerticalOffset(ByVal target As Pat_IFC_Member, ByVal node As Pat_Node) As Decimal
        Return GetVerticalOffsetAtNode(target, node)
    End Function

    Private Function GetConnectionOffset(ByVal target As Pat_IFC_Member, ByVal node As Pat_Node) As Decimal
        Return GetThicknessOffsetAtNode(target, node)
    End Function

    ''' <summary>
    ''' Offset of a member end at a node: its thickness offset along the member's orthogonal
    ''' direction, as a point (vector) for the projection onto a connection.
    ''' </summary>
    Private Function GetOffsetAtNode(ByVal target As Pat_IFC_Member, ByVal node As Pat_Node) As Decimal
        Return GetThicknessOffsetAtNode(target, node)
    End Function

    Private Function GetOffsetPointAtNode(ByVal target As Pat_IFC_Member, ByVal node As Pat_Node) As Point3
        Dim ortho As Vector3D = GetOrthoDirection(target)
        Dim value As Decimal = GetThicknessOffsetAtNode(target, node)
        If ortho.LengthSquared > ZeroTolerance Then ortho.Normalize()
        Return New Point3(value * CDec(ortho.X), value * CDec(ortho.Y), value * CDec(ortho.Z))
    End Function

    Private Shared Function IsMatchingMember(ByVal first As Pat_IFC_Member, ByVal second As Pat_IFC_Member, Optional ByVal compareFlangeSide As Boolean = False) As Boolean
        Return IsSameMemberIdentity(first, second, compareFlangeSide)
    End Function

    Private Shared Function ArePatIFCMembersEqual(ByVal first As Pat_IFC_Member, ByVal second As Pat_IFC_Member, Optional ByVal compareFlangeSide As Boolean = False) As Boolean
        Return IsSameMemberIdentity(first, second, compareFlangeSide)
    End Function

    Private Shared Function IsSameFlangeSide(ByVal first As Flange, ByVal second As Flange) As Boolean
        Return IsFlangeCompatible(first, second)
    End Function

    Private Shared Function IsOppositeFlangeSide(ByVal first As Flange, ByVal second As Flange) As Boolean
        Return IsFlangeOpposite(first, second)
    End Function

    Private Shared Function IsMemFlangesFacingSame(ByVal first As Flange, ByVal second As Flange) As Boolean
        Return first = second
    End Function

    Private Shared Function IsMemFlangesFacingTowardSame(ByVal first As Flange, ByVal second As Flange) As Boolean
        Return IsFlangeOpposite(first, second)
    End Function

    Private Shared Function GetAbsMemOrthoVector(ByVal target As Pat_IFC_Member) As Vector3D
        Return GetOrthoDirection(target)
    End Function

    Private Shared Function GetAbsMemPlaneVector(ByVal target As Pat_IFC_Member) As Vector3D
        Return GetPlaneDirection(target)
    End Function

    Private Shared Function GetProjectedSegmentFraction(ByVal point As Point3, ByVal segmentStart As Point3, ByVal segmentEnd As Point3, Optional ByVal plane As String = "") As Double
        Return ComputeProjectionRatio(point, segmentStart, segmentEnd, plane)
    End Function

    Private Shared Function ProjectPointOnSegmentParameter(ByVal point As Point3, ByVal segmentStart As Point3, ByVal segmentEnd As Point3, Optional ByVal plane As String = "") As Double
        Return ComputeProjectionRatio(point, segmentStart, segmentEnd, plane)
    End Function

    Private Shared Function IsExtBracingByMem(ByVal member As Pat_IFC_Member) As Boolean
        Return IsExternalBracing(member)
    End Function

    ''' <summary>
    ''' A bracing member is a diagonal or redundant member (its class carries one of those markers).
    ''' </summary>
    Private Shared Function IsBracingByMem(ByVal member As Pat_IFC_Member) As Boolean
        Return member IsNot Nothing AndAlso member.IsDiagonalOrRedundantMember()
    End Function

    Private Function HasMemberNode(ByVal node As Pat_Node) As Boolean
        Return IsMemberAtNode(Me, node)
    End Function

    Private Shared Function IsConnectedAtNode(ByVal member As Pat_IFC_Member, ByVal node As Pat_Node) As Boolean
        Return member IsNot Nothing AndAlso node IsNot Nothing AndAlso (member.PG_StartNode IsNot Nothing AndAlso member.PG_StartNode.IsEqual(node, 0.00002D) OrElse member.PG_EndNode IsNot Nothing AndAlso member.PG_EndNode.IsEqual(node, 0.00002D))
    End Function

    Friend Function IsAttachedAtNode(ByVal member As Pat_IFC_Member, ByVal node As Pat_Node) As Boolean
        Return IsMemberAtNode(member, node)
    End Function

    Private Function IsMemberOfConnection(ByVal connection As IFCMemConnect) As Boolean
        Return connection IsNot Nothing AndAlso PanelID = connection.PanelID AndAlso MemberNum = connection.MemberNum
    End Function
#End Region

#Region "Numbers and vectors"
    Private Shared Function IsFinite(ByVal value As Double) As Boolean
        Return IsFiniteScalar(value)
    End Function

    Private Shared Function IsFiniteNumber(ByVal value As Double) As Boolean
        Return IsFiniteScalar(value)
    End Function

    Private Shared Function IsFiniteNumber(ByVal value As Vector3D) As Boolean
        Return IsFiniteVector(value)
    End Function

    Private Shared Function IsFinitePoint(ByVal value As Vector3D) As Boolean
        Return IsFiniteVector(value)
    End Function

    Private Shared Function TryEvaluateFunction(ByVal value As Double) As Boolean
        Return IsFiniteScalar(value)
    End Function

    ''' <summary>
    ''' Evaluates the function at the parameter; False when it throws or gives a value that is not
    ''' finite.
    ''' </summary>
    Private Shared Function TryEvaluateFunction(ByVal evaluate As Func(Of Double, Double), ByVal parameter As Double, ByRef value As Double) As Boolean
        value = Double.NaN
        If evaluate Is Nothing Then Return False
        Try
            value = evaluate(parameter)
        Catch ex As Exception
            value = Double.NaN
            Return False
        End Try
        Return IsFiniteScalar(value)
    End Function

    Private Shared Function VecDotProduct(ByVal first As Vector3D, ByVal second As Vector3D) As Decimal
        Return CDec(Vector3D.DotProduct(first, second))
    End Function

    Private Shared Function ProjectLength(ByVal vector As Vector3D, ByVal direction As Vector3D) As Decimal
        If direction.LengthSquared <= ZeroTolerance Then Return 0D
        direction.Normalize()
        Return CDec(Vector3D.DotProduct(vector, direction))
    End Function

    Private Shared Function LengthAlongDirectionVector(ByVal vector As Vector3D, ByVal direction As Vector3D) As Decimal
        Return ProjectLength(vector, direction)
    End Function

    Private Shared Function GetMemberDirection(ByVal member As Pat_IFC_Member) As Vector3D
        If member Is Nothing Then Return New Vector3D()
        Dim direction As New Vector3D(CDbl(member.EndX - member.StartX), CDbl(member.EndY - member.StartY), CDbl(member.EndZ - member.StartZ))
        If direction.LengthSquared > ZeroTolerance Then direction.Normalize()
        Return direction
    End Function

    Private Shared Function GetMemberDir(ByVal member As Pat_IFC_Member) As Vector3D
        Return GetMemberDirection(member)
    End Function

    Private Shared Function GetMemberDirectionVector(ByVal member As Pat_IFC_Member) As Vector3D
        Return GetMemberDirection(member)
    End Function

    ''' <summary>
    ''' Slope direction of a member: its plane vector on its own face (T for transverse members,
    ''' L otherwise), or the member direction when that is zero.
    ''' </summary>
    Private Shared Function MemberSlopeVector(ByVal member As Pat_IFC_Member) As Vector3D
        If member Is Nothing Then Return New Vector3D()
        Dim plane As Vector3D = GetPlaneDirection(member)
        If plane.LengthSquared > ZeroTolerance Then Return plane
        Return GetMemberDirection(member)
    End Function

    ''' <summary>
    ''' Unit vector pointing from the given end of the member into the member.
    ''' </summary>
    Friend Function GetAwayVectorFromSide(ByVal isStartSide As Boolean) As Vector3D
        Dim direction As Vector3D = GetMemberDirection(Me)
        Return If(isStartSide, direction, -direction)
    End Function

    ''' <summary>
    ''' Sum of the thickness and vertical offsets of one end.
    ''' </summary>
    Private Shared Function CalculateFinalThicknessNVerticalOffset(ByVal thickness As Vector3D, ByVal vertical As Vector3D) As Vector3D
        Return thickness + vertical
    End Function

    Private Shared Function GetVectorStart2EndPt(ByVal member As Pat_IFC_Member, ByVal segment As IFCMemberSegment) As Vector3D
        If segment IsNot Nothing AndAlso segment.StartP IsNot Nothing AndAlso segment.EndP IsNot Nothing Then Return segment.EndP - segment.StartP
        Return GetMemberDirection(member)
    End Function

    Private Shared Function GetPointAtSegmentFraction(ByVal segment As IFCMemberSegment, ByVal fraction As Double) As Point3
        If segment Is Nothing OrElse segment.StartP Is Nothing OrElse segment.EndP Is Nothing Then Return Nothing
        Dim f As Decimal = CDec(fraction)
        Return New Point3(segment.StartP.x + f * (segment.EndP.x - segment.StartP.x),
                          segment.StartP.y + f * (segment.EndP.y - segment.StartP.y),
                          segment.StartP.z + f * (segment.EndP.z - segment.StartP.z))
    End Function

    ''' <summary>
    ''' Two points match in plan (x, y) within the tolerance.
    ''' </summary>
    Private Shared Function IsPointOnSegment2D(ByVal point As Point3, ByVal other As Point3, ByVal tolerance As Double) As Boolean
        If point Is Nothing OrElse other Is Nothing Then Return False
        Dim dx As Double = CDbl(point.x - other.x), dy As Double = CDbl(point.y - other.y)
        Return Math.Sqrt(dx * dx + dy * dy) <= tolerance
    End Function

    Private Shared Function GetClosestPointIndex(ByVal points As List(Of Point3), ByVal target As Point3) As Integer
        If points Is Nothing OrElse target Is Nothing Then Return -1
        Dim best As Integer = -1
        Dim bestDistance As Decimal = Decimal.MaxValue
        For i As Integer = 0 To points.Count - 1
            If points(i) Is Nothing Then Continue For
            Dim distance As Decimal = points(i).DistanceSquared(target)
            If distance < bestDistance Then
                bestDistance = distance
                best = i
            End If
        Next
        Return best
    End Function

    Private Shared Function TryGetIFCSegmentDirection(ByVal segment As IFCMemberSegment, ByRef direction As Vector3D) As Boolean
        direction = New Vector3D()
        If segment Is Nothing OrElse segment.StartP Is Nothing OrElse segment.EndP Is Nothing Then Return False
        direction = segment.EndP - segment.StartP
        If Not IsFiniteVector(direction) OrElse direction.LengthSquared <= ZeroTolerance Then Return False
        direction.Normalize()
        Return True
    End Function

    ''' <summary>
    ''' Direction in which a backmark moves off a segment: its E flange, or its H flange on plan
    ''' surfaces (see GetSegmentFlangeVector), as a unit vector.
    ''' </summary>
    Private Shared Function TryGetSegmentOffsetDirection(ByVal segment As IFCMemberSegment, ByRef direction As Vector3D) As Boolean
        direction = If(segment?.IFCParent IsNot Nothing, segment.IFCParent.GetSegmentFlangeVector(segment), If(segment Is Nothing, New Vector3D(), segment.FlangeE_DirVector))
        If Not IsFiniteVector(direction) OrElse direction.LengthSquared <= ZeroTolerance Then Return False
        direction.Normalize()
        Return True
    End Function
#End Region

#Region "Root search"
    ''' <summary>
    ''' Bisects a sign change of the function between the two parameters down to the tolerance.
    ''' </summary>
    Private Shared Function TryBisectRoot(ByVal evaluate As Func(Of Double, Double), ByVal left As Double, ByVal right As Double, ByVal tolerance As Double, ByRef parameter As Double, ByRef residual As Double) As Boolean
        parameter = Double.NaN : residual = Double.NaN
        Dim leftValue, rightValue, midValue As Double
        If Not TryEvaluateFunction(evaluate, left, leftValue) OrElse Not TryEvaluateFunction(evaluate, right, rightValue) Then Return False
        If Not HasSignChange(leftValue, rightValue) Then Return False
        For iteration As Integer = 0 To 99
            Dim middle As Double = (left + right) / 2.0
            If Not TryEvaluateFunction(evaluate, middle, midValue) Then Return False
            If Math.Abs(midValue) <= tolerance OrElse Math.Abs(right - left) <= 0.000000000001 Then
                parameter = middle : residual = midValue
                Return Math.Abs(midValue) <= tolerance
            End If
            If HasSignChange(leftValue, midValue) Then
                right = middle : rightValue = midValue
            Else
                left = middle : leftValue = midValue
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Golden-section search for the smallest |value| between the two parameters; True when that
    ''' minimum is within the tolerance.
    ''' </summary>
    Private Shared Function TryRefineLocalMinimum(ByVal evaluate As Func(Of Double, Double), ByVal left As Double, ByVal right As Double, ByVal tolerance As Double, ByRef parameter As Double, ByRef residual As Double) As Boolean
        parameter = Double.NaN : residual = Double.NaN
        Dim ratio As Double = (Math.Sqrt(5.0) - 1.0) / 2.0
        Dim a1 As Double = right - ratio * (right - left), b1 As Double = left + ratio * (right - left)
        Dim fa, fb As Double
        If Not TryEvaluateFunction(evaluate, a1, fa) OrElse Not TryEvaluateFunction(evaluate, b1, fb) Then Return False
        For iteration As Integer = 0 To 99
            If Math.Abs(right - left) <= 0.000000001 Then Exit For
            If Math.Abs(fa) < Math.Abs(fb) Then
                right = b1 : b1 = a1 : fb = fa
                a1 = right - ratio * (right - left)
                If Not TryEvaluateFunction(evaluate, a1, fa) Then Return False
            Else
                left = a1 : a1 = b1 : fa = fb
                b1 = left + ratio * (right - left)
                If Not TryEvaluateFunction(evaluate, b1, fb) Then Return False
            End If
        Next
        If Math.Abs(fa) < Math.Abs(fb) Then
            parameter = a1 : residual = fa
        Else
            parameter = b1 : residual = fb
        End If
        Return Math.Abs(residual) <= tolerance
    End Function

    Private Shared Sub AddRootCandidate(ByVal candidates As List(Of IFCFunctionRootCandidate), ByVal parameter As Double, ByVal residual As Double)
        TryAddRootCandidate(candidates, parameter, residual)
    End Sub
#End Region

#Region "Keys and ordering"
    Friend Function GetNodeKey(ByVal node As Pat_Node) As String
        Return GetConnectionNodeKey(node)
    End Function

    ''' <summary>
    ''' Key of a node position: its coordinates rounded to 0.001 (the node tolerance is 0.00002).
    ''' </summary>
    Private Shared Function GetConnectionNodeKey(ByVal node As Pat_Node) As String
        If node Is Nothing Then Return ""
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0:0.000}|{1:0.000}|{2:0.000}", node.x, node.y, node.z)
    End Function

    Private Shared Sub AppendConnection(ByVal dictionary As Dictionary(Of String, List(Of IFCMemConnect)), ByVal key As String, ByVal connection As IFCMemConnect)
        If dictionary Is Nothing OrElse connection Is Nothing Then Exit Sub
        Dim list As List(Of IFCMemConnect) = Nothing
        If Not dictionary.TryGetValue(key, list) Then
            list = New List(Of IFCMemConnect)
            dictionary(key) = list
        End If
        If Not list.Contains(connection) Then list.Add(connection)
    End Sub

    ''' <summary>
    ''' The brace connections of the member's own family: transverse, longitudinal or diagonal
    ''' (see GetConnectionCache).
    ''' </summary>
    Private Function GetDict_BraceConn(ByVal tran As Dictionary(Of String, List(Of IFCMemConnect)), ByVal lng As Dictionary(Of String, List(Of IFCMemConnect)), ByVal dia As Dictionary(Of String, List(Of IFCMemConnect))) As Dictionary(Of String, List(Of IFCMemConnect))
        Return SelectConnectionMap(tran, lng, dia)
    End Function

    Friend Shared Function OrderMembers(ByVal members As IEnumerable(Of Pat_IFC_Member)) As List(Of Pat_IFC_Member)
        If members Is Nothing Then Return New List(Of Pat_IFC_Member)
        Return members.Where(Function(m) m IsNot Nothing).OrderBy(Function(m) GetMClassConnectionOrderValue(m.MClass)).ThenBy(Function(m) If(m.PanelID, ""), StringComparer.Ordinal).ThenBy(Function(m) If(m.MemberNum, ""), StringComparer.Ordinal).ToList()
    End Function

    Private Shared Function GetOrderedSylezaMarkMembersByElevation(ByVal members As IEnumerable(Of Pat_IFC_Member)) As List(Of Pat_IFC_Member)
        If members Is Nothing Then Return New List(Of Pat_IFC_Member)
        Return members.Where(Function(m) m IsNot Nothing).OrderBy(Function(m) Math.Min(m.StartZ, m.EndZ)).ThenBy(Function(m) If(m.PanelID, ""), StringComparer.Ordinal).ThenBy(Function(m) If(m.MemberNum, ""), StringComparer.Ordinal).ToList()
    End Function
#End Region

#Region "Connections"
    ''' <summary>
    ''' Primary connection of an end: the resolved one when the connections were resolved,
    ''' otherwise the stored primary beam.
    ''' </summary>
    Friend Function GetPrimaryConnection(ByVal atStart As Boolean) As IFCMemConnect
        If atStart Then Return If(StartConnResolved AndAlso ResolvedStartConn IsNot Nothing, ResolvedStartConn, PrimStartConnBeamID)
        Return If(EndConnResolved AndAlso ResolvedEndConn IsNot Nothing, ResolvedEndConn, PrimEndConnBeamID)
    End Function

    Private Function GetPreferredPrimaryConnection(ByVal atStart As Boolean) As IFCMemConnect
        Return If(atStart, StartConnectState, EndConnectState)
    End Function

    ''' <summary>
    ''' Primary connection at a node: the first connection whose member reaches the node, taking
    ''' members in connection order (class rank, then list order).
    ''' </summary>
    Private Function GetPrimaryConnection(ByVal members As List(Of Pat_IFC_Member), ByVal connections As List(Of IFCMemConnect), ByVal node As Pat_Node, ByVal resolve As Func(Of IFCMemConnect, Pat_IFC_Member)) As IFCMemConnect
        If connections Is Nothing Then Return Nothing
        Dim ordered = connections.Where(Function(c) c IsNot Nothing).OrderBy(Function(c) GetMClassConnectionOrderValue(c.MClass)).ToList()
        For Each conn In ordered
            Dim member As Pat_IFC_Member = If(resolve IsNot Nothing, resolve(conn), GetIFCMemberByConnection(members, conn))
            If member IsNot Nothing AndAlso Not ReferenceEquals(member, Me) Then Return conn
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Secondary connections: all the other connections at the node, the primary left out.
    ''' </summary>
    Private Shared Function GetRelatedSecondaryConnects(ByVal mClass As String, ByVal connections As IEnumerable(Of IFCMemConnect), ByVal primary As IFCMemConnect) As List(Of IFCMemConnect)
        If connections Is Nothing Then Return New List(Of IFCMemConnect)
        Return connections.Where(Function(c) c IsNot Nothing AndAlso Not c.Equals(primary)).Distinct().ToList()
    End Function

    Private Shared Function ConnectsToSupportMemberRef(ByVal member As Pat_IFC_Member, ByVal connected As Pat_IFC_Member, ByVal node As Pat_Node) As Boolean
        If member Is Nothing OrElse connected Is Nothing OrElse node Is Nothing Then Return False
        Return connected.PG_StartNode IsNot Nothing AndAlso connected.PG_StartNode.IsEqual(node) OrElse connected.PG_EndNode IsNot Nothing AndAlso connected.PG_EndNode.IsEqual(node)
    End Function

    ''' <summary>
    ''' Own-panel connections are used when the node carries connections of several panels and
    ''' the member's panel has its own members there.
    ''' </summary>
    Private Shared Function RequiresUnassignedNodeCollectionFallback(ByVal member As Pat_IFC_Member, ByVal members As ObservableCollection(Of Pat_IFC_Member), ByVal node As Pat_Node, ByVal panelMembers As Func(Of String, IReadOnlyList(Of Pat_IFC_Member))) As Boolean
        If member Is Nothing OrElse node Is Nothing Then Return False
        Dim own As IEnumerable(Of Pat_IFC_Member) = If(panelMembers IsNot Nothing, panelMembers(member.PanelID), If(members, New ObservableCollection(Of Pat_IFC_Member)).Where(Function(m) m IsNot Nothing AndAlso m.PanelID = member.PanelID))
        If own Is Nothing Then Return False
        Return own.Any(Function(m) m IsNot Nothing AndAlso Not ReferenceEquals(m, member) AndAlso (m.PG_StartNode IsNot Nothing AndAlso m.PG_StartNode.IsEqual(node) OrElse m.PG_EndNode IsNot Nothing AndAlso m.PG_EndNode.IsEqual(node)))
    End Function

    Private Shared Function RequiresPanelFilter(ByVal member As Pat_IFC_Member, ByVal members As ObservableCollection(Of Pat_IFC_Member), ByVal node As Pat_Node, ByVal panelMembers As Func(Of String, IReadOnlyList(Of Pat_IFC_Member))) As Boolean
        Return RequiresUnassignedNodeCollectionFallback(member, members, node, panelMembers)
    End Function

    Private Shared Function IsConnectionInGroup(ByVal connection As IFCMemConnect, ByVal groupMembers As List(Of Pat_IFC_Member)) As Boolean
        If connection Is Nothing Then Return False
        If groupMembers Is Nothing Then Return True
        Return groupMembers.Any(Function(m) m IsNot Nothing AndAlso m.PanelID = connection.PanelID AndAlso m.MemberNum = connection.MemberNum)
    End Function

    Private Shared Function IsConnectionMember(ByVal member As Pat_IFC_Member, ByVal connection As IFCMemConnect, ByVal ignoreSymmetry As Boolean) As Boolean
        If member Is Nothing OrElse connection Is Nothing Then Return False
        Return member.PanelID = connection.PanelID AndAlso member.MemberNum = connection.MemberNum AndAlso (ignoreSymmetry OrElse Not member.IsSymmetrySide)
    End Function

    Private Function IsExcludedConnection(ByVal atStart As Boolean, ByVal member As Pat_IFC_Member) As Boolean
        Return member Is Nothing OrElse ReferenceEquals(member, Me) OrElse member.IsVirtualIFC_Member()
    End Function

    Private Shared Function IsConnectedTo(ByVal first As Pat_IFC_Member, ByVal second As Pat_IFC_Member, ByVal anyEnd As Boolean) As Boolean
        Return AreMembersConnected(first, second, anyEnd)
    End Function

    ''' <summary>
    ''' Two members are connected when either names the other in its start or end connections.
    ''' </summary>
    Private Shared Function AreMembersConnected(ByVal first As Pat_IFC_Member, ByVal second As Pat_IFC_Member, ByVal bothWays As Boolean) As Boolean
        If first Is Nothing OrElse second Is Nothing OrElse ReferenceEquals(first, second) Then Return False
        Dim names = Function(a1 As Pat_IFC_Member, b1 As Pat_IFC_Member) a1.StartIFCMemConnect.Concat(a1.EndIFCMemConnect).Any(Function(c) c IsNot Nothing AndAlso c.PanelID = b1.PanelID AndAlso c.MemberNum = b1.MemberNum)
        If bothWays Then Return names(first, second) AndAlso names(second, first)
        Return names(first, second) OrElse names(second, first)
    End Function

    Private Shared Function AreConnectedAtNode(ByVal first As Pat_IFC_Member, ByVal second As Pat_IFC_Member, ByVal node As Pat_Node) As Boolean
        Return ShareNode(first, second, node) AndAlso AreMembersConnected(first, second, False)
    End Function

    Private Shared Function ShareNode(ByVal first As Pat_IFC_Member, ByVal second As Pat_IFC_Member, ByVal node As Pat_Node) As Boolean
        If first Is Nothing OrElse second Is Nothing OrElse node Is Nothing Then Return False
        Dim atNode = Function(m As Pat_IFC_Member) m.PG_StartNode IsNot Nothing AndAlso m.PG_StartNode.IsEqual(node) OrElse m.PG_EndNode IsNot Nothing AndAlso m.PG_EndNode.IsEqual(node)
        Return atNode(first) AndAlso atNode(second)
    End Function

    Private Function IsCompatibleAtNode(ByVal member As Pat_IFC_Member, ByVal node As Pat_Node) As Boolean
        Return member IsNot Nothing AndAlso SurfacesMatch(member.Surface, Me.Surface)
    End Function

    Private Function IsReleasedAtNode(ByVal node As Pat_Node) As Boolean
        Return IsNodeExcluded(node)
    End Function

    ''' <summary>
    ''' A node is excluded for this member when the member does not end there.
    ''' </summary>
    Friend Function IsNodeExcluded(ByVal node As Pat_Node) As Boolean
        Return node Is Nothing OrElse Not IsMemberAtNode(Me, node)
    End Function

    Private Function IsCommonPointSkipped(ByVal node As Pat_Node) As Boolean
        Return IsNodeExcluded(node) OrElse IsMemberCommonPointNode(node)
    End Function

    ''' <summary>
    ''' A node is a common-point node of this member when the member's own working point there
    ''' was already placed on a common point.
    ''' </summary>
    Private Function IsMemberCommonPointNode(ByVal node As Pat_Node) As Boolean
        If node Is Nothing Then Return False
        If PG_StartNode IsNot Nothing AndAlso PG_StartNode.IsEqual(node) Then Return StartBraceCommonWorkingPoint IsNot Nothing
        If PG_EndNode IsNot Nothing AndAlso PG_EndNode.IsEqual(node) Then Return EndBraceCommonWorkingPoint IsNot Nothing
        Return False
    End Function

    Friend Shared Function SurfacesMatch(ByVal first As String, ByVal second As String) As Boolean
        Return String.Equals(If(first, "").Trim(), If(second, "").Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function SameMemSurface(ByVal first As String, ByVal second As String) As Boolean
        Return SurfacesMatch(first, second)
    End Function

    Private Shared Function IsSurfaceMatched(ByVal first As String, ByVal second As String) As Boolean
        Return SurfacesMatch(first, second)
    End Function

    Private Function ClassesMatch(ByVal first As String, ByVal second As String) As Boolean
        Return String.Equals(If(first, "").Trim(), If(second, "").Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

    Private Function IsPrimaryJoin(ByVal member As Pat_IFC_Member) As Boolean
        Return member IsNot Nothing AndAlso GetMClassConnectionOrderValue(member.MClass) <= GetMClassConnectionOrderValue(MClass)
    End Function

    Private Shared Function IsJoinCandidate(ByVal member As Pat_IFC_Member) As Boolean
        Return member IsNot Nothing AndAlso member.DesignGroupData IsNot Nothing AndAlso Not member.HasUserTopologyPath
    End Function

    Private Shared Function IsSameGroup(ByVal first As List(Of Pat_IFC_Member), ByVal second As List(Of Pat_IFC_Member)) As Boolean
        If first Is Nothing OrElse second Is Nothing Then Return False
        Return first.Count = second.Count AndAlso first.All(Function(m) second.Contains(m))
    End Function

    Private Shared Function IsCrossarmMember(ByVal member As Pat_IFC_Member) As Boolean
        Return member IsNot Nothing AndAlso String.Equals(member.MClass, Pat_Member_MemberClass.MemberClass_Arm, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function IsPlateAtNode(ByVal member As Pat_IFC_Member, ByVal node As Pat_Node) As Boolean
        If member Is Nothing OrElse node Is Nothing OrElse member.DesignGroupData Is Nothing Then Return False
        Return member.IsSinglePeakLegOrArmTopMember() AndAlso (member.PG_StartNode IsNot Nothing AndAlso member.PG_StartNode.IsEqual(node) OrElse member.PG_EndNode IsNot Nothing AndAlso member.PG_EndNode.IsEqual(node))
    End Function

    Private Shared Function IsDiagonalOrHorizontalInFace(ByVal member As Pat_IFC_Member) As Boolean
        If member Is Nothing Then Return False
        Return member.IsDiagonalOrRedundantMember() OrElse member.MemDirection = Pat_IFC_Member_MemOrientation.Horizontal
    End Function

    Private Shared Function IsOnPredefinedPlane(ByVal member As Pat_IFC_Member) As Boolean
        Return member IsNot Nothing AndAlso member.SurfacePlaneNormal.LengthSquared > ZeroTolerance
    End Function

    ''' <summary>
    ''' Another member of the panel ends at the node with the same flange direction: the pair.
    ''' </summary>
    Private Shared Function IsPairAtNode(ByVal member As Pat_IFC_Member, ByVal panelMembers As IEnumerable(Of Pat_IFC_Member), ByVal node As Pat_Node, ByVal exclude As Pat_IFC_Member) As Boolean
        If member Is Nothing OrElse panelMembers Is Nothing OrElse node Is Nothing Then Return False
        Return panelMembers.Any(Function(m) m IsNot Nothing AndAlso Not ReferenceEquals(m, member) AndAlso Not ReferenceEquals(m, exclude) AndAlso ShareNode(member, m, node) AndAlso m.FlangeDirection = member.FlangeDirection)
    End Function

    Private Shared Function IsPairMemberOK(ByVal member As Pat_IFC_Member) As Boolean
        Return member IsNot Nothing AndAlso member.DesignGroupData?.TGProfile IsNot Nothing
    End Function

    Private Shared Function IsStart2EndPointMatch(ByVal member As Pat_IFC_Member, ByVal node As Pat_Node, ByVal otherNode As Pat_Node, ByVal anyEnd As Boolean) As Boolean
        If member Is Nothing OrElse node Is Nothing Then Return False
        If member.PG_StartNode IsNot Nothing AndAlso member.PG_StartNode.IsEqual(node) Then Return True
        Return anyEnd AndAlso member.PG_EndNode IsNot Nothing AndAlso member.PG_EndNode.IsEqual(node)
    End Function

    ''' <summary>
    ''' True when the member's end point lies closer to the reference point than its start point.
    ''' </summary>
    Friend Function IsEndClosestWRTRefPoint(ByVal node As Pat_Node, ByVal point As Point3, ByVal useNodes As Boolean) As Boolean
        If point Is Nothing Then Return False
        Dim startPoint As New Point3(StartX, StartY, StartZ), endPoint As New Point3(EndX, EndY, EndZ)
        Return endPoint.DistanceSquared(point) < startPoint.DistanceSquared(point)
    End Function

    Private Shared Function GetIntersectingSegment(ByVal member As Pat_IFC_Member, ByVal node As Pat_Node) As IFCMemberSegment
        If member Is Nothing OrElse node Is Nothing Then Return Nothing
        Return member.FindNearestSegment(New Point3(node, 1000D))
    End Function

    Private Shared Function GetWebOffsetAtNode(ByVal member As Pat_IFC_Member, ByVal node As Pat_Node) As Decimal
        If member Is Nothing OrElse node Is Nothing Then Return 0D
        Return If(member.PG_StartNode IsNot Nothing AndAlso member.PG_StartNode.IsEqual(node), member.UI_AxisStartOffset, member.UI_AxisEndOffset)
    End Function

    Private Shared Function GetFlangeOppositeDirection(ByVal member As Pat_IFC_Member) As Vector3D
        If member Is Nothing Then Return New Vector3D()
        Return -GetOrthoDirection(member)
    End Function

    Private Function GetCommonOffset(ByVal startValue As Decimal, ByVal endValue As Decimal) As Decimal
        Return If(startValue = endValue, startValue, 0D)
    End Function

    Private Function GetCommonPointDistance(ByVal brace As Pat_IFC_Member, ByVal node As Pat_Node, ByVal referenceMember As Pat_IFC_Member, ByVal referenceOffset As Decimal) As Decimal
        If brace Is Nothing OrElse brace.DesignGroupData?.TGProfile Is Nothing Then Return referenceOffset
        Return brace.DesignGroupData.TGProfile.FirstBM + referenceOffset
    End Function

    ''' <summary>
    ''' The map of the member's own family: transverse (first), longitudinal (second) or diagonal
    ''' (third).
    ''' </summary>
    Friend Function SelectConnectionMap(ByVal first As Dictionary(Of String, List(Of IFCMemConnect)), ByVal second As Dictionary(Of String, List(Of IFCMemConnect)), ByVal third As Dictionary(Of String, List(Of IFCMemConnect))) As Dictionary(Of String, List(Of IFCMemConnect))
        Return If(GetConnectionCache(second, third, first), New Dictionary(Of String, List(Of IFCMemConnect)))
    End Function

    ''' <summary>
    ''' Members recorded at the node key in the map, this member left out.
    ''' </summary>
    Friend Function GetMembersAtNode(ByVal members As ObservableCollection(Of Pat_IFC_Member), ByVal connections As Dictionary(Of String, List(Of IFCMemConnect)), ByVal node As Pat_Node, ByVal getMember As Func(Of IFCMemConnect, Pat_IFC_Member)) As List(Of Pat_IFC_Member)
        Dim result As New List(Of Pat_IFC_Member)
        Dim list As List(Of IFCMemConnect) = Nothing
        If connections Is Nothing OrElse node Is Nothing OrElse Not connections.TryGetValue(GetConnectionNodeKey(node), list) Then Return result
        For Each conn In list
            Dim member As Pat_IFC_Member = If(getMember IsNot Nothing, getMember(conn), GetIFCMemberByConnection(If(members?.ToList(), New List(Of Pat_IFC_Member)), conn))
            If member IsNot Nothing AndAlso Not ReferenceEquals(member, Me) AndAlso Not result.Contains(member) Then result.Add(member)
        Next
        Return result
    End Function
#End Region

#Region "Mark number, trial copies and heel points"
    ' Backing field of SylezaMarkNo.
    Private _SylezaMarkNo As Integer

    ''' <summary>
    ''' Copy of a member for trial moves: geometry, profile, flange settings and nodes.
    ''' </summary>
    Public Sub New(ByVal source As Pat_IFC_Member)
        Me.New()
        If source Is Nothing Then Exit Sub
        Me.StartX = source.StartX : Me.StartY = source.StartY : Me.StartZ = source.StartZ
        Me.EndX = source.EndX : Me.EndY = source.EndY : Me.EndZ = source.EndZ
        Me.PanelID = source.PanelID
        Me.MemberNum = source.MemberNum
        Me.MClass = source.MClass
        Me.Surface = source.Surface
        Me.MemDirection = source.MemDirection
        Me.DesignGroupData = source.DesignGroupData
        Me.FlangeDirection = source.FlangeDirection
        Me.IsFlangeABSwapped = source.IsFlangeABSwapped
        Me.IsHorizontalFlangeDown = source.IsHorizontalFlangeDown
        Me.IsReverseFlange = source.IsReverseFlange
        Me.PG_StartNode = source.PG_StartNode
        Me.PG_EndNode = source.PG_EndNode
        Me.StartNode = source.StartNode
        Me.EndNode = source.EndNode
        Me.T_OrthoVector = source.T_OrthoVector : Me.T_PlaneVector = source.T_PlaneVector
        Me.L_OrthoVector = source.L_OrthoVector : Me.L_PlaneVector = source.L_PlaneVector
        Me.SetIFCSegments(New List(Of Point3) From {New Point3(StartX, StartY, StartZ), New Point3(EndX, EndY, EndZ)})
    End Sub

    ''' <summary>
    ''' Heel point of a member at a node: its end there moved by its first backmark along its
    ''' backmark direction. lineParameter tells the end (0 start, 1 end).
    ''' </summary>
    Private Shared Function TryGetHeelPointAtNode(ByVal member As Pat_IFC_Member, ByVal node As Pat_Node, ByRef point As Point3, ByRef lineParameter As Decimal) As Boolean
        point = Nothing
        Dim isStart As Boolean
        If member Is Nothing OrElse member.DesignGroupData?.TGProfile Is Nothing OrElse Not member.TryGetMemberSideAtCommonNode(node, isStart) Then Return False
        Dim direction As Vector3D = member.GetEndFlangeVector(isStart)
        If Not IsFiniteVector(direction) OrElse direction.LengthSquared <= ZeroTolerance Then Return False
        direction.Normalize()
        Dim backmark As Decimal = member.DesignGroupData.TGProfile.FirstBM
        Dim endPoint As Point3 = If(isStart, New Point3(member.StartX, member.StartY, member.StartZ, ""), New Point3(member.EndX, member.EndY, member.EndZ, ""))
        point = New Point3(endPoint.x + backmark * CDec(direction.X), endPoint.y + backmark * CDec(direction.Y), endPoint.z + backmark * CDec(direction.Z), "")
        lineParameter = If(isStart, 0D, 1D)
        Return True
    End Function
#End Region

#Region "Backmarks, working points and arm tips"
    ' Points of the arm tip (bend) path kept by SetSinglePeakLegGeometry.
    Private _ArmTipPoint3List As New List(Of Point3)

    Private Function GetArmTipPoint3List() As List(Of Point3)
        Return If(_ArmTipPoint3List, New List(Of Point3))
    End Function

    Private Sub SetArmTipPoint3List(ByVal points As List(Of Point3))
        _ArmTipPoint3List = If(points, New List(Of Point3))
    End Sub

    ''' <summary>
    ''' A backmark offset applies when backmarks are enabled and the member has a profile with a
    ''' first backmark.
    ''' </summary>
    Private Function CanApplyBackmarkOffset() As Boolean
        Return IsBackmarkEnabled AndAlso DesignGroupData?.TGProfile IsNot Nothing AndAlso DesignGroupData.TGProfile.FirstBM > 0
    End Function

    ''' <summary>
    ''' Keeps the backmark line from collapsing: when both ends coincide the line is left as the
    ''' member direction through the start point.
    ''' </summary>
    Private Sub AdjustBackmarkEndpoints(ByRef startPoint As Point3, ByRef endPoint As Point3)
        If startPoint Is Nothing OrElse endPoint Is Nothing Then Exit Sub
        If (endPoint - startPoint).LengthSquared > VectorTolerance Then Exit Sub
        Dim direction As Vector3D = GetMemberDirection(Me)
        Dim length As Decimal = CDec(New Vector3D(CDbl(EndX - StartX), CDbl(EndY - StartY), CDbl(EndZ - StartZ)).Length)
        endPoint = New Point3(startPoint.x + length * CDec(direction.X), startPoint.y + length * CDec(direction.Y), startPoint.z + length * CDec(direction.Z))
    End Sub

    ''' <summary>
    ''' Moves one end of the backmark line along the line (from the other end) by the stored offset.
    ''' </summary>
    Private Sub ApplyStoredEndOffset(ByRef startPoint As Point3, ByRef endPoint As Point3, ByVal atStart As Boolean, ByVal offset As Decimal)
        If startPoint Is Nothing OrElse endPoint Is Nothing OrElse offset = 0D Then Exit Sub
        Dim direction As Vector3D = endPoint - startPoint
        If direction.LengthSquared <= VectorTolerance Then Exit Sub
        direction.Normalize()
        If atStart Then
            startPoint = New Point3(startPoint.x - offset * CDec(direction.X), startPoint.y - offset * CDec(direction.Y), startPoint.z - offset * CDec(direction.Z))
        Else
            endPoint = New Point3(endPoint.x + offset * CDec(direction.X), endPoint.y + offset * CDec(direction.Y), endPoint.z + offset * CDec(direction.Z))
        End If
    End Sub

    ''' <summary>
    ''' Sets one end from its point on the backmark line: the first backmark is taken off along the
    ''' backmark direction, and the end offset is added along the member.
    ''' </summary>
    Friend Sub SetEndFromPoint(ByVal point As Point3, ByVal atStart As Boolean, ByVal endOffset As Decimal)
        If point Is Nothing Then Exit Sub
        Dim backmark As Decimal = If(DesignGroupData?.TGProfile Is Nothing, 0D, DesignGroupData.TGProfile.FirstBM)
        Dim direction As Vector3D = GetBackmarkDirection(atStart)
        Dim away As Vector3D = GetAwayVectorFromSide(atStart)
        Dim x As Decimal = point.x - backmark * CDec(direction.X) - endOffset * CDec(away.X)
        Dim y As Decimal = point.y - backmark * CDec(direction.Y) - endOffset * CDec(away.Y)
        Dim z As Decimal = point.z - backmark * CDec(direction.Z) - endOffset * CDec(away.Z)
        If atStart Then
            StartX = x : StartY = y : StartZ = z
        Else
            EndX = x : EndY = y : EndZ = z
        End If
    End Sub

    ''' <summary>
    ''' Moves a brace's backmark point to the common working point: the common point shifted by the
    ''' distance along the offset direction, at the point's own elevation when keepElevation is set.
    ''' </summary>
    Private Sub MoveToCommonWorkingPoint(ByVal members As ObservableCollection(Of Pat_IFC_Member), ByVal brace As Pat_IFC_Member, ByRef point As Point3, ByVal basePoint As Point3, ByVal commonPoint As Point3, ByVal offsetDirection As Vector3D, ByVal distance As Decimal, ByVal connectionKey As String, ByVal keepElevation As Boolean, ByVal atStart As Boolean, Optional ByVal findMember As Func(Of IFCMemConnect, Pat_IFC_Member) = Nothing)
        If commonPoint Is Nothing OrElse point Is Nothing Then Exit Sub
        Dim direction As Vector3D = offsetDirection
        If direction.LengthSquared > VectorTolerance Then direction.Normalize()
        Dim z As Decimal = If(keepElevation, point.z, commonPoint.z + distance * CDec(direction.Z))
        point = New Point3(commonPoint.x + distance * CDec(direction.X), commonPoint.y + distance * CDec(direction.Y), z)
        If brace IsNot Nothing Then SnapPointToNodeElevation(members, brace, point, GetMemberDirection(brace), Not keepElevation, atStart, findMember)
    End Sub

    ''' <summary>
    ''' The flange side directions (H at the start, E at the end) locked for flange members, or those
    ''' of the current end segments.
    ''' </summary>
    Private Function GetLockedOrCurrentFlangeSideReference(ByVal flangeH As Boolean) As Vector3D
        Dim segment As IFCMemberSegment = FindIFCSegmentAtSide(flangeH)
        Dim lockedH, lockedE As Vector3D
        If segment IsNot Nothing AndAlso TryGetLockedFlangeSideReference(segment, lockedH, lockedE) Then
            Dim locked As Vector3D = If(flangeH, lockedH, lockedE)
            If locked.LengthSquared > VectorTolerance Then Return locked
        End If
        If segment Is Nothing Then Return New Vector3D()
        Return If(flangeH, segment.FlangeH_DirVector, segment.FlangeE_DirVector)
    End Function

    ''' <summary>
    ''' Keeps the flange central points within the member's extension: a point beyond an end of the
    ''' extended member line is brought back onto that end.
    ''' </summary>
    Private Sub SetFlangeOffsetPointToExtendedLimit(ByRef startPoint As Point3, ByRef endPoint As Point3)
        If startPoint Is Nothing OrElse endPoint Is Nothing Then Exit Sub
        Dim lineStart As New Point3(StartX, StartY, StartZ), lineEnd As New Point3(EndX, EndY, EndZ)
        Dim ratioStart As Double = ComputeProjectionRatio(startPoint, lineStart, lineEnd)
        Dim ratioEnd As Double = ComputeProjectionRatio(endPoint, lineStart, lineEnd)
        If ratioStart > 1.0 Then startPoint = New Point3(endPoint)
        If ratioEnd < 0.0 Then endPoint = New Point3(startPoint)
    End Sub

    ''' <summary>
    ''' Start-end common point offset of a brace: the start is moved so that its flange central point
    ''' meets the working point recorded at the start node, and the move is returned.
    ''' </summary>
    Private Sub SetCommonPointBraceOffsetFactMethod(ByVal TowerIFCMembers As ObservableCollection(Of Pat_IFC_Member), ByVal Dict_BraceConn As Dictionary(Of String, List(Of IFCMemConnect)), ByVal StartCentralPt As Point3, ByVal EndCentralPt As Point3, ByVal ShearEdgeDistance As Decimal, ByVal ArmTipBendLength As Decimal, ByVal ArmTipPlateWidth As Decimal, ByRef OffsetVector As Vector3D, ByVal ResolveConnectedMember As Func(Of IFCMemConnect, Pat_IFC_Member), ByVal GetCachedMembersOfProfile As Func(Of String, IReadOnlyList(Of Pat_IFC_Member)))
        ApplyCommonPointOffsetAtSide(TowerIFCMembers, Dict_BraceConn, StartCentralPt, True, OffsetVector, ResolveConnectedMember)
    End Sub

    Private Sub SetCommonPointBraceOffsetFactMethodForEndOffset(ByVal TowerIFCMembers As ObservableCollection(Of Pat_IFC_Member), ByVal Dict_BraceConn As Dictionary(Of String, List(Of IFCMemConnect)), ByVal StartCentralPt As Point3, ByVal EndCentralPt As Point3, ByVal ShearEdgeDistance As Decimal, ByVal ArmTipBendLength As Decimal, ByVal ArmTipPlateWidth As Decimal, ByRef OffsetVector As Vector3D, ByVal ResolveConnectedMember As Func(Of IFCMemConnect, Pat_IFC_Member), ByVal GetCachedMembersOfProfile As Func(Of String, IReadOnlyList(Of Pat_IFC_Member)))
        ApplyCommonPointOffsetAtSide(TowerIFCMembers, Dict_BraceConn, EndCentralPt, False, OffsetVector, ResolveConnectedMember)
    End Sub

    ''' <summary>
    ''' The braces recorded at the node share one working point: the first brace's working point
    ''' there, or this member's flange central point when none is recorded yet. This end is moved
    ''' so its flange central point lies on it.
    ''' </summary>
    Private Sub ApplyCommonPointOffsetAtSide(ByVal members As ObservableCollection(Of Pat_IFC_Member), ByVal braceConnections As Dictionary(Of String, List(Of IFCMemConnect)), ByVal centralPoint As Point3, ByVal atStart As Boolean, ByRef offsetVector As Vector3D, ByVal resolve As Func(Of IFCMemConnect, Pat_IFC_Member))
        offsetVector = New Vector3D()
        Dim node As Pat_Node = If(atStart, PG_StartNode, PG_EndNode)
        If node Is Nothing OrElse centralPoint Is Nothing Then Exit Sub
        Dim workingPoint As Point3 = Nothing
        Dim list As List(Of IFCMemConnect) = Nothing
        If braceConnections IsNot Nothing AndAlso braceConnections.TryGetValue(GetConnectionNodeKey(node), list) Then
            For Each conn In list
                Dim other As Pat_IFC_Member = If(resolve IsNot Nothing, resolve(conn), Nothing)
                If other Is Nothing OrElse ReferenceEquals(other, Me) Then Continue For
                Dim otherIsStart As Boolean
                If Not other.TryGetMemberSideAtCommonNode(node, otherIsStart) Then Continue For
                workingPoint = If(otherIsStart, other.StartBraceCommonWorkingPoint, other.EndBraceCommonWorkingPoint)
                If workingPoint IsNot Nothing Then Exit For
            Next
        End If
        If workingPoint Is Nothing Then workingPoint = New Point3(centralPoint)
        offsetVector = workingPoint - centralPoint
        If atStart Then
            StartX += CDec(offsetVector.X) : StartY += CDec(offsetVector.Y) : StartZ += CDec(offsetVector.Z)
            StartBraceCommonWorkingPoint = New Point3(workingPoint)
            Already_Start_CommonPoint_Offset_Included = True
        Else
            EndX += CDec(offsetVector.X) : EndY += CDec(offsetVector.Y) : EndZ += CDec(offsetVector.Z)
            EndBraceCommonWorkingPoint = New Point3(workingPoint)
            Already_End_CommonPoint_Offset_Included = True
        End If
    End Sub

    ''' <summary>
    ''' Arm-to-arm connections of master arms: arm members meeting this member at an end take the
    ''' same end point.
    ''' </summary>
    Private Sub SetAllMasterArmToArmConnOffset(ByVal TowerIFCMembers As ObservableCollection(Of Pat_IFC_Member), ByVal resolve As Func(Of IFCMemConnect, Pat_IFC_Member), ByVal ArmTipBendLength As Decimal, ByVal ArmTipPlateWidth As Decimal)
        If TowerIFCMembers Is Nothing OrElse Not IsCrossarmMember(Me) Then Exit Sub
        For Each other In TowerIFCMembers
            If other Is Nothing OrElse ReferenceEquals(other, Me) OrElse Not IsCrossarmMember(other) Then Continue For
            Dim otherIsStart As Boolean
            If PG_StartNode IsNot Nothing AndAlso other.TryGetMemberSideAtCommonNode(PG_StartNode, otherIsStart) AndAlso Not other.IsAuxilaryArm AndAlso IsAuxilaryArm Then
                If otherIsStart Then
                    StartX = other.StartX : StartY = other.StartY : StartZ = other.StartZ
                Else
                    StartX = other.EndX : StartY = other.EndY : StartZ = other.EndZ
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Dependency order: a member's common-point offset is applied once no other pending shift still
    ''' moves its primary member; members left in a cycle are applied in the given order.
    ''' </summary>
    Private Shared Sub ApplyCommonPointBraceOffsetsInDependencyOrderCore(ByVal TowerIFCMembers As ObservableCollection(Of Pat_IFC_Member), ByVal collectionItems As List(Of Pat_IFC_Member), ByVal memberResolver As Func(Of IFCMemConnect, Pat_IFC_Member), ByVal slopeMemberResolver As Func(Of String, IReadOnlyList(Of Pat_IFC_Member)), ByVal OrderedMembers As IEnumerable(Of Pat_IFC_Member), ByVal TranBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)), ByVal LongBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)), ByVal DiaBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)), ByVal ArmTipBendLength As Decimal, ByVal ArmTipPlateWidth As Decimal)
        If TowerIFCMembers Is Nothing OrElse OrderedMembers Is Nothing Then Exit Sub
        Dim list As List(Of Pat_IFC_Member) = If(collectionItems, TowerIFCMembers.ToList())
        Dim getPrimary As Func(Of IFCMemConnect, Pat_IFC_Member) = If(memberResolver, Function(c As IFCMemConnect) GetIFCMemberByConnection(list, c))
        Dim pending As List(Of CommonPointShift) = CollectCommonPointShifts(TowerIFCMembers, list, getPrimary, OrderedMembers, TranBraceConnDict, LongBraceConnDict, DiaBraceConnDict)
        Dim done As New HashSet(Of Pat_IFC_Member)
        While pending.Any()
            Dim ready As CommonPointShift = pending.FirstOrDefault(Function(s) Not HasPendingShiftOnPrimary(s, pending))
            If ready Is Nothing Then ready = pending(0)
            pending.Remove(ready)
            ready.Member.SetCommonPointBraceOffsetAtSideCore(TowerIFCMembers, TranBraceConnDict, LongBraceConnDict, DiaBraceConnDict, ArmTipBendLength, ArmTipPlateWidth, ready.IsStartSide, getPrimary, slopeMemberResolver)
            done.Add(ready.Member)
        End While
        For Each member In OrderedMembers
            If member Is Nothing OrElse done.Contains(member) Then Continue For
            member.SetCommonPointBraceOffset(TowerIFCMembers, TranBraceConnDict, LongBraceConnDict, DiaBraceConnDict, ArmTipBendLength, ArmTipPlateWidth)
        Next
    End Sub

    ''' <summary>
    ''' Orientation of an end against its connected member: True when the connected member reaches
    ''' the node.
    ''' </summary>
    Private Function ResolveConnectionOrientation(ByVal connected As Pat_IFC_Member, ByVal node As Pat_Node, ByVal referenceNode As Pat_Node, ByVal atStart As Boolean) As Boolean
        If connected Is Nothing OrElse node Is Nothing Then Return False
        Return IsMemberAtNode(connected, node) OrElse connected.HasMemberNode(node)
    End Function

    ''' <summary>
    ''' Orthogonal direction used before face normals were stored: the L orthogonal vector, or the
    ''' T one when that is zero.
    ''' </summary>
    Private Shared Function GetLegacyAlternateOrthogonality(ByVal target As Pat_IFC_Member) As Vector3D
        If target Is Nothing Then Return New Vector3D()
        Return If(target.L_OrthoVector.LengthSquared > ZeroTolerance, target.L_OrthoVector, target.T_OrthoVector)
    End Function

    ''' <summary>
    ''' Brings the member direction vectors in line with its end points.
    ''' </summary>
    Private Sub DirectionCalibration()
        Member_DirVector = New Vector3D(CDbl(EndX - StartX), CDbl(EndY - StartY), CDbl(EndZ - StartZ))
        Member_Dir_UnitVector = GetMemberDirection(Me)
    End Sub

    Private Function GetProfileString(ByVal ProfileDictionary As IList(Of Tekla.Structures.Catalogs.ProfileItem)) As String
        Return Get_Profile_from_Tekla_Section(ProfileDictionary)
    End Function

    Private Function TryConvertSpecialSurfaceViewPoint(ByVal anchor As SpecialSurfacePointAnchor, ByRef point As Point3) As Boolean
        Return FindPointInIFCMember(anchor, point)
    End Function

    Friend Shared Function GetViewSurfaceFamily(ByVal viewName As String) As String
        Return GetSpecialSurfaceFamily(viewName)
    End Function

    Private Shared Function Failure(ByVal outcome As ArmTopBackmarkAlignmentOutcome, ByVal message As String, ByVal supportSegment As IFCMemberSegment, ByVal supportParameter As Double, ByVal bodyPoint As Point3, ByVal tipPoint As Point3) As ArmTopBackmarkAlignmentResult
        Return New ArmTopBackmarkAlignmentResult With {.Outcome = outcome, .Message = message, .SupportSegment = supportSegment,
            .InitialSupportParameter = supportParameter, .FinalSupportParameter = supportParameter, .ResidualMillimeters = Double.NaN,
            .OriginalBodyPoint = If(bodyPoint Is Nothing, Nothing, New Point3(bodyPoint)), .FinalBodyPoint = If(bodyPoint Is Nothing, Nothing, New Point3(bodyPoint)),
            .PhysicalTipPoint = If(tipPoint Is Nothing, Nothing, New Point3(tipPoint))}
    End Function
#End Region

#Region "Back-to-back barcodes at a beam"
    ''' <summary>
    ''' A member is back-to-back at a node when it ends there and one of its connections at that end
    ''' is a member of the same class on the same surface.
    ''' </summary>
    Friend Function IsBackToBackNode(ByVal node As Pat_Node) As Boolean
        Dim isStart As Boolean
        If Not TryGetMemberSideAtCommonNode(node, isStart) Then Return False
        Dim connections As List(Of IFCMemConnect) = If(isStart, StartIFCMemConnect, EndIFCMemConnect)
        If connections Is Nothing Then Return False
        Return connections.Any(Function(c) c IsNot Nothing AndAlso Not (c.PanelID = PanelID AndAlso c.MemberNum = MemberNum) AndAlso ClassesMatch(c.MClass, MClass) AndAlso SurfacesMatch(c.Surface, Surface))
    End Function

    Private Function HasSideProgression(ByVal isStart As Boolean) As Boolean
        Return HasInstanceNodeProgression(If(isStart, PG_StartNode, PG_EndNode))
    End Function

    Private Shared Function IsTopGussetMember(ByVal member As Pat_IFC_Member) As Boolean
        Return member IsNot Nothing AndAlso member.DesignGroupData?.TGProfile IsNot Nothing AndAlso member.DesignGroupData.TGProfile.FirstBM > 0
    End Function

    Private Shared Function IsNotTopAndBottomMember(ByVal member As Pat_IFC_Member) As Boolean
        Return member IsNot Nothing AndAlso Not member.IsSinglePeakLegOrArmTopMember()
    End Function

    Private Shared Function IsTopMemberPresentOnOtherSide(ByVal member As Pat_IFC_Member, ByVal node As Pat_Node, ByVal backToBackOffset As Decimal) As Boolean
        Dim isStart As Boolean
        Return IsTopGussetMember(member) AndAlso member.TryGetMemberSideAtCommonNode(node, isStart)
    End Function

    ''' <summary>
    ''' Members recorded at the node in the top barcode connection list (this member included).
    ''' </summary>
    Private Function GetBarcodesConnectedToConnectionNode(ByVal members As ObservableCollection(Of Pat_IFC_Member), ByVal connectionsByNode As Dictionary(Of String, List(Of IFCMemConnect)), ByVal node As Pat_Node, Optional ByVal resolve As Func(Of IFCMemConnect, Pat_IFC_Member) = Nothing) As List(Of Pat_IFC_Member)
        Dim result As New List(Of Pat_IFC_Member)
        Dim list As List(Of IFCMemConnect) = Nothing
        If connectionsByNode Is Nothing OrElse node Is Nothing OrElse Not connectionsByNode.TryGetValue(GetConnectionNodeKey(node), list) Then Return result
        Dim memberList As List(Of Pat_IFC_Member) = If(members?.ToList(), New List(Of Pat_IFC_Member))
        For Each conn In list
            Dim member As Pat_IFC_Member = If(resolve IsNot Nothing, resolve(conn), GetIFCMemberByConnection(memberList, conn))
            If member IsNot Nothing AndAlso Not result.Contains(member) Then result.Add(member)
        Next
        Return result
    End Function

    Private Function IsBackToBackPairOnBarcode(ByVal members As ObservableCollection(Of Pat_IFC_Member), ByVal connectionsByNode As Dictionary(Of String, List(Of IFCMemConnect)), ByVal node As Pat_Node, ByVal isStart As Boolean, ByVal connected As List(Of Pat_IFC_Member), Optional ByVal resolve As Func(Of IFCMemConnect, Pat_IFC_Member) = Nothing) As Boolean
        If connected Is Nothing Then Return False
        Return connected.Any(Function(m) m IsNot Nothing AndAlso Not ReferenceEquals(m, Me) AndAlso Me.IsBackToBackPair(m, node))
    End Function

    ''' <summary>
    ''' Points on the beam axis facing the member's two common points.
    ''' </summary>
    Private Sub AxisPointOnBeam(ByVal beam As Pat_IFC_Member, ByVal connection As IFCMemConnect, ByVal node As Pat_Node, ByRef pointBefore As Point3, ByRef pointAfter As Point3, ByRef axisBefore As Point3, ByRef axisAfter As Point3)
        If beam Is Nothing Then Exit Sub
        Dim beamStart As New Point3(beam.StartX, beam.StartY, beam.StartZ), beamEnd As New Point3(beam.EndX, beam.EndY, beam.EndZ)
        If pointBefore Is Nothing Then pointBefore = New Point3(StartX, StartY, StartZ)
        If pointAfter Is Nothing Then pointAfter = New Point3(EndX, EndY, EndZ)
        axisBefore = ClosestPointOnSegment(pointBefore, beamStart, beamEnd)
        axisAfter = ClosestPointOnSegment(pointAfter, beamStart, beamEnd)
    End Sub

    ''' <summary>
    ''' One surface shared by all the connected members, or empty when they differ.
    ''' </summary>
    Private Function GetSingleMemberSurface(ByVal members As List(Of Pat_IFC_Member)) As String
        If members Is Nothing OrElse Not members.Any() Then Return String.Empty
        Dim surfaces = members.Where(Function(m) m IsNot Nothing).Select(Function(m) If(m.Surface, "")).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        Return If(surfaces.Count = 1, surfaces(0), String.Empty)
    End Function

    ''' <summary>
    ''' The common point of the barcode on the beam axis: the axis point facing this end.
    ''' </summary>
    Private Shared Function GetCommonAxisPoint(ByVal axisBefore As Point3, ByVal axisAfter As Point3, ByVal pointBefore As Point3, ByVal pointAfter As Point3, ByVal members As List(Of Pat_IFC_Member)) As Point3
        Return New Point3(If(axisBefore, If(pointBefore, New Point3())))
    End Function

    ''' <summary>
    ''' Shifts the axis point by half the back-to-back offset along the bolt axis, to the positive
    ''' side when the connected members share one surface and to the negative side otherwise.
    ''' </summary>
    Private Shared Function GetPositiveOrNegative_AxisOffsetPoint(ByVal point As Point3, ByVal axisBefore As Point3, ByVal axisAfter As Point3, ByVal axis As Vector3D, ByVal backToBackOffset As Decimal, ByVal singleSurface As String) As Point3
        If point Is Nothing OrElse axis.LengthSquared <= ZeroTolerance Then Return point
        Dim sign As Decimal = If(String.IsNullOrEmpty(singleSurface), -1D, 1D)
        Dim shift As Decimal = sign * backToBackOffset / 2D
        Return New Point3(point.x + shift * CDec(axis.X), point.y + shift * CDec(axis.Y), point.z + shift * CDec(axis.Z))
    End Function

    ''' <summary>
    ''' Moves the member's common point to the new axis point plus its first bolt offset along the
    ''' bolt axis, and sets that end of the member there.
    ''' </summary>
    Private Shared Sub MovePointToNewAxisLocation_and_UpdateNewAxis(ByVal members As ObservableCollection(Of Pat_IFC_Member), ByVal member As Pat_IFC_Member, ByRef axisPoint As Point3, ByVal originalPoint As Point3, ByVal newAxisPoint As Point3, ByVal axis As Vector3D, ByVal firstBoltOffset As Decimal, ByVal singleSurface As String, ByVal isBackToBackPair As Boolean, ByVal isStart As Boolean, Optional ByVal resolve As Func(Of IFCMemConnect, Pat_IFC_Member) = Nothing)
        If member Is Nothing OrElse newAxisPoint Is Nothing Then Exit Sub
        axisPoint = New Point3(newAxisPoint.x + firstBoltOffset * CDec(axis.X), newAxisPoint.y + firstBoltOffset * CDec(axis.Y), newAxisPoint.z + firstBoltOffset * CDec(axis.Z))
        If isStart Then
            member.StartX = axisPoint.x : member.StartY = axisPoint.y : member.StartZ = axisPoint.z
        Else
            member.EndX = axisPoint.x : member.EndY = axisPoint.y : member.EndZ = axisPoint.z
        End If
    End Sub

    ''' <summary>
    ''' Adds the back-to-back offset to a common point: the point moves into the member by that
    ''' length.
    ''' </summary>
    Private Sub MovePointToBeamOffset(ByRef point As Point3, ByVal isStart As Boolean, ByVal backToBackOffset As Decimal)
        If point Is Nothing Then Exit Sub
        Dim away As Vector3D = GetAwayVectorFromSide(isStart)
        point = New Point3(point.x + backToBackOffset * CDec(away.X), point.y + backToBackOffset * CDec(away.Y), point.z + backToBackOffset * CDec(away.Z))
        If isStart Then
            StartX = point.x : StartY = point.y : StartZ = point.z
        Else
            EndX = point.x : EndY = point.y : EndZ = point.z
        End If
    End Sub

    ''' <summary>
    ''' Moves the end of another barcode member at the node onto the axis point, shifted along the
    ''' bolt axis by its top gusset offset, or by the positive or negative beam offset.
    ''' </summary>
    Private Shared Sub AddOffsetToOtherMembersConnectedToThisMember(ByVal members As ObservableCollection(Of Pat_IFC_Member), ByVal other As Pat_IFC_Member, ByVal node As Pat_Node, ByVal axisPoint As Point3, ByVal backToBackOffset As Decimal, ByVal axis As Vector3D, ByVal topGussetMember As Pat_IFC_Member, ByVal topGussetOffset As Decimal, ByVal beamOffsetPositive As Decimal, ByVal beamOffsetNegative As Decimal, ByVal isBackToBackPair As Boolean, ByVal singleSurface As String, Optional ByVal resolve As Func(Of IFCMemConnect, Pat_IFC_Member) = Nothing)
        Dim isStart As Boolean
        If other Is Nothing OrElse axisPoint Is Nothing OrElse Not other.TryGetMemberSideAtCommonNode(node, isStart) Then Exit Sub
        If If(isStart, other.Already_Start_CommonPoint_Offset_Included, other.Already_End_CommonPoint_Offset_Included) Then Exit Sub
        Dim offset As Decimal = If(ReferenceEquals(other, topGussetMember), topGussetOffset, If(other.IsDiagonalOrRedundantMember(), beamOffsetPositive, beamOffsetNegative))
        Dim point As New Point3(axisPoint.x + offset * CDec(axis.X), axisPoint.y + offset * CDec(axis.Y), axisPoint.z + offset * CDec(axis.Z))
        If isStart Then
            other.StartX = point.x : other.StartY = point.y : other.StartZ = point.z
            other.StartBraceCommonWorkingPoint = New Point3(point)
            other.Already_Start_CommonPoint_Offset_Included = True
        Else
            other.EndX = point.x : other.EndY = point.y : other.EndZ = point.z
            other.EndBraceCommonWorkingPoint = New Point3(point)
            other.Already_End_CommonPoint_Offset_Included = True
        End If
    End Sub

    ''' <summary>
    ''' Members connected at either end of this member (resolved from its connections).
    ''' </summary>
    Friend Function GetTopBarcodeChainVisibleConnectedMembers(ByVal TowerIFCMembers As ObservableCollection(Of Pat_IFC_Member), Optional ByVal MemberConnectionResolver As Func(Of IFCMemConnect, Pat_IFC_Member) = Nothing, Optional ByVal ConnectedMembersByBarcodeKeyResolver As Func(Of String, IReadOnlyList(Of Pat_IFC_Member)) = Nothing) As List(Of Pat_IFC_Member)
        Dim list As List(Of Pat_IFC_Member) = If(TowerIFCMembers?.ToList(), New List(Of Pat_IFC_Member))
        Dim result As New List(Of Pat_IFC_Member)
        For Each conn In If(StartIFCMemConnect, New List(Of IFCMemConnect)).Concat(If(EndIFCMemConnect, New List(Of IFCMemConnect)))
            Dim member As Pat_IFC_Member = If(MemberConnectionResolver IsNot Nothing, MemberConnectionResolver(conn), GetIFCMemberByConnection(list, conn))
            If member IsNot Nothing AndAlso Not ReferenceEquals(member, Me) AndAlso Not result.Contains(member) AndAlso Not member.IsHiddenInViewer Then result.Add(member)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Parameters of the check that two members meeting at a node run in one line.
    ''' </summary>
    Private Class PT_Not_Parallel_Check_Param
        Public MemberA As Pat_IFC_Member
        Public MemberB As Pat_IFC_Member
        Public CommonNode As Pat_Node
    End Class

    ''' <summary>
    ''' True when the two members meeting at the node lie on one line (their directions are
    ''' parallel within 1e-6), so they are not side by side.
    ''' </summary>
    Private Shared Function PT_Not_Parallel_Check(ByVal param As PT_Not_Parallel_Check_Param, ByVal strict As Boolean) As Boolean
        If param Is Nothing OrElse param.MemberA Is Nothing OrElse param.MemberB Is Nothing Then Return False
        Dim a1 As Vector3D = GetMemberDirection(param.MemberA), b1 As Vector3D = GetMemberDirection(param.MemberB)
        If a1.LengthSquared <= ZeroTolerance OrElse b1.LengthSquared <= ZeroTolerance Then Return False
        Return Vector3D.CrossProduct(a1, b1).LengthSquared <= 0.000000000001
    End Function
#End Region

#Region "Core nodes, joins and copies"
    Friend Function IsPointOnMember(ByVal node As Pat_Node, ByRef ratio As Decimal, ByRef segmentStartName As String, ByRef segmentEndName As String, ByRef segmentRatio As Decimal) As Boolean
        Return FindSegmentInIFCMember(node, ratio, segmentStartName, segmentEndName, segmentRatio)
    End Function

    ''' <summary>
    ''' True when a node of that name lies on the member (among its ordered nodes).
    ''' </summary>
    Friend Function IsPointOnMember(ByVal nodeName As String) As Boolean
        Return OrderNodesArray IsNot Nothing AndAlso OrderNodesArray.Any(Function(n) n IsNot Nothing AndAlso n.Name = nodeName)
    End Function

    Friend ReadOnly Property HasCoreNodes As Boolean
        Get
            Return OrderNodesArray IsNot Nothing AndAlso OrderNodesArray.Length >= 2
        End Get
    End Property

    Friend ReadOnly Property HasExportedCoreNodes As Boolean
        Get
            Return HasCoreNodes AndAlso OrderNodesArray.All(Function(n) n IsNot Nothing AndAlso Not String.IsNullOrEmpty(n.Name))
        End Get
    End Property

    Friend Function TryFindExportedCorePointRatio(ByVal nodeName As String, ByRef ratio As Decimal) As Boolean
        Return FindRatioOfNodeInIFCMember(nodeName, ratio)
    End Function

    Private Function TryGetArmTopBackmarkSegment(ByRef startPoint As Point3, ByRef endPoint As Point3) As Boolean
        Return TryGetArmTopProfilePoints(startPoint, endPoint)
    End Function

    Private Function AlignArmTopBodyBackmarkToTargetXZCore(ByVal supportMember As Pat_IFC_Member, ByVal supportSegment As IFCMemberSegment, ByVal targetPoint As Point3, ByVal armTipBendLength As Decimal, ByVal armTipPlateWidth As Decimal, ByVal toleranceMillimeters As Decimal, ByVal maximumHeelLineExtensionMillimeters As Decimal) As ArmTopBackmarkAlignmentResult
        Dim thickness As Decimal = If(DesignGroupData?.TGProfile Is Nothing, 0D, DesignGroupData.TGProfile.Thickness)
        Return ArmTopBackmarkAlignment(supportMember, supportSegment, targetPoint, thickness, armTipBendLength, toleranceMillimeters, maximumHeelLineExtensionMillimeters)
    End Function

    Private Sub CollectConnections(ByVal memberCollection As ObservableCollection(Of Pat_IFC_Member), ByVal members As List(Of Pat_IFC_Member), ByVal findMember As Func(Of IFCMemConnect, Pat_IFC_Member), ByVal ownerPanelMembers As Func(Of String, IReadOnlyList(Of Pat_IFC_Member)), ByRef startConnections As Dictionary(Of String, List(Of IFCMemConnect)), ByRef endConnections As Dictionary(Of String, List(Of IFCMemConnect)), ByRef otherConnections As Dictionary(Of String, List(Of IFCMemConnect)))
        GetConnectedMembers(memberCollection, members, findMember, ownerPanelMembers, startConnections, endConnections, otherConnections)
    End Sub

    ''' <summary>
    ''' All three connection maps merged by node key.
    ''' </summary>
    Private Function MergeConnections(ByVal first As Dictionary(Of String, List(Of IFCMemConnect)), ByVal second As Dictionary(Of String, List(Of IFCMemConnect)), ByVal third As Dictionary(Of String, List(Of IFCMemConnect))) As Dictionary(Of String, List(Of IFCMemConnect))
        Dim merged As New Dictionary(Of String, List(Of IFCMemConnect))
        For Each map In {first, second, third}
            If map Is Nothing Then Continue For
            For Each pair In map
                For Each conn In pair.Value
                    AppendConnection(merged, pair.Key, conn)
                Next
            Next
        Next
        Return merged
    End Function

    Private Shared Function CopySurfaceViewAnchors(ByVal anchors As SpecialSurfaceViewAnchors, ByVal original As Pat_IFC_Member, ByVal target As Pat_IFC_Member, ByVal mapMember As Func(Of Pat_IFC_Member, Pat_IFC_Member)) As SpecialSurfaceViewAnchors
        Return CloneViewAnchorSet(anchors, original, target, mapMember)
    End Function

    ''' <summary>
    ''' The copy's shared segments are the copies of the original's shared segments.
    ''' </summary>
    Private Shared Sub CopySegmentLinks(ByVal original As Pat_IFC_Member, ByVal target As Pat_IFC_Member, ByVal segmentMap As Dictionary(Of IFCMemberSegment, IFCMemberSegment))
        If original Is Nothing OrElse target Is Nothing OrElse segmentMap Is Nothing Then Exit Sub
        Dim map = Function(s As IFCMemberSegment) If(s IsNot Nothing AndAlso segmentMap.ContainsKey(s), segmentMap(s), s)
        target.StartSharedSegments = If(original.StartSharedSegments, New List(Of IFCMemberSegment)).Select(map).ToList()
        target.EndSharedSegments = If(original.EndSharedSegments, New List(Of IFCMemberSegment)).Select(map).ToList()
    End Sub
#End Region

#Region "Used by the helper classes of Pat_IFC_Member.Closures"
    Private Shared Function GetPanelIDSortKey(ByVal panelID As String) As String
        Return GetNumberSuffixSortKey(panelID)
    End Function

    Private Shared Function GetMemberNumSortKey(ByVal memberNum As String) As String
        Return GetNumberSuffixSortKey(memberNum)
    End Function

    Private Shared Function GetMemberEndKey(ByVal member As Pat_IFC_Member, ByVal isStart As Boolean) As String
        Return GetSideKey(member, isStart)
    End Function

    Private Shared Function IsAffectedBy(ByVal info As CommonPointShift, ByVal member As Pat_IFC_Member) As Boolean
        Return ShiftAffectsMember(info, member)
    End Function

    Private Shared Function IsAffectedBy(ByVal info As CommonPointShift, ByVal members As IEnumerable(Of Pat_IFC_Member)) As Boolean
        Return members IsNot Nothing AndAlso members.Any(Function(m) ShiftAffectsMember(info, m))
    End Function

    Private Shared Function ResolveMappedMember(ByVal member As Pat_IFC_Member, ByVal firstMap As Dictionary(Of Pat_IFC_Member, Pat_IFC_Member), ByVal secondMap As Dictionary(Of Pat_IFC_Member, Pat_IFC_Member)) As Pat_IFC_Member
        If member Is Nothing Then Return Nothing
        Dim mapped As Pat_IFC_Member = Nothing
        If firstMap IsNot Nothing AndAlso firstMap.TryGetValue(member, mapped) Then member = mapped
        If secondMap IsNot Nothing AndAlso secondMap.TryGetValue(member, mapped) Then member = mapped
        Return member
    End Function

    Private Function GetPointAtNode(ByVal member As Pat_IFC_Member, ByVal node As Pat_Node) As Point3
        Return GetMemberNodePosition(member, node)
    End Function

    ''' <summary>
    ''' A neighbour at the node is valid when it has a profile and is not hidden.
    ''' </summary>
    Private Shared Function IsValidNeighborAtNode(ByVal member As Pat_IFC_Member, ByVal members As ObservableCollection(Of Pat_IFC_Member), ByVal node As Pat_Node, ByVal lookup As Func(Of String, IReadOnlyList(Of Pat_IFC_Member))) As Boolean
        Return member IsNot Nothing AndAlso member.DesignGroupData?.TGProfile IsNot Nothing AndAlso Not member.IsHiddenInViewer
    End Function

    ''' <summary>
    ''' Backmark residual at a parameter of the support segment: the front (x, z) distance from the
    ''' segment point to the arm top line, less the backmark expected there (interpolated from the
    ''' first to the second value).
    ''' </summary>
    Private Function TryEvaluateArmTopBackmark(ByVal segment As IFCMemberSegment, ByVal lineStart As Point3, ByVal lineEnd As Point3, ByVal firstValue As Decimal, ByVal secondValue As Decimal, ByVal parameter As Double, ByRef backmark As Double, ByVal armMember As Pat_IFC_Member, ByRef outcome As ArmTopBackmarkEvaluationOutcome) As Boolean
        backmark = Double.NaN
        outcome = ArmTopBackmarkEvaluationOutcome.InvalidMaterialization
        If segment?.StartP Is Nothing OrElse segment.EndP Is Nothing OrElse lineStart Is Nothing OrElse lineEnd Is Nothing Then Return False
        Dim point As Point3 = GetPointAtSegmentFraction(segment, parameter)
        Dim dx As Double = CDbl(lineEnd.x - lineStart.x), dz As Double = CDbl(lineEnd.z - lineStart.z)
        Dim length As Double = Math.Sqrt(dx * dx + dz * dz)
        If length <= 0.000001 Then
            outcome = ArmTopBackmarkEvaluationOutcome.DegenerateFrontProjection
            Return False
        End If
        Dim distance As Double = (dx * CDbl(point.z - lineStart.z) - dz * CDbl(point.x - lineStart.x)) / length
        Dim expected As Double = CDbl(firstValue) + Math.Max(0.0, Math.Min(1.0, parameter)) * CDbl(secondValue - firstValue)
        backmark = distance - expected
        If Not IsFiniteScalar(backmark) Then Return False
        outcome = ArmTopBackmarkEvaluationOutcome.Succeeded
        Return True
    End Function
#End Region

End Class
