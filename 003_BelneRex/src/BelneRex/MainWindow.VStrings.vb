' Builds the 3D preview of V-shaped insulator strings on a tower arm and checks whether the
' conductor's clearance zones reach the tower panels. Each builder takes the arm's top and bottom
' nodes and computes two mirrored insulator legs in one vertical plane (XZ or YZ). It appends
' hangar lines to HangarLB and tubes to InsulatorTubeMB. Conductor sample points come from
' resolved panel geometry when available, otherwise from the arm's own bundle calculation. Every
' clearance body goes into BadSwingMB if any one of them hits the panels, else into GoodSwingMB.
' The Y-string builder also hangs a swinging inner string from the V's lower end for each swing
' case, with an optional down-drop segment check.
Imports System.Windows.Media.Media3D
Imports AlreTor

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow


#Region "Create Panels"
    ''' <summary>
    ''' Draws both legs of a V-string in the XZ plane and returns the conductor sample points used
    ''' for its clearance check. It returns Nothing as soon as either node has no Name. With
    ''' geometryOnly set, the hangar lines and insulator tubes are still added, but no panel
    ''' geometry is resolved and no conductor or clearance spheres are drawn. The returned points
    ''' then come from the arm's own bundle calculation.
    ''' </summary>
    Private Function BuildVStringXZ(ByVal towerIndx As Integer, ByVal armIndx As Integer, ByVal arm As AlreTor.Pat_Arm, ByVal clrncIndx As Integer, ByVal top As AlreTor.Pat_Node, ByVal bot As AlreTor.Pat_Node, ByVal panels As List(Of HelixToolkit.Wpf.SharpDX.Polygon3D), ByVal side As String, Optional ByVal geometryOnly As Boolean = False) As List(Of System.Windows.Media.Media3D.Vector3D)

        If top.Name Is Nothing Or bot.Name Is Nothing Then Return Nothing

        ' Every point starts as a zero vector. The To set holds the leg from the top node and the
        ' Be set the leg from the bottom node, each as start, minimum-length end, maximum-length
        ' end and links end.
        Dim swingInsulPointStart As New SharpDX.Vector3
        Dim swingInsulPointMinLthLfTo As New SharpDX.Vector3
        Dim swingInsulPointMaxLthLfTo As New SharpDX.Vector3
        Dim swingInsulPointAddlLthLfTo As New SharpDX.Vector3
        Dim swingInsulPointStartBe As New SharpDX.Vector3
        Dim swingInsulPointMinLthLfBe As New SharpDX.Vector3
        Dim swingInsulPointMaxLthLfBe As New SharpDX.Vector3
        Dim swingInsulPointAddlLthLfBe As New SharpDX.Vector3

        ' Set once any sample point's clearance sphere meets a tower plane. It then sends every
        ' clearance sphere to BadSwingMB, not only the offending one.
        Dim anySwings As Boolean = False

        ' Called before the clearance's angle, insulator and radius are read below, with the same
        ' side and both nodes.
        Call UpdateClearanceNodes(towerIndx, armIndx, arm.ClearanceList.Item(clrncIndx), side, top, bot)

        Dim armAngle As Decimal = arm.ClearanceList.Item(clrncIndx).VStringAngle
        ' Reduces to half the V angle, the lean of each leg from vertical. An armAngle of 90 gives
        ' 90 - 90/2 = 45, and 60 gives 90 - 120/2 = 30.
        Dim addlInsulatorAngle As Decimal = 90 - (180 - armAngle) / 2
        ' On the side matching bW the lean is negated, so both legs swap the direction they lean.
        If side = Resources2.ResourceStrings.bW() Then
            addlInsulatorAngle = -addlInsulatorAngle
        End If
        Dim insulatorsB As Pat_Arm.Clearance.Insulator = arm.ClearanceList.Item(clrncIndx).ConductorClearance.VStringInsulator
        Dim swingRadius As Decimal = arm.ClearanceList.Item(clrncIndx).ConductorClearance.VStringRadius

        ' The leg starts HangarLength straight below the top node and keeps the node's y, while
        ' the leg points built from it set y to 0.
        swingInsulPointStart = New SharpDX.Vector3(
            Convert.ToSingle(top.x),
            Convert.ToSingle(top.y),
            Convert.ToSingle(top.z - insulatorsB.HangarLength)
        )

        ' Each leg point lies along (sin a, 0, -cos a) from the start. With sin(a) = 0.6, cos(a) =
        ' 0.8 and MinInsulatorLength 2, the end sits 1.2 along x and 1.6 below the start.
        swingInsulPointMinLthLfTo = New SharpDX.Vector3(
            swingInsulPointStart.X + Convert.ToSingle(insulatorsB.MinInsulatorLength * AlreTor.Pat_Math.Sin(addlInsulatorAngle)),
            0,
            swingInsulPointStart.Z - Convert.ToSingle(insulatorsB.MinInsulatorLength * AlreTor.Pat_Math.Cos(addlInsulatorAngle))
        )
        ' Shares the minimum-length direction, so the minimum segment is a part of this longer
        ' segment rather than a separate branch.
        swingInsulPointMaxLthLfTo = New SharpDX.Vector3(
            swingInsulPointStart.X + Convert.ToSingle(insulatorsB.MaxInsulatorLength * AlreTor.Pat_Math.Sin(addlInsulatorAngle)),
            0,
            swingInsulPointStart.Z - Convert.ToSingle(insulatorsB.MaxInsulatorLength * AlreTor.Pat_Math.Cos(addlInsulatorAngle))
        )

        ' The additional links continue from the maximum-length end in the same direction. This
        ' end is the one handed to the fallback bundle calculation below.
        swingInsulPointAddlLthLfTo = New SharpDX.Vector3(
            swingInsulPointMaxLthLfTo.X + Convert.ToSingle(insulatorsB.AddlInsulatorLinks * AlreTor.Pat_Math.Sin(addlInsulatorAngle)),
            0,
            swingInsulPointMaxLthLfTo.Z - Convert.ToSingle(insulatorsB.AddlInsulatorLinks * AlreTor.Pat_Math.Cos(addlInsulatorAngle))
        )

        ' The hangar line starts at the node's x and z with y set to 0, while it ends at
        ' swingInsulPointStart, which keeps top.y.
        Me.HangarLB.AddLine(New SharpDX.Vector3(Convert.ToSingle(top.x), 0, Convert.ToSingle(top.z)), swingInsulPointStart)
        If bot.Name IsNot Nothing Then
            ' The bottom node's leg is built the same way with the negated angle, so it leans the
            ' opposite way from the top leg.
            swingInsulPointStartBe = New SharpDX.Vector3(
                Convert.ToSingle(bot.x),
                Convert.ToSingle(bot.y),
                Convert.ToSingle(bot.z - insulatorsB.HangarLength)
            )

            swingInsulPointMinLthLfBe = New SharpDX.Vector3(
                swingInsulPointStartBe.X + Convert.ToSingle(insulatorsB.MinInsulatorLength * AlreTor.Pat_Math.Sin(-addlInsulatorAngle)),
                0,
                swingInsulPointStartBe.Z - Convert.ToSingle(insulatorsB.MinInsulatorLength * AlreTor.Pat_Math.Cos(-addlInsulatorAngle))
            )
            swingInsulPointMaxLthLfBe = New SharpDX.Vector3(
                swingInsulPointStartBe.X + Convert.ToSingle(insulatorsB.MaxInsulatorLength * AlreTor.Pat_Math.Sin(-addlInsulatorAngle)),
                0,
                swingInsulPointStartBe.Z - Convert.ToSingle(insulatorsB.MaxInsulatorLength * AlreTor.Pat_Math.Cos(-addlInsulatorAngle))
            )
            swingInsulPointAddlLthLfBe = New SharpDX.Vector3(
                swingInsulPointMaxLthLfBe.X + Convert.ToSingle(insulatorsB.AddlInsulatorLinks * AlreTor.Pat_Math.Sin(-addlInsulatorAngle)),
                0,
                swingInsulPointMaxLthLfBe.Z - Convert.ToSingle(insulatorsB.AddlInsulatorLinks * AlreTor.Pat_Math.Cos(-addlInsulatorAngle))
            )
            Me.HangarLB.AddLine(New SharpDX.Vector3(Convert.ToSingle(bot.x), 0, Convert.ToSingle(bot.z)), swingInsulPointStartBe)
        Else
            'default orientation

            swingInsulPointAddlLthLfBe = swingInsulPointAddlLthLfTo

            swingInsulPointMaxLthLfBe = Me.ToSharpDXVector3(AlreTor.Pat_Math.Rotation_3D(Me.ToWpfVector3D(swingInsulPointAddlLthLfBe), Me.ToWpfVector3D(swingInsulPointMaxLthLfTo), 0, 0, -armAngle))
            swingInsulPointMinLthLfBe = Me.ToSharpDXVector3(AlreTor.Pat_Math.Rotation_3D(Me.ToWpfVector3D(swingInsulPointAddlLthLfBe), Me.ToWpfVector3D(swingInsulPointMinLthLfTo), 0, 0, -armAngle))
            swingInsulPointStartBe = Me.ToSharpDXVector3(AlreTor.Pat_Math.Rotation_3D(Me.ToWpfVector3D(swingInsulPointAddlLthLfBe), Me.ToWpfVector3D(swingInsulPointStart), 0, 0, -armAngle))
            Me.HangarLB.AddLine(New SharpDX.Vector3(swingInsulPointStartBe.X, 0, swingInsulPointStartBe.Z + Convert.ToSingle(insulatorsB.HangarLength)), swingInsulPointStartBe)
        End If

        'insulators
        Me.InsulatorTubeMB.AddCylinder(swingInsulPointStart, swingInsulPointMinLthLfTo, 0.05, 32)
        ' Together with the tube above, the three tubes per leg overlap. The 0.05 tube covers
        ' start to minimum length, the 0.04 tube covers start to maximum length, and the 0.03 tube
        ' covers the added links, so the string narrows toward its lower end.
        Me.InsulatorTubeMB.AddCylinder(swingInsulPointStart, swingInsulPointMaxLthLfTo, 0.04, 32)
        Me.InsulatorTubeMB.AddCylinder(swingInsulPointMaxLthLfTo, swingInsulPointAddlLthLfTo, 0.03, 32)

        Me.InsulatorTubeMB.AddCylinder(swingInsulPointStartBe, swingInsulPointMinLthLfBe, 0.05, 32)
        Me.InsulatorTubeMB.AddCylinder(swingInsulPointStartBe, swingInsulPointMaxLthLfBe, 0.04, 32)
        Me.InsulatorTubeMB.AddCylinder(swingInsulPointMaxLthLfBe, swingInsulPointAddlLthLfBe, 0.03, 32)

        ' Stays Nothing in geometryOnly mode, so the fallback below always runs there.
        Dim clrncSwingPoints As List(Of Vector3D) = Nothing
        If Not geometryOnly Then
            ' Resolved geometry takes precedence over the fallback. Sample set 0 is the only one
            ' this builder requests.
            clrncSwingPoints = Me.GetConductorSamplePoints(Me.ResolvePanelConductorGeometry(towerIndx, armIndx, arm, clrncIndx, side, ConductorGeometryMode.Suspension), ConductorGeometrySource.SuspensionVString, 0)
        End If

        ' Fallback when resolution is skipped or yields Nothing: the arm computes bundle points
        ' around the top leg's links end. The False argument here versus True in BuildVStringYZ is
        ' the only difference between the two calls.
        If clrncSwingPoints Is Nothing Then clrncSwingPoints = arm.CalculateVStringBundleCondcutorPoints(clrncIndx, Me.ToWpfVector3D(swingInsulPointAddlLthLfTo), False, 1, 0)
        If Not geometryOnly Then
            ' First pass draws a 0.05 marker at each conductor point and tests a sphere of
            ' swingRadius there against the tower planes.
            For Each swingPoint In clrncSwingPoints
                Me.ConductorMB.AddSphere(Me.ToSharpDXVector3(swingPoint), 0.05, 32, 32)

                If Me.SphereHitsTowerPlanes(towerIndx, armIndx, Me.ToSharpDXVector3(swingPoint), swingRadius, panels, side) Then
                    anySwings = True
                End If
            Next
            ' The second pass runs only after every point is tested, because one hit must send all
            ' spheres to BadSwingMB. Drawing during the first pass would already have put earlier
            ' spheres into GoodSwingMB.
            For Each swingPoint In clrncSwingPoints
                If anySwings Then
                    Me.BadSwingMB.AddSphere(Me.ToSharpDXVector3(swingPoint), swingRadius, 32, 32)
                Else
                    Me.GoodSwingMB.AddSphere(Me.ToSharpDXVector3(swingPoint), swingRadius, 32, 32)
                End If
            Next
        End If

        ' Returns whichever point list was used, in geometryOnly mode as well.
        Return clrncSwingPoints

    End Function
    ''' <summary>
    ''' Same construction as BuildVStringXZ but in the YZ plane. Leg points have x = 0 and move
    ''' along -y by length·sin(a), the side test uses bX instead of bW, and the fallback bundle call
    ''' passes True. It returns the sample points, or Nothing when either node has no Name.
    ''' </summary>
    Private Function BuildVStringYZ(ByVal towerIndx As Integer, ByVal armIndx As Integer, ByVal arm As AlreTor.Pat_Arm, ByVal clrncIndx As Integer, ByVal top As AlreTor.Pat_Node, ByVal bot As AlreTor.Pat_Node, ByVal panels As List(Of HelixToolkit.Wpf.SharpDX.Polygon3D), ByVal side As String, Optional ByVal geometryOnly As Boolean = False) As List(Of System.Windows.Media.Media3D.Vector3D)

        If top.Name Is Nothing Or bot.Name Is Nothing Then Return Nothing

        Dim swingInsulPointStart As New SharpDX.Vector3
        Dim swingInsulPointMinLthLfTo As New SharpDX.Vector3
        Dim swingInsulPointMaxLthLfTo As New SharpDX.Vector3
        Dim swingInsulPointAddlLthLfTo As New SharpDX.Vector3
        Dim swingInsulPointStartBe As New SharpDX.Vector3
        Dim swingInsulPointMinLthLfBe As New SharpDX.Vector3
        Dim swingInsulPointMaxLthLfBe As New SharpDX.Vector3
        Dim swingInsulPointAddlLthLfBe As New SharpDX.Vector3

        Dim anySwings As Boolean = False

        Call UpdateClearanceNodes(towerIndx, armIndx, arm.ClearanceList.Item(clrncIndx), side, top, bot)

        Dim armAngle As Decimal = arm.ClearanceList.Item(clrncIndx).VStringAngle
        ' Same half-angle rule as the XZ builder: armAngle 100 gives 90 - 80/2 = 50.
        Dim addlInsulatorAngle As Decimal = 90 - (180 - armAngle) / 2
        ' Here the lean is negated for side bX, not bW.
        If side = Resources2.ResourceStrings.bX() Then
            addlInsulatorAngle = -addlInsulatorAngle
        End If
        Dim insulatorsB As Pat_Arm.Clearance.Insulator = arm.ClearanceList.Item(clrncIndx).ConductorClearance.VStringInsulator
        Dim swingRadius As Decimal = arm.ClearanceList.Item(clrncIndx).ConductorClearance.VStringRadius

        swingInsulPointStart = New SharpDX.Vector3(
            Convert.ToSingle(top.x),
            Convert.ToSingle(top.y),
            Convert.ToSingle(top.z - insulatorsB.HangarLength)
        )

        ' Unlike the XZ builder, the offset is subtracted from y, so a positive angle leans the
        ' leg toward -y. With sin(a) = 0.5 and MinInsulatorLength 2, the end sits 1 lower in y
        ' than the start.
        swingInsulPointMinLthLfTo = New SharpDX.Vector3(
            0,
            swingInsulPointStart.Y - Convert.ToSingle(insulatorsB.MinInsulatorLength * AlreTor.Pat_Math.Sin(addlInsulatorAngle)),
            swingInsulPointStart.Z - Convert.ToSingle(insulatorsB.MinInsulatorLength * AlreTor.Pat_Math.Cos(addlInsulatorAngle))
        )
        swingInsulPointMaxLthLfTo = New SharpDX.Vector3(
            0,
            swingInsulPointStart.Y - Convert.ToSingle(insulatorsB.MaxInsulatorLength * AlreTor.Pat_Math.Sin(addlInsulatorAngle)),
            swingInsulPointStart.Z - Convert.ToSingle(insulatorsB.MaxInsulatorLength * AlreTor.Pat_Math.Cos(addlInsulatorAngle))
        )

        swingInsulPointAddlLthLfTo = New SharpDX.Vector3(
            0,
            swingInsulPointMaxLthLfTo.Y - Convert.ToSingle(insulatorsB.AddlInsulatorLinks * AlreTor.Pat_Math.Sin(addlInsulatorAngle)),
            swingInsulPointMaxLthLfTo.Z - Convert.ToSingle(insulatorsB.AddlInsulatorLinks * AlreTor.Pat_Math.Cos(addlInsulatorAngle))
        )

        ' The hangar line starts at x = 0 with the node's y and z, matching the x = 0 of the leg
        ' points, while swingInsulPointStart keeps top.x.
        Me.HangarLB.AddLine(New SharpDX.Vector3(0, Convert.ToSingle(top.y), Convert.ToSingle(top.z)), swingInsulPointStart)
        If bot.Name IsNot Nothing Then
            swingInsulPointStartBe = New SharpDX.Vector3(
                Convert.ToSingle(bot.x),
                Convert.ToSingle(bot.y),
                Convert.ToSingle(bot.z - insulatorsB.HangarLength)
            )

            ' For the bottom leg, sin(-a) = -sin(a) turns the subtraction into an addition on y,
            ' so this leg leans toward +y.
            swingInsulPointMinLthLfBe = New SharpDX.Vector3(
                0,
                swingInsulPointStartBe.Y - Convert.ToSingle(insulatorsB.MinInsulatorLength * AlreTor.Pat_Math.Sin(-addlInsulatorAngle)),
                swingInsulPointStartBe.Z - Convert.ToSingle(insulatorsB.MinInsulatorLength * AlreTor.Pat_Math.Cos(-addlInsulatorAngle))
            )
            swingInsulPointMaxLthLfBe = New SharpDX.Vector3(
                0,
                swingInsulPointStartBe.Y - Convert.ToSingle(insulatorsB.MaxInsulatorLength * AlreTor.Pat_Math.Sin(-addlInsulatorAngle)),
                swingInsulPointStartBe.Z - Convert.ToSingle(insulatorsB.MaxInsulatorLength * AlreTor.Pat_Math.Cos(-addlInsulatorAngle))
            )
            swingInsulPointAddlLthLfBe = New SharpDX.Vector3(
                0,
                swingInsulPointMaxLthLfBe.Y - Convert.ToSingle(insulatorsB.AddlInsulatorLinks * AlreTor.Pat_Math.Sin(-addlInsulatorAngle)),
                swingInsulPointMaxLthLfBe.Z - Convert.ToSingle(insulatorsB.AddlInsulatorLinks * AlreTor.Pat_Math.Cos(-addlInsulatorAngle))
            )
            Me.HangarLB.AddLine(New SharpDX.Vector3(0, Convert.ToSingle(bot.y), Convert.ToSingle(bot.z)), swingInsulPointStartBe)
        Else
            'default orientation

            swingInsulPointAddlLthLfBe = swingInsulPointAddlLthLfTo

            swingInsulPointMaxLthLfBe = Me.ToSharpDXVector3(AlreTor.Pat_Math.Rotation_3D(Me.ToWpfVector3D(swingInsulPointAddlLthLfBe), Me.ToWpfVector3D(swingInsulPointMaxLthLfTo), 0, -armAngle, 0))
            swingInsulPointMinLthLfBe = Me.ToSharpDXVector3(AlreTor.Pat_Math.Rotation_3D(Me.ToWpfVector3D(swingInsulPointAddlLthLfBe), Me.ToWpfVector3D(swingInsulPointMinLthLfTo), 0, -armAngle, 0))
            swingInsulPointStartBe = Me.ToSharpDXVector3(AlreTor.Pat_Math.Rotation_3D(Me.ToWpfVector3D(swingInsulPointAddlLthLfBe), Me.ToWpfVector3D(swingInsulPointStart), 0, -armAngle, 0))
            Me.HangarLB.AddLine(New SharpDX.Vector3(0, swingInsulPointStartBe.Y, swingInsulPointStartBe.Z + Convert.ToSingle(insulatorsB.HangarLength)), swingInsulPointStartBe)
        End If

        'insulators
        Me.InsulatorTubeMB.AddCylinder(swingInsulPointStart, swingInsulPointMinLthLfTo, 0.05, 32)
        Me.InsulatorTubeMB.AddCylinder(swingInsulPointStart, swingInsulPointMaxLthLfTo, 0.04, 32)
        Me.InsulatorTubeMB.AddCylinder(swingInsulPointMaxLthLfTo, swingInsulPointAddlLthLfTo, 0.03, 32)

        Me.InsulatorTubeMB.AddCylinder(swingInsulPointStartBe, swingInsulPointMinLthLfBe, 0.05, 32)
        Me.InsulatorTubeMB.AddCylinder(swingInsulPointStartBe, swingInsulPointMaxLthLfBe, 0.04, 32)
        Me.InsulatorTubeMB.AddCylinder(swingInsulPointMaxLthLfBe, swingInsulPointAddlLthLfBe, 0.03, 32)

        Dim clrncSwingPoints As List(Of Vector3D) = Nothing
        If Not geometryOnly Then
            clrncSwingPoints = Me.GetConductorSamplePoints(Me.ResolvePanelConductorGeometry(towerIndx, armIndx, arm, clrncIndx, side, ConductorGeometryMode.Suspension), ConductorGeometrySource.SuspensionVString, 0)
        End If

        If clrncSwingPoints Is Nothing Then clrncSwingPoints = arm.CalculateVStringBundleCondcutorPoints(clrncIndx, Me.ToWpfVector3D(swingInsulPointAddlLthLfTo), True, 1, 0)
        If Not geometryOnly Then
            ' Same two-pass test as the XZ builder: one hit anywhere moves every clearance sphere
            ' of this string to BadSwingMB.
            For Each swingPoint In clrncSwingPoints
                Me.ConductorMB.AddSphere(Me.ToSharpDXVector3(swingPoint), 0.05, 32, 32)

                If Me.SphereHitsTowerPlanes(towerIndx, armIndx, Me.ToSharpDXVector3(swingPoint), swingRadius, panels, side) Then
                    anySwings = True
                End If
            Next
            For Each swingPoint In clrncSwingPoints
                If anySwings Then
                    Me.BadSwingMB.AddSphere(Me.ToSharpDXVector3(swingPoint), swingRadius, 32, 32)
                Else
                    Me.GoodSwingMB.AddSphere(Me.ToSharpDXVector3(swingPoint), swingRadius, 32, 32)
                End If
            Next
        End If

        Return clrncSwingPoints

    End Function
    ''' <summary>
    ''' Builds a V-string from YStringAngle and YStringInsulator in the XZ plane. Then, for each
    ''' case in the clearance's SwingList, it hangs an inner string from the top leg's links end and
    ''' checks that string's conductor clearance. It returns that links end. When either node has no
    ''' Name it returns Nothing, which for a SharpDX.Vector3 is the zero vector. With geometryOnly
    ''' set, only the V legs and their hangar lines are drawn.
    ''' </summary>
    Private Function BuildYStringSwings(ByVal towerIndx As Integer, ByVal armIndx As Integer, ByVal arm As AlreTor.Pat_Arm, ByVal clrncIndx As Integer, ByVal top As AlreTor.Pat_Node, ByVal bot As AlreTor.Pat_Node, ByVal panels As List(Of HelixToolkit.Wpf.SharpDX.Polygon3D), ByVal side As String, Optional ByVal geometryOnly As Boolean = False) As SharpDX.Vector3
        If top.Name Is Nothing Or bot.Name Is Nothing Then Return Nothing

        Dim swingInsulPointStart As New SharpDX.Vector3
        Dim swingInsulPointMinLthLfTo As New SharpDX.Vector3
        Dim swingInsulPointMaxLthLfTo As New SharpDX.Vector3
        Dim swingInsulPointAddlLthLfTo As New SharpDX.Vector3
        Dim swingInsulPointStartBe As New SharpDX.Vector3
        Dim swingInsulPointMinLthLfBe As New SharpDX.Vector3
        Dim swingInsulPointMaxLthLfBe As New SharpDX.Vector3
        Dim swingInsulPointAddlLthLfBe As New SharpDX.Vector3

        Call UpdateClearanceNodes(towerIndx, armIndx, arm.ClearanceList.Item(clrncIndx), side, top, bot)

        Dim armAngle As Decimal = arm.ClearanceList.Item(clrncIndx).YStringAngle
        ' Half of YStringAngle, reversed below for side bW, exactly as in the V-string builders.
        Dim addlInsulatorAngle As Decimal = 90 - (180 - armAngle) / 2
        If side = Resources2.ResourceStrings.bW() Then
            addlInsulatorAngle = -addlInsulatorAngle
        End If
        Dim insulatorsB As Pat_Arm.Clearance.Insulator = arm.ClearanceList.Item(clrncIndx).ConductorClearance.YStringInsulator
        Dim yIStringGeometry As AlreTor.ConductorGeometryResult
        ' Resolved once and reused for every swing case below. It stays Nothing in geometryOnly
        ' mode.
        If geometryOnly Then
            yIStringGeometry = Nothing
        Else
            yIStringGeometry = Me.ResolvePanelConductorGeometry(towerIndx, armIndx, arm, clrncIndx, side, ConductorGeometryMode.Suspension)
        End If

        swingInsulPointStart = New SharpDX.Vector3(
            Convert.ToSingle(top.x),
            Convert.ToSingle(top.y),
            Convert.ToSingle(top.z - insulatorsB.HangarLength)
        )

        swingInsulPointMinLthLfTo = New SharpDX.Vector3(
            swingInsulPointStart.X + Convert.ToSingle(insulatorsB.MinInsulatorLength * AlreTor.Pat_Math.Sin(addlInsulatorAngle)),
            0,
            swingInsulPointStart.Z - Convert.ToSingle(insulatorsB.MinInsulatorLength * AlreTor.Pat_Math.Cos(addlInsulatorAngle))
        )
        swingInsulPointMaxLthLfTo = New SharpDX.Vector3(
            swingInsulPointStart.X + Convert.ToSingle(insulatorsB.MaxInsulatorLength * AlreTor.Pat_Math.Sin(addlInsulatorAngle)),
            0,
            swingInsulPointStart.Z - Convert.ToSingle(insulatorsB.MaxInsulatorLength * AlreTor.Pat_Math.Cos(addlInsulatorAngle))
        )

        ' The links end of the top leg computed here is both the hanging point of every inner
        ' string and the return value.
        swingInsulPointAddlLthLfTo = New SharpDX.Vector3(
            swingInsulPointMaxLthLfTo.X + Convert.ToSingle(insulatorsB.AddlInsulatorLinks * AlreTor.Pat_Math.Sin(addlInsulatorAngle)),
            0,
            swingInsulPointMaxLthLfTo.Z - Convert.ToSingle(insulatorsB.AddlInsulatorLinks * AlreTor.Pat_Math.Cos(addlInsulatorAngle))
        )

        Me.HangarLB.AddLine(New SharpDX.Vector3(Convert.ToSingle(top.x), 0, Convert.ToSingle(top.z)), swingInsulPointStart)
        If bot.Name IsNot Nothing Then
            swingInsulPointStartBe = New SharpDX.Vector3(
                Convert.ToSingle(bot.x),
                Convert.ToSingle(bot.y),
                Convert.ToSingle(bot.z - insulatorsB.HangarLength)
            )

            ' The bottom leg mirrors the top one through the negated angle.
            swingInsulPointMinLthLfBe = New SharpDX.Vector3(
                swingInsulPointStartBe.X + Convert.ToSingle(insulatorsB.MinInsulatorLength * AlreTor.Pat_Math.Sin(-addlInsulatorAngle)),
                0,
                swingInsulPointStartBe.Z - Convert.ToSingle(insulatorsB.MinInsulatorLength * AlreTor.Pat_Math.Cos(-addlInsulatorAngle))
            )
            swingInsulPointMaxLthLfBe = New SharpDX.Vector3(
                swingInsulPointStartBe.X + Convert.ToSingle(insulatorsB.MaxInsulatorLength * AlreTor.Pat_Math.Sin(-addlInsulatorAngle)),
                0,
                swingInsulPointStartBe.Z - Convert.ToSingle(insulatorsB.MaxInsulatorLength * AlreTor.Pat_Math.Cos(-addlInsulatorAngle))
            )
            swingInsulPointAddlLthLfBe = New SharpDX.Vector3(
                swingInsulPointMaxLthLfBe.X + Convert.ToSingle(insulatorsB.AddlInsulatorLinks * AlreTor.Pat_Math.Sin(-addlInsulatorAngle)),
                0,
                swingInsulPointMaxLthLfBe.Z - Convert.ToSingle(insulatorsB.AddlInsulatorLinks * AlreTor.Pat_Math.Cos(-addlInsulatorAngle))
            )
            Me.HangarLB.AddLine(New SharpDX.Vector3(Convert.ToSingle(bot.x), 0, Convert.ToSingle(bot.z)), swingInsulPointStartBe)
        Else
            'default orientation

            swingInsulPointAddlLthLfBe = swingInsulPointAddlLthLfTo

            swingInsulPointMaxLthLfBe = Me.ToSharpDXVector3(AlreTor.Pat_Math.Rotation_3D(Me.ToWpfVector3D(swingInsulPointAddlLthLfBe), Me.ToWpfVector3D(swingInsulPointMaxLthLfTo), 0, 0, -armAngle))
            swingInsulPointMinLthLfBe = Me.ToSharpDXVector3(AlreTor.Pat_Math.Rotation_3D(Me.ToWpfVector3D(swingInsulPointAddlLthLfBe), Me.ToWpfVector3D(swingInsulPointMinLthLfTo), 0, 0, -armAngle))
            swingInsulPointStartBe = Me.ToSharpDXVector3(AlreTor.Pat_Math.Rotation_3D(Me.ToWpfVector3D(swingInsulPointAddlLthLfBe), Me.ToWpfVector3D(swingInsulPointStart), 0, 0, -armAngle))
            Me.HangarLB.AddLine(New SharpDX.Vector3(swingInsulPointStartBe.X, 0, swingInsulPointStartBe.Z + Convert.ToSingle(insulatorsB.HangarLength)), swingInsulPointStartBe)
        End If

        'insulators
        Me.InsulatorTubeMB.AddCylinder(swingInsulPointStart, swingInsulPointMinLthLfTo, 0.05, 32)
        Me.InsulatorTubeMB.AddCylinder(swingInsulPointStart, swingInsulPointMaxLthLfTo, 0.04, 32)
        Me.InsulatorTubeMB.AddCylinder(swingInsulPointMaxLthLfTo, swingInsulPointAddlLthLfTo, 0.03, 32)

        Me.InsulatorTubeMB.AddCylinder(swingInsulPointStartBe, swingInsulPointMinLthLfBe, 0.05, 32)
        Me.InsulatorTubeMB.AddCylinder(swingInsulPointStartBe, swingInsulPointMaxLthLfBe, 0.04, 32)
        Me.InsulatorTubeMB.AddCylinder(swingInsulPointMaxLthLfBe, swingInsulPointAddlLthLfBe, 0.03, 32)

        If Not geometryOnly Then
            ' The top leg's links end is wrapped as a node and used as the hanging point of the
            ' inner string for every swing case.
            Dim swingPoint As New AlreTor.Pat_Node(swingInsulPointAddlLthLfTo.X, swingInsulPointAddlLthLfTo.Y, swingInsulPointAddlLthLfTo.Z, 1)

            ' The inner string has its own insulator values: hangar and lengths for the tubes, and
            ' down-drop values that pick the check used below.
            Dim ystrInsul As Pat_Arm.Clearance.Insulator = insulatorsB.YIStringInsulator
            ' Each swing case draws its own inner string and is judged on its own. The conflict
            ' flag is reset per case, so one case can land in BadSwingMB while another lands in
            ' GoodSwingMB.
            For c = 0 To arm.ClearanceList.Item(clrncIndx).ConductorClearance.SwingList.Count - 1
                Dim swing As Pat_Arm.ClearanceSwing = arm.ClearanceList.Item(clrncIndx).ConductorClearance.SwingList.Item(c)
                ' Swing angles are negated on side bW, like the V lean: an Angle of 20 becomes -20
                ' there. The Radius is kept as given.
                Dim swingB As New Pat_Arm.ClearanceSwing(If(side = Resources2.ResourceStrings.bW(), -1, 1) * swing.Angle, swing.Radius)


                ' Start of the inner string: below the hanging point by the inner HangarLength,
                ' with y set to 0.
                Dim point9 As New SharpDX.Vector3(Convert.ToSingle(swingPoint.x), 0, Convert.ToSingle(swingPoint.z - ystrInsul.HangarLength))

                ' Points 2, 3 and 4 follow the same minimum, maximum and links pattern as the V
                ' legs, along the swing angle instead of the lean angle.
                Dim point2 As New SharpDX.Vector3(
                    point9.X + Convert.ToSingle(ystrInsul.MinInsulatorLength * AlreTor.Pat_Math.Sin(swingB.Angle)),
                    0,
                    point9.Z - Convert.ToSingle(ystrInsul.MinInsulatorLength * AlreTor.Pat_Math.Cos(swingB.Angle))
                )

                Dim point3 As New SharpDX.Vector3(
                    point9.X + Convert.ToSingle(ystrInsul.MaxInsulatorLength * AlreTor.Pat_Math.Sin(swingB.Angle)),
                    0,
                    point9.Z - Convert.ToSingle(ystrInsul.MaxInsulatorLength * AlreTor.Pat_Math.Cos(swingB.Angle))
                )

                Dim point4 As New SharpDX.Vector3(
                    point3.X + Convert.ToSingle(ystrInsul.AddlInsulatorLinks * AlreTor.Pat_Math.Sin(swingB.Angle)),
                    0,
                    point3.Z - Convert.ToSingle(ystrInsul.AddlInsulatorLinks * AlreTor.Pat_Math.Cos(swingB.Angle))
                )
                HangarLB.AddLine(New SharpDX.Vector3(Convert.ToSingle(swingPoint.x), 0, Convert.ToSingle(swingPoint.z)), point9)
                Me.InsulatorTubeMB.AddCylinder(point9, point2, 0.05, 32, True, True)
                Me.InsulatorTubeMB.AddCylinder(point9, point3, 0.04, 32, True, True)
                Me.InsulatorTubeMB.AddCylinder(point3, point4, 0.03, 32, True, True)

                Dim swingAnyConflict As Boolean = False
                ' Sample set c matches the swing index. When nothing comes back, the arm computes
                ' suspension bundle points from the inner string's start, its links end and the
                ' swing angle.
                Dim clrncSwingPoints As List(Of Vector3D) = Me.GetConductorSamplePoints(yIStringGeometry, ConductorGeometrySource.SuspensionYString, c)
                If clrncSwingPoints Is Nothing Then clrncSwingPoints = arm.CalculateSuspensionBundleConductorPoints(clrncIndx, New Vector3D(point9.X, 0, point9.Z), Me.ToWpfVector3D(point4), swingB.Angle, False, 1, 0)

                ' Without any down-drop, the check is the same all-or-nothing sphere test as in
                ' the V-string builders, applied per swing case.
                If ystrInsul.DownDropAngle = 0 And ystrInsul.DownDropDistance = 0 Then
                    For Each sPoint In clrncSwingPoints
                        Me.ConductorMB.AddSphere(Me.ToSharpDXVector3(sPoint), 0.05, 32, 32)
                        If Me.SphereHitsTowerPlanes(towerIndx, armIndx, Me.ToSharpDXVector3(sPoint), swingB.Radius, panels, side) Then
                            swingAnyConflict = True
                        End If
                    Next
                    For Each p In clrncSwingPoints
                        If swingAnyConflict Then
                            BadSwingMB.AddSphere(Me.ToSharpDXVector3(p), swingB.Radius, 32, 32)
                        Else
                            GoodSwingMB.AddSphere(Me.ToSharpDXVector3(p), swingB.Radius, 32, 32)
                        End If
                    Next
                Else
                    ' With a down-drop, each conductor point is joined by tubes to points at plus
                    ' and minus half the previous panel's Y width, lowered by the drop. Those
                    ' segments are tested instead of spheres.
                    Dim vDrpDist As Decimal = 0
                    Dim vDrpAngl As Decimal = 0

                    Dim wrksregnClrncThickness As New List(Of SharpDX.Vector3)
                    ' Slope index: towerIndx for any arm after the first, otherwise the tower
                    ' before it, clamped at 0. For example, armIndx 0 and towerIndx 3 read
                    ' SlopesList(2).
                    Dim pIndx As Integer = If(armIndx > 0, towerIndx, If(towerIndx > 0, towerIndx - 1, 0))
                    ' First panel that is not removed, has positive height and whose box belongs
                    ' to this tower. prevPanel is the entry just before it, so a match at index 0
                    ' and no match (-1) both leave prevPanel Nothing.
                    Dim ck1 As Integer = TowerPanels.FindIndex(Function(per) per.IsRemoved = False AndAlso per.PanelHeight > 0 AndAlso per.GetBoxAsPanel IsNot Nothing AndAlso per.GetBoxAsPanel.TowerIndex = towerIndx)
                    Dim prevPanel As MainViewModel.PanelGrid = If(ck1 > 0, TowerPanels.Item(ck1 - 1), Nothing)

                    For Each syp In clrncSwingPoints
                        Dim rotClrncSwingPoint As SharpDX.Vector3 = Me.ToSharpDXVector3(syp)
                        ' Without a previous panel, thicknessB and the drop stay 0, so each
                        ' segment ends at the point's x and z with y = 0.
                        Dim thicknessB As Decimal = 0
                        If prevPanel IsNot Nothing Then
                            ' Linear taper of the panel's Y width over its height. TopWidthY 2,
                            ' BaseWidthY 6, PanelHeight 10, BaseHeightZ 20 and a point at z 25
                            ' give 2 + 4·(10 - 5)/10 = 4.
                            thicknessB = prevPanel.TopWidthY + (prevPanel.BaseWidthY - prevPanel.TopWidthY) * (prevPanel.PanelHeight - (rotClrncSwingPoint.Z - prevPanel.BaseHeightZ)) / prevPanel.PanelHeight

                            ' A non-zero DownDropAngle takes precedence over DownDropDistance.
                            ' Comparing a Decimal with Nothing compares it with 0.
                            If ystrInsul.DownDropAngle <> Nothing Then
                                vDrpAngl = ystrInsul.DownDropAngle
                                ' Drop that reaches half the panel width at the given angle,
                                ' adjusted by the long slope, which Math.Tan takes as radians.
                                ' Angle 45, thicknessB 4 and a slope of 0 give 1·2/(1 - 0) = 2.
                                vDrpDist = Math.Tan(Pat_Math.ToRad(vDrpAngl)) * thicknessB / 2 / (1 - Math.Tan(ConnectionSolving.AppGlobals.ViewModel.SlopesList(pIndx).LongSlopeAngle) * Math.Tan(Pat_Math.ToRad(vDrpAngl)))
                            ElseIf Not ystrInsul.DownDropDistance = Nothing Then
                                vDrpDist = ystrInsul.DownDropDistance
                                ' Inverse of the formula above, returning the angle in degrees for
                                ' a fixed drop. Distance 2, thicknessB 4 and a slope of 0 give
                                ' atan(2/2) = 45.
                                vDrpAngl = Math.Atan(vDrpDist / (thicknessB / 2 + vDrpDist * Math.Tan(ConnectionSolving.AppGlobals.ViewModel.SlopesList(pIndx).LongSlopeAngle))) * 180 / Math.PI

                            End If

                            ' Width is evaluated again at the lowered height z - vDrpDist, so the
                            ' segment end lands on the taper at that level. The drop itself was
                            ' sized from the width at the original height.
                            thicknessB = prevPanel.TopWidthY + (prevPanel.BaseWidthY - prevPanel.TopWidthY) * (prevPanel.PanelHeight - (rotClrncSwingPoint.Z - vDrpDist - prevPanel.BaseHeightZ)) / prevPanel.PanelHeight
                        End If

                        ' End of the +Y segment, with the -Y end mirroring it. The list keeps one
                        ' entry per sample point, in the order the second loop reads them.
                        Dim v9 As New SharpDX.Vector3(rotClrncSwingPoint.X, thicknessB / 2, rotClrncSwingPoint.Z - vDrpDist)
                        wrksregnClrncThickness.Add(v9)
                        ConductorMB.AddCylinder(rotClrncSwingPoint, v9, 0.05, 32)
                        ConductorMB.AddCylinder(rotClrncSwingPoint, New SharpDX.Vector3(v9.X, -v9.Y, v9.Z), 0.05, 32)
                        ' Only the +Y segment is passed to IsSegmentBlockedByPanels, with the
                        ' swing radius and drop angle. A hit at any point marks the whole swing
                        ' case.
                        If Me.IsSegmentBlockedByPanels(towerIndx, armIndx, rotClrncSwingPoint, v9, swingB.Radius, vDrpAngl, panels, side) Then
                            swingAnyConflict = True
                        End If
                    Next
                    ' cCounter pairs each point with the end stored for it in the first loop. Both
                    ' loops must therefore walk clrncSwingPoints in the same order.
                    Dim cCounter As Integer = 0
                    For Each syp In clrncSwingPoints
                        Dim rotClrncSwingPoint As SharpDX.Vector3 = Me.ToSharpDXVector3(syp)
                        Dim v9 As SharpDX.Vector3 = wrksregnClrncThickness(cCounter)
                        cCounter += 1
                        If swingAnyConflict Then
                            ' Clearance tubes use the swing radius, on both the +Y segment and its
                            ' mirrored -Y segment.
                            BadSwingMB.AddCylinder(rotClrncSwingPoint, v9, swingB.Radius, 32, True, True)
                            BadSwingMB.AddCylinder(rotClrncSwingPoint, New SharpDX.Vector3(v9.X, -v9.Y, v9.Z), swingB.Radius, 32, True, True)
                        Else
                            GoodSwingMB.AddCylinder(rotClrncSwingPoint, v9, swingB.Radius, 32, True, True)
                            GoodSwingMB.AddCylinder(rotClrncSwingPoint, New SharpDX.Vector3(v9.X, -v9.Y, v9.Z), swingB.Radius, 32, True, True)
                        End If
                    Next
                End If
            Next
        End If

        ' The top leg's links end is returned whatever the swing results, in geometryOnly mode as
        ' well.
        Return swingInsulPointAddlLthLfTo

    End Function
#End Region

End Class
End Namespace
