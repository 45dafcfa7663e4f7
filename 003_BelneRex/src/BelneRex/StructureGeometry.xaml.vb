' Builds the 3D picture of a tension-arm conductor crossing, with its insulator strings and the
' swing-clearance spheres, by appending geometry to line and mesh builders that the window keeps
' as shared state. DrawInsulatorSwings first places the front and back strain strings, mirrored
' across y = 0, and works out front and back conductor sample points, either from resolved
' geometry or from the arm's bundle calculation. For each clearance swing it then draws either a
' pilot-supported path (V-string, Y-string or I-string pilot) or a sagging jumper. Each swept
' point is tested against the tower panels and drawn into a good or bad mesh. Nothing here clears
' the builders, so repeated calls add to whatever is already in them.
Imports System.Collections.Generic
Imports HelixToolkit.Wpf.SharpDX
Imports AlreTor
Imports SharpDX
Imports System.Windows.Media.Media3D
Imports System.Windows

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' Draws the geometry for one clearance entry on one arm and bay. Centerline supplies the
    ''' arm-tip point, and its y is used with both signs for the front and back sides. ArmTopNode
    ''' and ArmBotNode decide whether a V-string or Y-string can be built: if either has no Name,
    ''' that swing falls back to a jumper. Polygons are the tower panels passed through to the clash
    ''' tests.
    ''' </summary>
    Private Sub DrawInsulatorSwings(ArmID As Integer,
                          BayID As Integer,
                          Geometry As Pat_Arm,
                          ClearanceIndex As Integer,
                          Centerline As Pat_Node,
                          ArmTopNode As Pat_Node,
                          ArmBotNode As Pat_Node,
                          Polygons As List(Of Polygon3D),
                          ConductorType As String)

        ' Set only by the first Y-string swing and reused by every later swing, so
        ' BuildYStringSwings runs once per call.
        Dim YStrainHolePoint As Vector3
        Dim Clearance = Geometry.ClearanceList(ClearanceIndex).ConductorClearance
        ' Set after a V-string is drawn so the loop ends on the next swing; a V-string is drawn
        ' once with its own fixed swing.
        Dim SkipRemaining As Boolean = False
        ' Guards the one-time Y-string build: it is true until BuildYStringSwings has run.
        Dim StillGoing As Boolean = True
        ' Resolved tension geometry. When it yields sample or path points, those are used in place
        ' of the computed fallbacks further down.
        Dim YStrainPointMatchRes = ResolvePanelConductorGeometry(ArmID, BayID, Geometry, ClearanceIndex, ConductorType, _
                                                              ConductorGeometryMode.Tension)
        ' Sign applied to the deviation angles: +1 or -1. The Data conductor type counts
        ' Counterclockwise as positive and other types count Clockwise as positive, and Both is
        ' positive for either. For example, a Clockwise deviation gives -1 for Data and +1
        ' otherwise.
        Dim DevDirection = If(ConductorType = Pat_ConductorTypeEnum.Data.ToString,
            If(Clearance.DeviationDirection = Pat_Enums.DeviationEnum.Both Or Clearance.DeviationDirection = Pat_Enums.DeviationEnum.Counterclockwise, 1, -1),
            If(Clearance.DeviationDirection = Pat_Enums.DeviationEnum.Both Or Clearance.DeviationDirection = Pat_Enums.DeviationEnum.Clockwise, 1, -1))

        ' The front string hangs from a point moved inward from the arm tip along y by the strain
        ' plate width; X and Z stay on the centerline.
        Dim FrontInsulatorHangar = New Vector3(CSng(Centerline.x),
                                               CSng(Centerline.y - Clearance.TensionFrontInsulator.StrainPlateWidth),
                                               CSng(Centerline.z))


        Dim FrontDownDropAngle As Decimal = Clearance.TensionFrontInsulator.DownDropAngle
        Dim FrontNewGrndEnd As Double
        ' A nonzero drop distance replaces the stored drop angle with one derived from the string
        ' length; a zero distance keeps DownDropAngle as given.
        If Clearance.TensionFrontInsulator.DownDropDistance <> 0 Then
            ' The horizontal run of a string of total length L dropped by d is sqrt(L² − d²). This
            ' assumes d does not exceed L.
            FrontNewGrndEnd = FrontInsulatorHangar.X + Math.Abs(Math.Sqrt((Clearance.TensionFrontInsulator.TotalInsulatorLength ^ 2) - (Clearance.TensionFrontInsulator.DownDropDistance ^ 2)))
            ' d / (sqrt(L² − d²) + L) is tan(θ/2) where sin θ = d/L, so the result is half the
            ' drop angle, converted to degrees with 3.1416. For example, L = 5 and d = 3 give a
            ' run of 4 and atan(3/9) ≈ 18.43°, half of asin(0.6) ≈ 36.87°.
            FrontDownDropAngle = Math.Atan(Clearance.TensionFrontInsulator.DownDropDistance / (FrontNewGrndEnd - FrontInsulatorHangar.X + Clearance.TensionFrontInsulator.TotalInsulatorLength)) * 180 / 3.1416
        End If
        ' The unrotated string lies along −X from the hangar at the minimum length. It is rotated
        ' about the hangar by 90 plus the signed deviation angle as the first angle and by the
        ' drop angle as the third.
        Dim FrontMinVec = ToSharpDXVector3(Pat_Math.Rotation_3D(ToWpfVector3D(FrontInsulatorHangar),
                                                         New Vector3D(FrontInsulatorHangar.X - Clearance.TensionFrontInsulator.MinInsulatorLength,
                                                                    FrontInsulatorHangar.Y,
                                                                    FrontInsulatorHangar.Z),
                                                         90 + (DevDirection * Clearance.TensionFrontInsulator.DeviationAngle),
                                                         0,
                                                         FrontDownDropAngle))
        ' Same rotation as the minimum string, at the maximum length. This end is the attachment
        ' used for the fallback bundle points.
        Dim FrontMaxVec = ToSharpDXVector3(Pat_Math.Rotation_3D(ToWpfVector3D(FrontInsulatorHangar),
                                                         New Vector3D(FrontInsulatorHangar.X - Clearance.TensionFrontInsulator.MaxInsulatorLength,
                                                                    FrontInsulatorHangar.Y,
                                                                    FrontInsulatorHangar.Z),
                                                         90 + (DevDirection * Clearance.TensionFrontInsulator.DeviationAngle),
                                                         0,
                                                         FrontDownDropAngle))
        ' Additional links extend the string past its maximum end. They are rotated about
        ' FrontMaxVec with the same angles, so they continue the string's direction.
        Dim FrontPilotVec = ToSharpDXVector3(Pat_Math.Rotation_3D(ToWpfVector3D(FrontMaxVec),
                                                         New Vector3D(FrontMaxVec.X - Clearance.TensionFrontInsulator.AddlInsulatorLinks,
                                                                    FrontMaxVec.Y,
                                                                    FrontMaxVec.Z),
                                                         90 + (DevDirection * Clearance.TensionFrontInsulator.DeviationAngle),
                                                         0,
                                                         FrontDownDropAngle))

        ' Mirror of the front hangar: y = −(Centerline.y − width), so the back plate also reaches
        ' inward by the plate width from −Centerline.y.
        Dim BackInsulatorHangar = New Vector3(CSng(Centerline.x),
                                        CSng(-(Centerline.y - Clearance.TensionBackInsulator.StrainPlateWidth)),
                                        CSng(Centerline.z))

        Dim BackDownDropAngle = Clearance.TensionBackInsulator.DownDropAngle
        Dim BackNewGrndEnd As Double
        ' Back drop mirrors the front but negates the distance, so the derived angle is negative
        ' and the back string drops the opposite way in the rotation.
        If Clearance.TensionBackInsulator.DownDropDistance <> 0 Then
            BackNewGrndEnd = BackInsulatorHangar.X + Math.Abs(Math.Sqrt((Clearance.TensionBackInsulator.TotalInsulatorLength ^ 2) - (Clearance.TensionBackInsulator.DownDropDistance ^ 2)))
            BackDownDropAngle = Math.Atan(-Clearance.TensionBackInsulator.DownDropDistance / (BackNewGrndEnd - BackInsulatorHangar.X + Clearance.TensionBackInsulator.TotalInsulatorLength)) * 180 / 3.1416
        End If
        ' The back string starts along +X and uses the negated deviation, so the front and back
        ' strings point away from each other symmetrically.
        Dim BackMinVec = ToSharpDXVector3(Pat_Math.Rotation_3D(ToWpfVector3D(BackInsulatorHangar),
                                                        New Vector3D(BackInsulatorHangar.X + Clearance.TensionBackInsulator.MinInsulatorLength,
                                                                     BackInsulatorHangar.Y,
                                                                     BackInsulatorHangar.Z),
                                                         90 + (DevDirection * -Clearance.TensionBackInsulator.DeviationAngle),
                                                         0,
                                                         BackDownDropAngle))
        Dim BackMaxVec = ToSharpDXVector3(Pat_Math.Rotation_3D(ToWpfVector3D(BackInsulatorHangar),
                                                        New Vector3D(BackInsulatorHangar.X + Clearance.TensionBackInsulator.MaxInsulatorLength,
                                                                     BackInsulatorHangar.Y,
                                                                     BackInsulatorHangar.Z),
                                                         90 + (DevDirection * -Clearance.TensionBackInsulator.DeviationAngle),
                                                         0,
                                                         BackDownDropAngle))
        Dim BackPilotVec = ToSharpDXVector3(Pat_Math.Rotation_3D(ToWpfVector3D(BackMaxVec),
                                                         New Vector3D(BackMaxVec.X + Clearance.TensionBackInsulator.AddlInsulatorLinks,
                                                                    BackMaxVec.Y,
                                                                    BackMaxVec.Z),
                                                         90 + (DevDirection * -Clearance.TensionBackInsulator.DeviationAngle),
                                                         0,
                                                         BackDownDropAngle))
        ' Strain plates run from each side of the centerline to the hangar point, covering exactly
        ' the plate width.
        StrainPlateLB.AddLine(New Vector3(CSng(Centerline.x),
                                        CSng(Centerline.y),
                                        CSng(Centerline.z)),
                               FrontInsulatorHangar)
        ' Back plate runs from −Centerline.y toward the back hangar, mirroring the front plate
        ' line.
        StrainPlateLB.AddLine(New Vector3(CSng(Centerline.x),
                                        CSng(-Centerline.y),
                                        CSng(Centerline.z)),
                               BackInsulatorHangar)

        ' Three overlapping cylinders per string: the thickest spans the minimum length, a thinner
        ' one the maximum, and the thinnest the extra links. Where lengths differ, the thicker
        ' part shows the minimum reach. All use 32 segments with both ends capped.
        InsulatorTubeMB.AddCylinder(FrontInsulatorHangar, FrontMinVec, 0.05, 32, True, True)
        InsulatorTubeMB.AddCylinder(FrontInsulatorHangar, FrontMaxVec, 0.04, 32, True, True)
        InsulatorTubeMB.AddCylinder(FrontMaxVec, FrontPilotVec, 0.03, 32, True, True)
        InsulatorTubeMB.AddCylinder(BackInsulatorHangar, BackMinVec, 0.05, 32, True, True)
        InsulatorTubeMB.AddCylinder(BackInsulatorHangar, BackMaxVec, 0.04, 32, True, True)
        InsulatorTubeMB.AddCylinder(BackMaxVec, BackPilotVec, 0.03, 32, True, True)

        ' Back (Y) and front (LZ) sample points come from the resolved geometry. The later loops
        ' index both lists with the same index, so they must have the same count.
        Dim YPointList = GetConductorSamplePoints(YStrainPointMatchRes, ConductorGeometrySource.TensionBackAttachment, -1)
        Dim LZPointList = GetConductorSamplePoints(YStrainPointMatchRes, ConductorGeometrySource.TensionFrontAttachment, -1)
        ' If either list is missing, both are rebuilt together so they stay paired.
        If LZPointList Is Nothing OrElse YPointList Is Nothing Then
            YPointList = New List(Of Vector3D)
            ' YPointList is passed in empty. The later loops read it by the same index as the
            ' returned front points, so this call must fill it with one back point per front
            ' point. The attachments are the maximum string ends, and the ends extended by the
            ' extra links.
            LZPointList = Geometry.CalculateTensionBundleCondcutorPoints(ClearanceIndex, _
                                                                             ToWpfVector3D(FrontMaxVec),
                                                                             ToWpfVector3D(BackMaxVec),
                                                                             New Vector3D(FrontMaxVec.X - Clearance.TensionFrontInsulator.AddlInsulatorLinks, FrontMaxVec.Y, FrontMaxVec.Z),
                                                                             New Vector3D(BackMaxVec.X + Clearance.TensionBackInsulator.AddlInsulatorLinks, BackMaxVec.Y, BackMaxVec.Z), YPointList, DevDirection,
                                                                             False,
                                                                             1,
                                                                             0,
                                                                             FrontDownDropAngle,
                                                                             BackDownDropAngle)
        End If


        ' Each swing draws one clearance case. WasClashing and DrawJumper are reset at the top of
        ' each pass.
        For SwingIndex As Integer = 0 To Clearance.SwingList.Count - 1

            Dim CurrClrSwing = Clearance.SwingList(SwingIndex)
            ' Checked before any drawing, so the swing after a V-string is never drawn.
            If SkipRemaining Then Exit For
            ' The Data conductor type swings the opposite way, so its angle is negated. For
            ' example, a stored 20 becomes −20, and the radius is kept.
            Dim ClrSwing As New Pat_Arm.ClearanceSwing(
                If(ConductorType = Pat_ConductorTypeEnum.Data.ToString, -1, 1) * CurrClrSwing.Angle,
                                                       CurrClrSwing.Radius)
            Dim WasClashing As Boolean = False
            Dim DrawJumper As Boolean = False
            ' Pilot strings are drawn only when the clearance has one and the arm's clearance
            ' entry enables it. Otherwise the Else branch may turn this swing into a jumper.
            If Clearance.HasPilot And Geometry.ClearanceList(ClearanceIndex).UsePilot Then
                Dim UsePilot As Boolean = False
                Dim PilotPoints As List(Of Vector3D)
                Dim YPilotPoints As New List(Of Vector3D)
                If Clearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.VString Then
                    ' Both arm nodes must be named to build a V-string. If either is unnamed, this
                    ' swing is drawn as a jumper instead.
                    If ArmTopNode.Name Is Nothing Or ArmBotNode.Name Is Nothing Then
                        DrawJumper = True
                    Else
                        SkipRemaining = True
                        ' The V-string replaces the per-swing case with angle 0 and the V-string
                        ' radius. Together with SkipRemaining, this means only one V-string pass
                        ' is drawn.
                        ClrSwing = New Pat_Arm.ClearanceSwing(0, Clearance.VStringRadius)
                        PilotPoints = BuildVStringXZ(ArmID, BayID, Geometry, ClearanceIndex, ArmTopNode, ArmBotNode, Polygons, ConductorType, True)
                    End If
                ElseIf Clearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.YString Then
                    ' Same node check as the V-string. An unnamed top or bottom node sends this
                    ' swing to the jumper drawing.
                    If ArmTopNode.Name Is Nothing Or ArmBotNode.Name Is Nothing Then
                        DrawJumper = True
                    Else
                        If StillGoing Then
                            YStrainHolePoint = BuildYStringSwings(ArmID, BayID, Geometry, ClearanceIndex, ArmTopNode, ArmBotNode, Polygons, ConductorType, True)
                            StillGoing = False
                        End If
                        ' Y-string I-leg hangs below the hole point by the hangar length, in the y
                        ' = 0 plane.
                        Dim HangarUnderArm As New Vector3(YStrainHolePoint.X, 0, YStrainHolePoint.Z - Clearance.YStringInsulator.YIStringInsulator.HangarLength)
                        ' The leg swings in the X-Z plane: X moves by L·sin(angle) and Z drops by
                        ' L·cos(angle). At angle 0 it hangs straight down, with X unchanged and Z
                        ' lowered by the full length.
                        Dim InsulatorMinVec As New Vector3(HangarUnderArm.X + (Clearance.YStringInsulator.YIStringInsulator.MinInsulatorLength * Pat_Math.Sin(ClrSwing.Angle)),
                                                           0, HangarUnderArm.Z - (Clearance.YStringInsulator.YIStringInsulator.MinInsulatorLength * Pat_Math.Cos(ClrSwing.Angle)))
                        Dim InsulatorMaxVec As New Vector3(HangarUnderArm.X + (Clearance.YStringInsulator.YIStringInsulator.MaxInsulatorLength * Pat_Math.Sin(ClrSwing.Angle)),
                                                           0, HangarUnderArm.Z - (Clearance.YStringInsulator.YIStringInsulator.MaxInsulatorLength * Pat_Math.Cos(ClrSwing.Angle)))
                        ' Extra links continue from the maximum end in the same swung direction.
                        Dim InsulatorPilotVec As New Vector3(InsulatorMaxVec.X + (Clearance.YStringInsulator.YIStringInsulator.AddlInsulatorLinks * Pat_Math.Sin(ClrSwing.Angle)),
                                                          0, InsulatorMaxVec.Z - (Clearance.YStringInsulator.YIStringInsulator.AddlInsulatorLinks * Pat_Math.Cos(ClrSwing.Angle)))
                        HangarLB.AddLine(New Vector3(YStrainHolePoint.X, 0, YStrainHolePoint.Z), HangarUnderArm)
                        InsulatorTubeMB.AddCylinder(HangarUnderArm, InsulatorMinVec, 0.05, 32, True, True)
                        InsulatorTubeMB.AddCylinder(HangarUnderArm, InsulatorMaxVec, 0.04, 32, True, True)
                        InsulatorTubeMB.AddCylinder(InsulatorMaxVec, InsulatorPilotVec, 0.03, 32, True, True)
                        ' Pilot bundle points are taken at the end of the extra links.
                        PilotPoints = Geometry.CalculatePilotBundlePoints(ClearanceIndex, ToWpfVector3D(InsulatorPilotVec), False, 1, 0)
                    End If
                Else
                    ' With a single pilot it sits at y = 0. Otherwise one pilot sits at the
                    ' centerline y and a second one is mirrored below.
                    Dim PilotNode = If(Clearance.IsOnePilot, 0, Centerline.y)
                    ' A second pilot is drawn only for the two-pilot case off y = 0. With
                    ' Centerline.y = 0 the two would coincide, so only one is drawn.
                    UsePilot = Not Clearance.IsOnePilot AndAlso PilotNode <> 0
                    ' Pilot hangar hangs below the arm tip by the hangar length, at the chosen
                    ' pilot y. Its strings swing by the same sin/cos rule as the Y-string leg.
                    Dim PilotHangar = New Vector3(CSng(Centerline.x), CSng(PilotNode), CSng(Centerline.z - Clearance.PilotInsulator.HangarLength))
                    Dim InsulatorMinVec = New Vector3(PilotHangar.X + (Clearance.PilotInsulator.MinInsulatorLength * Pat_Math.Sin(ClrSwing.Angle)), CSng(PilotNode), PilotHangar.Z - (Clearance.PilotInsulator.MinInsulatorLength * Pat_Math.Cos(ClrSwing.Angle)))
                    Dim InsulatorMaxVec = New Vector3(PilotHangar.X + (Clearance.PilotInsulator.MaxInsulatorLength * Pat_Math.Sin(ClrSwing.Angle)), CSng(PilotNode), PilotHangar.Z - (Clearance.PilotInsulator.MaxInsulatorLength * Pat_Math.Cos(ClrSwing.Angle)))
                    Dim InsulatorPilotVec = New Vector3(InsulatorMaxVec.X + (Clearance.PilotInsulator.AddlInsulatorLinks * Pat_Math.Sin(ClrSwing.Angle)), CSng(PilotNode), InsulatorMaxVec.Z - (Clearance.PilotInsulator.AddlInsulatorLinks * Pat_Math.Cos(ClrSwing.Angle)))
                    HangarLB.AddLine(New Vector3(CSng(Centerline.x), CSng(PilotNode), CSng(Centerline.z)), PilotHangar)
                    InsulatorTubeMB.AddCylinder(PilotHangar, InsulatorMinVec, 0.05, 32, True, True)
                    InsulatorTubeMB.AddCylinder(PilotHangar, InsulatorMaxVec, 0.04, 32, True, True)
                    InsulatorTubeMB.AddCylinder(InsulatorMaxVec, InsulatorPilotVec, 0.03, 32, True, True)
                    PilotPoints = Geometry.CalculatePilotBundlePoints(ClearanceIndex, ToWpfVector3D(InsulatorPilotVec), False, 1, 0)
                    ' The opposite pilot uses −PilotNode. Its bundle points become the anchor for
                    ' the back-side parabola.
                    If UsePilot Then
                        Dim OpposPilotHangar = New Vector3(CSng(Centerline.x), CSng(-PilotNode), CSng(Centerline.z - Clearance.PilotInsulator.HangarLength))
                        Dim OpposPilotMinVec = New Vector3(OpposPilotHangar.X + (Clearance.PilotInsulator.MinInsulatorLength * Pat_Math.Sin(ClrSwing.Angle)), CSng(-PilotNode), OpposPilotHangar.Z - (Clearance.PilotInsulator.MinInsulatorLength * Pat_Math.Cos(ClrSwing.Angle)))
                        Dim OpposPilotMaxVec = New Vector3(OpposPilotHangar.X + (Clearance.PilotInsulator.MaxInsulatorLength * Pat_Math.Sin(ClrSwing.Angle)), CSng(-PilotNode), OpposPilotHangar.Z - (Clearance.PilotInsulator.MaxInsulatorLength * Pat_Math.Cos(ClrSwing.Angle)))
                        Dim OpposPilotPilotVec = New Vector3(OpposPilotMaxVec.X + (Clearance.PilotInsulator.AddlInsulatorLinks * Pat_Math.Sin(ClrSwing.Angle)), CSng(-PilotNode), OpposPilotMaxVec.Z - (Clearance.PilotInsulator.AddlInsulatorLinks * Pat_Math.Cos(ClrSwing.Angle)))
                        HangarLB.AddLine(New Vector3(CSng(Centerline.x), CSng(-PilotNode), CSng(Centerline.z)), OpposPilotHangar)
                        InsulatorTubeMB.AddCylinder(OpposPilotHangar, OpposPilotMinVec, 0.05, 32, True, True)
                        InsulatorTubeMB.AddCylinder(OpposPilotHangar, OpposPilotMaxVec, 0.04, 32, True, True)
                        InsulatorTubeMB.AddCylinder(OpposPilotMaxVec, OpposPilotPilotVec, 0.03, 32, True, True)

                        ' YPilotPoints is indexed alongside PilotPoints, so both pilot calls must
                        ' return the same number of points as LZPointList.
                        YPilotPoints = Geometry.CalculatePilotBundlePoints(ClearanceIndex, ToWpfVector3D(OpposPilotPilotVec), False, 1, 0)
                    End If
                End If

                ' Pilot path: each bundle point gets a front parabola and a back parabola through
                ' its pilot point.
                If Not DrawJumper Then
                    For PtIndex As Integer = 0 To LZPointList.Count - 1
                        Dim LZList As List(Of Vector3)
                        Dim YList As List(Of Vector3)
                        ' Reflects the front point through the pilot point in X and Y, keeping Z,
                        ' so the parabola is symmetric about the pilot. For example, front
                        ' (2,5,10) with pilot (0,3,8) gives (−2,1,10).
                        Dim MirrorPt As New Vector3D(-LZPointList(PtIndex).X + 2 * PilotPoints(PtIndex).X,
                                                     -LZPointList(PtIndex).Y + 2 * PilotPoints(PtIndex).Y,
                                                     LZPointList(PtIndex).Z)
                        ' The front half runs from the attachment through the pilot point.
                        LZList = CalculateParabolaPoints(LZPointList(PtIndex), PilotPoints(PtIndex), MirrorPt, True, False, False)
                        If UsePilot Then
                            ' With two pilots, a straight conductor tube joins them. The back
                            ' parabola is mirrored through the opposite pilot instead.
                            ConductorMB.AddTube(New List(Of Vector3)({ToSharpDXVector3(PilotPoints(PtIndex)), ToSharpDXVector3(YPilotPoints(PtIndex))}), 0.05, 16, False, False, False)
                            YList = CalculateParabolaPoints(New Vector3D(-YPointList(PtIndex).X + 2 * YPilotPoints(PtIndex).X,
                                                                         -YPointList(PtIndex).Y + 2 * YPilotPoints(PtIndex).Y,
                                                                         YPointList(PtIndex).Z),
                                                            YPilotPoints(PtIndex), YPointList(PtIndex), False, True, False)
                        Else
                            ' With one pilot, the back point is reflected through the same pilot,
                            ' so both halves meet at it.
                            MirrorPt = New Vector3D(-YPointList(PtIndex).X + 2 * PilotPoints(PtIndex).X,
                                                    -YPointList(PtIndex).Y + 2 * PilotPoints(PtIndex).Y,
                                                    YPointList(PtIndex).Z)
                            YList = CalculateParabolaPoints(MirrorPt, PilotPoints(PtIndex), YPointList(PtIndex), False, True, False)
                        End If
                        ' Spheres the size of the 0.05 tube radius close each end of the tube. On
                        ' an empty list, FirstOrDefault and LastOrDefault give a zero vector,
                        ' which puts the sphere at the origin.
                        ConductorMB.AddSphere(LZList.FirstOrDefault, 0.05, 32, 32)
                        ConductorMB.AddTube(LZList, 0.05, 16, False, False, False)
                        ConductorMB.AddSphere(LZList.LastOrDefault, 0.05, 32, 32)
                        ConductorMB.AddSphere(YList.FirstOrDefault, 0.05, 32, 32)
                        ConductorMB.AddTube(YList, 0.05, 16, False, False, False)
                        ConductorMB.AddSphere(YList.LastOrDefault, 0.05, 32, 32)

                        ' A zero or negative radius draws the conductors only, with no clearance
                        ' test or swing spheres.
                        If ClrSwing.Radius > 0 Then
                            ' The front arc is tested first, then the pilot-to-pilot span, then
                            ' the back arc. Each later check is skipped once a clash is found.
                            For Each pt In LZList
                                If SphereHitsTowerPlanes(ArmID, BayID, pt, ClrSwing.Radius, Polygons, ConductorType) Then
                                    WasClashing = True
                                    Exit For
                                End If
                            Next
                            ' The straight span between two pilots is tested as a segment with the
                            ' swing radius.
                            If (Not WasClashing) Then
                                If UsePilot AndAlso IsSegmentBlockedByPanels(ArmID, BayID, ToSharpDXVector3(PilotPoints(PtIndex)), ToSharpDXVector3(YPilotPoints(PtIndex)), ClrSwing.Radius, 0, Polygons, ConductorType) Then
                                    WasClashing = True
                                End If
                            End If
                            If (Not WasClashing) Then
                                For Each pt In YList
                                    If SphereHitsTowerPlanes(ArmID, BayID, pt, ClrSwing.Radius, Polygons, ConductorType) Then
                                        WasClashing = True
                                        Exit For
                                    End If
                                Next
                            End If
                            ' WasClashing is not reset per bundle point. After one point clashes,
                            ' the remaining points of this swing are drawn in the bad mesh too.
                            If WasClashing Then
                                For Each pt In LZList
                                    BadSwingMB.AddSphere(pt, CDbl(ClrSwing.Radius), 32, 32)
                                Next
                                If UsePilot Then
                                    BadSwingMB.AddCylinder(ToSharpDXVector3(PilotPoints(PtIndex)), ToSharpDXVector3(YPilotPoints(PtIndex)), CDbl(ClrSwing.Radius), 32, True, True)
                                End If
                                For Each pt In YList
                                    BadSwingMB.AddSphere(pt, CDbl(ClrSwing.Radius), 32, 32)
                                Next
                            Else
                                For Each pt In LZList
                                    GoodSwingMB.AddSphere(pt, CDbl(ClrSwing.Radius), 32, 32)
                                Next
                                If UsePilot Then
                                    GoodSwingMB.AddCylinder(ToSharpDXVector3(PilotPoints(PtIndex)), ToSharpDXVector3(YPilotPoints(PtIndex)), CDbl(ClrSwing.Radius), 32, True, True)
                                End If
                                For Each pt In YList
                                    GoodSwingMB.AddSphere(pt, CDbl(ClrSwing.Radius), 32, 32)
                                Next
                            End If
                        End If
                    Next
                End If
            Else
                ' Without a pilot, a jumper is drawn only when a jumper depth is set and the front
                ' and back extra-link ends differ in y by more than 0.00002.
                DrawJumper = Clearance.JumperDepth > 0 And Not Pat_Math.EqualApprox(New Decimal(FrontPilotVec.Y), New Decimal(BackPilotVec.Y), 0.00002D)
            End If

            ' Jumper path: one sagging curve per bundle point, from the front point to the back
            ' point through a lowered mid point.
            If DrawJumper Then
                For PtIndex As Integer = 0 To LZPointList.Count - 1
                    ' The rotation centre for the sag point is halfway between the front and back
                    ' points.
                    Dim MidPointtoPilot As New Vector3D((LZPointList(PtIndex).X + YPointList(PtIndex).X) / 2,
                                                        (LZPointList(PtIndex).Y + YPointList(PtIndex).Y) / 2,
                                                        (LZPointList(PtIndex).Z + YPointList(PtIndex).Z) / 2)
                    ' Horizontal angle of the front-to-midpoint line, made negative and converted
                    ' to degrees. For example, front (0,4) and back (2,−4) give mid (1,0),
                    ' atan(−1/4) ≈ −14.04°, which gives −14.04. Equal y with different x divides
                    ' by zero, giving ±infinity in Double, so the angle becomes −90°.
                    Dim AngleUnderInsulator = -Math.Abs(Math.Atan((LZPointList(PtIndex).X - MidPointtoPilot.X) / (LZPointList(PtIndex).Y - MidPointtoPilot.Y))) * 180 / 3.1416
                    ' Sag point is JumperDepth below the centerline. It is shifted by how far this
                    ' bundle point's Z sits from the front extra-link end, so each bundle
                    ' conductor keeps its vertical offset.
                    Dim NewPilotPt As New Vector3D((LZPointList(PtIndex).X + YPointList(PtIndex).X) / 2,
                                                   (LZPointList(PtIndex).Y + YPointList(PtIndex).Y) / 2,
                                                   CDbl(Centerline.z - Clearance.JumperDepth) + (LZPointList(PtIndex).Z - FrontPilotVec.Z))
                    ' The sag point swings about the midpoint by the swing angle and is then
                    ' turned by the horizontal angle. The two rotations are applied in that order.
                    NewPilotPt = Pat_Math.Rotation_3D(MidPointtoPilot, NewPilotPt, 0, 0, ClrSwing.Angle)
                    NewPilotPt = Pat_Math.Rotation_3D(MidPointtoPilot, NewPilotPt, CDec(AngleUnderInsulator), 0, 0)
                    ' A resolved jumper path for this swing and point takes precedence. The
                    ' parabola through the sag point is used only when none is returned.
                    Dim YList = GetConductorPathPoints(YStrainPointMatchRes, ConductorGeometrySource.TensionJumper, SwingIndex, PtIndex)
                    If YList Is Nothing Then YList = CalculateParabolaPoints(LZPointList(PtIndex), NewPilotPt, YPointList(PtIndex), True, True, False)
                    ConductorMB.AddSphere(YList.FirstOrDefault, 0.05, 32, 32)
                    ConductorMB.AddTube(YList, 0.05, 16, False, False, False)
                    ConductorMB.AddSphere(YList.LastOrDefault, 0.05, 32, 32)
                    ' Any clashing sphere marks the whole jumper curve as bad. As in the pilot
                    ' path, the flag carries over to later bundle points in the same swing.
                    If ClrSwing.Radius > 0 Then
                        For Each pt In YList
                            If SphereHitsTowerPlanes(ArmID, BayID, pt, ClrSwing.Radius, Polygons, ConductorType) Then
                                WasClashing = True
                                Exit For
                            End If
                        Next
                        ' Spheres go into the bad or good mesh depending on the result of the
                        ' whole curve, not on each individual point.
                        For Each pt In YList
                            If WasClashing Then
                                BadSwingMB.AddSphere(pt, CDbl(ClrSwing.Radius), 32, 32)
                            Else
                                GoodSwingMB.AddSphere(pt, CDbl(ClrSwing.Radius), 32, 32)
                            End If
                        Next
                    End If
                Next
            End If
        Next
    End Sub

End Class
End Namespace
