' Keeps a member's chain of route segments in step with its start and end coordinates, computes
' the end offset vectors of the older offset routine, and maps special-surface family codes.
' UpdateSegmentsFromEndpoints builds a list of n+1 points from the n segments (the first start
' plus every end). It first tries TrySyncChangedEndpoints, which uses the cached route indices,
' then a nearest-point match, and lastly SetStartEndPoints, which moves only the outer ends. The
' cached index and segment fields are shared state read by TrySyncChangedEndpoints, and the
' adjusted pair wins over the plain pair. SetIFCSegmentPoints writes the finished list back so
' that consecutive segments share their joint points.
Imports System.Collections.ObjectModel
Imports System.Windows.Media.Media3D

Partial Public Class Pat_IFC_Member
    Inherits Pat_Member
    Implements IDisposable, System.ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' Positions in the n+1 point list; only entries 0 and 1 are read, as the start and end
    ''' positions of the route.
    ''' </summary>
    Private m_RoutePointIndices As List(Of Integer)
    ''' <summary>
    ''' Segment list paired with m_RoutePointIndices; the indices count only while this list holds
    ''' the very same objects, in the same order, as IFCSegments.
    ''' </summary>
    Private m_RouteSegments As List(Of IFCMemberSegment)
    ''' <summary>
    ''' Preferred over m_RoutePointIndices whenever it has at least two entries.
    ''' </summary>
    Private m_AdjustedRoutePointIndices As List(Of Integer)
    ''' <summary>
    ''' Chosen together with m_AdjustedRoutePointIndices on that list's count alone, so if this is
    ''' Nothing while the indices are set, the index-based sync returns False.
    ''' </summary>
    Private m_AdjustedRouteSegments As List(Of IFCMemberSegment)

    ''' <summary>
    ''' Backing field for SpecialSurfaceViewAnchors; TryGetSpecialSurfaceViewPoints returns False
    ''' while it is Nothing.
    ''' </summary>
    Private m_SpecialSurfaceViewAnchors As SpecialSurfaceViewAnchors

    ''' <summary>
    ''' Works out the offset vectors for one end of the member from the members it connects to at
    ''' that node. The incoming L_Val is projected on dY and T_Val and O_Val are reduced to lengths;
    ''' these seed the results, and connections may raise or lower them. Each output is a magnitude
    ''' times a direction chosen at the end. Along the way it may also set OffsetMem and Web_Val,
    ''' and it may move StartX..EndZ to meet a connecting member and then resync the member.
    ''' </summary>
    <Obsolete("Use GetOffsetValues instead.")>
    Private Sub GetOffsetValuesOld(ByVal Location As String, ByVal PanelMems As ObservableCollection(Of Pat_IFC_Member), ByRef L_Val As Vector3D, ByRef T_Val As Vector3D, ByRef O_Val As Vector3D, ByRef Web_Val As Decimal)
        Dim IsOnPlane As Boolean = IsOnPredefinedPlane(Me)
        Dim IsSpecialSurface As Boolean = Surface IsNot Nothing AndAlso Surface.Contains(erS.Bg)
        ' A member on a predefined plane whose Surface contains erS.Bg counts as a special
        ' surface, not a preset plane, so the two flags are never both true.
        Dim IsOnPresetPlane As Boolean = IsOnPlane AndAlso Not IsSpecialSurface
        Dim dY As Vector3D = GetAbsMemOrthoVector(Me)
        ' Seeds WebOffset with the caller's offset along dY, so that value survives unless a
        ' connection below replaces it.
        Dim WebOffset As Decimal = VecDotProduct(L_Val, dY)
        ' Only the lengths of T_Val and O_Val are kept; their directions are rebuilt from N_T and
        ' N_O at the end.
        Dim Tk_Val As Decimal = New Decimal(T_Val.Length)
        Dim Width_Val As Decimal = New Decimal(O_Val.Length)
        ' Any Location other than erS.ea selects the end node and the end connections.
        Dim myNode As Pat_Node = If(Location = erS.ea, PG_StartNode, PG_EndNode)
        Dim HasAPair As Boolean = IsPairAtNode(Me, PanelMems, myNode, Nothing)
        Dim ConnectingMems As List(Of IFCMemConnect) = If(Location = erS.ea, StartIFCMemConnect, EndIFCMemConnect)
        ' True whenever the node exists and any panel member has class erS.cc, whether or not that
        ' member connects at this node.
        Dim IsConnectionSealAtGirt As Boolean = (myNode IsNot Nothing AndAlso PanelMems.Any(Function(x) x.MClass = erS.cc))
        ' Limits endpoint snapping to the first qualifying connection in this call.
        Dim NodesConnectionAtMemEnd As Boolean = False
        ' N_L, N_T and N_O start as zero vectors, so any direction left unassigned produces a zero
        ' output.
        Dim N_L As Vector3D
        Dim N_T As Vector3D
        Dim N_O As Vector3D
        Dim OpenEndConnection As Boolean = False
        Dim IsFlangeOffsetUpdated As Boolean

        ' First pass: the end is open when a connected member has a profile, belongs to the pair
        ' (if there is one), lies on the same plane or surface, is not back to back, and has
        ' flanges facing the same way as this member. The flag decides which flange test keeps a
        ' connection below and bars the node-offset branch.
        If IsOnPresetPlane OrElse IsSpecialSurface Then
            'Check for Open End
            For Each myConnect As IFCMemConnect In ConnectingMems
                Dim CntrlMem As Pat_IFC_Member = PanelMems.FirstOrDefault(Function(x) x.IsMemberOfConnection(myConnect))
                If CntrlMem IsNot Nothing Then
                    If CntrlMem.DesignGroupData?.TGProfile IsNot Nothing Then
                        If Not HasAPair OrElse IsPairMemberOK(CntrlMem) Then    'ignore members which are not a part of pair
                            If IsOnPresetPlane OrElse (CntrlMem.Surface IsNot Nothing AndAlso CntrlMem.Surface.Contains(erS.Bg)) Then
                                If Not IsBackToBackPair(CntrlMem, myNode) Then
                                    If IsMemFlangesFacingSame(FlangeDirection, CntrlMem.FlangeDirection) Then
                                        OpenEndConnection = True
                                        Exit For
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            Next
        End If

        ' The first flange-facing-toward candidate always sets WebOffset; later ones replace it
        ' only when smaller in magnitude.
        IsFlangeOffsetUpdated = False
        For Each myConnect As IFCMemConnect In ConnectingMems
            ' Same lookup as OpFlange below; OpFlange may be cleared by the flange test while
            ' OtherMem is still used for endpoint snapping.
            Dim OtherMem As Pat_IFC_Member = PanelMems.FirstOrDefault(Function(x) x.IsMemberOfConnection(myConnect))
            If HasAPair AndAlso OtherMem IsNot Nothing AndAlso Not IsPairMemberOK(OtherMem) Then  'ignore member which is a part of the pair but at a different location
                Continue For
            End If
            If Not IsBackToBackPair(OtherMem, myNode) Then
                Dim OpFlange As Pat_IFC_Member = PanelMems.FirstOrDefault(Function(x) x.IsMemberOfConnection(myConnect))
                Dim FlangesFacingSame As Boolean = False
                Dim IsFlangeSame2Beam As Boolean = False
                If OpFlange IsNot Nothing Then
                    FlangesFacingSame = IsMemFlangesFacingSame(FlangeDirection, OpFlange.FlangeDirection)
                    If IsOnPresetPlane Then
                        IsFlangeSame2Beam = IsMemFlangesFacingTowardSame(FlangeDirection, OpFlange.FlangeDirection)
                    ElseIf IsSpecialSurface AndAlso OpFlange.Surface IsNot Nothing AndAlso OpFlange.Surface.Contains(erS.Bg) Then
                        If InStr(If(OpFlange.MClass, erS.A), erS.aR) <= 0 Then IsFlangeSame2Beam = IsMemFlangesFacingTowardSame(FlangeDirection, OpFlange.FlangeDirection)
                    End If
                    ' On a surface equal to erS.BR (off a preset plane) the connection is always
                    ' kept. Otherwise a preset plane or special surface uses the same-facing test
                    ' for an open end and the toward-same test for a closed one, and everything
                    ' else uses the same-facing test.
                    Dim KeepOpFlange As Boolean = Not IsOnPresetPlane AndAlso Surface = erS.BR
                    If Not KeepOpFlange Then
                        If IsOnPresetPlane OrElse IsSpecialSurface Then
                            KeepOpFlange = If(OpenEndConnection, FlangesFacingSame, IsFlangeSame2Beam)
                        Else
                            KeepOpFlange = FlangesFacingSame
                        End If
                    End If
                    If Not KeepOpFlange Then
                        OpFlange = Nothing
                    End If
                End If
                ' Snapping applies only to a connecting member in the same panel whose class is
                ' erS.ay, or to any such member when this member is on a preset plane and not
                ' erS.aw.
                If Not NodesConnectionAtMemEnd Then
                    If OtherMem IsNot Nothing Then
                        If OtherMem.PanelID = PanelID Then
                            If OtherMem.MClass = erS.ay Or (IsOnPresetPlane AndAlso MClass <> erS.aw) Then
                                NodesConnectionAtMemEnd = True
                                ' The chosen end is moved to whichever end of the other member
                                ' lies closest to this node's reference point, and only when the
                                ' two do not already match.
                                If Location = erS.ea Then   '1st priority: ensure start point match
                                    If Not IsStart2EndPointMatch(OtherMem, myNode, StartNode, True) Then
                                        Dim ReplacePoint As Point3 = Nothing
                                        If OtherMem.IsEndClosestWRTRefPoint(StartNode, ReplacePoint, True) Then
                                            StartX = ReplacePoint.x
                                            StartY = ReplacePoint.y
                                            StartZ = ReplacePoint.z
                                        End If
                                    End If
                                Else
                                    If Not IsStart2EndPointMatch(OtherMem, myNode, EndNode, False) Then  '1st priority: ensure end point match
                                        Dim ReplacePoint As Point3 = Nothing
                                        If OtherMem.IsEndClosestWRTRefPoint(EndNode, ReplacePoint, True) Then
                                            EndX = ReplacePoint.x
                                            EndY = ReplacePoint.y
                                            EndZ = ReplacePoint.z
                                        End If
                                    End If
                                End If
                                ' Runs once the snapping condition holds, even when no coordinate
                                ' was replaced.
                                SyncMemberFromEndpoints()
                            End If
                        End If
                    End If
                End If
                If OpFlange IsNot Nothing AndAlso OpFlange.DesignGroupData IsNot Nothing AndAlso OpFlange.DesignGroupData.TGProfile IsNot Nothing Then
                    Dim NodeExtension As Decimal = GetOffsetAtNode(OpFlange, myNode)
                    ' An erS.aw member meeting an erS.av member takes that member's thickness as
                    ' web offset and its WidthA as Web_Val, then stops scanning, so later
                    ' connections are ignored.
                    If MClass = erS.aw And OpFlange.MClass = erS.av Then
                        OffsetMem = OpFlange
                        WebOffset = OpFlange.DesignGroupData.TGProfile.Thickness
                        Web_Val = OpFlange.DesignGroupData.TGProfile.WidthA
                        Exit For
                    ElseIf IsOnPresetPlane Then
                        Dim IntersectingPt As IFCMemberSegment = GetIntersectingSegment(OpFlange, myNode)
                        Dim mem2memVector As Vector3D = GetVectorStart2EndPt(OpFlange, IntersectingPt)
                        ' A degenerate vector between the members falls back to this member's own
                        ' ortho vector dY.
                        If mem2memVector.LengthSquared <= Tolerance Then mem2memVector = dY
                        Dim PendIFCVector As Vector3D
                        If OpFlange.FlangeDirection Then
                            If InStr(If(OpFlange.MClass, erS.A), erS.aR) > 0 Then
                                PendIFCVector = dY
                            Else
                                PendIFCVector = mem2memVector
                            End If
                        Else
                            PendIFCVector = dY
                        End If
                        Dim ParentNodeOffset As Decimal = GetWebOffsetAtNode(OpFlange, myNode)
                        Dim myWebOffsetSGN As Decimal
                        ' Closed, toward-same case: the node web offset is projected through
                        ' PendIFCVector onto dY. If that projection vanishes while the offset does
                        ' not, the negated offset is used. Example: offset 2 with PendIFCVector
                        ' perpendicular to dY gives a dot product of 0, so the result is -2.
                        If IsFlangeSame2Beam AndAlso Not OpenEndConnection Then
                            myWebOffsetSGN = VecDotProduct(CDbl(ParentNodeOffset) * PendIFCVector, dY)
                            If Math.Abs(myWebOffsetSGN) <= CDec(Tolerance) AndAlso Math.Abs(ParentNodeOffset) > CDec(Tolerance) Then
                                myWebOffsetSGN = -ParentNodeOffset
                            End If
                            ' Smallest magnitude wins among these candidates, but the first is
                            ' always taken, even over a smaller seeded WebOffset.
                            If Not IsFlangeOffsetUpdated OrElse Math.Abs(myWebOffsetSGN) < Math.Abs(WebOffset) Then
                                WebOffset = myWebOffsetSGN
                                N_L = dY
                                IsFlangeOffsetUpdated = True
                            End If
                        Else
                            ' Other cases add the connecting profile thickness to its node web
                            ' offset, and the larger magnitude wins. Example: WebOffset 1 against
                            ' 1.5 + 0.5 = 2 gives 2.
                            myWebOffsetSGN = OpFlange.DesignGroupData.TGProfile.Thickness + ParentNodeOffset
                            If Math.Abs(WebOffset) < Math.Abs(myWebOffsetSGN) Then
                                WebOffset = myWebOffsetSGN
                                N_L = dY
                            End If
                        End If
                        ' Width grows to at least the thickness of a connecting member whose class
                        ' contains erS.aR.
                        If InStr(If(OpFlange.MClass, erS.A), erS.aR) > 0 Then
                            If Width_Val < OpFlange.DesignGroupData.TGProfile.Thickness Then Width_Val = OpFlange.DesignGroupData.TGProfile.Thickness
                        End If
                        ' Tk_Val grows to thickness plus node extension, only for erS.at-class
                        ' members with an identical flange direction.
                        If InStr(If(OpFlange.MClass, erS.A), erS.at) > 0 Then   'consider opp flange >=cond flange only
                            If FlangeDirection = OpFlange.FlangeDirection Then
                                If Tk_Val < (OpFlange.DesignGroupData.TGProfile.Thickness + NodeExtension) Then Tk_Val = (OpFlange.DesignGroupData.TGProfile.Thickness + NodeExtension)
                            End If
                        End If
                    ElseIf Surface = erS.BR AndAlso OpFlange.Surface IsNot Nothing AndAlso OpFlange.Surface.Contains(erS.BR) Then
                        ' Skipped only when a girt seal exists and the other flange direction is
                        ' neither ITPI nor OTPI. These are plain assignments, not maxima, so the
                        ' last qualifying connection wins.
                        If Not (IsConnectionSealAtGirt And Not (OpFlange.FlangeDirection = Flange.ITPI) And Not (OpFlange.FlangeDirection = Flange.OTPI)) Then
                            WebOffset = OpFlange.DesignGroupData.TGProfile.Thickness
                            N_L = If(OpFlange.MemDirection = erS.co, OpFlange.T_OrthoVector, OpFlange.L_OrthoVector)
                            Tk_Val = NodeExtension
                            ' Both flanges up subtracts the thickness and both down adds it; mixed
                            ' keeps NodeExtension. Example: extension 3 and thickness 1 give 2 or
                            ' 4.
                            If Not IsHorizontalFlangeDown And Not OpFlange.IsHorizontalFlangeDown Then
                                Tk_Val += -1 * OpFlange.DesignGroupData.TGProfile.Thickness
                            ElseIf IsHorizontalFlangeDown And OpFlange.IsHorizontalFlangeDown Then
                                Tk_Val += OpFlange.DesignGroupData.TGProfile.Thickness
                            End If
                            ' Thickness direction is the reverse of the other member's plane
                            ' vector, picked by its MemDirection like N_L above.
                            N_T = -1 * If(OpFlange.MemDirection = erS.co, OpFlange.T_PlaneVector, OpFlange.L_PlaneVector)
                        End If
                    ElseIf Surface IsNot Nothing AndAlso Surface.Contains(erS.Bg) AndAlso OpFlange.Surface IsNot Nothing AndAlso OpFlange.Surface.Contains(erS.Bg) Then
                        ' Special surface on both sides; same selection rules as the preset-plane
                        ' branch, with the ortho vector taken from the other member instead of the
                        ' inter-member vector.
                        Dim myOrthoVector As Vector3D
                        If OpFlange.FlangeDirection Then
                            If InStr(If(OpFlange.MClass, erS.A), erS.aR) > 0 Then
                                myOrthoVector = dY
                            Else
                                myOrthoVector = GetAbsMemOrthoVector(OpFlange)
                            End If
                        Else
                            myOrthoVector = dY
                        End If
                        Dim myWebOffsetSGN As Decimal
                        If IsFlangeSame2Beam AndAlso Not OpenEndConnection Then
                            myWebOffsetSGN = VecDotProduct(CDbl(GetWebOffsetAtNode(OpFlange, myNode)) * myOrthoVector, dY)
                            If Not IsFlangeOffsetUpdated OrElse Math.Abs(myWebOffsetSGN) < Math.Abs(WebOffset) Then
                                WebOffset = myWebOffsetSGN
                                IsFlangeOffsetUpdated = True
                            End If
                        Else
                            ' Gives a zero candidate, which never replaces WebOffset because the
                            ' comparison below is strictly less-than.
                            If OpFlange.FlangeDirection = 0 AndAlso (FlangeDirection = Flange.OTPO OrElse FlangeDirection = Flange.OTPI) Then
                                myWebOffsetSGN = 0
                            Else
                                myWebOffsetSGN = VecDotProduct(CDbl(OpFlange.DesignGroupData.TGProfile.Thickness + GetWebOffsetAtNode(OpFlange, myNode)) * myOrthoVector, dY)
                            End If
                            If Math.Abs(WebOffset) < Math.Abs(myWebOffsetSGN) Then
                                WebOffset = myWebOffsetSGN
                            End If
                        End If
                        If InStr(OpFlange.MClass, erS.aR) <> 0 Then
                            If Width_Val < OpFlange.DesignGroupData.TGProfile.Thickness Then Width_Val = OpFlange.DesignGroupData.TGProfile.Thickness
                        End If
                        ' The bitwise And of the InStr position and the Boolean is nonzero only
                        ' when both are nonzero.
                        If ((InStr(OpFlange.MClass, erS.at) And (FlangeDirection = OpFlange.FlangeDirection)) <> 0) Then
                            If Tk_Val < (OpFlange.DesignGroupData.TGProfile.Thickness + NodeExtension) Then Tk_Val = (OpFlange.DesignGroupData.TGProfile.Thickness + NodeExtension)
                        End If
                    End If
                End If
            End If
        Next
        ' Final directions: erS.aw always offsets along dY. A preset plane keeps a nonzero N_L
        ' from the loop (else dY) and takes its plane vector for N_T. Other surfaces except erS.BR
        ' choose by MemDirection. On erS.BR the loop's vectors stand and stay zero if nothing
        ' qualified.
        If MClass = erS.aw Then
            N_L = dY
        ElseIf IsOnPresetPlane Then
            If N_L.LengthSquared <= Tolerance Then N_L = dY
            N_T = GetAbsMemPlaneVector(Me)
        ElseIf Surface <> erS.BR Then
            If MemDirection = erS.co Then
                N_L = dY
                N_T = T_PlaneVector
                If FlangeDirection = Flange.ITPI Then
                    N_O = L_OrthoVector
                End If
            Else
                N_L = dY
                N_T = L_PlaneVector
                If FlangeDirection = Flange.ITPI Then
                    N_O = T_OrthoVector
                End If
            End If
        End If
        ' O_Val is nonzero only when N_O was set above, which happens for ITPI flanges on surfaces
        ' other than preset planes and erS.BR.
        L_Val = CDbl(WebOffset) * N_L
        T_Val = CDbl(Tk_Val) * N_T
        O_Val = CDbl(Width_Val) * N_O
    End Sub

    ''' <summary>
    ''' Refits the segment chain to the current start and end coordinates while keeping the shape of
    ''' interior points where it can.
    ''' </summary>
    Private Sub UpdateSegmentsFromEndpoints()
        Dim newStartPoint As Point3
        Dim newEndPoint As Point3
        Dim segmentPoints As List(Of Point3)
        Dim startIndex As Integer
        Dim endIndex As Integer
        Dim oldStartPoint As Point3
        Dim translationAtStart As Vector3D
        Dim oldEndPoint As Point3
        Dim translationAtEnd As Vector3D

        ' No segments means nothing to update; every later path assumes at least one.
        If IFCSegments Is Nothing OrElse IFCSegments.Count = 0 Then Exit Sub

        newStartPoint = New Point3(StartX, StartY, StartZ, erS.A)
        newEndPoint = New Point3(EndX, EndY, EndZ, erS.A)

        segmentPoints = Nothing
        ' A single null segment makes the point list unusable, which sends the call to the
        ' outer-ends fallback.
        If Not IFCSegments.Any(Function(x) x Is Nothing) Then
            segmentPoints = New List(Of Point3) From {
                New Point3(IFCSegments(0).StartP)
            }
            For Each segment In IFCSegments
                segmentPoints.Add(New Point3(segment.EndP))
            Next
        End If

        If segmentPoints Is Nothing OrElse segmentPoints.Count <> IFCSegments.Count + 1 Then
            SetStartEndPoints(newStartPoint, newEndPoint)
            Exit Sub
        End If

        ' Cached route indices take precedence over the nearest-point search, since they also
        ' handle a route whose start lies after its end.
        If TrySyncChangedEndpoints(segmentPoints, newStartPoint, newEndPoint) Then
            Exit Sub
        End If

        ' Nearest route point to each new endpoint; ties resolve to the lower index.
        startIndex = FindClosestPointIndexOnRoute(segmentPoints, newStartPoint)
        endIndex = FindClosestPointIndexOnRoute(segmentPoints, newEndPoint)
        ' A start matched after the end is treated as unmatchable, so only the outer segment ends
        ' are written.
        If startIndex < 0 OrElse endIndex < 0 OrElse startIndex > endIndex Then
            SetStartEndPoints(newStartPoint, newEndPoint)
            Exit Sub
        End If

        ' Points before the start shift by the start's own translation, so any lead-in keeps its
        ' shape; points between start and end stay put. Example: new start moved by (1,0,0) at
        ' index 1 shifts point 0 by (1,0,0).
        oldStartPoint = segmentPoints(startIndex)
        translationAtStart = newStartPoint - oldStartPoint
        segmentPoints(startIndex) = newStartPoint
        If translationAtStart.LengthSquared > Tolerance Then
            For index As Integer = 0 To startIndex - 1
                segmentPoints(index) = segmentPoints(index).Translate(translationAtStart)
            Next
        End If

        ' When start and end match the same index, the old end point read here is the new start,
        ' so the trailing points move by the end-minus-start difference.
        oldEndPoint = segmentPoints(endIndex)
        translationAtEnd = newEndPoint - oldEndPoint
        segmentPoints(endIndex) = newEndPoint
        If translationAtEnd.LengthSquared > Tolerance Then
            For index As Integer = endIndex + 1 To segmentPoints.Count - 1
                segmentPoints(index) = segmentPoints(index).Translate(translationAtEnd)
            Next
        End If

        SetIFCSegmentPoints(segmentPoints)
    End Sub

    ''' <summary>
    ''' Moves the cached start and end positions to the new points and drags every other point with
    ''' one of them. It returns False, leaving the list untouched, when the cache does not describe
    ''' the current segment objects.
    ''' </summary>
    Private Function TrySyncChangedEndpoints(ByVal segmentPoints As List(Of Point3), ByVal newStartPoint As Point3, ByVal newEndPoint As Point3) As Boolean
        Dim routePointIndices As List(Of Integer)
        Dim routeSegments As List(Of IFCMemberSegment)
        Dim startPointIndex As Integer
        Dim endPointIndex As Integer
        Dim oldStartPoint As Point3
        Dim oldEndPoint As Point3
        Dim translationAtStart As Vector3D
        Dim translationAtEnd As Vector3D

        ' The adjusted cache wins when it holds at least two indices; the segment list follows the
        ' same choice.
        routePointIndices = If(m_AdjustedRoutePointIndices IsNot Nothing AndAlso m_AdjustedRoutePointIndices.Count >= 2, m_AdjustedRoutePointIndices, m_RoutePointIndices)
        routeSegments = If(m_AdjustedRoutePointIndices IsNot Nothing AndAlso m_AdjustedRoutePointIndices.Count >= 2, m_AdjustedRouteSegments, m_RouteSegments)
        If segmentPoints Is Nothing OrElse routePointIndices Is Nothing OrElse routePointIndices.Count < 2 Then Return False
        ' Reference identity ensures the cached indices were computed for these exact segment
        ' objects; any replaced or reordered segment invalidates them.
        If routeSegments Is Nothing OrElse IFCSegments Is Nothing OrElse routeSegments.Count <> IFCSegments.Count Then Return False
        For index As Integer = 0 To IFCSegments.Count - 1
            If Not ReferenceEquals(routeSegments(index), IFCSegments(index)) Then Return False
        Next

        startPointIndex = routePointIndices(0)
        endPointIndex = routePointIndices(1)
        ' Indices must be distinct and inside the point list; otherwise the caller falls back to
        ' the nearest-point match.
        If startPointIndex < 0 OrElse endPointIndex < 0 OrElse startPointIndex >= segmentPoints.Count OrElse
           endPointIndex >= segmentPoints.Count OrElse startPointIndex = endPointIndex Then Return False

        oldStartPoint = segmentPoints(startPointIndex)
        oldEndPoint = segmentPoints(endPointIndex)
        translationAtStart = newStartPoint - oldStartPoint
        translationAtEnd = newEndPoint - oldEndPoint

        segmentPoints(startPointIndex) = newStartPoint
        segmentPoints(endPointIndex) = newEndPoint

        ' Points before the start follow the start; everything after it, interior included,
        ' follows the end. Example with five points and indices 1 and 3: point 0 moves with the
        ' start, and points 2 and 4 move with the end. The reversed order mirrors this.
        If startPointIndex < endPointIndex Then
            TranslatePointRange(segmentPoints, 0, startPointIndex - 1, translationAtStart)
            TranslatePointRange(segmentPoints, startPointIndex + 1, endPointIndex - 1, translationAtEnd)
            TranslatePointRange(segmentPoints, endPointIndex + 1, segmentPoints.Count - 1, translationAtEnd)
        Else
            TranslatePointRange(segmentPoints, 0, endPointIndex - 1, translationAtEnd)
            TranslatePointRange(segmentPoints, endPointIndex + 1, startPointIndex - 1, translationAtStart)
            TranslatePointRange(segmentPoints, startPointIndex + 1, segmentPoints.Count - 1, translationAtStart)
        End If

        SetIFCSegmentPoints(segmentPoints)
        Return True
    End Function

    ''' <summary>
    ''' Moves the inclusive range by the translation. An empty range, such as endIndex -1 from a
    ''' caller at index 0, or a translation within Tolerance, does nothing; bounds are clamped to
    ''' the list.
    ''' </summary>
    Private Shared Sub TranslatePointRange(ByVal points As List(Of Point3), ByVal startIndex As Integer, ByVal endIndex As Integer, ByVal translation As Vector3D)
        If points Is Nothing OrElse startIndex > endIndex OrElse translation.LengthSquared <= Tolerance Then Exit Sub
        If startIndex < 0 Then startIndex = 0
        If endIndex >= points.Count Then endIndex = points.Count - 1

        For index As Integer = startIndex To endIndex
            points(index) = points(index).Translate(translation)
        Next
    End Sub

    ''' <summary>
    ''' Point i becomes segment i's start and point i+1 its end, so neighbours share joints. Null
    ''' segments are skipped but still use their slot, and a wrong point count writes nothing.
    ''' </summary>
    Private Sub SetIFCSegmentPoints(ByVal segmentPoints As List(Of Point3))
        If IFCSegments Is Nothing OrElse segmentPoints Is Nothing OrElse segmentPoints.Count <> IFCSegments.Count + 1 Then Exit Sub

        For index As Integer = 0 To IFCSegments.Count - 1
            If IFCSegments(index) IsNot Nothing Then
                IFCSegments(index).StartP = segmentPoints(index)
                IFCSegments(index).EndP = segmentPoints(index + 1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Fallback that moves only the outer ends and leaves interior joints unchanged. It prefers the
    ''' segments from GetFallbackIfcStart, then the first and last non-null segment, and does
    ''' nothing if either is missing.
    ''' </summary>
    Private Sub SetStartEndPoints(ByVal newStartPoint As Point3, ByVal newEndPoint As Point3)
        Dim startPoint As IFCMemberSegment = GetFallbackIfcStart(True)
        Dim endPoint As IFCMemberSegment = GetFallbackIfcStart(False)

        If startPoint Is Nothing Then startPoint = IFCSegments.FirstOrDefault(Function(segment) segment IsNot Nothing)
        If endPoint Is Nothing Then endPoint = IFCSegments.LastOrDefault(Function(segment) segment IsNot Nothing)
        If startPoint Is Nothing OrElse endPoint Is Nothing Then Exit Sub

        startPoint.StartP = newStartPoint
        ' With one segment, or when both ends resolve to the same object, that segment receives
        ' both new points.
        If IFCSegments.Count = 1 OrElse ReferenceEquals(startPoint, endPoint) Then
            startPoint.EndP = newEndPoint
        Else
            endPoint.EndP = newEndPoint
        End If
    End Sub

    ''' <summary>
    ''' Linear scan by squared distance; the strict less-than keeps the earliest index on ties, and
    ''' a null point or empty list returns -1.
    ''' </summary>
    Private Function FindClosestPointIndexOnRoute(ByVal segmentPoints As List(Of Point3), ByVal routePoint As Point3) As Integer
        Dim closestIndex As Integer
        Dim closestDistance As Double

        If segmentPoints Is Nothing OrElse segmentPoints.Count = 0 OrElse routePoint Is Nothing Then Return -1

        closestIndex = -1
        closestDistance = Double.MaxValue
        For index As Integer = 0 To segmentPoints.Count - 1
            Dim distance As Decimal = segmentPoints(index).DistanceSquared(routePoint)
            If CDbl(distance) < closestDistance Then
                closestDistance = CDbl(distance)
                closestIndex = index
            End If
        Next
        Return closestIndex
    End Function

    Private Function FindNewORTHO(ByVal T_Vec As Vector3D, Optional ByVal MinusT_Vec As Vector3D = Nothing) As Vector3D
        ' An omitted MinusT_Vec is the zero Vector3D, so the result then equals T_Vec.
        Return New Vector3D() + T_Vec + MinusT_Vec
    End Function

    Friend Property SpecialSurfaceViewAnchors As SpecialSurfaceViewAnchors
        Get
            Return m_SpecialSurfaceViewAnchors
        End Get
        Set(Value As SpecialSurfaceViewAnchors)
            m_SpecialSurfaceViewAnchors = Value
        End Set
    End Property

    ''' <summary>
    ''' Removes every erS.ag and erS.Fl from the input (Nothing counts as erS.A), upper-cases it
    ''' invariantly, and maps exactly five codes to family values; anything else gives erS.A.
    ''' </summary>
    Public Shared Function NormalizeSpecialSurfaceFamily(ByVal Value As String) As String
        Dim normalizedFamily As String
        Select Case Replace(Replace(If(Value, erS.A), erS.ag, erS.A), erS.Fl, erS.A).ToUpperInvariant
            Case erS.fa
                normalizedFamily = erS.Bp
            Case erS.fB
                normalizedFamily = erS.Bl
            Case erS.fb
                normalizedFamily = erS.Br
            Case erS.fC
                normalizedFamily = erS.Bh
            Case erS.fc
                normalizedFamily = erS.BH
            Case Else
                normalizedFamily = erS.A
        End Select
        Return normalizedFamily
    End Function

    ''' <summary>
    ''' Same cleanup as NormalizeSpecialSurfaceFamily, but each family accepts extra alias codes,
    ''' except the erS.Br family, which has only one.
    ''' </summary>
    Friend Shared Function GetSpecialSurfaceFamily(ByVal Value As String) As String
        Dim normalizedValue As String = Replace(Replace(If(Value, erS.A), erS.ag, erS.A), erS.Fl, erS.A).ToUpperInvariant
        Select Case normalizedValue
            Case erS.fa, erS.fD, erS.fd, erS.fE, erS.fe
                Return erS.Bp
            Case erS.fB, erS.fF, erS.ff, erS.fG
                Return erS.Bl
            Case erS.fb
                Return erS.Br
            Case erS.fC, erS.fg, erS.fH
                Return erS.Bh
            Case erS.fc, erS.fh, erS.fI
                Return erS.BH
            Case Else
                Return erS.A
        End Select
    End Function

    ''' <summary>
    ''' Tests through the five-case NormalizeSpecialSurfaceFamily rather than
    ''' GetSpecialSurfaceFamily, so the two can disagree on the extra alias codes.
    ''' </summary>
    Public Shared Function IsSpecialSurfaceFamily(ByVal Value As String) As Boolean
        Return NormalizeSpecialSurfaceFamily(Value) <> erS.A
    End Function

    ''' <summary>
    ''' Outputs are reset to Nothing first and set only after all three anchors convert into
    ''' temporaries. Any failure therefore returns False with no partial points exposed.
    ''' </summary>
    Public Function TryGetSpecialSurfaceViewPoints(ByRef ViewPoint1 As Point3, ByRef ViewPoint2 As Point3, ByRef ViewPoint3 As Point3) As Boolean
        Dim convertedPoint1 As Point3
        Dim convertedPoint2 As Point3
        Dim convertedPoint3 As Point3

        ViewPoint1 = Nothing
        ViewPoint2 = Nothing
        ViewPoint3 = Nothing

        If SpecialSurfaceViewAnchors Is Nothing Then Return False
        convertedPoint1 = Nothing
        convertedPoint2 = Nothing
        convertedPoint3 = Nothing

        If Not TryConvertSpecialSurfaceViewPoint(SpecialSurfaceViewAnchors.Point1, convertedPoint1) Then Return False
        If Not TryConvertSpecialSurfaceViewPoint(SpecialSurfaceViewAnchors.Point2, convertedPoint2) Then Return False
        If Not TryConvertSpecialSurfaceViewPoint(SpecialSurfaceViewAnchors.Point3, convertedPoint3) Then Return False

        ViewPoint1 = convertedPoint1
        ViewPoint2 = convertedPoint2
        ViewPoint3 = convertedPoint3
        Return True
    End Function

End Class
