' Works out flange directions and orientation vectors for a panel's IFC members, tests whether
' nodes lie on panel edges, and holds the three-point inclined-peak state. AssignFlangeDirections
' is the main pass. It first resets every non-virtual member to Leg and sets its OrientationV. It
' then walks the members in list order, carrying the last vertical member's flange and
' horizontal-flange flag forward to the members after it, and ends by calling the symmetry pass
' that copies flanges across back-to-back pairs. The point-on-segment tests all work the same way:
' a point lies on a segment when its distances to both ends add up to the segment length within
' 0.00002. The three-point members keep Ip3Axis and Ip3MidPrefix in step, so
' IsThreePointInclinedPeak and ResolveThreePointNodeName follow whatever ApplyThreePointMode and
' ResetThreePointInclinedPeak last set.
Option Explicit On
Imports Tekla.Structures.Model
Imports AlreTor.Pat_Enums

Partial Public Class Pat_Panel
    Inherits PanelsInfo
    ''' <summary>
    ''' Tells whether thirdNode lies on the flange segment picked by flangeDirStr, by checking that
    ''' its distances to the two ends sum to the segment length. For example, with ends (0,0,0) and
    ''' (10,0,0), the point (4,0,0) gives 4+6=10 and passes, while (4,3,0) gives 5+6.708=11.708 and
    ''' fails.
    ''' </summary>
    Private Function CheckThirdPointValidity(ByVal thirdNode As Point3, ByVal flangeDirStr As String) As Boolean
        ' The panel types listed here, and any type containing Bkend.BG, skip the test and fall
        ' through to False.
        If Me.PanelType <> Bkend.BR And Me.PanelType <> Bkend.BT And Me.PanelType <> Bkend.Bk And Me.PanelType <> Bkend.BP And Not Me.PanelType.Contains(Bkend.BG) Then
            Dim B1FlangeX, B1FlangeY, B1FlangeZ As Decimal
            Dim B2FlangeX, B2FlangeY, B2FlangeZ As Decimal
            ' Each branch fills the two segment endpoints. When flangeDirStr matches no branch,
            ' both ends stay at the origin, so flDist is 0 and only a third point within tolerance
            ' of the origin passes.
            If flangeDirStr = Bkend.cP Or flangeDirStr = Bkend.dH Then
                B1FlangeX = Me.BasicNodes(0).x
                B1FlangeY = Me.BasicNodes(0).y
                B1FlangeZ = Me.BasicNodes(0).z
                B2FlangeX = Me.BasicNodes(1).x
                B2FlangeY = Me.BasicNodes(1).y
                B2FlangeZ = Me.BasicNodes(1).z
            ElseIf flangeDirStr = Bkend.cp Then
                ' The result of FindNode is used directly, so the named node is expected to exist
                ' on this panel.
                Dim flangeIpNode = Me.FindNode(Bkend.fy, NodeNameEnum.DefaultName, False)
                B1FlangeX = flangeIpNode.x
                B1FlangeY = flangeIpNode.y
                B1FlangeZ = flangeIpNode.z
                Dim FlangeEndName As String
                ' The end node depends on panel type; for BL-type panels the choice also depends
                ' on IsLongDirection.
                If Me.PanelType = Bkend.GU Then
                    FlangeEndName = Bkend.GV
                ElseIf Me.PanelType = Bkend.BK Or (Me.PanelType.Contains(Bkend.BL) And Not Me.IsLongDirection) Then
                    FlangeEndName = Bkend.fY
                ElseIf Me.PanelType = Bkend.GE Then
                    FlangeEndName = Bkend.Gc
                Else
                    FlangeEndName = Bkend.fx
                End If
                Dim FlangeEndNode = Me.FindNode(FlangeEndName, NodeNameEnum.DefaultName, False)
                B2FlangeX = FlangeEndNode.x
                B2FlangeY = FlangeEndNode.y
                B2FlangeZ = FlangeEndNode.z
            ElseIf flangeDirStr = Bkend.eA Then
                Dim flangeIpNode = Me.FindNode(Bkend.fz, NodeNameEnum.DefaultName, False)
                B1FlangeX = flangeIpNode.x
                B1FlangeY = flangeIpNode.y
                B1FlangeZ = flangeIpNode.z
                Dim FlangeEndName As String
                ' Unlike the branch above, the GE end node is used here only when the panel is not
                ' in its long direction; otherwise the end falls back to Bkend.fZ.
                If Me.PanelType = Bkend.BK Or (Me.PanelType.Contains(Bkend.BL) And Not Me.IsLongDirection) Then
                    FlangeEndName = Bkend.fY
                ElseIf Me.PanelType = Bkend.GE And Not Me.IsLongDirection Then
                    FlangeEndName = Bkend.Gc
                Else
                    FlangeEndName = Bkend.fZ
                End If
                Dim FlangeEndNode = Me.FindNode(FlangeEndName, NodeNameEnum.DefaultName, False)

                B2FlangeX = FlangeEndNode.x
                B2FlangeY = FlangeEndNode.y
                B2FlangeZ = FlangeEndNode.z
            End If
            ' The ^ operator and Math.Sqrt work in Double, and the results are converted back to
            ' Decimal by implicit conversion.
            Dim flDist As Decimal = Math.Sqrt(((B2FlangeX - B1FlangeX) ^ 2) + ((B2FlangeY - B1FlangeY) ^ 2) + ((B2FlangeZ - B1FlangeZ) ^ 2))
            Dim Distance1 As Decimal = Math.Sqrt(((thirdNode.x - B1FlangeX) ^ 2) + ((thirdNode.y - B1FlangeY) ^ 2) + ((thirdNode.z - B1FlangeZ) ^ 2))
            Dim Distance2 As Decimal = Math.Sqrt(((B2FlangeX - thirdNode.x) ^ 2) + ((B2FlangeY - thirdNode.y) ^ 2) + ((B2FlangeZ - thirdNode.z) ^ 2))
            ' A tolerance is needed because square roots of coordinate sums are rarely exact, so a
            ' point on the segment seldom gives exact equality.
            Return Pat_Math.EqualApprox(Distance1 + Distance2, flDist, 0.00002D)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Tells whether Node lies on a panel edge. Only panels whose type contains Bkend.BG can return
    ''' True, and null or ghost nodes always return False.
    ''' </summary>
    Private Function IsNodeFoundInPanel(ByVal Node As Pat_Node) As Boolean
        If Node Is Nothing OrElse Node.IsGhost Then
            IsNodeFoundInPanel = False
            Exit Function
        End If
        ' Paths that set no result fall off the end and return the function's default, False.
        If InStr(Me.PanelType, Bkend.BG, CompareMethod.Binary) Then
            ' A node on the panel's zero plane, as judged by IsNodeZero, counts as found without
            ' any edge test.
            If IsNodeZero(Node) Then
                IsNodeFoundInPanel = True
            ElseIf InStr(Me.PanelType, Bkend.GI, CompareMethod.Binary) Then
                Dim aX1, aY1, aZ1, bX1, bY1, bZ1 As Decimal
                aX1 = BasicNodes(1).x
                aY1 = BasicNodes(1).y
                aZ1 = BasicNodes(1).z
                bX1 = BasicNodes(4).x
                bY1 = BasicNodes(4).y
                bZ1 = BasicNodes(4).z
                Dim flDist1 As Decimal = Math.Sqrt(((bX1 - aX1) ^ 2) + ((bY1 - aY1) ^ 2) + ((bZ1 - aZ1) ^ 2))
                Dim Distance1 As Decimal = Math.Sqrt(((Node.x - aX1) ^ 2) + ((Node.y - aY1) ^ 2) + ((Node.z - aZ1) ^ 2))
                Dim Distance2 As Decimal = Math.Sqrt(((bX1 - Node.x) ^ 2) + ((bY1 - Node.y) ^ 2) + ((bZ1 - Node.z) ^ 2))
                If Pat_Math.EqualApprox(Distance1 + Distance2, flDist1, 0.00002D) = True Then
                    Return True
                End If

                ' Only the start point and the segment length are recomputed for the second
                ' segment.
                aX1 = BasicNodes(2).x
                aY1 = BasicNodes(2).y
                aZ1 = BasicNodes(2).z
                flDist1 = Math.Sqrt(((bX1 - aX1) ^ 2) + ((bY1 - aY1) ^ 2) + ((bZ1 - aZ1) ^ 2))
                Distance1 = Math.Sqrt(((Node.x - aX1) ^ 2) + ((Node.y - aY1) ^ 2) + ((Node.z - aZ1) ^ 2))
                If Pat_Math.EqualApprox(Distance1 + Distance2, flDist1, 0.00002D) = True Then
                    Return True
                End If
            Else
                ' Other BG panels test only the segment from BasicNodes(1) to BasicNodes(2).
                Dim aX1, aY1, aZ1, bX1, bY1, bZ1 As Decimal
                aX1 = BasicNodes(1).x
                aY1 = BasicNodes(1).y
                aZ1 = BasicNodes(1).z
                bX1 = BasicNodes(2).x
                bY1 = BasicNodes(2).y
                bZ1 = BasicNodes(2).z
                Dim flDist1 As Decimal = Math.Sqrt(((bX1 - aX1) ^ 2) + ((bY1 - aY1) ^ 2) + ((bZ1 - aZ1) ^ 2))
                Dim Distance1 As Decimal = Math.Sqrt(((Node.x - aX1) ^ 2) + ((Node.y - aY1) ^ 2) + ((Node.z - aZ1) ^ 2))
                Dim Distance2 As Decimal = Math.Sqrt(((bX1 - Node.x) ^ 2) + ((bY1 - Node.y) ^ 2) + ((bZ1 - Node.z) ^ 2))
                If Pat_Math.EqualApprox(Distance1 + Distance2, flDist1, 0.00002D) = True Then
                    Return True
                End If
            End If
        Else
            IsNodeFoundInPanel = False
        End If
    End Function
    ''' <summary>
    ''' Tests the node's x coordinate on auxiliary panels and its y coordinate otherwise, against
    ''' 0.0001. For example, a value of 0.00005 passes and 0.0002 fails.
    ''' </summary>
    Private Function IsNodeZero(ByVal Node As Pat_Node) As Boolean
        If Node Is Nothing Then
            Return False
        End If
        Return Math.Abs(If(IsAuxilary, Node.x, Node.y)) < 0.0001
    End Function
    ''' <summary>
    ''' Sets FlangeDirection, OrientationV and IsHorizontalFlangeDown for every non-virtual member,
    ''' then stores each final flange in DefaultFlangeDirection. Members are processed in
    ''' IFC_Members order, so a member's result can depend on the vertical members listed before it.
    ''' </summary>
    Private Sub AssignFlangeDirections()
        ' Both hold values from the last vertical element processed; until one is seen, they keep
        ' their default values.
        Dim prevFlangeDir As Pat_IFC_Member.Flange
        Dim prevIsHorizontalFlangeDown As Boolean = False
        ' First pass: orientation only, so the order of members does not matter here.
        For Each ifcMember In Me.IFC_Members.Where(Function(x) Not x.IsVirtualIFC_Member)
            ifcMember.FlangeDirection = Pat_IFC_Member.Flange.Leg
            Dim AxisSpacial As Decimal
            Dim AxisNative As Decimal
            ' A reversed member gets the non-reversed vector turned 90 degrees counterclockwise in
            ' the XY plane: (1,0) becomes (0,1), (0,1) becomes (-1,0), (-1,0) becomes (0,-1), and
            ' (0,-1) becomes (1,0).
            If ifcMember.IsReverseFlange Then
                ' The checks run in the order cW, cX, cw, so a member number matching more than
                ' one takes the first match.
                If InStr(ifcMember.MemberNum, Bkend.cW) Then
                    AxisNative = 0
                    AxisSpacial = -1
                ElseIf InStr(ifcMember.MemberNum, Bkend.cX) Then
                    AxisNative = -1
                    AxisSpacial = 0
                ElseIf InStr(ifcMember.MemberNum, Bkend.cw) Then
                    AxisNative = 1
                    AxisSpacial = 0
                Else
                    AxisNative = 0
                    AxisSpacial = 1
                End If
            Else
                If InStr(ifcMember.MemberNum, Bkend.cW) Then
                    AxisNative = -1
                    AxisSpacial = 0
                ElseIf InStr(ifcMember.MemberNum, Bkend.cX) Then
                    AxisNative = 0
                    AxisSpacial = 1
                ElseIf InStr(ifcMember.MemberNum, Bkend.cw) Then
                    AxisNative = 0
                    AxisSpacial = -1
                Else
                    AxisNative = 1
                    AxisSpacial = 0
                End If
            End If
            ifcMember.OrientationV = New System.Windows.Media.Media3D.Vector3D(AxisNative, AxisSpacial, 0)
        Next
        ' Second pass: flange choice. Branch order matters; for example, a member whose class
        ' matches Bkend.av or Bkend.aw gets OTPO whatever its member number.
        For Each ifcMember In Me.IFC_Members.Where(Function(x) Not x.IsVirtualIFC_Member)
            Dim connectedMember As Pat_IFC_Member
            connectedMember = ifcMember
            If InStr(connectedMember.MClass, Bkend.av) Or InStr(connectedMember.MClass, Bkend.aw) Then
                connectedMember.FlangeDirection = Pat_IFC_Member.Flange.OTPO
            ElseIf InStr(connectedMember.MemberNum, Bkend.cW) Then ' this is probably the start, left and bottom member
                ' This class, surface and panel-type combination forces ITPI; the same test is
                ' repeated in the next two branches.
                If InStr(connectedMember.MClass, Bkend.aS) > 0 And InStr(connectedMember.Surface, Bkend.Bg) > 0 And (Me.PanelType = Bkend.CR Or Me.PanelType = Bkend.fW) Then
                    connectedMember.FlangeDirection = Pat_IFC_Member.Flange.ITPI
                Else
                    ' A continuous merged member copies the flange of the first member in
                    ' IFC_Members that has the same MemberNum.
                    If connectedMember.MergeContinuos Then
                        connectedMember.FlangeDirection = Me.IFC_Members.FirstOrDefault(Function(x) x.MemberNum = connectedMember.MemberNum).FlangeDirection
                    Else
                        ' Otherwise the member takes the same flange as the previous vertical
                        ' element.
                        connectedMember.FlangeDirection = prevFlangeDir
                    End If
                End If
            ElseIf InStr(connectedMember.MemberNum, Bkend.cX) Then 'this is probably the long direction members on the left and bottom member
                If connectedMember.Surface = Bkend.BR Then
                    ' On BR surfaces the horizontal flange is set opposite to the previous
                    ' vertical element's.
                    connectedMember.IsHorizontalFlangeDown = connectedMember.OppFlange(prevIsHorizontalFlangeDown)
                End If
                If InStr(connectedMember.MClass, Bkend.aS) > 0 And InStr(connectedMember.Surface, Bkend.Bg) > 0 And (Me.PanelType = Bkend.CR Or Me.PanelType = Bkend.fW) Then
                    connectedMember.FlangeDirection = Pat_IFC_Member.Flange.ITPI
                Else
                    If connectedMember.MergeContinuos Then
                        connectedMember.FlangeDirection = Me.IFC_Members.FirstOrDefault(Function(x) x.MemberNum = connectedMember.MemberNum).FlangeDirection
                    Else
                        ' Members whose class contains Bkend.at, and any member on a BG panel,
                        ' keep the previous vertical element's flange. All others take the
                        ' opposite flange, so neighbouring members alternate.
                        If InStr(connectedMember.MClass, Bkend.at) Then
                            connectedMember.FlangeDirection = prevFlangeDir
                        ElseIf Me.PanelType.Contains(Bkend.BG) Then
                            connectedMember.FlangeDirection = prevFlangeDir
                        Else
                            connectedMember.FlangeDirection = connectedMember.OppFlange(prevFlangeDir)
                        End If
                    End If
                End If
            ElseIf InStr(connectedMember.MemberNum, Bkend.cw) Then ' in case of panel end connections
                If connectedMember.Surface = Bkend.BR Then
                    connectedMember.IsHorizontalFlangeDown = connectedMember.OppFlange(prevIsHorizontalFlangeDown)
                End If
                If InStr(connectedMember.MClass, Bkend.aS) > 0 And InStr(connectedMember.Surface, Bkend.Bg) > 0 And (Me.PanelType = Bkend.CR Or Me.PanelType = Bkend.fW) Then
                    connectedMember.FlangeDirection = Pat_IFC_Member.Flange.ITPI
                Else
                    If connectedMember.MergeContinuos Then
                        connectedMember.FlangeDirection = Me.IFC_Members.FirstOrDefault(Function(x) x.MemberNum = connectedMember.MemberNum).FlangeDirection
                    Else
                        If InStr(connectedMember.MClass, Bkend.at) Then
                            connectedMember.FlangeDirection = prevFlangeDir
                        ElseIf Me.PanelType.Contains(Bkend.BG) Then
                            connectedMember.FlangeDirection = prevFlangeDir
                        Else
                            connectedMember.FlangeDirection = connectedMember.OppFlange(prevFlangeDir)
                        End If
                    End If
                End If
            ElseIf connectedMember.CreationType = Bkend.Gm Then
                Dim createdConMem = Me.IFC_Members.FirstOrDefault(Function(x) x.IsCriticalMember = True)
                connectedMember.FlangeDirection = connectedMember.OppFlange(createdConMem.FlangeDirection)
                If connectedMember.Surface = Bkend.BR Then
                    connectedMember.IsHorizontalFlangeDown = connectedMember.OppFlange(createdConMem.IsHorizontalFlangeDown)
                End If

            Else ' vertical elements
                ' For vertical elements, prevFlangeDir and prevIsHorizontalFlangeDown are updated
                ' at the end of this branch, whatever the member's class.
                If InStr(connectedMember.MClass, Bkend.BA) Then
                    Dim isSetFromConnection As Boolean = False
                    ' Connections to members whose names contain at, cW, cX or cw are ignored, and
                    ' the first remaining start connection decides the flange.
                    Dim StartEndMemConnect = connectedMember.StartIFCMemConnect.Where(Function(x) InStr(x.MemberName1, Bkend.at) = 0 And InStr(x.MemberName1, Bkend.cW) = 0 And InStr(x.MemberName1, Bkend.cX) = 0 And InStr(x.MemberName1, Bkend.cw) = 0)
                    If StartEndMemConnect.Any Then
                        Dim lastMem = Me.IFC_Members.FirstOrDefault(Function(x) x.MemberNum = StartEndMemConnect.FirstOrDefault.MemberName1)
                        ' If that start neighbour's class contains aR, the end connections are
                        ' tried instead, and a neighbour found there sets the opposite flange.
                        If InStr(lastMem.MClass, Bkend.aR) = 0 Then
                            connectedMember.FlangeDirection = connectedMember.OppFlange(lastMem.FlangeDirection)
                            isSetFromConnection = True
                        Else
                            Dim EndEndMemConnect = connectedMember.EndIFCMemConnect.Where(Function(x) InStr(x.MemberName1, Bkend.at) = 0 And InStr(x.MemberName1, Bkend.cW) = 0 And InStr(x.MemberName1, Bkend.cX) = 0 And InStr(x.MemberName1, Bkend.cw) = 0)
                            If EndEndMemConnect.Any Then
                                Dim endMem = Me.IFC_Members.FirstOrDefault(Function(x) x.MemberNum = EndEndMemConnect.FirstOrDefault.MemberName1)
                                connectedMember.FlangeDirection = connectedMember.OppFlange(endMem.FlangeDirection)
                                isSetFromConnection = True
                            End If
                        End If
                    End If
                    ' With no usable neighbour, MemDirection picks the flange: co gives OTPO with
                    ' the horizontal flange up, and anything else gives ITPI with it down. fW
                    ' panels then flip the flange.
                    If Not isSetFromConnection Then
                        If connectedMember.MemDirection = Bkend.co Then
                            connectedMember.FlangeDirection = Pat_IFC_Member.Flange.OTPO
                            If connectedMember.Surface = Bkend.BR Then
                                connectedMember.IsHorizontalFlangeDown = False
                            End If
                        Else
                            connectedMember.FlangeDirection = Pat_IFC_Member.Flange.ITPI
                            If connectedMember.Surface = Bkend.BR Then
                                connectedMember.IsHorizontalFlangeDown = True
                            End If
                        End If
                        If InStr(Me.PanelType, Bkend.fW) Then
                            connectedMember.FlangeDirection = connectedMember.OppFlange(connectedMember.FlangeDirection)
                        End If
                    End If
                ElseIf InStr(connectedMember.MClass, Bkend.aS) Then '- ip215 case
                    ' aS-class vertical members use ITPI in the same surface and panel-type case
                    ' as above; otherwise they follow MemDirection without any neighbour lookup.
                    If connectedMember.Surface.Contains(Bkend.Bg) And (Me.PanelType = Bkend.CR Or Me.PanelType = Bkend.fW) Then
                        connectedMember.FlangeDirection = Pat_IFC_Member.Flange.ITPI
                    Else
                        connectedMember.FlangeDirection = If(connectedMember.MemDirection = Bkend.co, Pat_IFC_Member.Flange.OTPO, Pat_IFC_Member.Flange.ITPI)
                    End If
                ElseIf InStr(connectedMember.MClass, Bkend.at) Then
                    connectedMember.FlangeDirection = If(connectedMember.MemDirection = Bkend.co, Pat_IFC_Member.Flange.OTPO, Pat_IFC_Member.Flange.ITPI)
                End If
                ' A vertical member that matches none of the class checks keeps Leg from the first
                ' pass, and that value is carried forward.
                prevFlangeDir = connectedMember.FlangeDirection
                prevIsHorizontalFlangeDown = connectedMember.IsHorizontalFlangeDown
            End If
            ' DefaultFlangeDirection mirrors the computed flange; the symmetry pass updates both
            ' again for paired members.
            connectedMember.DefaultFlangeDirection = connectedMember.FlangeDirection
        Next
        ' Runs last because it copies finished flanges from one member of a pair to the other.
        CheckAndApplyAxisCornerSymmetricalFlangeDirection()
    End Sub
    ''' <summary>
    ''' Compares every pair of non-virtual members once (i &lt; j), which is n(n-1)/2 checks for n
    ''' members, for example 6 checks for 4 members. A member that belongs to several pairs can be
    ''' overwritten by a later pair, so list order affects the outcome.
    ''' </summary>
    Private Sub CheckAndApplyAxisCornerSymmetricalFlangeDirection()

        Dim links As List(Of Pat_IFC_Member) = Me.IFC_Members.Where(Function(x) Not x.IsVirtualIFC_Member()).ToList()

        ' Fewer than two members means there are no pairs to check.
        If links.Count < 2 Then Return

        For i As Integer = 0 To links.Count - 2
            For j As Integer = i + 1 To links.Count - 1
                Dim link1 As Pat_IFC_Member = links(i)
                Dim link2 As Pat_IFC_Member = links(j)


                Dim co As Pat_Node = FindCommonNode(link1, link2)

                ' A pair qualifies only when the members share an end node and IsBackToBackPair
                ' confirms the pair at that node.
                If co IsNot Nothing AndAlso link1.IsBackToBackPair(link2, co) Then
                    ApplySymmetricalFlangeToPair(link1, link2)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns m1's endpoint that matches an endpoint of m2 within 0.00002, checking start-start,
    ''' start-end, end-start and end-end in that order. Returns Nothing if there is no match or if
    ''' either member is Nothing.
    ''' </summary>
    Private Function FindCommonNode(ByVal m1 As Pat_IFC_Member, ByVal m2 As Pat_IFC_Member) As Pat_Node
        If m1 Is Nothing OrElse m2 Is Nothing Then Return Nothing

        ' Check m1.PG_StartNode against m2's nodes
        If m1.PG_StartNode IsNot Nothing Then
            If m2.PG_StartNode IsNot Nothing AndAlso m1.PG_StartNode.IsEqual(m2.PG_StartNode, 0.00002D) Then
                Return m1.PG_StartNode
            End If
            If m2.PG_EndNode IsNot Nothing AndAlso m1.PG_StartNode.IsEqual(m2.PG_EndNode, 0.00002D) Then
                Return m1.PG_StartNode
            End If
        End If

        ' Check m1.PG_EndNode against m2's nodes
        If m1.PG_EndNode IsNot Nothing Then
            If m2.PG_StartNode IsNot Nothing AndAlso m1.PG_EndNode.IsEqual(m2.PG_StartNode, 0.00002D) Then
                Return m1.PG_EndNode
            End If
            If m2.PG_EndNode IsNot Nothing AndAlso m1.PG_EndNode.IsEqual(m2.PG_EndNode, 0.00002D) Then
                Return m1.PG_EndNode
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' The member not flagged IsSymmetrySide is the reference; when both or neither are flagged, m1
    ''' is the reference. The sibling copies the reference's flange, and both defaults are reset to
    ''' the resulting values.
    ''' </summary>
    Private Sub ApplySymmetricalFlangeToPair(ByVal m1 As Pat_IFC_Member, ByVal m2 As Pat_IFC_Member)
        If m1 Is Nothing OrElse m2 Is Nothing Then Return

        ' Determine the reference link
        Dim refLink As Pat_IFC_Member = m1
        Dim sibling As Pat_IFC_Member = m2

        If m1.IsSymmetrySide AndAlso Not m2.IsSymmetrySide Then
            refLink = m2
            sibling = m1
        ElseIf m2.IsSymmetrySide AndAlso Not m1.IsSymmetrySide Then
            refLink = m1
            sibling = m2
        End If

        sibling.FlangeDirection = refLink.FlangeDirection
        refLink.DefaultFlangeDirection = refLink.FlangeDirection
        sibling.DefaultFlangeDirection = sibling.FlangeDirection
    End Sub
    ''' <summary>
    ''' Appends the leading digits of input to Bkend.A and parses the result. Reading stops at the
    ''' first non-digit, so digits later in the string are ignored. Null or whitespace input gives
    ''' 0.
    ''' </summary>
    Public Function ExtractNumber(ByVal input As String) As Integer
        If String.IsNullOrWhiteSpace(input) Then Return 0
        Dim numberStr As String = Bkend.A

        For Each c As Char In input
            If Char.IsDigit(c) Then
                numberStr &= c
            Else
                Exit For
            End If
        Next

        If numberStr.Length = 0 Then Return 0

        ' Integer.Parse throws OverflowException when the digit run exceeds Integer.MaxValue, for
        ' example with 9999999999.
        Return Integer.Parse(numberStr)
    End Function

    ''' <summary>
    ''' Checks if this panel is a CAIP with inclined peak that needs the three-point geometry route.
    ''' </summary>
    Private ReadOnly Property IsThreePointInclinedPeak() As Boolean
        Get
            ' All three conditions must hold. ResetThreePointInclinedPeak clears the last two,
            ' which makes this property False.
            Return Me.PanelType = Bkend.Bk AndAlso Me.Ip3MidPrefix <> Bkend.A AndAlso Me.Ip3Axis <> ControlChars.NullChar
        End Get
    End Property

    ''' <summary>
    ''' Resets three-point fields to defaults, restoring base Pat_Panel conventions.
    ''' Call when changing panel type away from CAIP or when user removes the three-point mode.
    ''' </summary>
    Public Sub ResetThreePointInclinedPeak()
        ' Both fields are cleared together so that IsThreePointInclinedPeak turns False.
        Me.Ip3Axis = ControlChars.NullChar
        Me.Ip3MidPrefix = Bkend.A
    End Sub

    ''' <summary>
    ''' Resolves the effective mid-node name based on three-point mode state.
    ''' </summary>
    Private Function ResolveThreePointNodeName(ByVal Name As String, ByVal Dir As Char) As String
        ' Outside three-point mode, names pass through unchanged.
        If IsThreePointInclinedPeak = False Then
            Return Name
        End If
        Dim Name1 As String
        ' Mapping: Bw with X gives By, Bw with Y gives BX, and BX with X or By with Y give bM; any
        ' other name or direction is returned as given. Applied twice, Bw with X gives By, and By
        ' with Y then gives bM.
        Select Case Name
            Case Bkend.Bw
                If Dir = "X"c Then
                    Name1 = Bkend.By
                ElseIf Dir = "Y"c Then
                    Name1 = Bkend.BX
                Else
                    Name1 = Name
                End If
            Case Bkend.BX
                If Dir = "X"c Then
                    Name1 = Bkend.bM
                Else
                    Name1 = Name
                End If
            Case Bkend.By
                If Dir = "Y"c Then
                    Name1 = Bkend.bM
                Else
                    Name1 = Name
                End If
            Case Else
                Name1 = Name
        End Select
        Return Name1
    End Function

    ''' <summary>
    ''' Applies complete three-point mode state to this panel.
    ''' </summary>
    Public Sub ApplyThreePointMode(ByVal direction As PanelPositionEnum, ByVal face As Integer)
        ' Both face 0 and a direction that is not one of the four CAIP values (which yields
        ' NullChar) reset the mode.
        Dim axis As Char = Ip3AxisFromDirection(direction)

        If face = 0 Or axis = ControlChars.NullChar Then
            ResetThreePointInclinedPeak()
            Return
        End If

        ' Face 1 selects the FC prefix, and any other nonzero face, such as 3 from
        ' GetCAIPThreePointFace, selects FG.
        Dim FCAIPPrefix = If(face = 1, Bkend.FC, Bkend.FG)

        ' The axis is stored in upper case, matching the X and Y characters that
        ' ResolveThreePointNodeName compares against.
        Me.Ip3Axis = Char.ToUpper(axis)
        Me.Ip3MidPrefix = FCAIPPrefix
    End Sub

    ''' <summary>
    ''' Maps PanelPositionEnum to X/Y axis character for extension direction panels.
    ''' LCAIP/RCAIP run along the Y axis, BCAIP/FCAIP run along the X axis.
    ''' </summary>
    Private Shared Function Ip3AxisFromDirection(ByVal direction As PanelPositionEnum) As Char
        Select Case direction
            Case PanelPositionEnum.LCAIP, PanelPositionEnum.RCAIP : Return "Y"c
            Case PanelPositionEnum.BCAIP, PanelPositionEnum.FCAIP : Return "X"c
            ' Any other position returns NullChar, which ApplyThreePointMode treats as no
            ' three-point mode.
            Case Else : Return ControlChars.NullChar
        End Select
    End Function

    ''' <summary>
    ''' Determines CAIP face from two edge node coordinates.
    ''' </summary>
    Public Shared Function GetCAIPThreePointFace(ByVal point1 As Pat_Node, ByVal point2 As Pat_Node, ByVal direction As PanelPositionEnum) As Integer
        ' The face is decided when exactly one node is on the middle plane: 1 when it is point1, 3
        ' when it is point2, and 0 when both or neither are. For LCAIP with point1.y = 0.0004 and
        ' point2.y = 1500, the result is 1.
        Dim isMiddle1 = IsMiddleCAIPNode(point1, direction)
        Dim isMiddle2 = IsMiddleCAIPNode(point2, direction)

        If isMiddle1 Xor isMiddle2 Then
            Return If(isMiddle1, 1, 3)
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Checks whether a node lies on the zero plane of the given CAIP direction.
    ''' </summary>
    Public Shared Function IsMiddleCAIPNode(ByVal node As Pat_Node, ByVal direction As PanelPositionEnum) As Boolean
        ' A null node is never treated as middle.
        If node Is Nothing Then Return False
        Dim myCoordinate As Decimal
        Select Case direction
            Case PanelPositionEnum.LCAIP, PanelPositionEnum.RCAIP
                myCoordinate = node.y
            Case PanelPositionEnum.BCAIP, PanelPositionEnum.FCAIP
                myCoordinate = node.x
            ' For non-CAIP directions the coordinate is taken as 0, so any non-null node counts as
            ' middle, and GetCAIPThreePointFace then returns 0 for two such nodes.
            Case Else
                myCoordinate = 0
        End Select
        ' The tolerance here is 0.001, ten times the one IsNodeZero uses.
        Return Math.Abs(myCoordinate) < 0.001
    End Function
End Class
