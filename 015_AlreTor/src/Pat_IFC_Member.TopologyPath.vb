' Gives a member its geometry helpers and its IFC topology path. The helpers project points onto a
' line offset sideways from an axis, and choose that offset from a segment's flange vectors; every
' step rejects NaN, infinite or near-zero vectors. Initialization resets per-member state and
' builds one segment from the start and end coordinates, plus a one-item ordered traversal over
' it. GetOrderedIFCPath and GetOrderedIFCPathPoints read that path back, rebuilding a default path
' when the stored one no longer matches the segment list. SetUserTopologyPath replaces the path
' and anchors with fresh objects, and CreateTopologyMaterialization builds a detached copy whose
' path is remapped onto cloned segments.
Imports System.Windows.Media.Media3D

Partial Public Class Pat_IFC_Member
    Inherits Pat_Member

#Region "Variables"

    ''' <summary>
    ''' These three working lists are never copied: CreateTopologyMaterialization sets each to
    ''' Nothing on the copy.
    ''' </summary>
    Private GE_ConnectNodeIndex As List(Of Integer)
    Private GF_MemberSegment As List(Of IFCMemberSegment)
    Private GI_BracingIntersectionWorkingpoints As List(Of Integer)

    Private GG_LegMemberSegment As List(Of IFCMemberSegment)
    Private GJ_LegIntersectionPoints As List(Of Point3)

    ''' <summary>
    ''' All three working leg member references are reset to Nothing on a materialized copy, so a
    ''' copy never points at its source's working members.
    ''' </summary>
    Private offsetWorkingLegMember As Pat_IFC_Member
    Private originalWorkingLegMember As Pat_IFC_Member
    Private bottomWorkingLegMember As Pat_IFC_Member


#End Region

#Region "Methods"

    ''' <summary>
    ''' Projects the target onto the infinite line through start and end, with no clamping to the
    ''' ends, then shifts the result by the offset distance along the part of the offset direction
    ''' that is perpendicular to the axis. Example: line (0,0,0)-(10,0,0), direction (1,1,0),
    ''' distance 5, target (3,4,7) gives axis (1,0,0), perpendicular (0,1,0), axial distance 3,
    ''' result (3,5,0).
    ''' </summary>
    Public Shared Function TryProjectPointToOffsetLine(_TargetPoint As Point3,
                                                       _LineStart As Point3,
                                                       _LineEnd As Point3,
                                                       _OffsetDirection As Vector3D,
                                                       _OffsetDistance As Decimal,
                                                       ByRef _ProjectedPoint As Point3) As Boolean

        ' Cleared first so that every False return leaves the output as Nothing.
        _ProjectedPoint = Nothing

        If _TargetPoint Is Nothing OrElse
           _LineStart Is Nothing OrElse
           _LineEnd Is Nothing OrElse
           Not IsFiniteVector(_OffsetDirection) Then
            Return False
        End If

        Dim _AxisDirection As Vector3D = _LineEnd - _LineStart

        ' A zero-length line has no axis. Tolerance is compared with the squared length, not the
        ' length.
        If Not IsFiniteVector(_AxisDirection) OrElse _AxisDirection.LengthSquared < Tolerance Then
            Return False
        End If

        _AxisDirection.Normalize()

        ' Removes the axial component of the offset direction. An offset parallel to the axis
        ' leaves nothing here, and the check below returns False.
        Dim _OffsetPerpendicular As Vector3D = _OffsetDirection - Vector3D.DotProduct(_OffsetDirection, _AxisDirection) * _AxisDirection

        If Not IsFiniteVector(_OffsetPerpendicular) OrElse _OffsetPerpendicular.LengthSquared < Tolerance Then
            Return False
        End If

        _OffsetPerpendicular.Normalize()

        ' Signed distance along the unit axis; it is negative when the target lies behind the
        ' start point.
        Dim _AxialDistance As Double = Vector3D.DotProduct(_TargetPoint - _LineStart, _AxisDirection)
        ' The Decimal inputs are converted to Double for the vector arithmetic, and CDec converts
        ' the result back when the point is built.
        Dim _OffsetDistanceValue As Double = Convert.ToDouble(_OffsetDistance)
        Dim _X As Double = Convert.ToDouble(_LineStart.X) + _AxisDirection.X * _AxialDistance + _OffsetPerpendicular.X * _OffsetDistanceValue
        Dim _Y As Double = Convert.ToDouble(_LineStart.Y) + _AxisDirection.Y * _AxialDistance + _OffsetPerpendicular.Y * _OffsetDistanceValue
        Dim _Z As Double = Convert.ToDouble(_LineStart.Z) + _AxisDirection.Z * _AxialDistance + _OffsetPerpendicular.Z * _OffsetDistanceValue

        If Not IsFiniteScalar(_X) OrElse
           Not IsFiniteScalar(_Y) OrElse
           Not IsFiniteScalar(_Z) Then
            Return False
        End If

        _ProjectedPoint = New Point3(CDec(_X), CDec(_Y), CDec(_Z), Params.Delimiter)
        Return True

    End Function

    ''' <summary>
    ''' Picks the first usable flange vector in the order E, A, B and makes it a unit vector
    ''' perpendicular to the segment axis. If all three are zero or non-finite,
    ''' GetPerpendicularUnitVector falls back to a global axis, so the result can still be valid.
    ''' </summary>
    Private Shared Function TryGetOffsetDirection(_Segment As IFCMemberSegment,
                                                  ByRef _OffsetDirection As Vector3D) As Boolean

        _OffsetDirection = Nothing

        If _Segment Is Nothing OrElse _Segment.StartP Is Nothing OrElse _Segment.EndP Is Nothing Then
            Return False
        End If

        Dim _AxisDirection As Vector3D = _Segment.EndP - _Segment.StartP

        If Not IsFiniteVector(_AxisDirection) OrElse _AxisDirection.LengthSquared < Tolerance Then
            Return False
        End If

        _AxisDirection.Normalize()

        Dim _SourceDirection As Vector3D = _Segment.FlangeE_DirVector

        If Not IsFiniteVector(_SourceDirection) OrElse _SourceDirection.LengthSquared < Tolerance Then
            _SourceDirection = _Segment.FlangeA_DirVector
        End If

        If Not IsFiniteVector(_SourceDirection) OrElse _SourceDirection.LengthSquared < Tolerance Then
            _SourceDirection = _Segment.FlangeB_DirVector
        End If

        ' The axis passed here is already normalized, which the projection inside
        ' GetPerpendicularUnitVector needs.
        _OffsetDirection = GetPerpendicularUnitVector(_SourceDirection, _AxisDirection)
        Return IsFiniteVector(_OffsetDirection) AndAlso _OffsetDirection.LengthSquared >= Tolerance

    End Function

    ''' <summary>
    ''' Assumes _Axis is a unit vector, because subtracting dot times axis removes the axial part
    ''' only for unit length. A non-finite preferred vector becomes the zero Vector3D and so takes
    ''' the fallback path.
    ''' </summary>
    Private Shared Function GetPerpendicularUnitVector(_Preferred As Vector3D,
                                                       _Axis As Vector3D) As Vector3D

        If Not IsFiniteVector(_Axis) Then
            ' Vector3D is a structure, so Nothing here returns the zero vector, and callers'
            ' length checks reject it.
            Return Nothing
        End If

        Dim _ReferenceDirection As Vector3D = If(IsFiniteVector(_Preferred), _Preferred, Nothing)

        If _ReferenceDirection.LengthSquared < Tolerance Then
            ' Fallback reference: world Y when the axis lies along X, otherwise world X. Either is
            ' far from parallel to the axis.
            _ReferenceDirection = If(Math.Abs(_Axis.Y) < 0.000001 AndAlso Math.Abs(_Axis.Z) < 0.000001,
                                     New Vector3D(0, 1, 0),
                                     New Vector3D(1, 0, 0))
        End If

        _ReferenceDirection = _ReferenceDirection - Vector3D.DotProduct(_ReferenceDirection, _Axis) * _Axis

        If Not IsFiniteVector(_ReferenceDirection) OrElse _ReferenceDirection.LengthSquared < Tolerance Then
            ' A preferred vector parallel to the axis projects to zero, so the global fallback is
            ' applied and projected again. Example: axis (0,0,1), preferred (0,0,2) projects to
            ' zero, and X (1,0,0) survives unchanged.
            _ReferenceDirection = If(Math.Abs(_Axis.Y) < 0.000001 AndAlso Math.Abs(_Axis.Z) < 0.000001,
                                     New Vector3D(0, 1, 0),
                                     New Vector3D(1, 0, 0))
            _ReferenceDirection = _ReferenceDirection - Vector3D.DotProduct(_ReferenceDirection, _Axis) * _Axis
        End If

        ' Only a non-degenerate result is normalized; a degenerate one is returned as is, and
        ' TryGetOffsetDirection's length check rejects it.
        If IsFiniteVector(_ReferenceDirection) AndAlso _ReferenceDirection.LengthSquared >= Tolerance Then
            _ReferenceDirection.Normalize()
        End If

        Return _ReferenceDirection

    End Function

    ''' <summary>
    ''' A vector is finite only if every component is neither NaN nor positive or negative infinity.
    ''' </summary>
    Private Shared Function IsFiniteVector(_Vector As Vector3D) As Boolean
        Return IsFiniteScalar(_Vector.X) AndAlso IsFiniteScalar(_Vector.Y) AndAlso IsFiniteScalar(_Vector.Z)
    End Function

    Private Shared Function IsFiniteScalar(_Value As Double) As Boolean
        Return Not [Double].IsNaN(_Value) AndAlso Not [Double].IsInfinity(_Value)
    End Function

    '*****20220126 - Define warning msg if IFCposSlopeAngleCheck fail
    Private Field_ArmTopBackmarkAlignmentWarning As String

    ''' <summary>
    '''  Define warning msg if IFCposSlopeAngleCheck fail
    ''' </summary>
    Friend Property ArmTopBackmarkAlignmentWarning As String
        Set(value As String)
            ' Nothing is stored as Params.Delimiter, so the getter never returns Nothing after a
            ' set.
            Dim _Value As String = If(value, Params.Delimiter)

            ' Ordinal comparison; an unchanged value returns before PropertyChanged is raised.
            If String.Equals(Field_ArmTopBackmarkAlignmentWarning, _Value, StringComparison.Ordinal) Then Return

            Field_ArmTopBackmarkAlignmentWarning = _Value
            OnPropertyChanged(NameOf(ArmTopBackmarkAlignmentWarning))
        End Set
        Get
            Return Field_ArmTopBackmarkAlignmentWarning
        End Get
    End Property

    ''' <summary>
    ''' New Initialization routine perform common task as new member object is created, so there is No use of 'external' initialization
    ''' </summary>
    Friend Sub Initialization()

        '20220203 - Reset property from here
        ArmTopBackmarkAlignmentWarning = Params.Delimiter

        '***160822-Erase Identity of parentgroup when new member initialize
        SetLogicalGeometryOwner(Nothing)

        ' Fresh empty lists, so connections recorded earlier are not kept.
        StartIFCMemConnect = New List(Of IFCMemConnect)
        EndIFCMemConnect = New List(Of IFCMemConnect)

        '***20211208 - Before the Leg IFCMemberSegment is generated, build-up the leg direction vector; use in leg's segment generation
        If MClass.Contains(Params.Leg_Name) Then
            ' Both branches must run before the segment below is built, because it reads StartX
            ' through EndZ.
            Me.UpdateLegMemberDirVector()
        Else
            Me.SetDefaultPoints()
        End If

        '***20211115 - Create the new IFCSegments holdings - To enable creation of the SegmentTraversal series
        Me.IFCSegments = New List(Of IFCMemberSegment) From {
            New IFCMemberSegment(Me, New Point3(StartX, StartY, StartZ, Params.Delimiter), New Point3(EndX, EndY, EndZ, Params.Delimiter), Nothing)
        }
        ' One unreversed traversal per segment, which keeps the count and membership check in
        ' GetOrderedIFCPath satisfied.
        Me.IFCOrderedPath = Me.IFCSegments.Select(Function(_Segment) New IFCMemberSegmentTraversal(_Segment)).ToList
        Me.IFCConnectionAnchors = New List(Of IFCMemberConnectionAnchor)
        ' The default single-segment path does not count as a user topology path.
        Me.HasUserTopologyPath = False

        Already_Start_CommonPoint_Offset_Included = False
        Already_End_CommonPoint_Offset_Included = False
        Already_Start_Used_In_2BraceConnection = False
        Already_End_Used_In_2BraceConnection = False

        StartBraceCommonWorkingPoint = Nothing
        EndBraceCommonWorkingPoint = Nothing
        ClearPendingCommonPointBackmarkOffsets()

        Already_Used_In_TipConnection = False

        CommonArmBotMem = Nothing

        '01022017 - Use to avoid RIDT reassignment member slopeAngle
        If Me.MClass <> Params.Diagonal_Name Then
            ' Diagonal members keep whatever CanReAssignSlopeAngle already held; every other class
            ' is reset to True.
            CanReAssignSlopeAngle = True
        End If

        ' The AS and AE coordinates are zeroed together with the applied offsets below.
        ASX = 0 : ASY = 0 : ASZ = 0
        AEX = 0 : AEY = 0 : AEZ = 0

        AppliedThicknessOffset = 0
        AppliedStartThicknessOffset = 0
        AppliedEndThicknessOffset = 0

        AppliedStartVerticalOffset = 0
        AppliedEndVerticalOffset = 0

        OrientationV = Nothing

    End Sub

    ''' <summary>
    ''' Returns clones of the stored path only when it has exactly one item per entry in IFCSegments
    ''' and each item refers to a segment still in that list. Otherwise it builds one unreversed
    ''' traversal per non-null segment. Example: three segments with a stored path of two items
    ''' gives the three-item default.
    ''' </summary>
    Public Function GetOrderedIFCPath() As List(Of IFCMemberSegmentTraversal)

        If IFCOrderedPath IsNot Nothing Then
            '20220305 - If number of segments as element in traversal path doesn't match
            If IFCOrderedPath.Count = If(IFCSegments Is Nothing, 0, IFCSegments.Count) AndAlso
                    IFCOrderedPath.All(Function(_PathItem) _PathItem IsNot Nothing AndAlso _PathItem.Segment IsNot Nothing AndAlso IFCSegments.Contains(_PathItem.Segment)) Then
                ' Cloning each item means callers change copies, not the stored path items.
                Return IFCOrderedPath.Select(Function(_PathItem) _PathItem.Clone).ToList
            End If
        End If

        '***20211118 - If it is any default case then convert it to the ordered traversal path
        Return If(IFCSegments Is Nothing,
                  New List(Of IFCMemberSegmentTraversal),
                  IFCSegments.Where(Function(_Segment) _Segment IsNot Nothing).Select(Function(_Segment) New IFCMemberSegmentTraversal(_Segment)).ToList)

    End Function

    ''' <summary>
    ''' Chains the ordered path into a polyline, returning n+1 points for n traversals. Example: A
    ''' (0→5) then B (5→9) gives 0, 5, 9. An empty path gives an empty list.
    ''' </summary>
    Public Function GetOrderedIFCPathPoints() As List(Of Point3)

        Dim _ConcatenatedPoints As New List(Of Point3)

        For Each _PathItem In GetOrderedIFCPath()
            Dim _StartPoint As Point3 = _PathItem.GetStartPoint()
            Dim _EndPoint As Point3 = _PathItem.GetEndPoint()

            ' Any traversal without both ends makes the whole result empty rather than partial.
            If _StartPoint Is Nothing OrElse _EndPoint Is Nothing Then
                Return New List(Of Point3)
            End If

            If Not _ConcatenatedPoints.Any() Then
                _ConcatenatedPoints.Add(New Point3(_StartPoint))
            ElseIf Not _ConcatenatedPoints.Last.Equals(_StartPoint) Then
                Return New List(Of Point3)
            End If

            ' Points are copied, so changing the returned list leaves the segments' points
            ' untouched.
            _ConcatenatedPoints.Add(New Point3(_EndPoint))
        Next

        Return _ConcatenatedPoints

    End Function

    ''' <summary>
    ''' Nothing inputs are treated as empty and null items are dropped. New traversal and anchor
    ''' objects are built, but they still point at the same segments and source members. If a
    ''' segment is not in IFCSegments, GetOrderedIFCPath will later ignore this path and rebuild the
    ''' default.
    ''' </summary>
    Public Sub SetUserTopologyPath(_OrderedPath As IEnumerable(Of IFCMemberSegmentTraversal),
                                   _ConnectionAnchors As IEnumerable(Of IFCMemberConnectionAnchor))

        Me.IFCOrderedPath = (If(_OrderedPath, Enumerable.Empty(Of IFCMemberSegmentTraversal))).Where(Function(_PathItem) _PathItem IsNot Nothing AndAlso _PathItem.Segment IsNot Nothing).Select(Function(_PathItem) New IFCMemberSegmentTraversal(_PathItem.Segment, _PathItem.IsReversed)).ToList
        Me.IFCConnectionAnchors = (If(_ConnectionAnchors, Enumerable.Empty(Of IFCMemberConnectionAnchor))).Where(Function(_Anchor) _Anchor IsNot Nothing).Select(Function(_Anchor) New IFCMemberConnectionAnchor(_Anchor.SourceMember, _Anchor.AnchorID, _Anchor.SegmentIndex, _Anchor.MemberPoint)).ToList
        ' True only when at least one path item survives the filtering.
        Me.HasUserTopologyPath = Me.IFCOrderedPath.Any()

    End Sub

    ''' <summary>
    ''' MemberwiseClone gives a shallow copy. The lines below then replace each shared reference
    ''' with a clone, a fresh collection or Nothing, so the copy can be edited without touching the
    ''' source.
    ''' </summary>
    Public Function CreateTopologyMaterialization() As Pat_IFC_Member

        Dim _Materialized As Pat_IFC_Member = DirectCast(MemberwiseClone(), Pat_IFC_Member)

        ' Dropping the event delegate keeps the source's subscribers from receiving the copy's
        ' notifications.
        _Materialized.PropertyChangedEvent = Nothing
        _Materialized.StartNode = CloneNodeIfAny(StartNode)
        _Materialized.EndNode = CloneNodeIfAny(EndNode)
        _Materialized.CrossP1 = CloneNodeIfAny(CrossP1)
        _Materialized.CrossP2 = CloneNodeIfAny(CrossP2)
        _Materialized.PG_StartNode = CloneNodeIfAny(PG_StartNode)
        _Materialized.PG_EndNode = CloneNodeIfAny(PG_EndNode)

        ' An absent node array becomes an empty array on the copy, not Nothing.
        _Materialized.OrderNodesArray = (If(OrderNodesArray, Array.Empty(Of Pat_Node))).Select(Function(_Node) CloneNodeIfAny(_Node)).ToArray

        _Materialized.SubMembers = If(SubMembers Is Nothing, Nothing, SubMembers.Select(Function(_SubMember) _SubMember.Clone()).ToList)

        _Materialized.DesignGroupData = If(DesignGroupData Is Nothing, Nothing, DesignGroupData.Clone)
        _Materialized.KL_R_Profile = If(KL_R_Profile Is Nothing, Nothing, KL_R_Profile.Clone)

        _Materialized.StartIFCMemConnect = CloneIFCMemConnectCollection(StartIFCMemConnect)
        _Materialized.EndIFCMemConnect = CloneIFCMemConnectCollection(EndIFCMemConnect)
        _Materialized.PrimStartConnBeamID = If(PrimStartConnBeamID Is Nothing, Nothing, PrimStartConnBeamID.Clone)
        _Materialized.PrimEndConnBeamID = If(PrimEndConnBeamID Is Nothing, Nothing, PrimEndConnBeamID.Clone)
        _Materialized.SecStartConnBeamIDs = CloneIFCMemConnectCollection(SecStartConnBeamIDs)
        _Materialized.SecEndConnBeamIDs = CloneIFCMemConnectCollection(SecEndConnBeamIDs)

        _Materialized.StartBraceCommonWorkingPoint = If(StartBraceCommonWorkingPoint Is Nothing, Nothing, New Point3(StartBraceCommonWorkingPoint))
        _Materialized.EndBraceCommonWorkingPoint = If(EndBraceCommonWorkingPoint Is Nothing, Nothing, New Point3(EndBraceCommonWorkingPoint))

        _Materialized.UI_FlangeDirectionList = New ObjectModel.ObservableCollection(Of String)(If(UI_FlangeDirectionList, New ObjectModel.ObservableCollection(Of String)))
        _Materialized.ConnectionIdentifiers = New ArrayList(If(ConnectionIdentifiers, New ArrayList))
        ' These references are reset rather than copied.
        _Materialized.TeklaBeamObj = Nothing

        _Materialized.OffsetMem = Nothing
        _Materialized.CommonArmBotMem = Nothing

        _Materialized.offsetWorkingLegMember = Nothing
        _Materialized.GE_ConnectNodeIndex = Nothing
        _Materialized.GF_MemberSegment = Nothing
        _Materialized.GI_BracingIntersectionWorkingpoints = Nothing
        _Materialized.GG_LegMemberSegment = Nothing
        _Materialized.GJ_LegIntersectionPoints = Nothing
        _Materialized.originalWorkingLegMember = Nothing
        _Materialized.bottomWorkingLegMember = Nothing

        ' Maps each original segment to its clone, so the path items below can be redirected to
        ' the copy's own segments.
        Dim _SegmentMap As Dictionary(Of IFCMemberSegment, IFCMemberSegment) = New Dictionary(Of IFCMemberSegment, IFCMemberSegment)()
        _Materialized.IFCSegments = New List(Of IFCMemberSegment)()

        For Each _Segment In If(IFCSegments, New List(Of IFCMemberSegment))
            If _Segment Is Nothing Then Continue For

            Dim _ClonedSegment As IFCMemberSegment = _Segment.CloneForTopologyParent(_Materialized)
            _Materialized.IFCSegments.Add(_ClonedSegment)
            ' Dictionary.Add throws ArgumentException if the same segment object appears twice in
            ' IFCSegments.
            _SegmentMap.Add(_Segment, _ClonedSegment)
        Next

        _Materialized.IFCOrderedPath = New List(Of IFCMemberSegmentTraversal)()

        ' Read through GetOrderedIFCPath, so a stale stored path is replaced by the default order;
        ' items whose segment has no clone are dropped.
        For Each _PathItem In GetOrderedIFCPath()
            Dim _ClonedSegment As IFCMemberSegment = Nothing
            If _PathItem?.Segment IsNot Nothing AndAlso _SegmentMap.TryGetValue(_PathItem.Segment, _ClonedSegment) Then
                _Materialized.IFCOrderedPath.Add(New IFCMemberSegmentTraversal(_ClonedSegment, _PathItem.IsReversed))
            End If
        Next

        ' Anchors are rebuilt as new objects but still refer to the same source members.
        _Materialized.IFCConnectionAnchors = If(IFCConnectionAnchors, New List(Of IFCMemberConnectionAnchor)).Where(Function(_Anchor) _Anchor IsNot Nothing).Select(Function(_Anchor) New IFCMemberConnectionAnchor(_Anchor.SourceMember, _Anchor.AnchorID, _Anchor.SegmentIndex, _Anchor.MemberPoint)).ToList
        ' A new list, so adding IDs to the copy does not change the source's list.
        _Materialized.TopologySourceMemberIDs = (If(TopologySourceMemberIDs, New List(Of String))).ToList

        Return _Materialized

    End Function

    ''' <summary>
    ''' Keeps Nothing as Nothing; otherwise it returns the node's Clone.
    ''' </summary>
    Private Shared Function CloneNodeIfAny(_Node As Pat_Node) As Pat_Node

        Return If(_Node Is Nothing, Nothing, _Node.Clone())
    End Function

    ''' <summary>
    ''' A Nothing collection yields an empty list, and null entries are dropped before cloning.
    ''' </summary>
    Private Shared Function CloneIFCMemConnectCollection(_Connections As IEnumerable(Of IFCMemConnect)) As List(Of IFCMemConnect)

        Return (If(_Connections, Enumerable.Empty(Of IFCMemConnect))).Where(Function(_Conn) _Conn IsNot Nothing) _
            .Select(Function(_Conn) _Conn.Clone()).ToList()
    End Function
#End Region

End Class
