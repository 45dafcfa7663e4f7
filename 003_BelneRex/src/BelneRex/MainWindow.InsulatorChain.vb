' Builds the 3D picture of suspension insulator strings hanging from tower cross arms and works
' out the clearance geometry behind them. DrawInsulatorChain first calls UpdateClearanceNodes,
' which resolves the string's two attachment nodes from the panel grid and combo boxes, puts them
' in a fixed order, and stores the string length and spread angle. DrawInsulatorChain then uses
' that angle to lay out both legs, the single swinging string below their meeting tip, and the
' conductor clearance shapes. All geometry is appended to the shared line and mesh builders
' declared here. Swing clearances go to a good or a bad builder depending on whether any sample
' point reaches the tower. CalculateClearanceAngles and CalculateParabolaPoints are shared helpers
' that return values and never touch the builders.
Imports System.Math
Imports System.Windows.Controls
Imports System.Windows.Media.Media3D
Imports HelixToolkit.Wpf.SharpDX
Imports AlreTor
Imports SharpDX

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Properties"
    ''' <summary>
    ''' Collects every hanger line drawn by DrawInsulatorChain; it must hold a builder before
    ''' drawing starts, because lines are added to it without a null check.
    ''' </summary>
    Private HangarLB As LineBuilder
    ''' <summary>
    ''' Accumulating meshes: insulator tubes, conductor markers and drop lines, and swing clearances
    ''' split by whether the swing hits the tower. Like HangarLB, each must exist before
    ''' DrawInsulatorChain runs.
    ''' </summary>
    Private InsulatorTubeMB, ConductorMB, GoodSwingMB, BadSwingMB As MeshBuilder
#End Region

#Region "Model Building"
    ''' <summary>
    ''' Draws one V/Y string for clearance entry it of the arm and returns p14, the lower tip of the
    ''' first leg. Unless NoSwing is set, it also draws each swing case of that clearance and tests
    ''' it against the tower.
    ''' </summary>
    Private Function DrawInsulatorChain(ag As Integer, aK As Integer, arm As AlreTor.Pat_Arm,
                                           it As Integer, n1 As AlreTor.Pat_Node, n2 As AlreTor.Pat_Node,
                                           SwingData As List(Of Polygon3D), Symb As String, Optional ByVal NoSwing As Boolean = False) As Vector3
        ' Or evaluates both names. Returning Nothing from a Vector3 function yields the zero
        ' vector. n1 and n2 are then handed ByRef to UpdateClearanceNodes, which may replace them
        ' with freshly resolved nodes.
        If n1.Name Is Nothing Or n2.Name Is Nothing Then Return Nothing
        'Find the arm and panel grid
        UpdateClearanceNodes(ag, aK, arm.ClearanceList(it), Symb, n1, n2)

        '##################### Build the Insulators ##########################
        Dim str_angle = arm.ClearanceList(it).YStringAngle
        ' angled works out to half the string angle, so each leg leans that far from vertical: a
        ' 60 degree string gives 90 - (180 - 60) / 2 = 30.
        Dim angled = CDec(90) - CDec((180 - str_angle) / 2)
        ' Front arms lean the opposite way, so the sign is flipped there.
        angled *= If(Symb = Pat_Enums.CrossArmTypes.Front.ToString, -1, 1)
        Dim mInsulator As Pat_Arm.Clearance.Insulator = arm.ClearanceList(it).ConductorClearance.YStringInsulator
        ' The conductor geometry is resolved only when swings will be drawn; with NoSwing, xw
        ' stays Nothing and is never read.
        Dim ArmTip As Pat_Node, xw As ConductorGeometryResult =
            If(NoSwing, Nothing, ResolvePanelConductorGeometry(ag, aK, arm, it, Symb, ConductorGeometryMode.Suspension))

        ' p11 is the bottom of the hanger directly below n1. The points after it are placed in the
        ' X = 0 plane.
        Dim p11 As Vector3 = New Vector3(n1.x, n1.y, n1.z - mInsulator.HangarLength)
        ' p12 and p13 lie along the leaning leg at the minimum and maximum insulator lengths.
        Dim p12 = New Vector3(0, p11.Y - mInsulator.MinInsulatorLength * Pat_Math.Sin(angled),
                              p11.Z - mInsulator.MinInsulatorLength * Pat_Math.Cos(angled))
        Dim p13 = New Vector3(0, p11.Y - mInsulator.MaxInsulatorLength * Pat_Math.Sin(angled),
                              p11.Z - mInsulator.MaxInsulatorLength * Pat_Math.Cos(angled))

        ' p14 extends past p13 by the extra link length in the same direction, giving the leg's
        ' tip.
        Dim p14 = New Vector3(0, p13.Y - mInsulator.AddlInsulatorLinks * Pat_Math.Sin(angled),
                              p13.Z - mInsulator.AddlInsulatorLinks * Pat_Math.Cos(angled))

        ' The hanger line starts at X = 0 rather than n1.x, so it is drawn in the same plane as
        ' the leg points.
        HangarLB.AddLine(New Vector3(0, n1.y, n1.z), p11)
        '########################################################################################

        Dim p21, p22, p23, p24 As Vector3
        ' With a named second node, the second leg mirrors the first by using -angled from its own
        ' hanger.
        If n2.Name IsNot Nothing Then
            p21 = New Vector3(n2.x, n2.y, n2.z - mInsulator.HangarLength)
            p22 = New Vector3(0, p21.Y - mInsulator.MinInsulatorLength * Pat_Math.Sin(-angled),
                              p21.Z - mInsulator.MinInsulatorLength * Pat_Math.Cos(-angled))
            p23 = New Vector3(0, p21.Y - mInsulator.MaxInsulatorLength * Pat_Math.Sin(-angled),
                              p21.Z - mInsulator.MaxInsulatorLength * Pat_Math.Cos(-angled))
            p24 = New Vector3(0, p23.Y - mInsulator.AddlInsulatorLinks * Pat_Math.Sin(-angled),
                              p23.Z - mInsulator.AddlInsulatorLinks * Pat_Math.Cos(-angled))

            HangarLB.AddLine(New Vector3(0, n2.y, n2.z), p21)
        Else
            ' Without a second node, both legs share the tip p14. The second leg is then made by
            ' rotating the first leg's points about that tip by the negative string angle.
            p24 = p14
            p23 = ToSharpDXVector3(Pat_Math.Rotation_3D(ToWpfVector3D(p24), ToWpfVector3D(p13), 0, -str_angle, 0))
            p22 = ToSharpDXVector3(Pat_Math.Rotation_3D(ToWpfVector3D(p24), ToWpfVector3D(p12), 0, -str_angle, 0))
            p21 = ToSharpDXVector3(Pat_Math.Rotation_3D(ToWpfVector3D(p24), ToWpfVector3D(p11), 0, -str_angle, 0))
            ' The hanger is drawn straight up from the rotated top point by HangarLength, since
            ' there is no node to hang it from.
            HangarLB.AddLine(New Vector3(0, p21.Y, p21.Z + mInsulator.HangarLength), p21)
        End If

        ' Tube radii taper along each leg: 0.05 up to the minimum length, 0.04 over the full
        ' length, and 0.03 for the extra links.
        InsulatorTubeMB.AddCylinder(p11, p12, 0.05, 32, True, True)
        InsulatorTubeMB.AddCylinder(p11, p13, 0.04, 32, True, True)
        InsulatorTubeMB.AddCylinder(p13, p14, 0.03, 32, True, True)

        InsulatorTubeMB.AddCylinder(p21, p22, 0.05, 32, True, True)
        InsulatorTubeMB.AddCylinder(p21, p23, 0.04, 32, True, True)
        InsulatorTubeMB.AddCylinder(p23, p24, 0.03, 32, True, True)
        '########################################################################################
        '################### Get the Insulator ball center and draw swing ranges ################
        If Not NoSwing Then
            ' The swinging string hangs from the tip of the first leg.
            ArmTip = New Pat_Node(p14.X, p14.Y, p14.Z, 1)
            Dim YIInsulator = mInsulator.YIStringInsulator
            For x = 0 To arm.ClearanceList(it).ConductorClearance.SwingList.Count - 1
                Dim Swing = arm.ClearanceList(it).ConductorClearance.SwingList(x)
                ' Swing angles are mirrored for Front arms, matching the leg lean set above.
                Dim SwNoGo = New Pat_Arm.ClearanceSwing(CDec(If(Symb = Pat_Enums.CrossArmTypes.Front.ToString, -1, 1)) *
                                                        Swing.Angle, Swing.Radius)

                ' q1..q4 repeat the leg layout for the single string, leaning at the swing angle
                ' instead of the half string angle.
                Dim q1 = New Vector3(0, ArmTip.y, ArmTip.z - YIInsulator.HangarLength)
                Dim q2 = New Vector3(0, q1.Y - YIInsulator.MinInsulatorLength * Pat_Math.Sin(SwNoGo.Angle),
                  q1.Z - YIInsulator.MinInsulatorLength * Pat_Math.Cos(SwNoGo.Angle))
                Dim q3 = New Vector3(0, q1.Y - YIInsulator.MaxInsulatorLength * Pat_Math.Sin(SwNoGo.Angle),
                                     q1.Z - YIInsulator.MaxInsulatorLength * Pat_Math.Cos(SwNoGo.Angle))

                Dim q4 = New Vector3(0, q3.Y - YIInsulator.AddlInsulatorLinks * Pat_Math.Sin(SwNoGo.Angle),
                                     q3.Z - YIInsulator.AddlInsulatorLinks * Pat_Math.Cos(SwNoGo.Angle))

                HangarLB.AddLine(New Vector3(0, ArmTip.y, ArmTip.z), q1)
                InsulatorTubeMB.AddCylinder(q1, q2, 0.05, 32, True, True)
                InsulatorTubeMB.AddCylinder(q1, q3, 0.04, 32, True, True)
                InsulatorTubeMB.AddCylinder(q3, q4, 0.03, 32, True, True)
                Dim bad_swing = False
                ' Precomputed sample points for this swing index are preferred. When none exist,
                ' the bundle points are computed from the swung string's top and tip.
                Dim points = GetConductorSamplePoints(xw,
                                      ConductorGeometrySource.SuspensionYString, x)

                If points Is Nothing Then
                    points = arm.CalculateSuspensionBundleConductorPoints(it, New System.Windows.Media.Media3D.Vector3D(0, q1.Y, q1.Z), ToWpfVector3D(q4), SwNoGo.Angle, True, 1, 0)
                End If

                '##################################
                'Check if the insulator set swinging is not attached to a droving line
                If YIInsulator.DownDropAngle = 0 And YIInsulator.DownDropDistance = 0 Then
                    ' With no down-drop set, every sample point is tested as a sphere of the swing
                    ' radius. One hit marks the whole swing bad.
                    For Each pnt In points
                        Dim conductor_attachment_point = New Vector3(pnt.X, pnt.Y, pnt.Z)
                        ConductorMB.AddSphere(conductor_attachment_point, 0.05, 32, 32)
                        ' Find if the stress wire hits a column or not
                        If SphereHitsTowerPlanes(ag, aK, conductor_attachment_point, SwNoGo.Radius, SwingData, Symb) Then bad_swing = True
                    Next
                    ' Draw swing cylinder after known if the line hits the tower or not
                    For Each pnt In points
                        ' A second pass is needed because the colour of each sphere depends on the
                        ' result across all points of the swing.
                        Dim conductor_attachment_point = New Vector3(pnt.X, pnt.Y, pnt.Z)
                        If bad_swing Then
                            BadSwingMB.AddSphere(conductor_attachment_point, SwNoGo.Radius, 32, 32)
                        Else
                            GoodSwingMB.AddSphere(conductor_attachment_point, SwNoGo.Radius, 32, 32)
                        End If
                    Next

                Else
                    ' If the insulator is hanged with a droving line
                    Dim down_by As Decimal = 0
                    Dim slope_angle As Decimal = 0
                    Dim swing_attached_points As New List(Of Vector3)
                    ' panel_index selects which slope's transverse angle is used below: ag when aK
                    ' > 0, otherwise the previous slope, floored at 0.
                    Dim panel_index As Integer = If(aK > 0, ag, If(ag > 0, ag - 1, 0))
                    Dim gridIndex = TowerPanels.FindIndex(Function(g) g Is MemberTopology.AppGlobals.ViewModel.SlopesList(ag).PanelsList(aK))
                    Dim cur_panel As MainViewModel.PanelGrid = Nothing
                    ' cur_panel is the grid entry before the current panel. It is found only when
                    ' the index is above 0; otherwise the width and drop below stay 0.
                    If gridIndex > 0 Then cur_panel = TowerPanels(gridIndex - 1)

                    ' Get the full conductor path
                    For Each pnt In points
                        Dim conductor_attachment_point = ToSharpDXVector3(pnt)
                        Dim ConductorWidth As Decimal = 0
                        If cur_panel IsNot Nothing Then
                            ' The tower width is interpolated linearly over the panel height. With
                            ' Top 2, Base 4, height 10, base at z 0 and a point at z 5, the width
                            ' is 2 + 2 * (10 - 5) / 10 = 3.
                            ConductorWidth = CDec(cur_panel.TopWidthX) +
                                                       (CDec(cur_panel.BaseWidthX) - CDec(cur_panel.TopWidthX)) *
                                                       (CDec(cur_panel.PanelHeight) - (conductor_attachment_point.Z - CDec(cur_panel.BaseHeightZ))) / CDec(cur_panel.PanelHeight)

                            If YIInsulator.DownDropAngle <> 0 Then
                                slope_angle = YIInsulator.DownDropAngle
                                ' The drop reaches the half width at the given angle, corrected by
                                ' the transverse slope. At 45 degrees, width 3 and slope 0,
                                ' down_by = 1 * 1.5 / 1 = 1.5.
                                down_by =
                                CDec(Tan(Pat_Math.ToRad(slope_angle)) * ConductorWidth / 2 /
                                (1 - Tan(MemberTopology.AppGlobals.ViewModel.SlopesList(panel_index).TranSlopeAngle) * Tan(Pat_Math.ToRad(slope_angle))))
                            ElseIf YIInsulator.DownDropDistance <> 0 Then
                                down_by = YIInsulator.DownDropDistance
                                ' This branch is the inverse of the angle branch: a 1.5 drop over
                                ' a half width of 1.5 with slope 0 gives atan(1) = 45 degrees.
                                slope_angle = CDec(Pat_Math.ToDeg(Atan(down_by / (CDec(ConductorWidth / 2) + down_by * Tan(MemberTopology.AppGlobals.ViewModel.SlopesList(panel_index).TranSlopeAngle)))))
                            End If
                            ' The width is re-evaluated at the lowered height, so the drop line
                            ' ends on the tower face at that height.
                            ConductorWidth = CDec(cur_panel.TopWidthX) +
                                                       (CDec(cur_panel.BaseWidthX) - CDec(cur_panel.TopWidthX)) *
                                                       (CDec(cur_panel.PanelHeight) - (conductor_attachment_point.Z - down_by -
                                                       CDec(cur_panel.BaseHeightZ))) / CDec(cur_panel.PanelHeight)
                        End If
                        ' The drop line runs to the right face at +width/2. The mirrored copy
                        ' reaches -width/2 at the same height.
                        Dim conductor_attachment_point_Right = New Vector3(ConductorWidth / 2, conductor_attachment_point.Y,
                                                                     conductor_attachment_point.Z - down_by)
                        swing_attached_points.Add(conductor_attachment_point_Right)
                        ConductorMB.AddCylinder(conductor_attachment_point, conductor_attachment_point_Right, 0.05,
                                           32, True, True)
                        ' Only the right-hand segment is passed to the panel blocking test,
                        ' together with the swing radius and slope_angle; the left one is its
                        ' mirror.
                        ConductorMB.AddCylinder(conductor_attachment_point,
                             New Vector3(-conductor_attachment_point_Right.X,
                                        conductor_attachment_point_Right.Y, conductor_attachment_point_Right.Z),
                                                                                       0.05, 32, True, True)

                        ' Find if the stress wire hits a column or not
                        If IsSegmentBlockedByPanels(ag, aK, conductor_attachment_point, conductor_attachment_point_Right, SwNoGo.Radius, slope_angle, SwingData, Symb) Then bad_swing = True

                    Next

                    ' counter pairs each point with the endpoint stored for it in the first pass,
                    ' which relies on both loops walking points in the same order.
                    Dim counter As Integer = 0
                    For Each pnt In points
                        Dim conductor_attachment_point = New Vector3(pnt.X, pnt.Y, pnt.Z)
                        Dim conductor_attachment_point_Right = swing_attached_points(counter)
                        counter += 1
                        If bad_swing Then
                            BadSwingMB.AddCylinder(conductor_attachment_point, conductor_attachment_point_Right,
                                                  SwNoGo.Radius, 32, True, True)
                            BadSwingMB.AddCylinder(conductor_attachment_point,
                                 New Vector3(-conductor_attachment_point_Right.X, conductor_attachment_point_Right.Y, conductor_attachment_point_Right.Z), SwNoGo.Radius, 32, True, True)
                        Else
                            GoodSwingMB.AddCylinder(conductor_attachment_point, conductor_attachment_point_Right,
                                                  SwNoGo.Radius, 32, True, True)
                            GoodSwingMB.AddCylinder(conductor_attachment_point,
                                 New Vector3(-conductor_attachment_point_Right.X, conductor_attachment_point_Right.Y, conductor_attachment_point_Right.Z), SwNoGo.Radius, 32, True, True)
                        End If
                    Next

                End If
                '##################################
            Next
        End If
        ' Callers receive the first leg's tip even when swings are skipped.
        Return p14
    End Function
    ''' <summary>
    ''' Resolves the two attachment nodes for the arm named by Symb and orders them. It writes the
    ''' selected names back to clear and the combo boxes, then computes the string length and spread
    ''' angle and shows them in the arm's text boxes.
    ''' </summary>
    Private Sub UpdateClearanceNodes(ag As Integer, aK As Integer, clear As Pat_Arm.ClearanceData,
                                Symb As String, Optional ByRef n1 As Pat_Node = Nothing,
                                Optional ByRef n2 As Pat_Node = Nothing)

        ' Only V-string and Y-string clearances have two attachment nodes; every other type leaves
        ' the nodes untouched.
        If clear.ConductorClearance.ClearanceType <> Pat_Enums.ClearanceTypeEnum.Vstring AndAlso
                clear.ConductorClearance.ClearanceType <> Pat_Enums.ClearanceTypeEnum.Ystring Then Exit Sub

        Dim CurPanel = MemberTopology.AppGlobals.ViewModel.SlopesList(ag).PanelsList(aK)
        Dim node1 As Pat_Node = Nothing
        Dim node2 As Pat_Node = Nothing
        Dim txtLength As TextBox = Nothing
        Dim txtAngle As TextBox = Nothing
        Dim grid As Pat_Panel = Nothing
        Dim n0 As Pat_Node = Nothing

        'Find the arm and panel grid
        If Symb = Pat_Enums.CrossArmTypes.Left.ToString Then
            txtLength = TxtLCACLen
            txtAngle = TxtLCACAng
            grid = CurPanel.LeftCrossArmGrid
        ElseIf Symb = Pat_Enums.CrossArmTypes.Right.ToString Then
            txtLength = TxtRCACLen
            txtAngle = TxtRCACAng
            grid = CurPanel.RightCrossArmGrid
        ElseIf Symb = Pat_Enums.CrossArmTypes.Back.ToString Then
            txtLength = TxtBCACLen
            txtAngle = TxtBCACAng
            grid = CurPanel.BackCrossArmGrid
        ElseIf Symb = Pat_Enums.CrossArmTypes.Front.ToString Then
            txtLength = TxtFCACLen
            txtAngle = TxtFCACAng
            grid = CurPanel.FrontCrossArmGrid
        ElseIf Symb = C_HorzBeam Then
            txtLength = TxtHzCLen
            txtAngle = TxtHzCAng
            grid = CurPanel
        End If

        ' A Symb matching none of the five cases leaves grid Nothing, so nothing is updated.
        If grid IsNot Nothing Then
            FindClearanceNodes(grid, clear, n0, node1, node2)

            If node1.Name IsNot Nothing Then 'Force to choose (or auto select) the second clearance.
                If Symb = C_HorzBeam Then
                    ' On a horizontal beam, the second node is chosen automatically as the node
                    ' mirrored across X = 0 at the same y and z. When none exists, the selection
                    ' is reset and the method stops.
                    node2 = CurPanel.AllNodes.FirstOrDefault(Function(l) l.x = -node1.x AndAlso l.y = node1.y AndAlso l.z = node1.z)
                    If node2 Is Nothing Then
                        clear.Clearance3P = DefaultText.Select
                        Exit Sub
                    Else
                        clear.Clearance3P = node2.Name
                    End If
                ElseIf node2.Name Is Nothing Then
                    ' On cross arms, an unpicked second node ends the method without changing
                    ' lengths or angles.
                    GoTo Leave
                End If

                'force the 2nd pick to be closer to the grid for both left and right cross arms
                BlockHandlers = True
                ' If the two nodes are in the wrong order for the arm side, Clearance2P and
                ' Clearance3P are swapped, using the second combo box as the temporary holder.
                ' Left and horizontal swap when node1.x > node2.x, Right when node1.x < node2.x,
                ' Back when node1.y < node2.y, and Front when node1.y > node2.y.
                If Symb = Pat_Enums.CrossArmTypes.Left.ToString Then
                    If node1.x > node2.x Then
                        CmbLCAC2.SelectedValue = clear.Clearance3P
                        clear.Clearance3P = clear.Clearance2P
                        CmbLCAC3.SelectedValue = clear.Clearance2P
                        clear.Clearance2P = CmbLCAC2.SelectedValue
                    End If
                ElseIf Symb = Pat_Enums.CrossArmTypes.Right.ToString Then
                    If node1.x < node2.x Then
                        CmbRCAC2.SelectedValue = clear.Clearance3P
                        clear.Clearance3P = clear.Clearance2P
                        CmbRCAC3.SelectedValue = clear.Clearance2P
                        clear.Clearance2P = CmbRCAC2.SelectedValue
                    End If
                ElseIf Symb = Pat_Enums.CrossArmTypes.Back.ToString Then
                    If node1.y < node2.y Then
                        CmbBCAC2.SelectedValue = clear.Clearance3P
                        clear.Clearance3P = clear.Clearance2P
                        CmbBCAC3.SelectedValue = clear.Clearance2P
                        clear.Clearance2P = CmbBCAC2.SelectedValue
                    End If
                ElseIf Symb = Pat_Enums.CrossArmTypes.Front.ToString Then
                    If node1.y > node2.y Then
                        CmbFCAC2.SelectedValue = clear.Clearance3P
                        clear.Clearance3P = clear.Clearance2P
                        CmbFCAC3.SelectedValue = clear.Clearance2P
                        clear.Clearance2P = CmbFCAC2.SelectedValue
                    End If
                ElseIf Symb = C_HorzBeam Then
                    ' On a horizontal beam, the third combo box is always set to the auto-chosen
                    ' mirror node, even when no swap follows.
                    CmbHzC3.SelectedValue = clear.Clearance3P
                    If node1.x > node2.x Then
                        CmbHzC2.SelectedValue = clear.Clearance3P
                        clear.Clearance3P = clear.Clearance2P
                        CmbHzC3.SelectedValue = clear.Clearance2P
                        clear.Clearance2P = CmbHzC2.SelectedValue
                    End If
                End If

                BlockHandlers = False
                ' The nodes are read again after any swap, so n1, n2 and the length follow the new
                ' order.
                FindClearanceNodes(grid, clear, n0, node1, node2)
                n1 = node1
                n2 = node2

                ' Straight-line distance between the two attachment nodes.
                Dim S = Sqrt((node1.x - node2.x) ^ 2 + (node1.y - node2.y) ^ 2 + (node1.z - node2.z) ^ 2)
                txtLength.Text = S

                If clear.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Vstring Then
                    clear.VStringLength = S
                    '###########################################################################
                    Dim t1 As Decimal = If(clear.ConductorClearance.VStringInsulator.TotalInsulatorLength = 0, 0, (clear.VStringLength / 2) / clear.ConductorClearance.VStringInsulator.TotalInsulatorLength)
                    ' t1 is half the node gap divided by the insulator length, or 0 when that
                    ' length is 0. An out-of-range ratio yields an angle of 0 rather than a
                    ' clamped angle.
                    Dim ValueInDegree = Math.Max(-1.0, Math.Min(1.0, t1))
                    ' The spread angle is twice asin(t1): a gap of 2 with an insulator length of 2
                    ' gives t1 = 0.5 and an angle of 2 * 30 = 60 degrees. DrawInsulatorChain
                    ' halves this back to each leg's lean.
                    clear.VStringAngle = If(t1 >= -1 AndAlso t1 <= 1, 2 * Pat_Math.ToDeg(Math.Asin(ValueInDegree)), 0)
                    '###########################################################################
                    txtAngle.Text = clear.VStringAngle
                ElseIf clear.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Ystring Then
                    clear.YStringLength = S
                    '###########################################################################
                    Dim t1 As Decimal = If(clear.ConductorClearance.YStringInsulator.TotalInsulatorLength = 0, 0, (clear.YStringLength / 2) / clear.ConductorClearance.YStringInsulator.TotalInsulatorLength)
                    Dim ValueInDegree = Math.Max(-1.0, Math.Min(1.0, t1))
                    clear.YStringAngle = If(t1 >= -1 AndAlso t1 <= 1, 2 * Pat_Math.ToDeg(Math.Asin(ValueInDegree)), 0)
                    '###########################################################################
                    txtAngle.Text = clear.YStringAngle
                End If
            End If
        End If
Leave:
    End Sub
    ''' <summary>
    ''' Delegates the parabola through the three points to ConductorGeometryCalculator and converts
    ''' each result point to a Vector3, keeping the start and end flags.
    ''' </summary>
    Private Shared Function CalculateParabolaPoints(ByVal Pnt1_X As Vector3D, ByVal Pnt2_X As Vector3D, ByVal Pnt3_X As Vector3D,
                                                    Optional ByVal IncludeStart As Boolean = True,
                                                    Optional ByVal IncludeEnd As Boolean = True,
                                                    Optional ByVal IsTesting As Boolean = False) As List(Of Vector3)

        Dim points = ConductorGeometryCalculator.CalculateParabolaPath(Pnt1_X, Pnt2_X, Pnt3_X,
    IncludeStart, IncludeEnd, IsTesting)
        Return points.Select(Function(p) StmOps.ToVector3(p)).ToList
    End Function
    ''' <summary>
    ''' Returns {angle from vertical, extra drop, offset} for a line from the arm panel's hanger
    ''' bottom to the body clamp point, tested against the limit LastRsAngle. Projection is filled
    ''' only when the limit is exceeded and a body node is found.
    ''' </summary>
    Private Shared Function CalculateClearanceAngles(ArmPanel As Pat_Panel, LastRsAngle As Decimal, HangarLength As Decimal,
                                                     BodyPanel As MainViewModel.PanelGrid, Symb As String,
                                                     Optional ByRef Projection As MemberTopology.ProjectionState = Nothing) As List(Of Decimal)
        ' Cleared first, so the caller sees Nothing whenever no candidate is built.
        Projection = Nothing

        Dim slope As Double = Tan(Pat_Math.ToRad(LastRsAngle))
        Dim IsBackFront As Boolean = Symb = Pat_Enums.CrossArmTypes.Back.ToString OrElse Symb = Pat_Enums.CrossArmTypes.Front.ToString

        Dim StartSide As Double
        ' The start point is the arm panel's third basic node lowered by the hanger. It is
        ' measured along y for Back/Front arms and along x otherwise.
        Dim StartHeight As Double = ArmPanel.BasicNodes(2).z - HangarLength
        StartSide = If(IsBackFront, ArmPanel.BasicNodes(2).y, ArmPanel.BasicNodes(2).x)

        Dim OppositeSide As Double
        ' The clamp point is the body's second basic node lowered by ClampDrop. Sideways it is at
        ' 0 for Back/Front, or offset by ClampOffset along x.
        Dim OppositeHeight As Double = BodyPanel.BasicNodes(1).z - MemberTopology.AppGlobals.ViewModel.ClampDrop
        OppositeSide = If(IsBackFront, 0.0, BodyPanel.BasicNodes(1).x + MemberTopology.AppGlobals.ViewModel.ClampOffset)

        Dim BodyNode As Pat_Node = MemberTopology.SlopeSolver.FindFirstNode(DirectCast(BodyPanel, PanelsInfo).PanelType, BodyPanel.IsLongDirection, Symb, BodyPanel.AllNodes)
        ' Right arms measure from the first body node found for that side, with the offset applied
        ' inward instead.
        If Symb = Pat_Enums.CrossArmTypes.Right.ToString AndAlso Not IsBackFront AndAlso BodyNode IsNot Nothing Then
            OppositeSide = CDbl(BodyNode.x) - CDbl(MemberTopology.AppGlobals.ViewModel.ClampOffset)
        End If

        Dim opp As Double = OppositeSide - StartSide
        Dim adj As Double = OppositeHeight - StartHeight
        ' The angle from vertical uses magnitudes only. A side gap of 3 over a height gap of 2
        ' gives atan(1.5) = 56.31 degrees.
        Dim xD As Double = Pat_Math.ToDeg(Abs(Atan2(Abs(opp), Abs(adj))))

        ' A line within the limit needs no extra drop or offset, so both are 0.
        If xD <= LastRsAngle Then
            CalculateClearanceAngles = New List(Of Decimal) From {Round(xD, 2), 0, 0}
        Else
            ' NewMin is the vertical gap needed to reach the side gap at the limit slope, minus
            ' the current gap. At a 45 degree limit with opp 3 and adj 2, it is 3 / 1 - 2 = 1,
            ' floored at 0.
            Dim NewMin = Abs(opp) / slope - adj
            If NewMin < 0 Then NewMin = 0
            ' NewMax compares the side gap reachable over the current height with the actual one:
            ' |2 * 1 - 3| = 1 for the same example.
            Dim NewMax = Abs(Abs(adj) * slope - Abs(opp))
            If BodyNode IsNot Nothing Then
                Projection = MemberTopology.SlopeSolver.TryBuildCandidate(StartSide, StartHeight, OppositeSide, OppositeHeight, CDbl(BodyNode.x), BodyPanel.TopWidthX, LastRsAngle, Symb)
            End If
            CalculateClearanceAngles = New List(Of Decimal) From {Round(xD, 2), Round(NewMin, 2), Round(NewMax, 2)}
        End If
    End Function
#End Region
End Class
End Namespace
