' Locates points along an IFC member's path and keeps per-end thickness-routing and
' flange-connectivity state. Anchors resolve recursively: node names and member ratios become a
' fraction of path length, which FindPointAtRatio interpolates over the ordered path points, and
' midpoint and cross-point anchors combine already resolved sub-anchors. FindPointAtRatio,
' GetPointAtNode, GetNodeDistance and the node-name overload first redirect to the member returned
' by GetPrimary, so geometry is read from that member. Automatic axis offsets are written by
' ApplyResolvedThicknessRoutingOffset and removed by ClearThicknessRoutingOffsets, which resets a
' UI offset only while it still holds the automatic value. Flange connectivity per end is rebuilt
' through a caller-supplied candidate finder and a clearance check, and the rebuild reports
' whether either end's set changed.
Imports AlreTor.Pat_Node
Imports Serilog
Imports System.Windows.Media.Media3D

Partial Public Class Pat_IFC_Member
    Inherits Pat_Member

    ''' <summary>
    ''' Connection recorded per end by ApplyResolvedThicknessRoutingOffset;
    ''' HasResolvedThicknessRoutingOffset reports only whether it is set, not the offset value.
    ''' </summary>
    Private StartThicknessResolvedSource As IFCMemConnect
    Private EndThicknessResolvedSource As IFCMemConnect
    ''' <summary>
    ''' Value last written automatically into the matching UI axis offset, or Nothing when none was
    ''' applied; ClearThicknessRoutingOffsets compares against it to detect a UI offset the user has
    ''' not changed.
    ''' </summary>
    Private StartThicknessRoutingOffset As Nullable(Of Decimal)
    Private EndThicknessRoutingOffset As Nullable(Of Decimal)
    Private StartHorizontalThicknessContribution As HorizontalThicknessContribution
    Private EndHorizontalThicknessContribution As HorizontalThicknessContribution
    ''' <summary>
    ''' Backing field for EqualLengthCorrectionWarning; the setter stores "" instead of Nothing.
    ''' </summary>
    Private EqualLengthCorrectionWarningValue As String
    ''' <summary>
    ''' Members found by BuildFlangeConnectivity at each end; RebuildFlangeConnectivity and
    ''' ContainsRecordedFlangeConnection read these sets, so they must exist before either runs.
    ''' </summary>
    Private StartFlangeConnectivity As HashSet(Of Pat_IFC_Member)
    Private EndFlangeConnectivity As HashSet(Of Pat_IFC_Member)

    ''' <summary>
    ''' Resolves an anchor into a point by its Kind; the MidPoint and CrossPoint kinds recurse into
    ''' this same method for their sub-anchors, so nested anchors resolve depth-first and any
    ''' failing sub-anchor fails the whole anchor.
    ''' </summary>
    Private Function FindPointInIFCMember(ByVal Anch As SpecialSurfacePointAnchor, ByRef AnchPoint As Point3) As Boolean
        AnchPoint = Nothing
        If Anch Is Nothing Then Return False

        Select Case Anch.Kind
            Case SpecialSurfacePointAnchorKind.Node
                ' A named node is tried first on the anchor member's primary; if the name is not
                ' found there, the anchor's Ratio along the member is used instead.
                Dim AnchMember = Anch.AnchorMember?.GetPrimary()
                If AnchMember IsNot Nothing AndAlso AnchMember.GetPointAtNode(Anch.NodeName, AnchPoint) Then Return True
                ' When AnchMember is Nothing this overload returns False, so a Node anchor without
                ' a member never produces a point.
                Return FindPointInIFCMember(AnchMember, Anch.Ratio, AnchPoint)

            Case SpecialSurfacePointAnchorKind.MemberRatio
                Dim AnchMember = Anch.AnchorMember?.GetPrimary()
                ' Both segment node names must be set; the point is taken at SegmentRatio between
                ' those two nodes with clamping on, and the member-wide Ratio is the fallback.
                If AnchMember IsNot Nothing AndAlso Anch.SegmentStartNodeName <> ProNode1.NoName AndAlso Anch.SegmentEndNodeName <> ProNode1.NoName _
                    AndAlso AnchMember.FindPointInIFCMember(Anch.SegmentStartNodeName, Anch.SegmentEndNodeName, Anch.SegmentRatio,
                                                            AnchPoint, True) Then Return True
                Return FindPointInIFCMember(AnchMember, Anch.Ratio, AnchPoint)

            Case SpecialSurfacePointAnchorKind.MidPoint
                Dim First As Point3 = Nothing, Second As Point3 = Nothing
                ' Both ends must resolve before averaging; a failure of either returns False with
                ' AnchPoint still Nothing.
                If Not FindPointInIFCMember(Anch.FirstPoint, First) Then Return False
                If Not FindPointInIFCMember(Anch.SecondPoint, Second) Then Return False
                ' Component-wise average, e.g. (0,0,0) and (4,2,6) give (2,1,3); the result
                ' carries no node name.
                AnchPoint = New Point3((First.x + Second.x) / 2, (First.y + Second.y) / 2, (First.z + Second.z) / 2, ProNode1.NoName)
                Return True

            Case SpecialSurfacePointAnchorKind.CrossPoint
                Dim Line1Start As Point3 = Nothing, Line1End As Point3 = Nothing, Line2Start As Point3 = Nothing, Line2End As Point3 = Nothing
                If Not FindPointInIFCMember(Anch.Line1Start, Line1Start) Then Return False
                If Not FindPointInIFCMember(Anch.Line1End, Line1End) Then Return False
                If Not FindPointInIFCMember(Anch.Line2Start, Line2Start) Then Return False
                If Not FindPointInIFCMember(Anch.Line2End, Line2End) Then Return False

                Try
                    ' All four line ends are resolved first; IgnoreAxis is passed through so
                    ' ComputeCrossPoint can leave one coordinate out of the intersection.
                    AnchPoint = Pat_Math.ComputeCrossPoint(Line1Start, Line1End, Line2Start, Line2End, Anch.IgnoreAxis)
                    Return AnchPoint IsNot Nothing
                Catch ex As Exception
                    Return False
                End Try
        End Select
        ' Reached for any Kind not handled above.
        Return False
    End Function

    ''' <summary>
    ''' Resolves a point at a whole-member ratio on the member's primary, with FindPointAtRatio's
    ''' default clamping to 0..1.
    ''' </summary>
    Private Function FindPointInIFCMember(ByVal Member As Pat_IFC_Member, ByVal Ratio As Decimal, ByRef AnchPoint As Point3) As Boolean
        AnchPoint = Nothing
        If Member Is Nothing Then Return False
        Return Member.GetPrimary.FindPointAtRatio(Ratio, AnchPoint)
    End Function

    ''' <summary>
    ''' Walks the ordered path points, sums their segment lengths, and interpolates the point at
    ''' RatioToFind times that total. Example: points (0,0,0),(3,0,0),(3,4,0) give length 7; ratio
    ''' 0.5 targets 3.5, the first segment ends at 3, so the second segment is used with (3.5-3)/4 =
    ''' 0.125, giving (3,0.5,0).
    ''' </summary>
    Friend Function FindPointAtRatio(ByVal RatioToFind As Decimal, ByRef PointAtRatio As Point3, _
                                     Optional ByVal ClampRatio As Boolean = True) As Boolean
        PointAtRatio = Nothing
        Dim primary = Me.GetPrimary()
        If Not ReferenceEquals(primary, Me) Then
            Return primary.FindPointAtRatio(RatioToFind, PointAtRatio, ClampRatio)
        End If

        Dim orderedPoints = Me.GetOrderedPathPoints()
        ' At least two path points are needed to form a segment.
        If orderedPoints Is Nothing OrElse orderedPoints.Count < 2 Then Return False

        Dim clampedRatio As Decimal = RatioToFind
        ' With clamping the ratio stays within the path ends; without it, values below 0 or above
        ' 1 extrapolate past the first or last segment.
        If ClampRatio Then
            If clampedRatio < 0 Then
                clampedRatio = 0D
            ElseIf clampedRatio > 1D Then
                clampedRatio = 1D
            End If
        End If

        Dim totalLength As Double = 0.0R
        For i As Integer = 0 To orderedPoints.Count - 2
            totalLength += orderedPoints(i).Distance(orderedPoints(i + 1).x, orderedPoints(i + 1).y, orderedPoints(i + 1).z)
        Next

        ' A path whose total length is within Tolerance has no usable direction, so no point is
        ' returned.
        If totalLength <= Tolerance Then Return False

        Dim targetDistance As Double = CDbl(clampedRatio) * totalLength
        Dim accumulatedDistance As Double = 0.0R

        For i As Integer = 0 To orderedPoints.Count - 2
            Dim p0 = orderedPoints(i)
            Dim p1 = orderedPoints(i + 1)
            Dim segmentLength As Double = p0.Distance(p1.x, p1.y, p1.z)
            ' Zero-length segments are skipped and add nothing to the accumulated distance, so
            ' duplicate consecutive points do not shift the result.
            If segmentLength <= Tolerance Then
                Continue For
            End If

            ' The last segment is always taken so unclamped targets past the end still produce a
            ' point; e.g. ratio 1.5 on the 7-long path targets 10.5, giving (10.5-3)/4 = 1.875 on
            ' the last segment, i.e. (3,7.5,0).
            If accumulatedDistance + segmentLength >= targetDistance - Tolerance OrElse i = orderedPoints.Count - 2 Then
                ' Also negative for a negative unclamped target on the first segment, which
                ' extrapolates backwards from p0.
                Dim segmentRatio As Double = (targetDistance - accumulatedDistance) / segmentLength
                If ClampRatio Then
                    If segmentRatio < 0 Then
                        segmentRatio = 0
                    ElseIf segmentRatio > 1 Then
                        segmentRatio = 1
                    End If
                End If

                PointAtRatio = New Point3(
                    CDec(CDbl(p0.x) + segmentRatio * CDbl(p1.x - p0.x)),
                    CDec(CDbl(p0.y) + segmentRatio * CDbl(p1.y - p0.y)),
                    CDec(CDbl(p0.z) + segmentRatio * CDbl(p1.z - p0.z)),
                    ProNode1.NoName)
                Return True
            End If

            accumulatedDistance += segmentLength
        Next

        Return False
    End Function

    ''' <summary>
    ''' Returns a node's position as a fraction of the summed distances between consecutive
    ''' OrderNodesArray entries. Example: nodes at 0, 2 and 6 along a straight line give a total of
    ''' 6, so the middle node's ratio is 2/6 ≈ 0.333.
    ''' </summary>
    Friend Function FindRatioOfNodeInIFCMember(ByVal NodeName As String, ByRef Ratio As Decimal) As Boolean
        ' Ratio defaults to 0 here, which is the value returned for a match on PG_StartNode.
        Ratio = Nothing
        If NodeName = ProNode1.NoName Then Return False

        If PG_StartNode IsNot Nothing AndAlso PG_StartNode.Name = NodeName Then
            Return True
        ElseIf PG_EndNode IsNot Nothing AndAlso PG_EndNode.Name = NodeName Then
            Ratio = 1
            Return True
        ElseIf OrderNodesArray Is Nothing OrElse OrderNodesArray.Length = 0 Then
            Return False
        End If

        Dim TotalLen As Double = 0.0R
        For i As Integer = 0 To OrderNodesArray.Length - 2
            ' Pairs with a Nothing entry are left out of the total, and the accumulation loop
            ' below skips them the same way, so both sums stay consistent.
            If OrderNodesArray(i) IsNot Nothing AndAlso OrderNodesArray(i + 1) IsNot Nothing Then
                TotalLen += OrderNodesArray(i).Distance(OrderNodesArray(i + 1))
            End If
        Next
        If TotalLen <= Tolerance Then Return False

        Dim LenAccumulated As Double = 0.0R
        For i As Integer = 0 To OrderNodesArray.Length - 1
            Dim node As Pat_Node = OrderNodesArray(i)
            ' The first entry with a matching name wins when names repeat.
            If node IsNot Nothing AndAlso node.Name = NodeName Then
                Ratio = CDec(LenAccumulated / TotalLen)
                Return True
            End If
            If i < OrderNodesArray.Length - 1 AndAlso node IsNot Nothing AndAlso OrderNodesArray(i + 1) IsNot Nothing Then
                LenAccumulated += node.Distance(OrderNodesArray(i + 1))
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Finds the first segment of OrderNodesArray that contains TestNode within 0.0005, returning
    ''' its end node names, the position inside it and the position along the whole member. Example:
    ''' segments of length 3 and 4 with the node 1 unit into the second give RatioInSegment 0.25 and
    ''' SegmentRatio (3+0.25*4)/7 ≈ 0.571.
    ''' </summary>
    Friend Function FindSegmentInIFCMember(ByVal TestNode As Pat_Node, ByRef SegmentRatio As Decimal, ByRef SegmentStartNodeName As String, _
                                           ByRef SegmentEndNodeName As String, ByRef RatioInSegment As Decimal) As Boolean
        SegmentRatio = Nothing
        RatioInSegment = Nothing
        SegmentStartNodeName = ProNode1.NoName
        SegmentEndNodeName = ProNode1.NoName

        If TestNode Is Nothing OrElse OrderNodesArray Is Nothing OrElse OrderNodesArray.Length < 2 Then Return False

        Dim TotalLen As Double = 0.0R
        For i As Integer = 0 To OrderNodesArray.Length - 2
            If OrderNodesArray(i) IsNot Nothing AndAlso OrderNodesArray(i + 1) IsNot Nothing Then
                TotalLen += OrderNodesArray(i).Distance(OrderNodesArray(i + 1))
            End If
        Next
        If TotalLen <= Tolerance Then Return False

        Dim LenAccumulated As Double = 0.0R
        For i As Integer = 0 To OrderNodesArray.Length - 2
            Dim node1 As Pat_Node = OrderNodesArray(i)
            Dim node2 As Pat_Node = OrderNodesArray(i + 1)
            If node1 Is Nothing OrElse node2 Is Nothing Then Continue For

            Dim SegLen As Double = node1.Distance(node2)
            ' Zero-length segments are skipped and not added to LenAccumulated, which matches
            ' their zero share of TotalLen.
            If SegLen <= Tolerance Then Continue For

            Dim Found As Boolean = False
            ' Endpoint equality is tested before InBetween; a node shared by two segments
            ' therefore matches the earlier one with ratio 1, which gives the same SegmentRatio as
            ' ratio 0 on the next.
            If TestNode.IsEqual(node1, CDec(0.0005)) Then
                RatioInSegment = 0
                Found = True
            ElseIf TestNode.IsEqual(node2, CDec(0.0005)) Then
                RatioInSegment = 1
                Found = True
            ElseIf TestNode.InBetween(node1, node2, True, CDec(0.0005)) Then
                RatioInSegment = CDec(node1.Distance(TestNode) / SegLen)
                Found = True
            End If

            If Found Then
                ' A Nothing node name is reported as ProNode1.NoName.
                SegmentStartNodeName = If(node1.Name, ProNode1.NoName)
                SegmentEndNodeName = If(node2.Name, ProNode1.NoName)
                SegmentRatio = CDec((LenAccumulated + CDbl(RatioInSegment) * SegLen) / TotalLen)
                Return True
            End If

            LenAccumulated += SegLen
        Next

        Return False
    End Function

    ''' <summary>
    ''' Punkt ustalony dla Nodu (po nazwie). 
    ''' </summary>
    Private Function GetPointAtNode(ByVal NodeName As String, ByRef NodePoint As Point3) As Boolean
        NodePoint = Nothing
        If NodeName = ProNode1.NoName Then Return False

        Dim PrimaryMember = GetPrimary()
        If Not ReferenceEquals(PrimaryMember, Me) Then
            Return PrimaryMember.GetPointAtNode(NodeName, NodePoint)
        End If

        Dim PathPoints = GetOrderedPathPoints()
        If PathPoints Is Nothing OrElse PathPoints.Count < 2 Then Return False
        ' When path points and ordered nodes correspond one-to-one, the point comes from the path
        ' at the node's index rather than from the node's own coordinates.
        If OrderNodesArray IsNot Nothing AndAlso PathPoints.Count = OrderNodesArray.Length Then
            Dim idx As Integer = Array.FindIndex(OrderNodesArray, Function(OrderNode As Pat_Node) OrderNode IsNot Nothing AndAlso OrderNode.Name = NodeName)
            If idx >= 0 Then
                NodePoint = New Point3(PathPoints(idx))
                Return True
            End If
        End If

        ' Without that correspondence the node is located by its fractional position and
        ' interpolated, clamped to the path.
        Dim NodeRatio As Decimal = Nothing
        If Not GetNodeDistance(NodeName, NodeRatio) Then Return False
        Return FindPointAtRatio(NodeRatio, NodePoint)
    End Function

    ''' <summary>
    ''' Położenie nodu (po nazwie) wzdłuż elementu jako ułamek jego długości.
    ''' </summary>
    Private Function GetNodeDistance(ByVal NodeName As String, ByRef Distance As Decimal) As Boolean
        Distance = Nothing
        If NodeName = ProNode1.NoName Then Return False

        Dim PrimaryMember = GetPrimary()
        If Not ReferenceEquals(PrimaryMember, Me) Then
            Return PrimaryMember.GetNodeDistance(NodeName, Distance)
        ElseIf PG_StartNode IsNot Nothing AndAlso PG_StartNode.Name = NodeName Then
            Return True
        ElseIf PG_EndNode IsNot Nothing AndAlso PG_EndNode.Name = NodeName Then
            Distance = 1
            Return True
        ElseIf OrderNodesArray Is Nothing OrElse OrderNodesArray.Length = 0 Then
            Return False
        End If

        Dim NodeIndex As Integer = Array.FindIndex(OrderNodesArray, Function(OrderNode As Pat_Node) OrderNode IsNot Nothing AndAlso OrderNode.Name = NodeName)
        ' Any other node must appear in OrderNodesArray by name.
        If NodeIndex < 0 Then Return False

        Dim PathPoints = GetOrderedPathPoints()
        ' With one path point per ordered node, the ratio is the path length up to the node's
        ' index divided by the total path length.
        If PathPoints IsNot Nothing AndAlso PathPoints.Count = OrderNodesArray.Length Then
            Dim TotalLen As Double = 0.0R
            For i As Integer = 0 To PathPoints.Count - 2
                TotalLen += PathPoints(i).Distance(PathPoints(i + 1).x, PathPoints(i + 1).y, PathPoints(i + 1).z)
            Next
            If TotalLen <= Tolerance Then Return False

            Dim LenAccumulated As Double = 0.0R
            For i As Integer = 0 To NodeIndex - 1
                LenAccumulated += PathPoints(i).Distance(PathPoints(i + 1).x, PathPoints(i + 1).y, PathPoints(i + 1).z)
            Next
            Distance = CDec(LenAccumulated / TotalLen)
            Return True
        End If

        ' Otherwise the ratio is measured between the node coordinates themselves.
        Return FindRatioOfNodeInIFCMember(NodeName, Distance)
    End Function

    ''' <summary>
    ''' Maps a ratio between two named nodes onto the whole member and interpolates there.
    ''' </summary>
    Private Function FindPointInIFCMember(ByVal NodeName1 As String, ByVal NodeName2 As String, ByVal RatioAlong As Decimal, _
                                          ByRef Point As Point3, Optional ByVal ClampRatio As Boolean = True) As Boolean
        Point = Nothing

        Dim PrimaryMember = GetPrimary()
        If Not ReferenceEquals(PrimaryMember, Me) Then
            Return PrimaryMember.FindPointInIFCMember(NodeName1, NodeName2, RatioAlong, Point, ClampRatio)
        End If

        Dim StartRatio As Decimal = Nothing
        Dim EndRatio As Decimal = Nothing
        If Not GetNodeDistance(NodeName1, StartRatio) OrElse Not GetNodeDistance(NodeName2, EndRatio) Then Return False

        ' Example: nodes at 0.2 and 0.6 with RatioAlong 0.5 give 0.4; with the names swapped (0.6
        ' then 0.2) and RatioAlong 0.25 the result is 0.6+0.25*(-0.4) = 0.5, so direction follows
        ' the argument order.
        Dim ChordRatio As Decimal = StartRatio + (RatioAlong * (EndRatio - StartRatio))
        Return FindPointAtRatio(ChordRatio, Point, ClampRatio)
    End Function

    ''' <summary>
    ''' Punkt ustalony dla Nodu(po obiekcie.) Używa obliczania ułamka przecięcia wzdłuż elementu zatem pasuje do punktu podążającego.
    ''' </summary>
    Private Function FindPointInIFCMember(ByVal Node As Pat_Node, ByRef PointAtNode As Point3, _
                                          Optional ByVal AllowExtrapolation As Boolean = False) As Boolean
        PointAtNode = Nothing
        ' StartNode and EndNode define the chord used to project the node below, so both are
        ' required.
        If Node Is Nothing OrElse StartNode Is Nothing OrElse EndNode Is Nothing Then Return False

        Dim PrimaryMember = GetPrimary()
        ' A named node resolves directly on the primary member when possible; projection is only
        ' the fallback.
        If If(Node.Name, ProNode1.NoName) <> ProNode1.NoName AndAlso PrimaryMember.GetPointAtNode(Node.Name, PointAtNode) Then Return True

        Dim PointAtRatio As Decimal = Nothing
        Dim VectorX As Decimal = EndNode.x - StartNode.x
        Dim VectorY As Decimal = EndNode.y - StartNode.y
        Dim VectorZ As Decimal = EndNode.z - StartNode.z

        ' The ratio is read from the first axis along which the chord has a non-zero extent, so
        ' the node is taken to lie on the chord. Example: start (0,0,0), end (10,5,0) and node x =
        ' 4 give 0.4.
        If Math.Abs(VectorX) > 0.000000000001D Then
            PointAtRatio = (Node.x - StartNode.x) / VectorX
        ElseIf Math.Abs(VectorY) > 0.000000000001D Then
            PointAtRatio = (Node.y - StartNode.y) / VectorY
        ElseIf Math.Abs(VectorZ) > 0.000000000001D Then
            PointAtRatio = (Node.z - StartNode.z) / VectorZ
        Else
            Return False
        End If

        Dim StartNodeName As String = If(StartNode.Name, ProNode1.NoName)
        Dim EndNodeName As String = If(EndNode.Name, ProNode1.NoName)
        ' Clamping is the inverse of AllowExtrapolation; the ratio is first applied between the
        ' named chord ends and then, failing that, to the whole member.
        If StartNodeName <> ProNode1.NoName AndAlso EndNodeName <> ProNode1.NoName _
            AndAlso PrimaryMember.FindPointInIFCMember(StartNodeName, EndNodeName, PointAtRatio, PointAtNode, Not AllowExtrapolation) Then Return True

        Return PrimaryMember.FindPointAtRatio(PointAtRatio, PointAtNode, Not AllowExtrapolation)
    End Function

    ''' <summary>
    ''' True when a source member is recorded for the start-side horizontal thickness contribution.
    ''' </summary>
    Friend ReadOnly Property StartHasHorizontalThicknessContribution() As Boolean
        Get
            Return StartHorizontalThicknessContribution.HorizontalContributionSource IsNot Nothing
        End Get
    End Property

    Friend ReadOnly Property EndHasHorizontalThicknessContribution() As Boolean
        Get
            Return EndHorizontalThicknessContribution.HorizontalContributionSource IsNot Nothing
        End Get
    End Property

    Friend ReadOnly Property StartHorizontalThicknessContributionSource() As Pat_IFC_Member
        Get
            Return StartHorizontalThicknessContribution.HorizontalContributionSource
        End Get
    End Property

    Friend ReadOnly Property EndHorizontalThicknessContributionSource() As Pat_IFC_Member
        Get
            Return EndHorizontalThicknessContribution.HorizontalContributionSource
        End Get
    End Property

    Friend Property EqualLengthCorrectionWarning() As String
        Get
            Return EqualLengthCorrectionWarningValue
        End Get
        Set(ByVal value As String)
            ' Nothing is stored as "", and an ordinal match with the current value returns early
            ' so no redundant change notification is raised.
            Dim NewValue As String = If(value, "")
            If String.Equals(EqualLengthCorrectionWarningValue, NewValue, StringComparison.Ordinal) Then Return

            EqualLengthCorrectionWarningValue = NewValue
            ' The notification uses the name EqualLengthCorrectionWarningText, so anything bound
            ' to that name refreshes.
            OnPropertyChanged("EqualLengthCorrectionWarningText")
        End Set
    End Property

    ''' <summary>
    ''' Captures only the two routing offsets; resolved sources, UI offsets and flange sets are not
    ''' part of the snapshot.
    ''' </summary>
    Friend Function CaptureSnapshot() As Tuple(Of Nullable(Of Decimal), Nullable(Of Decimal))
        Return Tuple.Create(StartThicknessRoutingOffset, EndThicknessRoutingOffset)
    End Function

    ''' <summary>
    ''' Restores offsets captured by CaptureSnapshot exactly, including Nothing values; UI axis
    ''' offsets are left unchanged.
    ''' </summary>
    Friend Sub ApplySnapshot(ByVal Snapshot As Tuple(Of Nullable(Of Decimal), Nullable(Of Decimal)))
        If Snapshot Is Nothing Then Throw New ArgumentNullException("Snapshot")
        StartThicknessRoutingOffset = Snapshot.Item1
        EndThicknessRoutingOffset = Snapshot.Item2
    End Sub

    ''' <summary>
    ''' Routing offsets are cleared first, while they still hold the values needed to recognize
    ''' unchanged UI offsets; the warning goes through its property so the change is announced.
    ''' </summary>
    Friend Sub ResetAutomaticOffsets()
        ClearThicknessRoutingOffsets(True)
        ClearFlangeConnectivityCache()
        StartHorizontalThicknessContribution = Nothing
        EndHorizontalThicknessContribution = Nothing
        EqualLengthCorrectionWarning = ""
    End Sub

    ''' <summary>
    ''' With IgnoreAutoAxisOffsets False only the resolved sources are cleared and the routing
    ''' offsets stay.
    ''' </summary>
    Friend Sub ClearThicknessRoutingOffsets(ByVal IgnoreAutoAxisOffsets As Boolean)
        If IgnoreAutoAxisOffsets Then
            If StartThicknessRoutingOffset.HasValue Then
                If IsAutoAxisStartOffsetEnabled Then
                    ' The UI offset is zeroed only if it still equals the automatic value within
                    ' 0.000001, so a value the user has since edited is kept.
                    If Math.Abs(UI_AxisStartOffset - StartThicknessRoutingOffset.Value) <= 0.000001D Then UI_AxisStartOffset = 0
                End If
                StartThicknessRoutingOffset = Nothing
            End If
            If EndThicknessRoutingOffset.HasValue Then
                If IsAutoAxisEndOffsetEnabled Then
                    If Math.Abs(UI_AxisEndOffset - EndThicknessRoutingOffset.Value) <= 0.000001D Then UI_AxisEndOffset = 0
                End If
                EndThicknessRoutingOffset = Nothing
            End If
        End If

        StartThicknessResolvedSource = Nothing
        EndThicknessResolvedSource = Nothing
    End Sub

    ''' <summary>
    ''' Acts only when the connection's MClass contains STR_PowierzchniaWewBelka; other connections
    ''' leave all state untouched.
    ''' </summary>
    Friend Sub ApplyResolvedThicknessRoutingOffset(ByVal IsStart As Boolean, ByVal ResolvedSource As IFCMemConnect, _
                                                   ByVal Value As Decimal, ByVal ApplyAutoAxisOffsets As Boolean)

        If ResolvedSource Is Nothing Then
            Return
        End If

        If InStr(If(ResolvedSource.MClass, ""), STR_PowierzchniaWewBelka, CompareMethod.Text) > 0 Then
            If IsStart Then
                ' The result of Clone is stored, and the previous routing offset is dropped before
                ' deciding whether to apply a new one.
                StartThicknessResolvedSource = ResolvedSource.Clone
                StartThicknessRoutingOffset = Nothing
                ' When applied, the UI offset and routing offset are set equal, which is the match
                ' ClearThicknessRoutingOffsets later checks for.
                If ApplyAutoAxisOffsets AndAlso IsAutoAxisStartOffsetEnabled Then
                    UI_AxisStartOffset = Value
                    StartThicknessRoutingOffset = Value
                    Return
                End If
            Else
                EndThicknessResolvedSource = ResolvedSource.Clone
                EndThicknessRoutingOffset = Nothing
                If ApplyAutoAxisOffsets AndAlso IsAutoAxisEndOffsetEnabled Then
                    UI_AxisEndOffset = Value
                    EndThicknessRoutingOffset = Value
                End If
            End If
        End If
    End Sub

    Friend Function HasResolvedThicknessRoutingOffset(ByVal IsStart As Boolean) As Boolean
        If IsStart Then
            Return StartThicknessResolvedSource IsNot Nothing
        Else
            Return EndThicknessResolvedSource IsNot Nothing
        End If
    End Function

    ''' <summary>
    ''' TryGetMemberSideAtCommonNode picks the end touching CommonNode; a node at neither end gives
    ''' False.
    ''' </summary>
    Friend Function HasResolvedThicknessRoutingOffsetAtNode(ByVal CommonNode As Pat_Node) As Boolean
        Dim IsStart As Boolean
        If Not TryGetMemberSideAtCommonNode(CommonNode, IsStart) Then Return False
        Return HasResolvedThicknessRoutingOffset(IsStart)
    End Function

    ''' <summary>
    ''' Hands out the result of Clone rather than the stored field.
    ''' </summary>
    Friend Function GetResolvedThicknessRoutingSource(ByVal IsStart As Boolean) As IFCMemConnect
        Dim ResolvedSource As IFCMemConnect = If(IsStart, StartThicknessResolvedSource, EndThicknessResolvedSource)
        If ResolvedSource Is Nothing Then Return Nothing
        Return ResolvedSource.Clone
    End Function

    Private Shared Function MatchesFlangeCandidate(ByVal MemberList As List(Of Pat_IFC_Member), ByVal OtherConnection As IFCMemConnect, _
                                                   ByVal Node_X As Pat_Node, Optional ByVal CandidateFinder As Func(Of IFCMemConnect, String, Pat_IFC_Member) = Nothing) As Boolean

        ' Without a finder the member list lookup is used; a supplied finder is called with
        ' Nothing as its string argument.
        Dim Candidate As Pat_IFC_Member = If(CandidateFinder Is Nothing, GetIFCMemberByConnection(MemberList, OtherConnection), CandidateFinder(OtherConnection, Nothing))
        Return Candidate IsNot Nothing AndAlso Candidate.HasResolvedThicknessRoutingOffsetAtNode(Node_X)
    End Function

    ''' <summary>
    ''' Creates empty sets rather than Nothing, which the SetEquals and Any calls elsewhere require.
    ''' </summary>
    Friend Sub ClearFlangeConnectivityCache()

        StartFlangeConnectivity = New HashSet(Of Pat_IFC_Member)
        EndFlangeConnectivity = New HashSet(Of Pat_IFC_Member)
    End Sub

    Friend Function RebuildFlangeConnectivity(ByVal CandidateFinder As Func(Of IFCMemConnect, String, Pat_IFC_Member), _
                                              ByVal CommonNodeThreshold As Decimal, Optional ByVal RestrictToPreviousConnections As Boolean = False) As Boolean

        Dim NewStart As HashSet(Of Pat_IFC_Member) = BuildFlangeConnectivity(True, CandidateFinder, CommonNodeThreshold, RestrictToPreviousConnections)
        Dim NewEnd As HashSet(Of Pat_IFC_Member) = BuildFlangeConnectivity(False, CandidateFinder, CommonNodeThreshold, RestrictToPreviousConnections)
        ' Both new sets are built before the fields are replaced, so RestrictToPreviousConnections
        ' filters against the earlier sets; the result is True if either end changed.
        Dim Changed As Boolean = Not StartFlangeConnectivity.SetEquals(NewStart) OrElse Not EndFlangeConnectivity.SetEquals(NewEnd)

        StartFlangeConnectivity = NewStart
        EndFlangeConnectivity = NewEnd
        Return Changed
    End Function

    ''' <summary>
    ''' Collects members at one end that pass every filter below and the projected clearance check.
    ''' An empty set is returned when no finder is given, automatic thickness offset is off for that
    ''' end, or the end node or its connection list is missing.
    ''' </summary>
    Private Function BuildFlangeConnectivity(ByVal IsStart As Boolean, ByVal CandidateFinder As Func(Of IFCMemConnect, String, Pat_IFC_Member), _
                                             ByVal CommonNodeThreshold As Decimal, ByVal RestrictToPreviousConnections As Boolean) As HashSet(Of Pat_IFC_Member)

        Dim ConnectedMembers As New HashSet(Of Pat_IFC_Member)
        If CandidateFinder Is Nothing Then Return ConnectedMembers

        Dim HasCorrectionToApply As Boolean = If(IsStart, IsAutoStartThicknessOffsetEnabled, IsAutoEndThicknessOffsetEnabled)
        If Not HasCorrectionToApply Then Return ConnectedMembers

        Dim Node_X As Pat_Node = If(IsStart, PG_StartNode, PG_EndNode)
        Dim RowIfcMemConnect As List(Of IFCMemConnect) = If(IsStart, StartIFCMemConnect, EndIFCMemConnect)
        If Node_X Is Nothing OrElse RowIfcMemConnect Is Nothing Then
            Return ConnectedMembers
        End If

        ' Read before any replacement, so the filter below sees the previous result.
        Dim PreviousConnections As HashSet(Of Pat_IFC_Member) = If(IsStart, StartFlangeConnectivity, EndFlangeConnectivity)
        Dim SourceFlangeOppositeDirection As Vector3D = GetFlangeOppositeDirection(Me)
        ' A manual offset means automatic axis offset is off and the UI value differs from zero by
        ' more than 0.000001.
        Dim SourceHasManualAxisOffset As Boolean = Not If(IsStart, IsAutoAxisStartOffsetEnabled, IsAutoAxisEndOffsetEnabled) AndAlso Math.Abs(If(IsStart, UI_AxisStartOffset, UI_AxisEndOffset)) > 0.000001D
        For Each OtherConnection As IFCMemConnect In RowIfcMemConnect
            Dim OtherMember As Pat_IFC_Member
            If OtherConnection Is Nothing Then
                Continue For
            End If

            ' The flange symmetry side is passed to the finder only when MClass equals STR_belka
            ' or STR_oplyw exactly; otherwise the finder gets Nothing.
            Dim MemberTypeFlange As Object = If(String.Equals(MClass, STR_belka) OrElse String.Equals(MClass, STR_oplyw), FlangeSymmetrySide, Nothing)
            OtherMember = CandidateFinder(OtherConnection, CStr(MemberTypeFlange))

            ' The member itself, as judged by ArePatIFCMembersEqual, is never included.
            If OtherMember Is Nothing OrElse ArePatIFCMembersEqual(OtherMember, Me, True) Then
                Continue For
            End If

            If RestrictToPreviousConnections AndAlso Not PreviousConnections.Any(Function(MemberPtr As Pat_IFC_Member) ArePatIFCMembersEqual(MemberPtr, OtherMember, True)) Then
                Continue For
            End If

            ' Candidates without a flange or whose class contains STR_PowierzchniaWewBelka are
            ' excluded.
            If OtherMember.FlangeDirection = Flange.None _
                OrElse InStr(If(OtherMember.MClass, ""), STR_PowierzchniaWewBelka, CompareMethod.Text) > 0 Then Continue For

            Dim OtherIsStart As Boolean

            ' The candidate's manual offset is read at whichever of its ends touches this member's
            ' end node; if neither end does, it counts as no manual offset.
            Dim CandidateHasManualAxisOffset As Boolean = OtherMember.TryGetMemberSideAtCommonNode(Node_X, OtherIsStart) _
                AndAlso Not If(OtherIsStart, OtherMember.IsAutoAxisStartOffsetEnabled, OtherMember.IsAutoAxisEndOffsetEnabled) _
                AndAlso Math.Abs(If(OtherIsStart, OtherMember.UI_AxisStartOffset, OtherMember.UI_AxisEndOffset)) > 0.000001D

            ' At least one of the two sides must carry a manual axis offset.
            If Not (SourceHasManualAxisOffset OrElse CandidateHasManualAxisOffset) Then
                Continue For
            End If

            Dim hasRequiredClearance As Boolean
            Dim analysisMessage As String = ""
            ' A member is added only when the check itself succeeds and reports the required
            ' clearance; a failed check just leaves it out.
            If FlangeClearanceCalculator.TryCheckProjectedClearance(IFCSegments, OtherMember.IFCSegments, _
                                                                    SourceFlangeOppositeDirection, CommonNodeThreshold, _
                                                                    hasRequiredClearance, analysisMessage, 0.001D) Then
                If hasRequiredClearance Then
                    ConnectedMembers.Add(OtherMember)
                End If
            End If
        Next
        Return ConnectedMembers
    End Function

    ''' <summary>
    ''' Membership uses ArePatIFCMembersEqual rather than HashSet.Contains.
    ''' </summary>
    Private Function ContainsRecordedFlangeConnection(ByVal IsStart As Boolean, ByVal OtherMember As Pat_IFC_Member) As Boolean

        Return (If(IsStart, StartFlangeConnectivity, EndFlangeConnectivity).Any(Function(MemberPtr As Pat_IFC_Member) ArePatIFCMembersEqual(MemberPtr, OtherMember, True)))
    End Function

    ''' <summary>
    ''' Type must be known before calling this due to I-shape.
    ''' </summary>
    Friend Function GetFlangeSymmetryNodeName() As String

        ' Checks run in this order and the first contained class string wins, so a class
        ' containing both STR_oplyw and STR_belka gets "XB".
        If MClass.Contains(STR_PowierzchniaWewBelka) Then
            Return "XA"
        ElseIf MClass.Contains(STR_skosnik) Then
            Return "XD"
        ElseIf MClass.Contains(STR_dwuteownik) Then
            Return "XC"
        ElseIf MClass.Contains(STR_teowniki) Then
            Return "XE"
        ElseIf MClass.Contains(STR_oplyw) Then
            Return "XB"
        ElseIf MClass.Contains(STR_belka) Then
            Return "XF"
        Else
            Return "XG"
        End If
    End Function

    ''' <summary>
    ''' Zwraca nazwę profilu Solid_model o wymiarach takich jak w definicji Tekla_profile_section.
    ''' </summary>
    Friend Function Get_Profile_from_Tekla_Section(ByVal Profile_Name_List As System.Collections.Generic.IList(Of Tekla.Structures.Catalogs.ProfileItem)) As String
        ' Matches the first three catalog parameters exactly against WidthA, WidthB and Thickness,
        ' and returns the first matching item's name.
        Dim Tekla_member_section As AnglesDB = Me.DesignGroupData.TGProfile
        If Tekla_member_section IsNot Nothing Then
            For Each member_profile As Tekla.Structures.Catalogs.ProfileItem In Profile_Name_List

                If (Tekla_member_section.WidthA = member_profile.aProfileItemParameters(0).Value) AndAlso _
                   (Tekla_member_section.WidthB = member_profile.aProfileItemParameters(1).Value) AndAlso _
                   (Tekla_member_section.Thickness = member_profile.aProfileItemParameters(2).Value) Then

                    ' The cast requires the matched item to be a LibraryProfileItem.
                    Return CType(member_profile, Tekla.Structures.Catalogs.LibraryProfileItem).ProfileName
                End If
            Next
        End If
        ' With no TGProfile or no match, the first list item's name is returned.
        Return CType(Profile_Name_List(0), Tekla.Structures.Catalogs.LibraryProfileItem).ProfileName
    End Function
End Class
