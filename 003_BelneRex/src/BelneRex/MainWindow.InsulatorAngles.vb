' Computes angles between points on tower panels and checks whether a sphere touches tower
' surfaces. The three angle functions share one pattern: build two vectors from a panel's
' BasicNodes, measure an angle in degrees, and if it misses the elevAngle limit, grow a
' displacement in 0.01 steps until the limit is met. Each returns {angle rounded to 2 places,
' first displacement, second displacement}, with both displacements 0 when no adjustment is
' needed. ClampDrop, ClampOffset, ElevAngle3D and SlopesList are read from the shared
' AppGlobals.ViewModel, so it must be populated first. SphereHitsTowerPlanes gathers polygons from
' earlier panels and tests them with SharpDX collision helpers.
Imports Fluent
Imports HelixToolkit.Wpf.SharpDX
Imports Microsoft.Win32
Imports MemberTopology
Imports Ookii.Dialogs.Wpf
Imports AlreTor
Imports SharpDX

Namespace BelneRex
Partial Public Class MainWindow
    Inherits RibbonWindow

#Region "PRIVATES"


    ''' <summary>
    ''' Measures the line from basePanel's node 2, lowered by drop, to nextPanel's node 1, lowered
    ''' by ClampDrop, against vertical. The result must be at most elevAngle, so a larger angle
    ''' triggers the search for vertical and horizontal displacements.
    ''' </summary>
    Private Shared Function ComputeArmAngles(basePanel As Pat_Panel, elevAngle As Decimal, drop As Decimal, nextPanel As MainViewModel.PanelGrid, crossArmPosition As String) As List(Of Decimal)

        Dim y0 As Decimal
        Dim z0 As Decimal
        Dim y1 As Decimal
        Dim z1 As Decimal


        ' Front and back arms use y as the horizontal coordinate; left and right arms use x.
        Dim isFrontOrBackPanel As Boolean = crossArmPosition = MainViewModel.CrossArmFront Or crossArmPosition = MainViewModel.CrossArmBack

        z0 = basePanel.BasicNodes(2).z - drop
        y0 = If(isFrontOrBackPanel, basePanel.BasicNodes(2).y, basePanel.BasicNodes(2).x)

        z1 = nextPanel.BasicNodes(1).z - AppGlobals.ViewModel.ClampDrop
        ' For front and back arms the end point's horizontal coordinate is fixed at 0; for side
        ' arms it is node 1's x pushed outward by ClampOffset.
        y1 = If(isFrontOrBackPanel, 0, nextPanel.BasicNodes(1).x + AppGlobals.ViewModel.ClampOffset)

        ' On a right arm of a long-direction PBPS or BSEGMENT panel, the end point instead comes
        ' from the first node carrying the matching flags, with ClampOffset subtracted rather than
        ' added.
        If crossArmPosition = MainViewModel.CrossArmRight Then

            If nextPanel.PanelType = MainViewModel.bodyPanel.PBPS And nextPanel.IsLongDirection = True Then
                y1 = nextPanel.AllNodes.FirstOrDefault(Function(n) n.y1467 Or n.y1473).x - AppGlobals.ViewModel.ClampOffset

            ElseIf nextPanel.PanelType = MainViewModel.bodyPanel.BSEGMENT And nextPanel.IsLongDirection = True Then
                y1 = nextPanel.AllNodes.FirstOrDefault(Function(n) n.y1467p Or n.y1473r).x - AppGlobals.ViewModel.ClampOffset

            End If

        End If

        ' Atan2 takes the horizontal difference first, so the angle is measured from the z axis: a
        ' horizontal gap of 1 and a vertical gap of 1 give 45 degrees.
        Dim angle As Decimal = Pat_Math.ToDeg(Math.Abs(Math.Atan2(y1 - y0, z1 - z0)))

        ' Already within the limit, so no displacement is needed.
        If angle <= elevAngle Then

            Return New List(Of Decimal) From {Math.Round(angle, 2), 0, 0}

        End If

        '!!!!!!!!! LOOK FOR MIN UpPrumes !!!!!!!!!!!!!!
        Dim upPrumeAdding As Decimal = 0
        Dim prumeAngle As Decimal

        ' Raises the end point in 0.01 steps. In the 45-degree example with a 30-degree limit, the
        ' vertical gap must reach about 1.732, so the loop stops near 0.74.
        Do
            upPrumeAdding += 0.01
            prumeAngle = Pat_Math.ToDeg(Math.Abs(Math.Atan2(y1 - y0, z1 + upPrumeAdding - z0)))

        Loop While prumeAngle > elevAngle

        '!!!!!!!!! LOOK FOR MIN LowPrumes !!!!!!!!!!!!!!
        Dim lowPrumeAdding As Decimal = 0

        ' This search starts again from the original z1, so the two displacements are independent
        ' alternatives. The start point moves horizontally: down in y for front, up for back, up
        ' in x for left and down for right.
        Do
            lowPrumeAdding += 0.01

            If isFrontOrBackPanel Then
                prumeAngle = If(crossArmPosition = MainViewModel.CrossArmFront, Pat_Math.ToDeg(Math.Abs(Math.Atan2(y1 - (y0 - lowPrumeAdding), z1 - z0))), Pat_Math.ToDeg(Math.Abs(Math.Atan2(y1 - (y0 + lowPrumeAdding), z1 - z0))))

            Else
                prumeAngle = If(crossArmPosition = MainViewModel.CrossArmLeft, Pat_Math.ToDeg(Math.Abs(Math.Atan2(y1 - (y0 + lowPrumeAdding), z1 - z0))), Pat_Math.ToDeg(Math.Abs(Math.Atan2(y1 - (y0 - lowPrumeAdding), z1 - z0))))

            End If

        Loop While prumeAngle > elevAngle

        ' Returns the unadjusted angle, not the angle after displacement.
        Return New List(Of Decimal) From {Math.Round(angle, 2), upPrumeAdding, lowPrumeAdding}

    End Function


    ''' <summary>
    ''' Measures the angle at node 2 between the vectors to nodes 0 and 1. The result must be at
    ''' least elevAngle, so a smaller angle triggers the search for displacements.
    ''' </summary>
    Private Shared Function ComputeElevationAngles(basePanel As Pat_Panel, elevAngle As Decimal, Optional zdistance As Boolean = False) As List(Of Decimal)

        ' And binds tighter than Or. Without zdistance, x is always kept and y only in 3D mode;
        ' with zdistance, y is always kept and x only in 3D mode, so non-3D mode works in the xz
        ' or yz plane.
        Dim x0 As Decimal = If(AppGlobals.ViewModel.ElevAngle3D And zdistance Or Not zdistance, basePanel.BasicNodes(0).x - basePanel.BasicNodes(2).x, 0)
        Dim y0 As Decimal = If(AppGlobals.ViewModel.ElevAngle3D And Not zdistance Or zdistance, basePanel.BasicNodes(0).y - basePanel.BasicNodes(2).y, 0)

        Dim x1 As Decimal = If(AppGlobals.ViewModel.ElevAngle3D And zdistance Or Not zdistance, basePanel.BasicNodes(1).x - basePanel.BasicNodes(2).x, 0)
        Dim y1 As Decimal = If(AppGlobals.ViewModel.ElevAngle3D And Not zdistance Or zdistance, basePanel.BasicNodes(1).y - basePanel.BasicNodes(2).y, 0)

        Dim z0 As Decimal
        Dim z1 As Decimal

        z0 = basePanel.BasicNodes(0).z - basePanel.BasicNodes(2).z
        z1 = basePanel.BasicNodes(1).z - basePanel.BasicNodes(2).z

        ' Uses the angle formula acos(dot / (|a|·|b|)). With node 2 at the origin, node 0 at
        ' (1,0,1) and node 1 at (1,0,-1), the dot product is 0, giving 90 degrees.
        Dim angle As Decimal = Pat_Math.ToDeg(Math.Acos((x0 * x1 + y0 * y1 + z0 * z1) / Math.Sqrt((x0 * x0 + y0 * y0 + z0 * z0) * (x1 * x1 + y1 * y1 + z1 * z1))))

        ' Already wide enough, so no displacement is needed.
        If angle >= elevAngle Then

            Return New List(Of Decimal) From {Math.Round(angle, 2), 0, 0}

        End If
        '!!!!!!!!!!!!!! LOOK FOR MIN upDistance !!!!!!!!!!!!!!!!!!!!
        Dim upAdding As Decimal = 0
        Dim upAngle As Decimal

        Do
            upAdding += 0.01
            ' When node 1 sits level with node 2, extending z1 would not help, so node 0 is
            ' lowered instead; otherwise node 1 is raised.
            upAngle = If(z1 = 0, Pat_Math.ToDeg(Math.Acos((x0 * x1 + y0 * y1 + (z0 - upAdding) * z1) / Math.Sqrt((x0 * x0 + y0 * y0 + (z0 - upAdding) * (z0 - upAdding)) * (x1 * x1 + y1 * y1 + z1 * z1)))), Pat_Math.ToDeg(Math.Acos((x0 * x1 + y0 * y1 + z0 * (z1 + upAdding)) / Math.Sqrt((x0 * x0 + y0 * y0 + z0 * z0) * (x1 * x1 + y1 * y1 + (z1 + upAdding) * (z1 + upAdding))))))

        Loop While upAngle < elevAngle

        '!!!!!!!!!!!!!! LOOK FOR MIN LowDistance !!!!!!!!!!!!!!!!!!!!
        Dim lowAdding As Decimal = 0
        Dim lowAngle As Decimal

        Do
            lowAdding += 0.01

            ' Shifts both vectors' horizontal component by the same amount, toward zero for the
            ' side the node-0 vector lies on: in y when zdistance is set, otherwise in x.
            If zdistance Then
                lowAngle = If(y0 < 0, Pat_Math.ToDeg(Math.Acos((x0 * x1 + (y0 + lowAdding) * (y1 + lowAdding) + z0 * z1) / Math.Sqrt((x0 * x0 + (y0 + lowAdding) * (y0 + lowAdding) + z0 * z0) * (x1 * x1 + (y1 + lowAdding) * (y1 + lowAdding) + z1 * z1)))), Pat_Math.ToDeg(Math.Acos((x0 * x1 + (y0 - lowAdding) * (y1 - lowAdding) + z0 * z1) / Math.Sqrt((x0 * x0 + (y0 - lowAdding) * (y0 - lowAdding) + z0 * z0) * (x1 * x1 + (y1 - lowAdding) * (y1 - lowAdding) + z1 * z1)))))
            Else
                lowAngle = If(x0 > 0, Pat_Math.ToDeg(Math.Acos(((x0 - lowAdding) * (x1 - lowAdding) + y0 * y1 + z0 * z1) / Math.Sqrt(((x0 - lowAdding) * (x0 - lowAdding) + y0 * y0 + z0 * z0) * ((x1 - lowAdding) * (x1 - lowAdding) + y1 * y1 + z1 * z1)))), Pat_Math.ToDeg(Math.Acos(((x0 + lowAdding) * (x1 + lowAdding) + y0 * y1 + z0 * z1) / Math.Sqrt(((x0 + lowAdding) * (x0 + lowAdding) + y0 * y0 + z0 * z0) * ((x1 + lowAdding) * (x1 + lowAdding) + y1 * y1 + z1 * z1)))))

            End If

        Loop While lowAngle < elevAngle

        Return New List(Of Decimal) From {Math.Round(angle, 2), upAdding, lowAdding}

    End Function


    ''' <summary>
    ''' Works in plan (x and y only). It pairs a panel node with its mirror image and measures the
    ''' angle at node 2 between them, then searches for the displacements needed to reach elevAngle.
    ''' </summary>
    Private Shared Function ComputeDiagonalAngles(basePanel As Pat_Panel, elevAngle As Decimal, zdistance As Boolean, Optional reverse As Boolean = False) As List(Of Decimal)

        Dim x0 As Decimal
        Dim y0 As Decimal
        Dim x1 As Decimal
        Dim y1 As Decimal

        ' InStr returns 0 when BSegment is not in PanelType, which converts to False; any match
        ' selects nodes 3 and 4 instead of nodes 0 and 1.
        If InStr(basePanel.PanelType, MainViewModel.BSegment) Then

            If zdistance Then
                x0 = basePanel.BasicNodes(4).x
                y0 = basePanel.BasicNodes(4).y
            Else
                x0 = basePanel.BasicNodes(3).x
                y0 = basePanel.BasicNodes(3).y
            End If

        Else

            If zdistance Then
                x0 = basePanel.BasicNodes(1).x
                y0 = basePanel.BasicNodes(1).y
            Else
                x0 = basePanel.BasicNodes(0).x
                y0 = basePanel.BasicNodes(0).y
            End If

        End If

        ' reverse mirrors the point across the y axis by negating x; otherwise it mirrors across
        ' the x axis by negating y. Both points then become relative to node 2.
        If reverse Then
            x1 = -x0
            y1 = y0
        Else
            x1 = x0
            y1 = -y0
        End If

        x0 -= basePanel.BasicNodes(2).x
        y0 -= basePanel.BasicNodes(2).y
        x1 -= basePanel.BasicNodes(2).x
        y1 -= basePanel.BasicNodes(2).y

        ' With node 0 at (1,1), node 2 at the origin and no reverse, the mirror is (1,-1) and the
        ' vectors are perpendicular, giving 90 degrees.
        Dim angle As Decimal = Pat_Math.ToDeg(Math.Acos(((x0 * x1) + (y0 * y1)) / Math.Sqrt(((x0 * x0) + (y0 * y0)) * ((x1 * x1) + (y1 * y1)))))

        If angle >= elevAngle Then

            Return New List(Of Decimal) From {Math.Round(angle, 2), 0, 0}

        End If
        Dim addiion As Decimal = 0
        Dim upAngle As Decimal

        Do
            addiion += 0.01
            ' The displacement is split in half and applied in opposite directions to the two
            ' vectors, along x when reversed and along y otherwise, which spreads them apart
            ' symmetrically.
            upAngle = If(reverse, Pat_Math.ToDeg(Math.Acos((((x0 - (addiion / 2)) * (x1 + (addiion / 2))) + (y0 * y1)) / Math.Sqrt((((x0 - (addiion / 2)) * (x0 - (addiion / 2))) + (y0 * y0)) * (((x1 + (addiion / 2)) * (x1 + (addiion / 2))) + (y1 * y1))))), Pat_Math.ToDeg(Math.Acos(((x0 * x1) + ((y0 - (addiion / 2)) * (y1 + (addiion / 2)))) / Math.Sqrt((x0 ^ 2 + (y0 - (addiion / 2)) ^ 2) * (x1 ^ 2 + (y1 + (addiion / 2)) ^ 2)))))
        Loop While upAngle < elevAngle

        Dim lowAngle As Decimal

        Dim addiion1 As Decimal = 0

        Do
            addiion1 += 0.01
            ' Shifts both vectors by the same amount, across the mirror axis: in y for reverse and
            ' in x otherwise, with the sign chosen by which side of node 2 the first vector lies
            ' on.
            If reverse Then
                lowAngle = If(y0 < 0, Pat_Math.ToDeg(Math.Acos(((x0 * x1) + ((y0 + addiion1) * (y1 + addiion1))) / Math.Sqrt((x0 * x0 + (y0 + addiion1) * (y0 + addiion1)) * (x1 * x1 + (y1 + addiion1) * (y1 + addiion1))))), Pat_Math.ToDeg(Math.Acos(((x0 * x1) + ((y0 - addiion1) * (y1 - addiion1))) / Math.Sqrt((x0 * x0 + (y0 - addiion1) * (y0 - addiion1)) * (x1 * x1 + (y1 - addiion1) * (y1 - addiion1))))))
            Else
                lowAngle = If(x0 > 0, Pat_Math.ToDeg(Math.Acos((((x0 - addiion1) * (x1 - addiion1)) + (y0 * y1)) / Math.Sqrt((((x0 - addiion1) * (x0 - addiion1)) + (y0 * y0)) * (((x1 - addiion1) * (x1 - addiion1)) + (y1 * y1))))), Pat_Math.ToDeg(Math.Acos((((x0 + addiion1) * (x1 + addiion1)) + (y0 * y1)) / Math.Sqrt((((x0 + addiion1) * (x0 + addiion1)) + (y0 * y0)) * (((x1 + addiion1) * (x1 + addiion1)) + (y1 * y1))))))
            End If
        Loop While lowAngle < elevAngle

        Return New List(Of Decimal) From {Math.Round(angle, 2), addiion, addiion1}

    End Function


#End Region

    ''' <summary>
    ''' Returns True if the sphere touches any polygon in panelsPolyList, or any matching-side tower
    ''' plane of panels before panelIndex. Those earlier panels are scanned back toward the start of
    ''' the tower.
    ''' </summary>
    Private Shared Function SphereHitsTowerPlanes(slopeIndex As Integer, panelIndex As Integer, sphereCenter As Vector3,
                                                  sphereRadius As Decimal, panelsPolyList As List(Of Polygon3D), planeType As String) As Boolean

        Dim toRemovePlanes As New List(Of Polygon3D)
        Dim sphere As New BoundingSphere(sphereCenter, sphereRadius)
        Dim currentPlane As Polygon3D = Nothing

        ' Walks backward, from the current slope to slope 0 and from each slope's last panel to
        ' its first, so collection runs outward from the given panel.
        For slopeCounter = slopeIndex To 0 Step -1
            For panelCounter = AppGlobals.ViewModel.SlopesList(slopeCounter).PanelsList.Count - 1 To 0 Step -1

                ' Pylon panels are skipped, and so are the given panel and any after it in the
                ' current slope, since And binds before Or.
                If AppGlobals.ViewModel.SlopesList(slopeCounter).PanelsList(panelCounter).PanelType = MainViewModel.PYLON Or slopeCounter = slopeIndex And panelCounter >= panelIndex Then
                    Continue For
                End If

                ' Front is paired with back flags and planes, and back with front. The first
                ' earlier panel with a matching cross arm ends the collection, so only planes
                ' between it and the given panel are tested.
                If planeType = MainViewModel.CrossArmLeft And AppGlobals.ViewModel.SlopesList(slopeCounter).PanelsList(panelCounter).WithLeftCrossArm Or
                    planeType = MainViewModel.CrossArmRight And AppGlobals.ViewModel.SlopesList(slopeCounter).PanelsList(panelCounter).WithRightCrossArm Or
                    planeType = MainViewModel.CrossArmFront And AppGlobals.ViewModel.SlopesList(slopeCounter).PanelsList(panelCounter).WithBackCrossArm Or
                    planeType = MainViewModel.CrossArmBack And AppGlobals.ViewModel.SlopesList(slopeCounter).PanelsList(panelCounter).WithFrontCrossArm Then
                    GoTo ConcatListsAndCreateModels
                End If


                If planeType = MainViewModel.CrossArmLeft Then
                    currentPlane = AppGlobals.ViewModel.SlopesList(slopeCounter).PanelsList(panelCounter).LeftTowerPlane
                ElseIf planeType = MainViewModel.CrossArmRight Then
                    currentPlane = AppGlobals.ViewModel.SlopesList(slopeCounter).PanelsList(panelCounter).RightTowerPlane
                ElseIf planeType = MainViewModel.CrossArmFront Then
                    currentPlane = AppGlobals.ViewModel.SlopesList(slopeCounter).PanelsList(panelCounter).BackTowerPlane
                ElseIf planeType = MainViewModel.CrossArmBack Then
                    currentPlane = AppGlobals.ViewModel.SlopesList(slopeCounter).PanelsList(panelCounter).FrontTowerPlane

                End If

                ' Panels whose side plane is Nothing contribute nothing.
                If currentPlane IsNot Nothing Then
                    toRemovePlanes.Add(currentPlane)
                End If

            Next panelCounter
        Next slopeCounter
ConcatListsAndCreateModels:

        ' Collected tower planes are tested before panelsPolyList, and the function returns on the
        ' first hit.
        For Each plane In toRemovePlanes.Concat(panelsPolyList)

            If plane IsNot Nothing Then

                If SharpDX.Collision.SphereIntersectsTriangle(sphere, plane.Points(0), plane.Points(1), plane.Points(2)) Then
                    Return True
                Else
                    ' A four-point polygon is split into triangles 0-1-2 and 2-3-0. Any points
                    ' beyond the fourth are not tested.
                    If plane.Points.Count = 4 Then
                        If SharpDX.Collision.SphereIntersectsTriangle(sphere, plane.Points(2), plane.Points(3), plane.Points(0)) Then
                            Return True
                        End If

                    End If

                End If
            End If
        Next

        Return False

    End Function


End Class
End Namespace
