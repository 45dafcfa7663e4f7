' Draws suspension insulator strings and their swing-clearance envelopes for one conductor
' attachment, in the X–Z plane or the Y–Z plane, and marks each swing case as clashing or clear.
' Both methods take the arm's clearance entry and draw the hanger and insulator cylinders for each
' swing angle. They take conductor sample points from the resolved panel geometry, or from the
' arm's own calculation, test them against the tower and add the envelopes to the bad or good
' swing mesh builders. When a down-drop angle or distance is set, each conductor point is carried
' out to the panel face and lowered, and those segments are tested and drawn instead of spheres.
' The methods only append to the builders HangarLB, InsulatorTubeMB, ConductorMB, BadSwingMB and
' GoodSwingMB, and read TowerPanels and the view model's slope list.
Option Explicit On
Option Infer On

Imports Microsoft.Win32
Imports System.Windows.Threading
Imports Fluent
Imports System.Windows.Controls.Primitives
Imports HelixToolkit.Wpf.SharpDX
Imports System.Windows.Media.Media3D
Imports SharpDX 'note model3d is in system windows here
Imports Serilog
Imports AlreTor
Imports MemberTopology
Imports Viewport3DX = HelixToolkit.Wpf.SharpDX.Viewport3DX
Imports PointLight3D = HelixToolkit.Wpf.SharpDX.PointLight3D

Namespace BelneRex
Partial Public Class MainWindow
    Inherits RibbonWindow

    ''' <summary>
    ''' Draws every swing case of one suspension string in the X–Z plane (Y = 0) hanging from Conn.
    ''' ClearanceListIndex picks the clearance entry on CalcArm, and the coordinates, ArmLayers and
    ''' AC are passed on to the clash tests.
    ''' </summary>
    Private Sub DrawSuspensionSwingX(CoordIntX As Integer, CoordIntY As Integer, CalcArm As AlreTor.Pat_Arm, ClearanceListIndex As Integer, Conn As AlreTor.Pat_Node, ArmLayers As List(Of HelixToolkit.Wpf.SharpDX.Polygon3D), AC As String)

        Dim ConductorClearance = CalcArm.ClearanceList(ClearanceListIndex).ConductorClearance

        Dim gcr = ResolvePanelConductorGeometry(CoordIntX, CoordIntY, CalcArm, ClearanceListIndex, AC, ConductorGeometryMode.Suspension)

        ' Holds Conn's X and Conn's Z lowered by the total insulator length plus the hanger
        ' length. It is fixed for all swings and used only by the fallback conductor-point
        ' calculation.
        Dim HangarDirectionVector As New Vector3D(Conn.x, 0, Conn.z - ConductorClearance.SuspensionInsulator.TotalInsulatorLength - ConductorClearance.SuspensionInsulator.HangarLength)

        ' Each swing entry is handled on its own, and its clash result decides the colour of only
        ' its own envelopes.
        For SwingIndex = 0 To ConductorClearance.SwingList.Count - 1

            Dim SingleSwing = ConductorClearance.SwingList(SwingIndex)

            ' When AC matches the negative X side resource, the angle is negated so the string
            ' leans toward negative X, and the radius is kept as given.
            Dim SingleUnitSwing As New AlreTor.Pat_Arm.ClearanceSwing(SingleSwing.Angle * If(AC = Resources2.ResourceStrings.NegativeSwingSideX(), -1, 1), SingleSwing.Radius)

            Dim HangarPoint = New SharpDX.Vector3(Conn.x, 0, Conn.z - ConductorClearance.SuspensionInsulator.HangarLength)

            ' The string leaves HangarPoint at the swing angle from vertical: X grows by L·sin and
            ' Z falls by L·cos. For an angle whose sine is 0.5 and L = 2, the point moves 1 along
            ' X and about 1.73 down.
            Dim DownPoint = New SharpDX.Vector3(HangarPoint.X + ConductorClearance.SuspensionInsulator.MinInsulatorLength * Pat_Math.Sin(SingleUnitSwing.Angle), 0, (HangarPoint.Z - ConductorClearance.SuspensionInsulator.MinInsulatorLength * Pat_Math.Cos(SingleUnitSwing.Angle)))

            Dim HangarMaxPoint = New SharpDX.Vector3(HangarPoint.X + ConductorClearance.SuspensionInsulator.MaxInsulatorLength * Pat_Math.Sin(SingleUnitSwing.Angle), 0, (HangarPoint.Z - ConductorClearance.SuspensionInsulator.MaxInsulatorLength * Pat_Math.Cos(SingleUnitSwing.Angle)))

            ' The additional links continue from the max-length end in the same direction, so
            ' DownPointEnd lies MaxInsulatorLength + AddlInsulatorLinks from the hanger end.
            Dim DownPointEnd = New SharpDX.Vector3(HangarMaxPoint.X + ConductorClearance.SuspensionInsulator.AddlInsulatorLinks * Pat_Math.Sin(SingleUnitSwing.Angle), 0, (HangarMaxPoint.Z - ConductorClearance.SuspensionInsulator.AddlInsulatorLinks * Pat_Math.Cos(SingleUnitSwing.Angle)))

            HangarLB.AddLine(New SharpDX.Vector3(Conn.x, 0, Conn.z), HangarPoint)

            ' The three radii tell the min-length (0.05), max-length (0.04) and added-link (0.03)
            ' pieces apart. The first two both start at HangarPoint, so they overlap along the
            ' string.
            InsulatorTubeMB.AddCylinder(HangarPoint, DownPoint, 0.05, 32, True, True)
            InsulatorTubeMB.AddCylinder(HangarPoint, HangarMaxPoint, 0.04, 32, True, True)
            InsulatorTubeMB.AddCylinder(HangarMaxPoint, DownPointEnd, 0.03, 32, True, True)

            ' Reset for each swing; a single failing point marks the whole swing bad.
            Dim isBadSwingClearanceSwing As Boolean = False

            ' Precomputed sample points for this swing index take precedence. Nothing means the
            ' resolved geometry has none, and the arm then computes bundle points from the hanger
            ' end, the direction and the angle, with False selecting this X-plane form.
            Dim ConductorPoints = GetConductorSamplePoints(gcr, ConductorGeometrySource.SuspensionIString, SwingIndex)

            If ConductorPoints Is Nothing Then
                ConductorPoints = CalcArm.CalculateSuspensionBundleConductorPoints(ClearanceListIndex, New Vector3D(HangarPoint.X, 0, HangarPoint.Z),
                                                                           HangarDirectionVector, SingleUnitSwing.Angle, False, 1D, 0D)
            End If

            ' With neither drop value set, each conductor point is a sphere. VB's And evaluates
            ' both sides here.
            If ConductorClearance.SuspensionInsulator.DownDropAngle = 0 And ConductorClearance.SuspensionInsulator.DownDropDistance = 0 Then
                ' Every point is tested before any envelope is drawn, because a single hit decides
                ' the colour for all of them.
                For Each opp In ConductorPoints
                    ConductorMB.AddSphere(ToSharpDXVector3(opp), 0.05, 32, 32)
                    If SphereHitsTowerPlanes(CoordIntX, CoordIntY, ToSharpDXVector3(opp), SingleUnitSwing.Radius, ArmLayers, AC) Then
                        isBadSwingClearanceSwing = True
                    End If
                Next
                ' Second pass: the envelope spheres use the swing radius and all go into one
                ' builder, chosen by the flag.
                For Each opp In ConductorPoints
                    If isBadSwingClearanceSwing Then
                        BadSwingMB.AddSphere(ToSharpDXVector3(opp), SingleUnitSwing.Radius, 32, 32)
                    Else
                        GoodSwingMB.AddSphere(ToSharpDXVector3(opp), SingleUnitSwing.Radius, 32, 32)
                    End If
                Next
            Else


                ' These are declared outside the point loop, so they keep their last values. When
                ' PanelGrid is Nothing they stay 0 and each segment ends at Y = 0 at the point's
                ' own height.
                Dim NetDownDropDistance As Decimal = 0
                Dim DownDropAngle As Decimal = 0

                Dim NewConductorPoints = New List(Of Vector3)

                ' Arm index for the panel and slope lookups. When CoordIntY > 0 it is CoordIntX;
                ' otherwise it is CoordIntX - 1, kept at 0 or above. For example (3,1)→3, (3,0)→2
                ' and (0,0)→0.
                Dim CoordInt = If(CoordIntY > 0, CoordIntX, If(CoordIntX > 0, CoordIntX - 1, 0))

                Dim Index = TowerPanels.FindIndex(Function(b) b.ArmIndex = CoordInt)

                ' The panel used is the entry listed before the matching one. A match at position
                ' 0 or no match (-1) leaves PanelGrid as Nothing.
                Dim PanelGrid = If(Index > 0, TowerPanels(Index - 1), Nothing)

                For Each opp In ConductorPoints
                    Dim tempOp = ToSharpDXVector3(opp)
                    Dim BaseWidth_Y As Decimal = 0
                    If PanelGrid IsNot Nothing Then
                        ' Panel width at the point's height, interpolated linearly from BaseWidthY
                        ' at BaseHeightZ to TopWidthY at BaseHeightZ + PanelHeight. With top 2,
                        ' base 6, height 10, base Z 20 and point Z 25, the width is 2 + 4·5/10 =
                        ' 4.
                        BaseWidth_Y = CDec(PanelGrid.TopWidthY) + (PanelGrid.BaseWidthY - PanelGrid.TopWidthY) * (CSng(PanelGrid.PanelHeight) - (tempOp.Z - CSng(PanelGrid.BaseHeightZ))) / CSng(PanelGrid.PanelHeight)

                        If ConductorClearance.SuspensionInsulator.DownDropAngle <> 0 Then
                            DownDropAngle = ConductorClearance.SuspensionInsulator.DownDropAngle
                            ' Solves d = tan(a)·(W/2 + d·tan(slope)) for d, which is the same
                            ' relation the distance branch inverts, so both branches give a
                            ' matching angle and distance. With a = 30°, W = 4 and slope 0, d ≈
                            ' 0.577·2 ≈ 1.155. The drop angle goes through ToRad, and
                            ' LongSlopeAngle is passed to Math.Tan as stored.
                            NetDownDropDistance = Math.Tan(AlreTor.Pat_Math.ToRad(DownDropAngle)) * CDec(BaseWidth_Y) / 2 / (1 - Math.Tan(AppGlobals.ViewModel.SlopesList(CoordInt).LongSlopeAngle) * Math.Tan(AlreTor.Pat_Math.ToRad(DownDropAngle)))
                        ElseIf ConductorClearance.SuspensionInsulator.DownDropDistance <> 0 Then
                            NetDownDropDistance = ConductorClearance.SuspensionInsulator.DownDropDistance
                            ' With the drop given as a distance, the stored value is d divided by
                            ' the horizontal run W/2 + d·tan(slope). The angle whose tangent is
                            ' this ratio, in degrees, is what the panel check receives.
                            DownDropAngle = CDec(Math.Atan(NetDownDropDistance / (BaseWidth_Y / 2 + NetDownDropDistance * Math.Tan(AppGlobals.ViewModel.SlopesList(CoordInt).LongSlopeAngle))) * 180 / Math.PI)
                        End If

                        ' Width is measured again at the lowered height Z - d, so the segment ends
                        ' on the panel face at that level; d itself came from the width at the
                        ' point's own height.
                        BaseWidth_Y = CDec(PanelGrid.TopWidthY) + (PanelGrid.BaseWidthY - PanelGrid.TopWidthY) * (CSng(PanelGrid.PanelHeight) - (tempOp.Z - CSng(NetDownDropDistance) - CSng(PanelGrid.BaseHeightZ))) / CSng(PanelGrid.PanelHeight)
                    End If
                    Dim newVector = New Vector3(tempOp.X, CSng(BaseWidth_Y / 2), tempOp.Z - CSng(NetDownDropDistance))
                    NewConductorPoints.Add(newVector)
                    ConductorMB.AddCylinder(tempOp, newVector, 0.05, 32, True, True)
                    ConductorMB.AddCylinder(tempOp, New Vector3(newVector.X, -newVector.Y, newVector.Z), 0.05, 32, True, True)
                    ' The panel test gets the swing radius and the drop angle in degrees, together
                    ' with the segment from the conductor point to its end.
                    If IsSegmentBlockedByPanels(CoordIntX, CoordIntY, tempOp, newVector, SingleUnitSwing.Radius, DownDropAngle, ArmLayers, AC) Then 'checking point by point
                        isBadSwingClearanceSwing = True
                    End If

                Next

                ' Pairs each conductor point with its end by position, which works because
                ' NewConductorPoints was filled in the same order.
                Dim PointIndex = 0
                For Each opp In ConductorPoints
                    Dim tempOp = ToSharpDXVector3(opp)
                    Dim Newvector = NewConductorPoints(PointIndex)
                    PointIndex += 1
                    If isBadSwingClearanceSwing Then
                        ' Each envelope is a cylinder of the swing radius along the segment and
                        ' along its -Y mirror.
                        BadSwingMB.AddCylinder(tempOp, Newvector, SingleUnitSwing.Radius, 32, True, True)
                        BadSwingMB.AddCylinder(tempOp, New Vector3(Newvector.X, -Newvector.Y, Newvector.Z), SingleUnitSwing.Radius, 32, True, True)
                    Else
                        GoodSwingMB.AddCylinder(tempOp, Newvector, SingleUnitSwing.Radius, 32, True, True)
                        GoodSwingMB.AddCylinder(tempOp, New Vector3(Newvector.X, -Newvector.Y, Newvector.Z), SingleUnitSwing.Radius, 32, True, True)
                    End If
                Next

            End If

        Next


    End Sub

    ''' <summary>
    ''' Same steps as DrawSuspensionSwingX, but in the Y–Z plane (X = 0). The sign is tested against
    ''' the negative Y side resource, and the drop uses the panel's X widths and TranSlopeAngle.
    ''' </summary>
    Private Sub DrawSuspensionSwingY(CoordIntX As Integer, CoordIntY As Integer, CalcArm As AlreTor.Pat_Arm, ClearanceListIndex As Integer, Conn As AlreTor.Pat_Node, ArmLayers As List(Of HelixToolkit.Wpf.SharpDX.Polygon3D), AC As String)

        Dim ConductorClearance = CalcArm.ClearanceList(ClearanceListIndex).ConductorClearance

        Dim gcr = ResolvePanelConductorGeometry(CoordIntX, CoordIntY, CalcArm, ClearanceListIndex, AC, ConductorGeometryMode.Suspension)

        ' Holds Conn's Y and the lowered Z. It is used only by the fallback conductor-point
        ' calculation.
        Dim HangarDirectionVector As New Vector3D(0, Conn.y, Conn.z - ConductorClearance.SuspensionInsulator.TotalInsulatorLength - ConductorClearance.SuspensionInsulator.HangarLength)

        For SwingIndex = 0 To ConductorClearance.SwingList.Count - 1

            Dim SingleSwing = ConductorClearance.SwingList(SwingIndex)

            Dim SingleUnitSwing As New AlreTor.Pat_Arm.ClearanceSwing(SingleSwing.Angle * If(AC = Resources2.ResourceStrings.NegativeSwingSideY(), -1, 1), SingleSwing.Radius)

            Dim HangarPoint = New SharpDX.Vector3(0, Conn.y, Conn.z - ConductorClearance.SuspensionInsulator.HangarLength)

            ' Here a positive angle moves the string toward negative Y (Y minus L·sin), opposite
            ' to the X form, where it moves toward positive X.
            Dim DownPoint = New SharpDX.Vector3(0, HangarPoint.Y - ConductorClearance.SuspensionInsulator.MinInsulatorLength * Pat_Math.Sin(SingleUnitSwing.Angle),
                                                (HangarPoint.Z - ConductorClearance.SuspensionInsulator.MinInsulatorLength * Pat_Math.Cos(SingleUnitSwing.Angle)))

            Dim HangarMaxPoint = New SharpDX.Vector3(0, HangarPoint.Y - ConductorClearance.SuspensionInsulator.MaxInsulatorLength * Pat_Math.Sin(SingleUnitSwing.Angle),
                                                     (HangarPoint.Z - ConductorClearance.SuspensionInsulator.MaxInsulatorLength * Pat_Math.Cos(SingleUnitSwing.Angle)))

            Dim DownPointEnd = New SharpDX.Vector3(0, HangarMaxPoint.Y - ConductorClearance.SuspensionInsulator.AddlInsulatorLinks * Pat_Math.Sin(SingleUnitSwing.Angle),
                                                    (HangarMaxPoint.Z - ConductorClearance.SuspensionInsulator.AddlInsulatorLinks * Pat_Math.Cos(SingleUnitSwing.Angle)))

            HangarLB.AddLine(New SharpDX.Vector3(0, Conn.y, Conn.z), HangarPoint)

            InsulatorTubeMB.AddCylinder(HangarPoint, DownPoint, 0.05, 32, True, True)
            InsulatorTubeMB.AddCylinder(HangarPoint, HangarMaxPoint, 0.04, 32, True, True)
            InsulatorTubeMB.AddCylinder(HangarMaxPoint, DownPointEnd, 0.03, 32, True, True)

            Dim isBadSwingClearanceSwing As Boolean = False

            Dim ConductorPoints = GetConductorSamplePoints(gcr, ConductorGeometrySource.SuspensionIString, SwingIndex)

            If ConductorPoints Is Nothing Then
                ' True selects the Y-plane form of the bundle calculation.
                ConductorPoints = CalcArm.CalculateSuspensionBundleConductorPoints(ClearanceListIndex, New Vector3D(0, HangarPoint.Y, HangarPoint.Z),
                                                                           HangarDirectionVector, SingleUnitSwing.Angle, True, 1D, 0D)
            End If

            If ConductorClearance.SuspensionInsulator.DownDropAngle = 0 And ConductorClearance.SuspensionInsulator.DownDropDistance = 0 Then
                For Each opp In ConductorPoints
                    Dim tempOp = New Vector3(CType(opp.X, Single), CType(opp.Y, Single), CType(opp.Z, Single))
                    ConductorMB.AddSphere(tempOp, 0.05, 32, 32)
                    If SphereHitsTowerPlanes(CoordIntX, CoordIntY, tempOp, SingleUnitSwing.Radius, ArmLayers, AC) Then
                        isBadSwingClearanceSwing = True
                    End If
                Next
                For Each opp In ConductorPoints
                    Dim tempOp = New Vector3(CType(opp.X, Single), CType(opp.Y, Single), CType(opp.Z, Single))
                    If isBadSwingClearanceSwing Then
                        BadSwingMB.AddSphere(tempOp, SingleUnitSwing.Radius, 32, 32)
                    Else
                        GoodSwingMB.AddSphere(tempOp, SingleUnitSwing.Radius, 32, 32)
                    End If
                Next
            Else

                Dim NetDownDropDistance As Decimal = 0
                Dim DownDropAngle As Decimal = 0

                Dim NewConductorPoints = New List(Of Vector3)

                ' Same arm-index mapping as the X form, for example (3,0)→2.
                Dim CoordInt = If(CoordIntY > 0, CoordIntX, If(CoordIntX > 0, CoordIntX - 1, 0))

                Dim Index = TowerPanels.FindIndex((Function(b) b.ArmIndex = CoordInt))

                Dim PanelGrid = If(Index > 0, TowerPanels(Index - 1), Nothing)

                For Each opp In ConductorPoints
                    Dim tempOp = ToSharpDXVector3(opp)
                    Dim BaseWidth_X As Decimal = 0
                    If PanelGrid IsNot Nothing Then
                        ' Same linear interpolation between top and base widths, using the X
                        ' widths.
                        BaseWidth_X = CDec(PanelGrid.TopWidthX) + (PanelGrid.BaseWidthX - PanelGrid.TopWidthX) * (CSng(PanelGrid.PanelHeight) - (tempOp.Z - CSng(PanelGrid.BaseHeightZ))) / CSng(PanelGrid.PanelHeight)

                        If ConductorClearance.SuspensionInsulator.DownDropAngle <> 0 Then
                            DownDropAngle = ConductorClearance.SuspensionInsulator.DownDropAngle
                            ' Same relation as the X form, with the transverse slope in place of
                            ' the longitudinal one.
                            NetDownDropDistance = Math.Tan(AlreTor.Pat_Math.ToRad(DownDropAngle)) * CDec(BaseWidth_X) / 2 / (1 - Math.Tan(AppGlobals.ViewModel.SlopesList(CoordInt).TranSlopeAngle) * Math.Tan(AlreTor.Pat_Math.ToRad(DownDropAngle)))
                        ElseIf ConductorClearance.SuspensionInsulator.DownDropDistance <> 0 Then
                            NetDownDropDistance = ConductorClearance.SuspensionInsulator.DownDropDistance
                            DownDropAngle = CDec(Math.Atan(NetDownDropDistance / (BaseWidth_X / 2 + NetDownDropDistance * Math.Tan(AppGlobals.ViewModel.SlopesList(CoordInt).TranSlopeAngle))) * 180 / Math.PI)
                        End If
                        ' Width at the lowered height, which places the end on the X face of the
                        ' panel.
                        BaseWidth_X = CDec(PanelGrid.TopWidthX) + (PanelGrid.BaseWidthX - PanelGrid.TopWidthX) * (CSng(PanelGrid.PanelHeight) - (tempOp.Z - CSng(NetDownDropDistance) - CSng(PanelGrid.BaseHeightZ))) / CSng(PanelGrid.PanelHeight)
                    End If
                    Dim newVector = New Vector3(CSng(BaseWidth_X / 2), tempOp.Y, tempOp.Z - CSng(NetDownDropDistance))
                    NewConductorPoints.Add(newVector)
                    ConductorMB.AddCylinder(tempOp, newVector, 0.05, 32, True, True)
                    ConductorMB.AddCylinder(tempOp, New Vector3(-newVector.X, newVector.Y, newVector.Z), 0.05, 32, True, True)
                    ' Tests the segment to the positive X face with the swing radius and the drop
                    ' angle in degrees.
                    If IsSegmentBlockedByPanels(CoordIntX, CoordIntY, tempOp, newVector, SingleUnitSwing.Radius, DownDropAngle, ArmLayers, AC) Then 'checking point by point
                        isBadSwingClearanceSwing = True
                    End If

                Next

                ' Pairs each original point with its end by position, in the same order as the
                ' first loop.
                Dim PointIndex = 0
                For Each opp In ConductorPoints
                    Dim tempOp = New Vector3(CSng(opp.X), CSng(opp.Y), CSng(opp.Z))
                    Dim Newvector = NewConductorPoints(PointIndex)
                    PointIndex += 1
                    If isBadSwingClearanceSwing Then
                        ' Envelope cylinders of the swing radius along the segment and its -X
                        ' mirror, all in the builder the flag chooses.
                        BadSwingMB.AddCylinder(tempOp, Newvector, SingleUnitSwing.Radius, 32, True, True)
                        BadSwingMB.AddCylinder(tempOp, New Vector3(-Newvector.X, Newvector.Y, Newvector.Z), SingleUnitSwing.Radius, 32, True, True)
                    Else
                        GoodSwingMB.AddCylinder(tempOp, Newvector, SingleUnitSwing.Radius, 32, True, True)
                        GoodSwingMB.AddCylinder(tempOp, New Vector3(-Newvector.X, Newvector.Y, Newvector.Z), SingleUnitSwing.Radius, 32, True, True)
                    End If
                Next
            End If
        Next

    End Sub


End Class

End Namespace
