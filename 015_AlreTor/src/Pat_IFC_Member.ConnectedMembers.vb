' Works out which tower members meet this member at each end node and records them as one primary
' and a list of secondary connections, adding entries to a brace connection dictionary keyed by
' node. It also keeps the member's endpoint fields, its segment polyline and its logical geometry
' up to date, and aligns an ArmTop backmark to a support member. The endpoint fields StartX to
' EndZ hold node coordinates multiplied by 1000, and the endpoint edits here end in
' SyncMemberFromEndpoints so the direction vector and flange orientation follow. SetIFCSegments
' builds the segment chain and keeps a snapshot of it, and GetEffectiveLogicalGeometry applies the
' stored logical point indexes only while that snapshot still holds the same segment objects.
' Logical geometry may also be handed to another member through an owner chain that is followed
' with cycle protection.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Media.Media3D
Imports Syleza_wrapper
Imports Tekla.Structures.Model

Partial Public Class Pat_IFC_Member
    Inherits Pat_Member
    Implements IDisposable
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Endpoints in the same scaled units as StartX to EndZ, rebuilt in SetDefaultPoints.
    ''' </summary>
    Private LocalStartPoint As Point3
    Private LocalEndPoint As Point3
    ''' <summary>
    ''' Indexes into the point chain that GetEffectiveLogicalGeometry returns; used only while
    ''' BaseLogicalSegs still matches IFCSegments.
    ''' </summary>
    Private LogicalPointIndexes As List(Of Integer)
    ''' <summary>
    ''' Snapshot of the segment list taken when logical indexes were supplied, compared by reference
    ''' to tell whether IFCSegments has been replaced since.
    ''' </summary>
    Private BaseLogicalSegs As List(Of IFCMemberSegment)
    Private ResolvedLogicalPointIndexes As List(Of Integer)
    Private ResolvedLogicalSegs As List(Of IFCMemberSegment)
    ''' <summary>
    ''' Explicit logical polyline; when it has at least two points it takes priority over segments
    ''' and indexes.
    ''' </summary>
    Private ComponentLogicalGeometry As List(Of Point3)
    ''' <summary>
    ''' Another member whose logical geometry stands in for this one; never set to Me.
    ''' </summary>
    Private LogicalGeometryOwner As Pat_IFC_Member
    Private DefSlopeChangeOffset As Decimal
    Private DefPrimeMemOffset As Decimal
    Private SlopeChange_DefBaseMem As Pat_IFC_Member
    Private PrimeMem_DefBaseMem As Pat_IFC_Member
    Private DefSlopeChangeSide As Boolean
    Private BaseMemSide As Boolean
    ''' <summary>
    ''' Distance allowed between the ArmTop start and its projection onto a support segment.
    ''' </summary>
    Private Const BackmarkAlignmentPointTolerance As Double = 0.001
    ''' <summary>
    ''' Squared lengths at or below this mark a support segment as degenerate, so it is skipped.
    ''' </summary>
    Private Const BackmarkAlignmentComparisonEpsilon As Double = 0.000000000001

    ''' <summary>
    ''' Chooses which connection dictionary this member feeds: transverse members use the
    ''' horizontal-brace dictionary, members whose surface lacks the broken marker use none,
    ''' horizontal or drag-panel members use the leg dictionary and diagonals the diagonal one.
    ''' </summary>
    Private Function GetConnectionCache(_LegCache As Dictionary(Of String, List(Of IFCMemConnect)), _DiaCache As Dictionary(Of String, List(Of IFCMemConnect)), _HBraceCache As Dictionary(Of String, List(Of IFCMemConnect))) As Dictionary(Of String, List(Of IFCMemConnect))
        If Surface = Pat_IFC_Member_MemOrientation.Transverse Then
            Return _HBraceCache
        End If

        ' InStr returns 0 when the marker does not occur in Surface, so only broken-surface
        ' members go on to the direction checks.
        If InStr(Surface, Pat_IFC_Member_MemOrientation.Broken) = 0 Then
            Return Nothing
        End If

        If MemDirection = Pat_IFC_Member_MemOrientation.Horizontal Or PanelID.Contains(Pat_IFC_Member_MemOrientation.Drag) Or PanelID.Contains(Pat_IFC_Member_MemOrientation.Drag) Then
            Return _LegCache
        Else
            If MemDirection = Pat_IFC_Member_MemOrientation.Diagonal Then Return _DiaCache
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Filters a node's connection list down to members that really meet at that node, resolving
    ''' each connection to a member by panel and member number unless a resolver is given. Returns
    ''' an empty list when either the list or the node is Nothing.
    ''' </summary>
    Private Function GetConnectionsWithMembers(_Members As ObservableCollection(Of Pat_IFC_Member), _ConnBeamList As List(Of IFCMemConnect), _ConnMemNode As Pat_Node, Optional _ResolveConnMember As Func(Of IFCMemConnect, Pat_IFC_Member) = Nothing) As List(Of IFCMemConnect)
        Dim ReturnMembers As New List(Of IFCMemConnect)
        If _ConnBeamList Is Nothing OrElse _ConnMemNode Is Nothing Then Return ReturnMembers
        ' Worked out once, because the skip rule below depends on whether this member itself owns
        ' the node.
        Dim RefMemberHasNode As Boolean = HasMemberNode(_ConnMemNode)
        For Each _conn In _ConnBeamList
            If _conn Is Nothing Then Continue For
            ' A resolver lets the caller use its own lookup instead of a linear search of
            ' _Members.
            Dim _IFCMem As Pat_IFC_Member = If(_ResolveConnMember Is Nothing, _Members.FirstOrDefault(Function(C) C.PanelID = _conn.PanelID AndAlso C.MemberNum = _conn.MemberID), _ResolveConnMember(_conn))
            If _IFCMem Is Nothing OrElse _IFCMem.PG_StartNode Is Nothing OrElse _IFCMem.PG_EndNode Is Nothing Then Continue For
            ' When this member does not own the node but the candidate does, the candidate is left
            ' out.
            If Not RefMemberHasNode AndAlso _IFCMem.HasMemberNode(_ConnMemNode) Then Continue For
            ' A connection without its own surface takes the surface of the member it points to.
            Dim ConnectSurface As String = If(_conn.Surface, _IFCMem.Surface)
            'Here a transverse brace is seen as a connection between Braces.
            If Surface = Pat_IFC_Member_MemOrientation.Transverse AndAlso InStr(_conn.MClass, Pat_Member_MemberClass.MemberClass_Brace) > 0 Then Continue For
            ' Connections on a different surface than this member are dropped.
            If SameMemSurface(ConnectSurface, Surface) = False Then
                Continue For
            End If
            ' Node matching uses a tolerance of 0.00002 in node units, so near-coincident ends
            ' still count as meeting.
            If _IFCMem.PG_StartNode.IsEqual(_ConnMemNode, 0.00002D) OrElse _IFCMem.PG_EndNode.IsEqual(_ConnMemNode, 0.00002D) Then
                ' A back-to-back partner at the same node is not treated as a connection.
                If IsBackToBackPair(_IFCMem, _ConnMemNode) Then Continue For
                ReturnMembers.Add(_conn)
            End If
        Next
        Return ReturnMembers
    End Function

    ''' <summary>
    ''' Convenience entry point: snapshots the members into a list, builds a resolver that matches
    ''' PanelID and MemberNum, and passes no owner-panel resolver.
    ''' </summary>
    Public Sub GetConnectedMembers(TowerIFCMembers As ObservableCollection(Of Pat_IFC_Member), ByRef _TranBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)), ByRef _LongBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)), ByRef _DiaBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)))
        If TowerIFCMembers Is Nothing Then Exit Sub
        Dim _AllObjMems As List(Of Pat_IFC_Member) = TowerIFCMembers.ToList()
        GetConnectedMembers(TowerIFCMembers, _AllObjMems, Function(_ConnMem) If(_ConnMem Is Nothing, Nothing, _AllObjMems.FirstOrDefault(Function(C) C.PanelID = _ConnMem.PanelID AndAlso C.MemberNum = _ConnMem.MemberID)), Nothing, _TranBraceConnDict, _LongBraceConnDict, _DiaBraceConnDict)
    End Sub

    ''' <summary>
    ''' For each end node, narrows the candidate connections, picks a primary connection and the
    ''' secondaries related to it, and appends this member and qualifying secondaries to the
    ''' dictionary chosen by GetConnectionCache. The dictionaries are changed in place, so the
    ''' caller sees the new entries.
    ''' </summary>
    Friend Sub GetConnectedMembers(TowerIFCMembers As ObservableCollection(Of Pat_IFC_Member), _AllObjMems As List(Of Pat_IFC_Member), _ResolveConnMember As Func(Of IFCMemConnect, Pat_IFC_Member), _ResolveOwnerPanelMembers As Func(Of String, IReadOnlyList(Of Pat_IFC_Member)), ByRef _TranBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)), ByRef _LongBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)), ByRef _DiaBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)))
        If TowerIFCMembers Is Nothing OrElse _AllObjMems Is Nothing Then Exit Sub

        If _ResolveConnMember Is Nothing Then
            ' Same lookup as the public overload, so a Nothing resolver still works.
            _ResolveConnMember = Function(_ConnMem) If(_ConnMem Is Nothing, Nothing, _AllObjMems.FirstOrDefault(Function(C) C.PanelID = _ConnMem.PanelID AndAlso C.MemberNum = _ConnMem.MemberID))
        End If

        'Action: Set primary and Secondary Connect member collection
        Dim TranBraceMembers = GetConnectionCache(_LongBraceConnDict, _DiaBraceConnDict, _TranBraceConnDict)
        ' Both primaries and the start secondaries are cleared first, so an end with no
        ' connections keeps no stale result from an earlier call.
        PrimStartConnBeamID = Nothing
        PrimEndConnBeamID = Nothing
        SecStartConnBeamIDs = New List(Of IFCMemConnect)
        If StartIFCMemConnect.Any() Then
            Dim _SearchConns As List(Of IFCMemConnect) = StartIFCMemConnect
            ' A preferred primary, if any, becomes the only candidate; otherwise the fallback
            ' keeps connections on this member's panel, with a Nothing panel ID read as LocalPoint
            ' on both sides.
            Dim _PreferredPrimaryConn = GetPreferredPrimaryConnection(True)
            If _PreferredPrimaryConn IsNot Nothing Then
                _SearchConns = New List(Of IFCMemConnect) From {_PreferredPrimaryConn}
            ElseIf RequiresUnassignedNodeCollectionFallback(Me, TowerIFCMembers, PG_StartNode, _ResolveOwnerPanelMembers) Then
                _SearchConns = StartIFCMemConnect.Where(Function(_Conn) _Conn IsNot Nothing AndAlso String.Equals(If(_Conn.PanelID, Pat_IFC_Member_MemOrientation.LocalPoint), If(PanelID, Pat_IFC_Member_MemOrientation.LocalPoint))).ToList()
            End If
            ' Secondary candidates are gathered from the same narrowed list before the primary is
            ' chosen; GetRelatedSecondaryConnects then keeps those that relate to that primary.
            Dim StartSecondaryConnOb = GetConnectionsWithMembers(TowerIFCMembers, _SearchConns, PG_StartNode, _ResolveConnMember)

            PrimStartConnBeamID = GetPrimaryConnection(_AllObjMems, _SearchConns, PG_StartNode, _ResolveConnMember)
            If PrimStartConnBeamID IsNot Nothing Then
                SecStartConnBeamIDs = GetRelatedSecondaryConnects(MClass, StartSecondaryConnOb, PrimStartConnBeamID)
                ' All entries for this end share one key built from the node, so every member
                ' meeting there lands in the same list.
                Dim _nodekey As String = GetConnectionNodeKey(PG_StartNode)
                If TranBraceMembers IsNot Nothing Then
                    Dim _Toreturn As New IFCMemConnect(PanelID, MemberNum, MClass, Surface)
                    'This adds the primary connection BRACE
                    AppendConnection(TranBraceMembers, _nodekey, _Toreturn)
                End If

                For Each conn In SecStartConnBeamIDs
                    Dim _connMem = _ResolveConnMember(conn)
                    ' A secondary is added to the brace dictionary only when it connects to a
                    ' support member at this node.
                    If TranBraceMembers IsNot Nothing AndAlso ConnectsToSupportMemberRef(Me, _connMem, PG_StartNode) Then
                        'Check and update transverse brace dictionary
                        AppendConnection(TranBraceMembers, _nodekey, conn)
                    End If
                Next
            End If
        End If

        ' The end block mirrors the start block step for step; changes to one usually need the
        ' same change in the other.
        SecEndConnBeamIDs = New List(Of IFCMemConnect)
        If EndIFCMemConnect.Any() Then
            Dim _SearchConns As List(Of IFCMemConnect) = EndIFCMemConnect
            Dim _PreferredPrimaryConn = GetPreferredPrimaryConnection(False)
            If _PreferredPrimaryConn IsNot Nothing Then
                _SearchConns = New List(Of IFCMemConnect) From {_PreferredPrimaryConn}
            ElseIf RequiresUnassignedNodeCollectionFallback(Me, TowerIFCMembers, PG_EndNode, _ResolveOwnerPanelMembers) Then
                _SearchConns = EndIFCMemConnect.Where(Function(C) C IsNot Nothing AndAlso String.Equals(If(C.PanelID, Pat_IFC_Member_MemOrientation.LocalPoint), If(PanelID, Pat_IFC_Member_MemOrientation.LocalPoint))).ToList()
            End If
            Dim EndSecondaryConnOb = GetConnectionsWithMembers(TowerIFCMembers, _SearchConns, PG_EndNode, _ResolveConnMember)
            PrimEndConnBeamID = GetPrimaryConnection(_AllObjMems, _SearchConns, PG_EndNode, _ResolveConnMember)
            If PrimEndConnBeamID IsNot Nothing Then
                SecEndConnBeamIDs = GetRelatedSecondaryConnects(MClass, EndSecondaryConnOb, PrimEndConnBeamID)
                Dim _nodekey As String = GetConnectionNodeKey(PG_EndNode)
                If TranBraceMembers IsNot Nothing Then
                    Dim _Toreturn As New IFCMemConnect(PanelID, MemberNum, MClass, Surface)
                    'This adds the primary connection BRACE
                    AppendConnection(TranBraceMembers, _nodekey, _Toreturn)
                End If

                For Each conn In SecEndConnBeamIDs
                    Dim _connMem = _ResolveConnMember(conn)
                    If TranBraceMembers IsNot Nothing AndAlso ConnectsToSupportMemberRef(Me, _connMem, PG_EndNode) Then
                        'Check and update transverse brace dictionary
                        AppendConnection(TranBraceMembers, _nodekey, conn)
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves the start or end point along the member line so that its Z changes by ZOffset.
    ''' Example: base (0,0,0), far point (300,0,400), ZOffset 100: length 500, needed length 125,
    ''' unit vector (0.6,0,0.8), offsets (75,0,100), so the start becomes (75,0,100).
    ''' </summary>
    Public Sub Point_On_Line_By_ZOffset(ZOffset As Double, _Side As String, Optional SlopeChangeNode As Pat_Node = Nothing)
        'UsingOFFSETdistance

        Dim _TrX As Double
        Dim _TrY As Double
        Dim _TrZ As Double

        Dim _BaseX As Double
        Dim _BaseY As Double
        Dim _BaseZ As Double


        ' On a leg slope change the line runs between the stored slope-change point and
        ' SlopeChangeNode, whose coordinates are multiplied by 1000 to match the endpoint fields.
        If IsLegSlopeChange = True Then
            If _Side = IFCMemberEnd.MStart Then
                _BaseX = SlopeChangeX
                _BaseY = SlopeChangeY
                _BaseZ = SlopeChangeZ

                _TrX = CDbl(SlopeChangeNode.x * 1000)
                _TrY = CDbl(SlopeChangeNode.y * 1000)
                _TrZ = CDbl(SlopeChangeNode.z * 1000)
            ElseIf _Side = IFCMemberEnd.MEnd Then
                _BaseX = CDbl(SlopeChangeNode.x * 1000)
                _BaseY = CDbl(SlopeChangeNode.y * 1000)
                _BaseZ = CDbl(SlopeChangeNode.z * 1000)

                _TrX = SlopeChangeX
                _TrY = SlopeChangeY
                _TrZ = SlopeChangeZ
            End If
        Else
            _BaseX = CDbl(StartX)
            _BaseY = CDbl(StartY)
            _BaseZ = CDbl(StartZ)
            _TrX = CDbl(EndX)
            _TrY = CDbl(EndY)
            _TrZ = CDbl(EndZ)
        End If

        ' 1. The vector between the two points
        Dim _DirctionVector As New Vector3D(_TrX - _BaseX, _TrY - _BaseY, _TrZ - _BaseZ)

        ' 2. Its length
        Dim totalLength As Double = _DirctionVector.Length

        ' 3. The length needed for the Z offset
        Dim Length As Double = ZOffset * totalLength / _DirctionVector.Z

        ' 4. The direction is a unit vector
        _DirctionVector.Normalize()

        ' 5. Multiply by offset length to get offset vector
        Dim X_Offset As Double = Length * _DirctionVector.X
        ' Along the unit direction the Z offset comes back as ZOffset, while X and Y follow the
        ' slope of the line.
        Dim Y_Offset As Double = Length * _DirctionVector.Y
        Dim Z_Offset As Double = Length * _DirctionVector.Z

        ' The start moves from the base point, the end from the far point, so a positive ZOffset
        ' moves the end beyond the far point.
        If _Side = IFCMemberEnd.MStart Then
            StartX = CDec(_BaseX + X_Offset)
            StartY = CDec(_BaseY + Y_Offset)
            StartZ = CDec(_BaseZ + Z_Offset)
        ElseIf _Side = IFCMemberEnd.MEnd Then
            EndX = CDec(_TrX + X_Offset)
            EndY = CDec(_TrY + Y_Offset)
            EndZ = CDec(_TrZ + Z_Offset)
        End If

        ' Keeps the direction vector and orientation in step with the new endpoint.
        SyncMemberFromEndpoints()
    End Sub

    ''' <summary>
    ''' Rebuilds every working value from StartNode and EndNode: copies of the nodes, endpoint
    ''' fields as node coordinates times 1000 rounded to six decimals, cleared offsets and base
    ''' members, and no logical geometry.
    ''' </summary>
    Public Sub SetDefaultPoints()
        PG_StartNode = StartNode.Clone
        PG_EndNode = EndNode.Clone
        StartX = Math.Round(StartNode.x * 1000D, 6)
        StartY = Math.Round(StartNode.y * 1000D, 6)
        StartZ = Math.Round(StartNode.z * 1000D, 6)
        EndX = Math.Round(EndNode.x * 1000D, 6)
        EndY = Math.Round(EndNode.y * 1000D, 6)
        EndZ = Math.Round(EndNode.z * 1000D, 6)

        'Decimal Defaults for Data validation
        DefSlopeChangeOffset = 0
        ' Zero offsets, no base members and False sides are the reset state.
        DefPrimeMemOffset = 0

        SlopeChange_DefBaseMem = Nothing
        PrimeMem_DefBaseMem = Nothing

        DefSlopeChangeSide = False
        BaseMemSide = False

        ClearLogicalGeometry()

        'End point data
        LocalStartPoint = New Point3(StartX, StartY, StartZ, Pat_IFC_Member_MemOrientation.LocalPoint)
        ' The local points are built from the rounded fields, so they match StartX to EndZ
        ' exactly.
        LocalEndPoint = New Point3(EndX, EndY, EndZ, Pat_IFC_Member_MemOrientation.LocalPoint)
        SyncMemberFromEndpoints()
    End Sub

    ''' <summary>
    ''' Reflects across the XZ plane by negating Y; X and Z are kept and a new vector is returned.
    ''' </summary>
    Public Function MirrorXVector(_vec As Vector3D) As Vector3D
        Dim _MirrorVec As Vector3D
        _MirrorVec = New Vector3D(_vec.X, _vec.Y * -1, _vec.Z)
        Return _MirrorVec
    End Function

    ''' <summary>
    ''' Reflects across the YZ plane by negating X; Y and Z are kept.
    ''' </summary>
    Public Function MirrorYVector(_vec As Vector3D) As Vector3D
        Dim _MirrorVec As Vector3D
        _MirrorVec = New Vector3D(_vec.X * -1, _vec.Y, _vec.Z)
        Return _MirrorVec
    End Function

    ''' <summary>
    ''' Turns N points into N-1 consecutive segments and stores the logical indexes as a copy. Fewer
    ''' than two points leave an empty segment list and skip the flange orientation step.
    ''' </summary>
    Public Sub SetIFCSegments(PolyPoints As List(Of Point3), Optional LogicalPointIndexes As List(Of Integer) = Nothing)
        IFCSegments = New List(Of IFCMemberSegment)
        Me.LogicalPointIndexes = If(LogicalPointIndexes Is Nothing, Nothing, New List(Of Integer)(LogicalPointIndexes))
        BaseLogicalSegs = Nothing
        ResolvedLogicalPointIndexes = Nothing
        ResolvedLogicalSegs = Nothing
        ' Explicit component geometry is dropped only when new indexes are given, since it would
        ' otherwise take priority over them.
        If LogicalPointIndexes IsNot Nothing Then ComponentLogicalGeometry = Nothing

        If PolyPoints IsNot Nothing AndAlso PolyPoints.Count >= 2 Then
            For p = 0 To PolyPoints.Count - 2
                Dim _sGeom = New IFCMemberSegment(Me, PolyPoints(p), PolyPoints(p + 1), Nothing)
                IFCSegments.Add(_sGeom)
            Next

            ' The snapshot shares the segment objects, so GetEffectiveLogicalGeometry can tell by
            ' reference whether IFCSegments was later replaced.
            If Me.LogicalPointIndexes IsNot Nothing Then BaseLogicalSegs = New List(Of IFCMemberSegment)(IFCSegments)

            'This is default assignment of the Connect member Orientation
            SetFlangeRotationAndOrientation()
        End If
    End Sub

    ''' <summary>
    ''' Switches to explicit component geometry: index data is cleared and the non-null points are
    ''' copied into new Point3 objects.
    ''' </summary>
    Private Sub ResetLogicalGeometry(_ComponentGeometry As List(Of Point3))
        LogicalPointIndexes = Nothing
        BaseLogicalSegs = Nothing
        ResolvedLogicalPointIndexes = Nothing
        ResolvedLogicalSegs = Nothing
        ComponentLogicalGeometry = If(_ComponentGeometry Is Nothing, Nothing, _ComponentGeometry.Where(Function(_Point) _Point IsNot Nothing).Select(Function(_Point) New Point3(_Point)).ToList())
    End Sub

    Private Sub ClearLogicalGeometry()
        LogicalPointIndexes = Nothing
        BaseLogicalSegs = Nothing
        ResolvedLogicalPointIndexes = Nothing
        ResolvedLogicalSegs = Nothing
        ComponentLogicalGeometry = Nothing
    End Sub

    ''' <summary>
    ''' Returns a fresh point list in priority order: component geometry with at least two points,
    ''' then the segment chain, then the two endpoints; stored indexes then pick points from the
    ''' chain. Example: points A,B,C,D with indexes [0,3] give [A,D].
    ''' </summary>
    Friend Function GetEffectiveLogicalGeometry() As List(Of Point3)
        If ComponentLogicalGeometry IsNot Nothing AndAlso ComponentLogicalGeometry.Count > 1 Then
            Return ComponentLogicalGeometry.Select(Function(_Point) CType(_Point.Clone(), Point3)).ToList()
        End If

        Dim _Points As List(Of Point3) = Nothing
        If IFCSegments IsNot Nothing AndAlso IFCSegments.Count > 0 Then
            ' A single Nothing segment discards the whole chain, so the endpoint pair is used.
            If Not IFCSegments.Any(Function(_Seg) _Seg Is Nothing) Then
                _Points = New List(Of Point3) From {New Point3(IFCSegments(0).StartP)}
                For Each _Segment In IFCSegments
                    _Points.Add(New Point3(_Segment.EndP))
                Next
            End If
        End If

        If _Points Is Nothing OrElse _Points.Count < 2 Then
            _Points = New List(Of Point3) From {
                New Point3(StartX, StartY, StartZ, Pat_IFC_Member_MemOrientation.LocalPoint),
                New Point3(EndX, EndY, EndZ, Pat_IFC_Member_MemOrientation.LocalPoint)
            }
        End If

        If LogicalPointIndexes Is Nothing OrElse LogicalPointIndexes.Count < 2 Then Return _Points
        ' If the segments were rebuilt or changed in count since the indexes were stored, the
        ' indexes no longer fit and the full chain is returned.
        If BaseLogicalSegs Is Nothing OrElse IFCSegments Is Nothing OrElse BaseLogicalSegs.Count <> IFCSegments.Count Then Return _Points

        For i = 0 To IFCSegments.Count - 1
            If Not ReferenceEquals(BaseLogicalSegs(i), IFCSegments(i)) Then Return _Points
        Next

        ' Any index outside the chain cancels the selection rather than returning part of it.
        If LogicalPointIndexes.Any(Function(_Index) _Index < 0 OrElse _Index >= _Points.Count) Then Return _Points
        Return LogicalPointIndexes.Select(Function(_Index) _Points(_Index)).ToList()
    End Function

    Public Sub SetLogicalGeometryOwner(Owner As Pat_IFC_Member)
        ' Passing Me or Nothing clears the owner.
        LogicalGeometryOwner = If(Owner IsNot Nothing AndAlso Not ReferenceEquals(Owner, Me), Owner, Nothing)
    End Sub

    ''' <summary>
    ''' Follows owners until one has none. The visited set stops on a cycle: for A to B to A it
    ''' returns A after revisiting it.
    ''' </summary>
    Friend Function GetResolvedLogicalGeometryOwner() As Pat_IFC_Member
        Dim _Owner As Pat_IFC_Member = Me
        Dim _Visited As New HashSet(Of Pat_IFC_Member)
        While _Owner.LogicalGeometryOwner IsNot Nothing AndAlso _Visited.Add(_Owner)
            _Owner = _Owner.LogicalGeometryOwner
        End While
        Return _Owner
    End Function

    ''' <summary>
    ''' Collects segment end points in order, skipping points already listed by Point3 equality.
    ''' </summary>
    Public Function GetIFCSegmentPoints() As List(Of Point3)
        Dim SegPnts As New List(Of Point3)
        For Each _segment In IFCSegments
            If Not SegPnts.Contains(_segment.StartP) Then SegPnts.Add(_segment.StartP)
            If Not SegPnts.Contains(_segment.EndP) Then SegPnts.Add(_segment.EndP)
        Next
        Return SegPnts
    End Function

    ''' <summary>
    ''' Straight distance between the endpoint fields, e.g. (0,0,0) to (3000,4000,0) gives 5000.
    ''' </summary>
    Public Function GetEndpointLengthMillimeters() As Decimal
        Return CDec(Math.Sqrt(Math.Pow(CDbl(EndX - StartX), 2.0) +
                             Math.Pow(CDbl(EndY - StartY), 2.0) +
                             Math.Pow(CDbl(EndZ - StartZ), 2.0)))
    End Function

    ''' <summary>
    ''' Returns member length in mm.
    ''' Uses finite Length3D in meters when available; otherwise falls back to node distance, then endpoint distance.
    ''' </summary>
    Public Function GetLengthMillimeters() As Decimal
        ' Each fallback runs only while the result is still zero or negative, so a Length3D of 0
        ' falls through to the node distance.
        Dim _LengthMillimeters As Decimal = 0D

        If Not Double.IsNaN(Length3D) AndAlso Not Double.IsInfinity(Length3D) Then
            _LengthMillimeters = CDec(Length3D) * 1000D
        End If

        If _LengthMillimeters <= 0D AndAlso StartNode IsNot Nothing AndAlso EndNode IsNot Nothing Then
            ' Node distance is multiplied by 1000, like the endpoint fields.
            _LengthMillimeters = StartNode.Distance(EndNode) * 1000D
        End If

        If _LengthMillimeters <= 0D Then
            _LengthMillimeters = GetEndpointLengthMillimeters()
        End If

        Return _LengthMillimeters
    End Function

    Public Sub SyncMemberFromEndpoints()
        ' The vector is refreshed first, then DirectionCalibration and, when a profile exists, the
        ' flange orientation step run.
        Member_DirVector = New Vector3D(CDbl(EndX - StartX), CDbl(EndY - StartY), CDbl(EndZ - StartZ))
        DirectionCalibration()

        If DesignGroupData IsNot Nothing AndAlso DesignGroupData.TGProfile IsNot Nothing Then
            'This is default assignment of the Connect member Orientation
            SetFlangeRotationAndOrientation()
        End If
    End Sub

    ''' <summary>
    ''' Checks the inputs, finds the support segment under the ArmTop backmark start, and hands the
    ''' work to the core routine. Each rejection returns a Failure with its own outcome instead of
    ''' throwing.
    ''' </summary>
    Public Function AlignArmTopBodyBackmarkToTargetXZ(_SupportMember As Pat_IFC_Member, _TargetPoint As Point3, _ArmTipBendLength As Decimal,
                                                      _ArmTipPlateWidth As Decimal,
                                                      Optional _ToleranceMillimeters As Decimal = 0.1D,
                                                      Optional _MaximumHeelLineExtensionMillimeters As Decimal = 50D) As ArmTopBackmarkAlignmentResult
        If _SupportMember Is Nothing OrElse _TargetPoint Is Nothing Then
            Return Failure(ArmTopBackmarkAlignmentOutcome.InvalidInput, "The support member and target point are required.", Nothing, 0.0, Nothing, Nothing)
        End If

        ' The class check ignores case.
        If Not String.Equals(MClass, Pat_Member_MemberClass.MemberClass_Arm, StringComparison.OrdinalIgnoreCase) Then
            Return Failure(ArmTopBackmarkAlignmentOutcome.NotArmTop, "Only ArmTop members can be aligned with this helper.", Nothing, 0.0, Nothing, Nothing)
        End If

        If HasUserTopologyPath Then
            Return Failure(ArmTopBackmarkAlignmentOutcome.CustomTopologySkipped, "ArmTop user topology paths are not rewritten.", Nothing, 0.0, Nothing, Nothing)
        End If

        Dim _ArmTopStart As Point3 = Nothing
        Dim _ArmTopEnd As Point3 = Nothing
        If Not TryGetArmTopBackmarkSegment(_ArmTopStart, _ArmTopEnd) Then
            Return Failure(ArmTopBackmarkAlignmentOutcome.InvalidArmTopGeometry, "ArmTop does not expose a stable backmark segment.", Nothing, 0.0, Nothing, Nothing)
        End If

        Dim _SupportSegment As IFCMemberSegment = Nothing
        ' Scans support segments in order; the first that qualifies wins. Non-finite or degenerate
        ' segments are skipped.
        For Each _Segment In If(_SupportMember.IFCSegments, New List(Of IFCMemberSegment))
            If _Segment?.StartP Is Nothing OrElse _Segment.EndP Is Nothing Then Continue For
            Dim _SupportVector As Vector3D = _Segment.EndP - _Segment.StartP
            If Not IsFinitePoint(_SupportVector) OrElse _SupportVector.LengthSquared <= BackmarkAlignmentComparisonEpsilon Then Continue For

            Dim _SegmentFraction As Double = GetProjectedSegmentFraction(_ArmTopStart, _Segment.StartP, _Segment.EndP, Pat_IFC_Member_MemOrientation.LocalPoint)
            ' Turns the allowed heel-line extension into a fraction of the segment length: a 1000
            ' mm segment with 50 mm allowed accepts fractions from -0.05 to 1.05. A negative
            ' allowance counts as zero.
            Dim _ExtensionFraction As Double = Math.Max(0.0, CDbl(_MaximumHeelLineExtensionMillimeters)) / _SupportVector.Length
            ' The projected point must also lie within BackmarkAlignmentPointTolerance of the
            ' ArmTop start in 2D, so a point that projects inside the range but lies far off the
            ' line is rejected.
            If Not _SegmentFraction < -_ExtensionFraction AndAlso Not _SegmentFraction > 1.0 + _ExtensionFraction AndAlso
               IsPointOnSegment2D(_ArmTopStart, GetPointAtSegmentFraction(_Segment, _SegmentFraction), BackmarkAlignmentPointTolerance) Then
                _SupportSegment = _Segment
                Exit For
            End If
        Next

        If _SupportSegment Is Nothing Then
            ' If no segment qualifies, the support member's nearest-segment lookup is tried before
            ' giving up.
            _SupportSegment = _SupportMember.GetSupportSegmentAtDistance(_ArmTopStart)
        End If

        If _SupportSegment Is Nothing Then
            Return Failure(ArmTopBackmarkAlignmentOutcome.MissingSupportSegment, "The support member has no stable segment near the ArmTop backmark.", Nothing, 0.0, Nothing, Nothing)
        End If

        Return AlignArmTopBodyBackmarkToTargetXZCore(_SupportMember, _SupportSegment, _TargetPoint, _ArmTipBendLength, _ArmTipPlateWidth, _ToleranceMillimeters, _MaximumHeelLineExtensionMillimeters)
    End Function
End Class
