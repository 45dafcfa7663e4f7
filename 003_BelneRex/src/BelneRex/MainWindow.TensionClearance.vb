' Builds the 3D view of a tension insulator assembly at one attachment node and colours each
' conductor's swing envelope by whether it clears the tower planes. Front and back strain plates
' and insulator tubes are laid first. Conductor end points come from the cached geometry result,
' or are recomputed through the arm when the cache has none. Then, for each swing case, the method
' draws pilot insulators (one, a mirrored pair, a V string or a Y string) or a jumper, and places
' spheres along each conductor path. It only appends to the shared builders StrainPlateLB,
' InsulatorTubeMB, HangarLB, ConductorMB, GoodSwingMB and BadSwingMB, so clearing them is left to
' the caller.
Imports Fluent
Imports HelixToolkit.Wpf.SharpDX
Imports AlreTor
Imports SharpDX
Imports Media3D = System.Windows.Media.Media3D

Namespace BelneRex
Partial Public Class MainWindow
    Inherits RibbonWindow

    'Backing fields for viewport elements

    Private Sub DrawTensionClearance(ByVal gridIndex As Integer, ByVal panelIndex As Integer, ByVal arm As Pat_Arm,
                         ByVal clearanceIndex As Integer, ByVal attachNode As Pat_Node, ByVal vLegNodeA As Pat_Node,
                         ByVal vLegNodeB As Pat_Node, ByVal towerPlanes As List(Of Polygon3D),
                         ByVal positionName As String)

        ' Every insulator dimension, swing case and pilot setting below is read from this one
        ' clearance entry of the arm.
        Dim clearance As Pat_Arm.Clearance = arm.ClearanceList(clearanceIndex).ConductorClearance
        ' Set only in the V string branch and tested at the top of the next swing pass, so the V
        ' string is drawn for the first swing that reaches it and the loop then stops.
        Dim vStringDrawn As Boolean = False
        ' The Y hangar point is computed by DrawInsulatorChain on the first Y string swing only,
        ' and later swings reuse it from yHangarPoint.
        Dim firstYString As Boolean = True
        Dim yHangarPoint As New Vector3
        ' Tension mode geometry supplies the cached front and back attachment samples and the
        ' cached jumper paths; any of these may come back as Nothing and is then recalculated
        ' here.
        Dim geometry As ConductorGeometryResult = ResolvePanelConductorGeometry(gridIndex, panelIndex, arm, clearanceIndex, positionName, ConductorGeometryMode.Tension)
        Dim direction As Integer

        ' direction flips the sideways deviation of both chains. When positionName equals the bw
        ' resource, Left or Up gives 1; for any other position, Left or Down gives 1; every other
        ' deviation value gives -1. Up therefore gives 1 at bw and -1 elsewhere.
        If positionName = Resources2.ResourceStrings.bw() Then
            If clearance.DeviationDirection = Pat_Enums.DeviationEnum.Left Or clearance.DeviationDirection = Pat_Enums.DeviationEnum.Up Then
                direction = 1
            Else
                direction = -1
            End If
        Else
            If clearance.DeviationDirection = Pat_Enums.DeviationEnum.Left Or clearance.DeviationDirection = Pat_Enums.DeviationEnum.Down Then
                direction = 1
            Else
                direction = -1
            End If
        End If

        ' The front chain starts at the attach node shifted by the strain plate width toward
        ' smaller X, e.g. x 2 and width 0.3 give 1.7.
        Dim frontPlateEnd As New Vector3(attachNode.x - clearance.TensionFrontInsulator.StrainPlateWidth,
                        attachNode.y,
                        attachNode.z)

        ' The configured drop angle is used as is unless a drop distance is set, in which case the
        ' next block replaces it.
        Dim frontDropAngle As Decimal = clearance.TensionFrontInsulator.DownDropAngle

        If clearance.TensionFrontInsulator.DownDropDistance <> 0 Then
            ' frontReach minus the plate Y is sqrt(L² − d²), so the angle below is atan(d /
            ' (sqrt(L² − d²) + L)), which equals half of asin(d / L). With L 5 and d 3: sqrt is 4,
            ' atan(3/9) is 18.43 degrees, stored as -18.43 because of the final * -1.
            Dim frontReach As Double = frontPlateEnd.Y + Math.Abs(Math.Sqrt(Math.Pow(clearance.TensionFrontInsulator.TotalInsulatorLength, 2) - Math.Pow(clearance.TensionFrontInsulator.DownDropDistance, 2)))
            frontDropAngle = Math.Atan(clearance.TensionFrontInsulator.DownDropDistance / (frontReach - frontPlateEnd.Y + clearance.TensionFrontInsulator.TotalInsulatorLength)) * 180 / 3.1416 * -1
        End If

        'Minimum insulator length
        Dim frontMinEnd As Vector3 = ToSharpDXVector3(Pat_Math.Rotation_3D(ToWpfVector3D(frontPlateEnd),
                                  New Media3D.Vector3D(frontPlateEnd.X, frontPlateEnd.Y + clearance.TensionFrontInsulator.MinInsulatorLength, frontPlateEnd.Z),
                                  90 + direction * clearance.TensionFrontInsulator.DeviationAngle,
                                  frontDropAngle, 0))

        'Maximum insulator length
        Dim frontMaxEnd As Vector3 = ToSharpDXVector3(Pat_Math.Rotation_3D(ToWpfVector3D(frontPlateEnd),
                          New Media3D.Vector3D(frontPlateEnd.X, frontPlateEnd.Y + clearance.TensionFrontInsulator.MaxInsulatorLength, frontPlateEnd.Z),
                          90 + direction * clearance.TensionFrontInsulator.DeviationAngle,
                          frontDropAngle, 0))

        'Addional insulator links
        Dim frontLinksEnd As Vector3 = ToSharpDXVector3(Pat_Math.Rotation_3D(ToWpfVector3D(frontMaxEnd),
                                  New Media3D.Vector3D(frontMaxEnd.X, frontMaxEnd.Y + clearance.TensionFrontInsulator.AddlInsulatorLinks, frontMaxEnd.Z),
                                  90 + direction * clearance.TensionFrontInsulator.DeviationAngle,
                                  frontDropAngle, 0))

        ' The back chain mirrors the front across X = 0, e.g. x 2 and width 0.3 give -1.7, and its
        ' insulators run toward smaller Y.
        Dim backPlateEnd As New Vector3(-(attachNode.x - clearance.TensionBackInsulator.StrainPlateWidth),
                        attachNode.y,
                        attachNode.z)
        ' Starts from the back insulator's own drop angle, independent of the front value.
        Dim backDropAngle As Decimal = clearance.TensionBackInsulator.DownDropAngle
        If clearance.TensionBackInsulator.DownDropDistance <> 0 Then
            Dim backReach As Double = backPlateEnd.Y + Math.Abs(Math.Sqrt(Math.Pow(clearance.TensionBackInsulator.TotalInsulatorLength, 2) - Math.Pow(clearance.TensionBackInsulator.DownDropDistance, 2)))
            ' The drop distance is negated here, so the same L 5 and d 3 give +18.43 degrees, the
            ' opposite sign to the front chain.
            backDropAngle = Math.Atan(-clearance.TensionBackInsulator.DownDropDistance / (backReach - backPlateEnd.Y + clearance.TensionBackInsulator.TotalInsulatorLength)) * 180 / 3.1416 * -1
        End If

        ' The unrotated end is placed at Y minus the length and the deviation is negated, so with
        ' the same direction the back chain swings to the mirror side of the front one.
        Dim backMinEnd As Vector3 = ToSharpDXVector3(Pat_Math.Rotation_3D(ToWpfVector3D(backPlateEnd),
                                   New Media3D.Vector3D(backPlateEnd.X, backPlateEnd.Y - clearance.TensionBackInsulator.MinInsulatorLength, backPlateEnd.Z),
                                   90 + direction * -clearance.TensionBackInsulator.DeviationAngle,
                                   backDropAngle, 0))

        ' Same rotation as the minimum end, with the maximum length, so both tubes share one axis.
        Dim backMaxEnd As Vector3 = ToSharpDXVector3(Pat_Math.Rotation_3D(ToWpfVector3D(backPlateEnd),
                                   New Media3D.Vector3D(backPlateEnd.X, backPlateEnd.Y - clearance.TensionBackInsulator.MaxInsulatorLength, backPlateEnd.Z),
                                   90 + direction * -clearance.TensionBackInsulator.DeviationAngle,
                                   backDropAngle, 0))

        ' The extra links start at the back maximum end, not at the plate, and continue along the
        ' same rotated direction.
        Dim backLinksEnd As Vector3 = ToSharpDXVector3(Pat_Math.Rotation_3D(ToWpfVector3D(backMaxEnd),
                                   New Media3D.Vector3D(backMaxEnd.X, backMaxEnd.Y - clearance.TensionBackInsulator.AddlInsulatorLinks, backMaxEnd.Z),
                                   90 + direction * -clearance.TensionBackInsulator.DeviationAngle,
                                   backDropAngle, 0))

        ' Each strain plate runs from the attach node, or its X mirror, to the plate end that the
        ' insulators grow from.
        StrainPlateLB.AddLine(New Vector3(attachNode.x, attachNode.y, attachNode.z), frontPlateEnd)
        StrainPlateLB.AddLine(New Vector3(-attachNode.x, attachNode.y, attachNode.z), backPlateEnd)

        'Add the insulator tubes here
        InsulatorTubeMB.AddCylinder(frontPlateEnd, frontMinEnd, 0.05)
        ' Radii 0.05, 0.04 and 0.03 keep the overlapping minimum, maximum and links tubes visible
        ' as separate bands on one axis.
        InsulatorTubeMB.AddCylinder(frontPlateEnd, frontMaxEnd, 0.04)
        InsulatorTubeMB.AddCylinder(frontMaxEnd, frontLinksEnd, 0.03)
        InsulatorTubeMB.AddCylinder(backPlateEnd, backMinEnd, 0.05)
        InsulatorTubeMB.AddCylinder(backPlateEnd, backMaxEnd, 0.04)
        InsulatorTubeMB.AddCylinder(backMaxEnd, backLinksEnd, 0.03)

        'Need to get conductor points in here, either the cache or recalc
        Dim pilotTangentPoints As List(Of Media3D.Vector3D) = GetConductorSamplePoints(geometry, ConductorGeometrySource.TensionBackAttachment, -1)
        ' Back attachment samples become pilotTangentPoints and front samples become swingPoints;
        ' both are indexed by the same conductor index in every loop below.
        Dim swingPoints As List(Of Media3D.Vector3D) = GetConductorSamplePoints(geometry, ConductorGeometrySource.TensionFrontAttachment, -1)
        ' If either cached list is missing, both are rebuilt together so the front and back sets
        ' stay matched per conductor.
        If swingPoints Is Nothing OrElse pilotTangentPoints Is Nothing Then
            pilotTangentPoints = New List(Of Media3D.Vector3D)
            ' The later loops index pilotTangentPoints with each conductor index of swingPoints,
            ' so after this call it must hold at least as many entries as the returned list.
            swingPoints = arm.CalculateTensionBundleCondcutorPoints(clearanceIndex, ToWpfVector3D(frontMaxEnd), ToWpfVector3D(backMaxEnd),
                                                          New Media3D.Vector3D(frontMaxEnd.X, frontMaxEnd.Y + clearance.TensionFrontInsulator.AddlInsulatorLinks, frontMaxEnd.Z),
                                                          New Media3D.Vector3D(backMaxEnd.X, backMaxEnd.Y - clearance.TensionBackInsulator.AddlInsulatorLinks, backMaxEnd.Z),
                                                          pilotTangentPoints,
                                                          direction,
                                                          True, 1, 0, frontDropAngle, backDropAngle)
        End If

        'Loop through all the swing types (max, set, min)
        For swingIndex As Integer = 0 To clearance.SwingList.Count - 1
            ' Each swing case carries an angle and a radius; a radius of zero or less draws
            ' conductors but skips every clearance sphere.
            Dim swingItem As Pat_Arm.ClearanceSwing = clearance.SwingList(swingIndex)

            ' Stops further swings once a V string has been drawn in an earlier pass.
            If vStringDrawn Then
                Exit For
            End If

            ' At the bw position the angle is negated, e.g. 30 becomes -30, while the radius is
            ' kept.
            Dim swing As New Pat_Arm.ClearanceSwing(swingItem.Angle * If(positionName = Resources2.ResourceStrings.bw(), -1, 1), swingItem.Radius)

            'Loop through all the bundles at the structure end
            Dim hitsTower As Boolean = False
            ' drawJumper is set when a V or Y string lacks a leg node name, or when there is no
            ' pilot and the jumper conditions below hold.
            Dim drawJumper As Boolean = False

            ' Pilots are drawn only when the clearance has a pilot and the arm's clearance entry
            ' also enables it.
            If (clearance.HasPilot) And arm.ClearanceList(clearanceIndex).UsePilot Then
                Dim twoPilots As Boolean = False
                Dim pilotPoints As List(Of Media3D.Vector3D)

                ' Remains an empty list unless two mirrored pilots are built, and is only indexed
                ' when twoPilots is True.
                Dim secondPilotPoints As New List(Of Media3D.Vector3D)

                If clearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.VString Then
                    ' If either V leg node has no name, the V string cannot be placed and a jumper
                    ' is drawn instead.
                    If vLegNodeA.Name Is Nothing = True Or vLegNodeB.Name Is Nothing = True Then
                        drawJumper = True
                    Else
                        vStringDrawn = True

                        'Calculate the V string swing, using the pilot direction as the angle
                        swing = New Pat_Arm.ClearanceSwing(0, clearance.VStringRadius)
                        ' The V string swing is replaced with angle 0 and the V string radius, so
                        ' the configured swing angle has no effect on this path.
                        pilotPoints = BuildVStringYZ(gridIndex, panelIndex, arm, clearanceIndex, vLegNodeA, vLegNodeB, towerPlanes, positionName, True)
                    End If

                ElseIf clearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Ystring Then
                    'In YI String the pilot is folded in and fixed with the inner strain plate at the hangar
                    'It angles out at the insulator
                    If vLegNodeA.Name Is Nothing = True Or vLegNodeB.Name Is Nothing = True Then
                        ' A Y string with a missing leg node name also falls back to a jumper.
                        drawJumper = True
                    Else

                        'The Y end of the string is fixed
                        If firstYString = True Then
                            ' The chain's returned point becomes the top of the Y part, fixed for
                            ' all later swings in this call.
                            yHangarPoint = DrawInsulatorChain(gridIndex, panelIndex, arm, clearanceIndex, vLegNodeA, vLegNodeB, towerPlanes, positionName, True)
                            firstYString = False
                        End If

                        'Calculate the position of the Y part of the Y string
                        Dim yHangarEnd As New Vector3(0,
                                             yHangarPoint.Y,
                                             yHangarPoint.Z - clearance.YStringInsulator.YIStringInsulator.HangarLength)

                        ' The Y part hangs in the YZ plane at X 0 and tilts with the swing: each
                        ' length L moves L·Sin across and L·Cos down. With L 2, Sin 0.5 and Cos
                        ' 0.866, the end sits 1 across and 1.732 below the hangar end.
                        Dim yMinEnd As Vector3 = New Vector3(0,
                                        yHangarEnd.Y + clearance.YStringInsulator.YIStringInsulator.MinInsulatorLength * AlreTor.Pat_Math.Sin(swing.Angle),
                                        yHangarEnd.Z - clearance.YStringInsulator.YIStringInsulator.MinInsulatorLength * AlreTor.Pat_Math.Cos(swing.Angle))
                        Dim yMaxEnd As Vector3 = New Vector3(0,
                                        yHangarEnd.Y + clearance.YStringInsulator.YIStringInsulator.MaxInsulatorLength * AlreTor.Pat_Math.Sin(swing.Angle),
                                        yHangarEnd.Z - clearance.YStringInsulator.YIStringInsulator.MaxInsulatorLength * AlreTor.Pat_Math.Cos(swing.Angle))
                        ' The links continue from the maximum end in the same tilt, so the pilot
                        ' bundle hangs from the links end.
                        Dim yLinksEnd As Vector3 = New Vector3(0,
                                        yMaxEnd.Y + clearance.YStringInsulator.YIStringInsulator.AddlInsulatorLinks * AlreTor.Pat_Math.Sin(swing.Angle),
                                        yMaxEnd.Z - clearance.YStringInsulator.YIStringInsulator.AddlInsulatorLinks * AlreTor.Pat_Math.Cos(swing.Angle))

                        'Draw the Y part of the Y string
                        HangarLB.AddLine(yHangarPoint, yHangarEnd)
                        InsulatorTubeMB.AddCylinder(yHangarEnd, yMinEnd, 0.05)
                        InsulatorTubeMB.AddCylinder(yHangarEnd, yMaxEnd, 0.04)
                        InsulatorTubeMB.AddCylinder(yMaxEnd, yLinksEnd, 0.03)

                        ' Pilot bundle points are computed from the Y links end, one per
                        ' conductor.
                        pilotPoints = arm.CalculatePilotBundlePoints(clearanceIndex, ToWpfVector3D(yLinksEnd))
                    End If
                Else

                    ' A single pilot hangs at X 0; otherwise it hangs at the attach node's X and
                    ' is mirrored below.
                    Dim pilotOffset As Decimal

                    If clearance.IsOnePilot Then
                        pilotOffset = 0
                    Else
                        pilotOffset = attachNode.x
                    End If

                    ' An attach node at X 0 gives a zero offset, so even a two pilot clearance
                    ' draws one central pilot.
                    twoPilots = clearance.IsOnePilot = False AndAlso pilotOffset <> 0

                    ' The hangar drops straight down by HangarLength; the swing tilt starts only
                    ' at the insulator.
                    Dim hangarEnd As New Vector3(pilotOffset, attachNode.y, attachNode.z - clearance.PilotInsulator.HangarLength)

                    ' Same tilt rule as the Y part: length times Sin across, length times Cos
                    ' down, with X fixed at the pilot offset.
                    Dim minEnd As New Vector3(pilotOffset,
                                         hangarEnd.Y + clearance.PilotInsulator.MinInsulatorLength * AlreTor.Pat_Math.Sin(swing.Angle),
                                         hangarEnd.Z - clearance.PilotInsulator.MinInsulatorLength * AlreTor.Pat_Math.Cos(swing.Angle))
                    Dim maxEnd As New Vector3(pilotOffset,
                                       hangarEnd.Y + clearance.PilotInsulator.MaxInsulatorLength * AlreTor.Pat_Math.Sin(swing.Angle),
                                       hangarEnd.Z - clearance.PilotInsulator.MaxInsulatorLength * AlreTor.Pat_Math.Cos(swing.Angle))
                    Dim linksEnd As New Vector3(pilotOffset,
                                       maxEnd.Y + clearance.PilotInsulator.AddlInsulatorLinks * AlreTor.Pat_Math.Sin(swing.Angle),
                                       maxEnd.Z - clearance.PilotInsulator.AddlInsulatorLinks * AlreTor.Pat_Math.Cos(swing.Angle))

                    ' The hangar line starts at the attach height above the pilot offset, not at
                    ' the attach node's own X.
                    HangarLB.AddLine(New Vector3(pilotOffset, attachNode.y, attachNode.z), hangarEnd)
                    InsulatorTubeMB.AddCylinder(hangarEnd, minEnd, 0.05)
                    InsulatorTubeMB.AddCylinder(hangarEnd, maxEnd, 0.04)
                    InsulatorTubeMB.AddCylinder(maxEnd, linksEnd, 0.03)

                    'Need to do the other side with more pilots
                    pilotPoints = arm.CalculatePilotBundlePoints(clearanceIndex, ToWpfVector3D(linksEnd))

                    ' The second pilot mirrors the first at -pilotOffset with the same swing tilt,
                    ' and gets its own bundle points.
                    If twoPilots Then
                        Dim otherHangarEnd As New Vector3(-pilotOffset, attachNode.y, attachNode.z - clearance.PilotInsulator.HangarLength)
                        Dim otherMinEnd As New Vector3(-pilotOffset,
                                             otherHangarEnd.Y + clearance.PilotInsulator.MinInsulatorLength * AlreTor.Pat_Math.Sin(swing.Angle),
                                             otherHangarEnd.Z - clearance.PilotInsulator.MinInsulatorLength * AlreTor.Pat_Math.Cos(swing.Angle))
                        Dim otherMaxEnd As New Vector3(-pilotOffset,
                                           otherHangarEnd.Y + clearance.PilotInsulator.MaxInsulatorLength * AlreTor.Pat_Math.Sin(swing.Angle),
                                           otherHangarEnd.Z - clearance.PilotInsulator.MaxInsulatorLength * AlreTor.Pat_Math.Cos(swing.Angle))
                        Dim otherLinksEnd As New Vector3(-pilotOffset,
                                           otherMaxEnd.Y + clearance.PilotInsulator.AddlInsulatorLinks * AlreTor.Pat_Math.Sin(swing.Angle),
                                           otherMaxEnd.Z - clearance.PilotInsulator.AddlInsulatorLinks * AlreTor.Pat_Math.Cos(swing.Angle))

                        HangarLB.AddLine(New Vector3(-pilotOffset, attachNode.y, attachNode.z), otherHangarEnd)
                        InsulatorTubeMB.AddCylinder(otherHangarEnd, otherMinEnd, 0.05)
                        InsulatorTubeMB.AddCylinder(otherHangarEnd, otherMaxEnd, 0.04)
                        InsulatorTubeMB.AddCylinder(otherMaxEnd, otherLinksEnd, 0.03)

                        'Need to do the other side with more pilots
                        secondPilotPoints = arm.CalculatePilotBundlePoints(clearanceIndex, ToWpfVector3D(otherLinksEnd))
                    End If
                End If

                ' A V or Y string that fell back to a jumper skips pilot conductors here and is
                ' drawn by the jumper block below.
                If Not drawJumper Then
                    'Loop through all the conductors in the bundle
                    For conductorIndex As Integer = 0 To swingPoints.Count - 1
                        ' Reflects the front attachment through the pilot point in plan while
                        ' keeping its height, e.g. swing (1, 4) and pilot (0, 2) give (-1, 0); the
                        ' three points handed to CalculateParabolaPoints are symmetric about the
                        ' pilot.
                        Dim mirroredPoint As Media3D.Vector3D =
                            New Media3D.Vector3D(-swingPoints(conductorIndex).X + 2 * pilotPoints(conductorIndex).X,
                                                 -swingPoints(conductorIndex).Y + 2 * pilotPoints(conductorIndex).Y,
                                                 swingPoints(conductorIndex).Z)

                        ' The front span runs from the front attachment through the pilot point.
                        Dim frontSpan As List(Of Vector3) = CalculateParabolaPoints(swingPoints(conductorIndex), pilotPoints(conductorIndex), mirroredPoint, True, False, True)
                        Dim backSpan As List(Of Vector3)

                        If twoPilots Then
                            ' With two pilots, the conductor between them is a straight tube
                            ' rather than a sag curve.
                            ConductorMB.AddTube(New List(Of Vector3)({ToSharpDXVector3(pilotPoints(conductorIndex)), ToSharpDXVector3(secondPilotPoints(conductorIndex))}), 0.05, 16, False, False, False)
                            ' The back span is built by reflecting the back attachment through the
                            ' second pilot, so it starts at that pilot.
                            backSpan = CalculateParabolaPoints(New Media3D.Vector3D(-pilotTangentPoints(conductorIndex).X + 2 * secondPilotPoints(conductorIndex).X, -pilotTangentPoints(conductorIndex).Y + 2 * secondPilotPoints(conductorIndex).Y, pilotTangentPoints(conductorIndex).Z),
                                    secondPilotPoints(conductorIndex), pilotTangentPoints(conductorIndex), False, True, True)

                        Else
                            ' With one pilot, the back attachment is reflected through the same
                            ' pilot the front span used.
                            mirroredPoint = New Media3D.Vector3D(-pilotTangentPoints(conductorIndex).X + 2 * pilotPoints(conductorIndex).X, -pilotTangentPoints(conductorIndex).Y + 2 * pilotPoints(conductorIndex).Y, pilotTangentPoints(conductorIndex).Z)
                            backSpan = CalculateParabolaPoints(mirroredPoint, pilotPoints(conductorIndex), pilotTangentPoints(conductorIndex), False, True, True)
                        End If

                        ' Spheres cap both ends of each tube so the joints at pilots and
                        ' attachments look closed.
                        ConductorMB.AddSphere(frontSpan.FirstOrDefault, 0.05)
                        ConductorMB.AddTube(frontSpan, 0.05, 16, False, False, False)
                        ConductorMB.AddSphere(frontSpan.LastOrDefault, 0.05)

                        ConductorMB.AddSphere(backSpan.FirstOrDefault, 0.05)
                        ConductorMB.AddTube(backSpan, 0.05, 16, False, False, False)
                        ConductorMB.AddSphere(backSpan.LastOrDefault, 0.05)

                        ' hitsTower is declared per swing but reset for each conductor, so every
                        ' conductor in a swing is checked on its own.
                        hitsTower = False
                        ' Without a positive radius there is nothing to test or draw for the swing
                        ' envelope.
                        If swing.Radius > 0 Then
                            For Each spanPoint As Vector3 In frontSpan
                                ' Each sampled point is tested as a sphere of the swing radius;
                                ' the first hit ends the scan.
                                If SphereHitsTowerPlanes(gridIndex, panelIndex, spanPoint, swing.Radius, towerPlanes, positionName) Then
                                    hitsTower = True
                                    Exit For
                                End If
                            Next

                            If hitsTower = False Then
                                ' The straight run between two pilots is tested as a swept
                                ' segment, and only when the front span is clear.
                                If twoPilots AndAlso IsSegmentBlockedByPanels(gridIndex, panelIndex, ToSharpDXVector3(pilotPoints(conductorIndex)), ToSharpDXVector3(secondPilotPoints(conductorIndex)), swing.Radius, 0, towerPlanes, positionName) Then
                                    hitsTower = True
                                End If
                            End If

                            ' The back span is tested only if nothing earlier hit, so the first
                            ' failing part decides the result.
                            If hitsTower = False Then
                                For Each spanPoint As Vector3 In backSpan
                                    If SphereHitsTowerPlanes(gridIndex, panelIndex, spanPoint, swing.Radius, towerPlanes, positionName) Then
                                        hitsTower = True
                                        Exit For
                                    End If
                                Next
                            End If

                            'Add the swing shapes
                            If hitsTower Then
                                ' The whole path of this conductor goes into one builder, so a hit
                                ' anywhere colours its front span, pilot link and back span alike.
                                For Each spanPoint As Vector3 In frontSpan
                                    BadSwingMB.AddSphere(spanPoint, swing.Radius)
                                Next
                                If twoPilots Then
                                    BadSwingMB.AddCylinder(ToSharpDXVector3(pilotPoints(conductorIndex)), ToSharpDXVector3(secondPilotPoints(conductorIndex)), swing.Radius)
                                End If
                                For Each spanPoint As Vector3 In backSpan
                                    BadSwingMB.AddSphere(spanPoint, swing.Radius)
                                Next
                            Else
                                For Each spanPoint As Vector3 In frontSpan
                                    GoodSwingMB.AddSphere(spanPoint, swing.Radius)
                                Next
                                If twoPilots Then
                                    GoodSwingMB.AddCylinder(ToSharpDXVector3(pilotPoints(conductorIndex)), ToSharpDXVector3(secondPilotPoints(conductorIndex)), swing.Radius)
                                End If
                                For Each spanPoint As Vector3 In backSpan
                                    GoodSwingMB.AddSphere(spanPoint, swing.Radius)
                                Next
                            End If
                        End If

                    Next
                End If

            ElseIf clearance.JumperDepth > 0 And Pat_Math.EqualApprox(frontLinksEnd.X, backLinksEnd.X, 0.00002D) = False Then
                ' Without a pilot, a jumper is drawn only when a jumper depth is set and the front
                ' and back links ends differ in X by more than 0.00002.
                drawJumper = True
            End If

            ' Each conductor gets a jumper from its front attachment to its back attachment, for
            ' this swing case.
            If drawJumper Then
                For conductorIndex As Integer = 0 To swingPoints.Count - 1
                    ' Midpoint of the front and back attachments, used as the pivot for both
                    ' rotations below.
                    Dim midPoint As New Media3D.Vector3D((swingPoints(conductorIndex).X + pilotTangentPoints(conductorIndex).X) / 2,
                                                    (swingPoints(conductorIndex).Y + pilotTangentPoints(conductorIndex).Y) / 2,
                                                    (swingPoints(conductorIndex).Z + pilotTangentPoints(conductorIndex).Z) / 2)
                    ' The plan angle from midpoint to front attachment, forced negative and in
                    ' degrees, e.g. dx 1 and dy 1 give -45. An X difference of zero makes the
                    ' Double division infinite and gives about -90.
                    Dim jumperAngle As Double = Math.Abs(Math.Atan((swingPoints(conductorIndex).Y - midPoint.Y) / (swingPoints(conductorIndex).X - midPoint.X))) * 180 / 3.1416 * -1
                    ' The low point sits under the midpoint at the attach height less JumperDepth,
                    ' shifted by how far the attachment lies from the links end in Z. With attach
                    ' z 10, depth 3, attachment z 6.5 and links z 7, this is 10 − 3 − 0.5 = 6.5.
                    Dim jumperLowPoint As Media3D.Vector3D =
                        New Media3D.Vector3D((swingPoints(conductorIndex).X + pilotTangentPoints(conductorIndex).X) / 2, (swingPoints(conductorIndex).Y + pilotTangentPoints(conductorIndex).Y) / 2, attachNode.z - clearance.JumperDepth + (swingPoints(conductorIndex).Z - frontLinksEnd.Z))
                    ' The low point is first turned about the midpoint by the swing angle, then by
                    ' the plan angle, both passed in the same argument slots used for the
                    ' insulator rotations.
                    jumperLowPoint = Pat_Math.Rotation_3D(midPoint, jumperLowPoint, 0, swing.Angle, 0)
                    jumperLowPoint = Pat_Math.Rotation_3D(midPoint, jumperLowPoint, jumperAngle, 0, 0)
                    ' A cached jumper path for this swing and conductor wins; otherwise a parabola
                    ' is fitted through attachment, low point and back attachment.
                    Dim jumperPoints As List(Of Vector3) = GetConductorPathPoints(geometry, ConductorGeometrySource.TensionJumper, swingIndex, conductorIndex)
                    If jumperPoints Is Nothing Then
                        jumperPoints = CalculateParabolaPoints(swingPoints(conductorIndex), jumperLowPoint, pilotTangentPoints(conductorIndex), True, True, True)
                    End If
                    ConductorMB.AddSphere(jumperPoints.FirstOrDefault, 0.05)
                    ConductorMB.AddTube(jumperPoints, 0.05, 16, False, False, False)
                    ConductorMB.AddSphere(jumperPoints.LastOrDefault, 0.05)

                    ' Unlike the pilot path, the jumper is checked and drawn only as spheres, and
                    ' the whole jumper goes into one builder.
                    hitsTower = False
                    If swing.Radius > 0 Then
                        For Each jumperPoint As Vector3 In jumperPoints
                            If SphereHitsTowerPlanes(gridIndex, panelIndex, jumperPoint, swing.Radius, towerPlanes, positionName) Then
                                hitsTower = True
                                Exit For
                            End If
                        Next
                        For Each jumperPoint As Vector3 In jumperPoints
                            If hitsTower Then
                                BadSwingMB.AddSphere(jumperPoint, swing.Radius)
                            Else
                                GoodSwingMB.AddSphere(jumperPoint, swing.Radius)
                            End If
                        Next
                    End If
                Next
            End If
        Next
    End Sub

End Class
End Namespace
