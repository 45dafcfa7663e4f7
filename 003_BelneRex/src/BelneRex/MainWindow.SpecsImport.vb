' Reads tower specification data from workbooks and supports the tower geometry built from that
' data. The import copies the bolt specs sheet and the SK_XlSheet_HalfCandyAutoElem_Sheet sheet
' from a chosen workbook into a fresh copy of the empty template. It records the unit system read
' from the bolt sheet and sets IsInputDBExist when either sheet is found. IsSegmentBlockedByPanels
' tests a rod segment against the faces of panels below a given panel, plus any extra polygons
' passed in. ComputeTowerPlaneNormals derives slope angles and face vectors for one slope from its
' web sizes, and LoadTowerPanels rebuilds TowerPanels from the selected combination and the
' slopes.
Option Strict Off
Option Explicit On

Imports System.IO
Imports ClosedXML.Excel
Imports HelixToolkit.Wpf.SharpDX
Imports MemberTopology
Imports AlreTor
Imports AlreTor.Pat_Enums
Imports AlreTor.Pat_Math
Imports Point = System.Windows.Point

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Fields"

#End Region

#Region "Private Properties"

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Metric is the default, so an empty cell or any value other than the imperial marker gives
    ''' Metric. The comparison trims the value and ignores case.
    ''' </summary>
    Public Shared Function GetUnitSystemFromSpecs(xlSheet As Microsoft.Office.Interop.Excel.Worksheet) As UnitSystemEnum

        Dim mUnitSystem = UnitSystemEnum.Metric

        ' Value is an Object and can be Nothing for an empty cell, so it is tested before ToString
        ' is called.
        Dim s As Object = xlSheet.Range(SK_xlSheet_UnitSystem_Cell).Value

        If s IsNot Nothing AndAlso s.ToString().Trim().Equals(SK_xlSheet_UnitSystem_Val_Imperial, StringComparison.OrdinalIgnoreCase) = True Then

            mUnitSystem = UnitSystemEnum.Imperial

        End If

        Return mUnitSystem

    End Function

    ''' <summary>
    ''' Applies the same rule through ClosedXML, where GetString returns text, so emptiness is
    ''' checked with IsNullOrWhiteSpace. ImportSpecsFromWorkbook passes an IXLWorksheet and
    ''' therefore reaches this overload.
    ''' </summary>
    Public Shared Function GetUnitSystemFromSpecs(_Worksheet As IXLWorksheet) As UnitSystemEnum

        Dim mUnitSystem = UnitSystemEnum.Metric

        Dim s As String = _Worksheet.Cell(SK_xlSheet_UnitSystem_Cell).GetString()

        If String.IsNullOrWhiteSpace(s) = False AndAlso s.Trim().Equals(SK_xlSheet_UnitSystem_Val_Imperial, StringComparison.OrdinalIgnoreCase) Then

            mUnitSystem = UnitSystemEnum.Imperial

        End If

        Return mUnitSystem

    End Function

    Private Sub ImportSpecsFromWorkbook(ByVal inputFile As String)

        ' Overwriting the temp file with the empty template first means sheets from a previous
        ' import cannot survive into this one.
        File.Copy(TempEmptyExcelFile, TempSpecsDataFile, True)

        IsInputDBExist = False

        ' The input is opened read-only but shares ReadWrite, so it can still be read while
        ' another process holds it open for writing.
        Using fs As FileStream = File.Open(inputFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)

            Using wbIn As New XLWorkbook(fs)

                Using wb As New XLWorkbook(TempSpecsDataFile)

                    ' Sheet names are matched without regard to case, and the copy in the temp
                    ' workbook takes the constant's exact name.
                    Dim xlSheet = wbIn.Worksheets.FirstOrDefault(
                        Function(item)

                            Return (item.Name.Equals(SK_BoltsSpecsSheetName, StringComparison.OrdinalIgnoreCase))

                        End Function)

                    If xlSheet IsNot Nothing Then

                        xlSheet.CopyTo(wb, SK_BoltsSpecsSheetName)

                        ' The unit system is read only from this sheet. If the sheet is absent,
                        ' CurrentInputFileUnitSystem keeps its previous value.
                        AppGlobals.ViewModel.CurrentInputFileUnitSystem = GetUnitSystemFromSpecs(xlSheet)

                        IsInputDBExist = True

                        AppGlobals.LoggerFor(SK_Log4Net).Debug(SK_GetInputSpecsFile_CopySuccess)

                    End If

                    Dim _xlSheet = wbIn.Worksheets.FirstOrDefault(
                        Function(item)

                            Return (item.Name.Equals(SK_XlSheet_HalfCandyAutoElem_Sheet, StringComparison.OrdinalIgnoreCase))

                        End Function)

                    ' Either sheet alone is enough to set IsInputDBExist to True.
                    If _xlSheet IsNot Nothing Then

                        _xlSheet.CopyTo(wb, SK_XlSheet_HalfCandyAutoElem_Sheet)

                        IsInputDBExist = True

                        AppGlobals.LoggerFor(SK_Log4Net).Debug(SK_GetInput_HalfCandy_Specs_CopySuccess)

                    End If

                    ' The workbook is saved even when neither sheet was found, which leaves the
                    ' temp file equal to the empty template.
                    wb.Save()

                End Using

            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Returns True when the segment from startPoint to endPoint, treated as a rod of the given
    ''' radius, meets any face on panelSide. Faces come from panels below panelIndex, down to the
    ''' first panel with a cross arm on that side, and from extraPlanes. Each polygon is tested edge
    ''' by edge in a frame where the rod runs along Z, and then by two opposed ray–triangle tests.
    ''' extraPlanes must not be Nothing, because Concat throws on a null sequence.
    ''' </summary>
    Private Shared Function IsSegmentBlockedByPanels(ByVal slopeIndex As Integer, ByVal panelIndex As Integer,
                              ByVal startPoint As SharpDX.Vector3, ByVal endPoint As SharpDX.Vector3,
                              ByVal radius As Decimal, ByVal angle As Decimal,
                              ByVal extraPlanes As List(Of Polygon3D),
                              ByVal panelSide As String) As Boolean

        Dim ck_TwrPlane As Polygon3D = Nothing

        '' Temp List Calculated On The Fly To Hold The Current Tower Panels To Check 

        Dim TempList_TowerPanels As New List(Of Polygon3D)

        ' The rotation applied to every edge vertex below uses the rod angle negated and offset by
        ' 90; for example, angle 30 gives ToRad(-120).
        Dim RotBoltOnX As Decimal = ToRad(-(angle + 90))

        ' The segment length is the upper bound for the Z range tests below; a face point counts
        ' as a hit only when its Z lies between 0 and RodLen.
        Dim RodLen As Decimal = Math.Sqrt((startPoint.X - endPoint.X) ^ 2 + (startPoint.Y - endPoint.Y) ^ 2 + (startPoint.Z - endPoint.Z) ^ 2)

        Dim FoundCrossArm As Boolean = False

        ' Walks downward from the given panel: first the lower panels on the same slope, then
        ' every panel of each lower slope, from its last index to its first.
        For i = slopeIndex To 0 Step -1

            For j = MemberTopology.AppGlobals.ViewModel.SlopesList(i).PanelsList.Count - 1 To 0 Step -1

                ' Leg-and-cross-arm panels are skipped, as are the panel itself and those after it
                ' on its own slope. A skipped panel never stops the walk, even if it has a cross
                ' arm.
                If CType(MemberTopology.AppGlobals.ViewModel.SlopesList(i).PanelsList(j), PanelsInfo).PanelType = sk_LegAndCrArms _
                Or (i = slopeIndex And j >= panelIndex) Then

                    Continue For

                End If

                '' Stop At The First Panel Carrying A Cross Arm On This Side

                If (panelSide = sk_PanelSide_Left And MemberTopology.AppGlobals.ViewModel.SlopesList(i).PanelsList(j).WithLeftCrossArm) Or
                    (panelSide = sk_PanelSide_Right And MemberTopology.AppGlobals.ViewModel.SlopesList(i).PanelsList(j).WithRightCrossArm) Or
                    (panelSide = sk_PanelSide_Back And MemberTopology.AppGlobals.ViewModel.SlopesList(i).PanelsList(j).WithBackCrossArm) Or
                    (panelSide = sk_PanelSide_Front And MemberTopology.AppGlobals.ViewModel.SlopesList(i).PanelsList(j).WithFrontCrossArm) Then

                    ' The panel carrying the cross arm is not collected. Exiting here leaves the
                    ' inner loop, and the check after the loop then leaves the outer one.
                    FoundCrossArm = True

                    Exit For

                End If

                ' Only the face on the requested side is taken. An unrecognised panelSide collects
                ' nothing, so only extraPlanes are tested.
                If panelSide = sk_PanelSide_Left Then
                    ck_TwrPlane = MemberTopology.AppGlobals.ViewModel.SlopesList(i).PanelsList(j).LeftTowerPlane
                ElseIf panelSide = sk_PanelSide_Right Then
                    ck_TwrPlane = MemberTopology.AppGlobals.ViewModel.SlopesList(i).PanelsList(j).RightTowerPlane
                ElseIf panelSide = sk_PanelSide_Back Then
                    ck_TwrPlane = MemberTopology.AppGlobals.ViewModel.SlopesList(i).PanelsList(j).BackTowerPlane
                ElseIf panelSide = sk_PanelSide_Front Then
                    ck_TwrPlane = MemberTopology.AppGlobals.ViewModel.SlopesList(i).PanelsList(j).FrontTowerPlane
                End If

                If ck_TwrPlane IsNot Nothing Then
                    '' Add The Tower Panel/Plane To The List
                    TempList_TowerPanels.Add(ck_TwrPlane)
                End If

            Next

            If FoundCrossArm Then

                Exit For

            End If

        Next

        Dim CheckIntersect = False

        ' Two rays start from opposite ends of the segment. A triangle counts only when both rays
        ' hit it, so a face lying beyond either end is not reported.
        Dim _Ray1 = New SharpDX.Ray(startPoint, endPoint - startPoint)

        Dim _Ray2 = New SharpDX.Ray(endPoint, startPoint - endPoint)

        Dim K As Decimal = 0

        Dim K1 As Decimal

        Dim K2 As Decimal

        Dim RayDist As Decimal = 0

        '' Loop On The 2 Lists, Temp. And Passed Parameters

        For Each CurrLeg In TempList_TowerPanels.Concat(extraPlanes)

            '' Loop On Each Polygon/Bolt

            If CurrLeg Is Nothing Then Continue For

            ' The last vertex pairs with the first, so the polygon's closing edge is tested too.
            For i = 0 To CurrLeg.Points.Count - 1

                Dim P1 = CurrLeg.Points(i)

                Dim P2 = If(i = CurrLeg.Points.Count - 1, CurrLeg.Points(0), CurrLeg.Points(i + 1))

                '' Translate To The Tower Origin

                P1.X -= startPoint.X

                P1.Y -= startPoint.Y

                P1.Z -= startPoint.Z

                Dim X As Decimal
                Dim Y As Decimal
                Dim z As Decimal

                ' After translating the vertex so startPoint is the origin, it is rotated so that
                ' the checks below can treat Z as distance along the rod and XY as its
                ' cross-section.
                If panelSide = sk_PanelSide_Back Or panelSide = sk_PanelSide_Front Then

                    ''For X-Face
                    X = 0 + (P1.X - 0) * Math.Cos(RotBoltOnX) - (P1.Z - 0) * Math.Sin(RotBoltOnX)

                    Y = P1.Y

                    z = 0 + (P1.Y - 0) * Math.Sin(RotBoltOnX) + (P1.Z - 0) * Math.Cos(RotBoltOnX)

                Else

                    X = P1.X

                    Y = 0 + (P1.Y - 0) * Math.Cos(RotBoltOnX) - (P1.Z - 0) * Math.Sin(RotBoltOnX)

                    z = 0 + (P1.Y - 0) * Math.Sin(RotBoltOnX) + (P1.Z - 0) * Math.Cos(RotBoltOnX)

                End If

                P1.X = X

                P1.Y = Y

                P1.Z = z

                P2.X -= startPoint.X

                P2.Y -= startPoint.Y

                P2.Z -= startPoint.Z

                If panelSide = sk_PanelSide_Back Or panelSide = sk_PanelSide_Front Then

                    ''For X-Face
                    X = P2.X * Math.Cos(RotBoltOnX) - P2.Z * Math.Sin(RotBoltOnX)

                    Y = P2.Y

                    z = P2.Y * Math.Sin(RotBoltOnX) + P2.Z * Math.Cos(RotBoltOnX)

                Else

                    X = P2.X

                    Y = P2.Y * Math.Cos(RotBoltOnX) - P2.Z * Math.Sin(RotBoltOnX)

                    z = P2.Y * Math.Sin(RotBoltOnX) + P2.Z * Math.Cos(RotBoltOnX)

                End If

                P2.X = X

                P2.Y = Y

                P2.Z = z

                If Not (EqualApprox(P1.X, P2.X, 0.00002D) And EqualApprox(P1.Y, P2.Y, 0.00002D)) Then

                    ' K is the fraction along the edge, in XY, of the foot of the perpendicular
                    ' from the rod axis. For P1 = (-1, 2) and P2 = (1, 2), K = -((-1)(2) + 2·0) /
                    ' (4 + 0) = 0.5. An edge with no XY extent gets K = -1 and skips this test.
                    K = -(P1.X * (P2.X - P1.X) + P1.Y * (P2.Y - P1.Y)) /
                                             ((P2.X - P1.X) ^ 2 + (P2.Y - P1.Y) ^ 2)

                Else

                    K = -1

                End If

                If K >= 0 And K <= 1 Then

                    ' Distance from the rod axis to the edge line in XY; for the same edge it is
                    ' |2*2 - 0*(-1)| / 2 = 2. An edge with no XY extent is left to the vertex
                    ' tests below.
                    Dim perp2Bolt As Decimal

                    If Not (EqualApprox(P1.X, P2.X, 0.00002D) And EqualApprox(P1.Y, P2.Y, 0.00002D)) Then

                        perp2Bolt = Math.Abs((P2.X - P1.X) * (P1.Y) - (P2.Y - P1.Y) * (P1.X)) / Math.Sqrt((P2.X - P1.X) ^ 2 + (P2.Y - P1.Y) ^ 2)

                    Else

                        perp2Bolt = Math.Abs(Math.Sqrt(P1.X ^ 2 + P1.Y ^ 2))

                    End If

                    ' The edge line passes within the rod radius, so it crosses the rod's circular
                    ' section at two points.
                    If perp2Bolt <= radius Then

                        Dim PerpPntOnBolt = Perpendicular_Point_On_2D_Line_From_Given_Point(P1.X, P1.Y,
                                                                 P2.X, P2.Y, 0, 0)

                        ' Diff1 is the half-chord sqrt(radius² − perp²); for radius 2.5 and perp 2
                        ' it is 1.5. When perp is 0 the Tan term would be zero, so the radius is
                        ' used directly.
                        Dim Diff1 = If(perp2Bolt = 0, CDbl(radius), perp2Bolt / Math.Tan(Math.Asin(perp2Bolt / radius)))

                        ' These calls step Diff1 from the perpendicular foot toward P1 and toward
                        ' P2, giving the two points where the edge line meets the circle. K1 and
                        ' K2 are passed in here and then checked below to lie strictly between 0
                        ' and 1.
                        Dim P1Perp2WallCenter As Point = Point_Along_the_2D_Line(PerpPntOnBolt.X,
                                                                                 PerpPntOnBolt.Y,
                                                                                 P1.X, P1.Y, Diff1, 0, K1)

                        Dim P2Perp2WallCenter As Point = Point_Along_the_2D_Line(PerpPntOnBolt.X,
                                                                                 PerpPntOnBolt.Y,
                                                                                 P2.X, P2.Y, Diff1, 0, K2)

                        Dim Z1 As Decimal
                        Dim Z2 As Decimal

                        ' Z at each crossing is interpolated along the edge. When the edge has no
                        ' X extent, Y is used instead, so the denominator is not zero.
                        If EqualApprox(P2.X - P1.X, 0D, 0.00002D) Then

                            Z1 = ((P1Perp2WallCenter.Y - (P1.Y)) * (P2.Z - (P1.Z))) / (P2.Y - (P1.Y)) + (P1.Z)
                            Z2 = ((P2Perp2WallCenter.Y - (P1.Y)) * (P2.Z - (P1.Z))) / (P2.Y - (P1.Y)) + (P1.Z)

                        Else

                            Z1 = ((P1Perp2WallCenter.X - (P1.X)) * (P2.Z - (P1.Z))) / (P2.X - (P1.X)) + (P1.Z)
                            Z2 = ((P2Perp2WallCenter.X - (P1.X)) * (P2.Z - (P1.Z))) / (P2.X - (P1.X)) + (P1.Z)

                        End If

                        '' There is an intersection between the bolt and the wall

                        If (0 < K1 And K1 < 1 AndAlso Z1 >= 0) And Z1 <= RodLen Or
                           (0 < K2 And K2 < 1 AndAlso Z2 >= 0) And Z2 <= RodLen Then

                            Return True

                        End If

                    End If

                End If

                ' A vertex inside the rod's cylinder, within the segment's length, is a hit even
                ' when no edge crossing was found.
                If Math.Sqrt(P1.X ^ 2 + P1.Y ^ 2) <= radius AndAlso P1.Z >= 0 And P1.Z <= RodLen Then

                    '' There is an intersection between the bolt and the wall

                    Return True

                End If

                If Math.Sqrt(P2.X ^ 2 + P2.Y ^ 2) <= radius AndAlso P2.Z >= 0 And P2.Z <= RodLen Then

                    '' There is an intersection between the bolt and the wall

                    Return True

                End If

            Next

            ' Only the first three vertices form the triangle tested here. RayDist is overwritten
            ' by each call and is not used afterwards.
            Dim flag0 = SharpDX.Collision.RayIntersectsTriangle(_Ray1,
                                                                CurrLeg.Points(0),
                                                                CurrLeg.Points(1),
                                                                CurrLeg.Points(2), RayDist)

            Dim flag1 = SharpDX.Collision.RayIntersectsTriangle(_Ray2,
                                                               CurrLeg.Points(0),
                                                               CurrLeg.Points(1),
                                                               CurrLeg.Points(2), RayDist)

            If flag0 And flag1 Then

                Return True

            End If

            ' A four-point polygon is split into triangles 0-1-2 and 2-3-0, so the second half is
            ' tested as well.
            If CurrLeg.Points.Count = 4 Then

                flag0 = SharpDX.Collision.RayIntersectsTriangle(_Ray1,
                                                                CurrLeg.Points(2),
                                                                CurrLeg.Points(3),
                                                                CurrLeg.Points(0), RayDist)

                flag1 = SharpDX.Collision.RayIntersectsTriangle(_Ray2,
                                                                CurrLeg.Points(2),
                                                                CurrLeg.Points(3),
                                                                CurrLeg.Points(0), RayDist)

                If flag0 And flag1 Then

                    Return True

                End If

            End If

        Next

        ' CheckIntersect is never changed, so reaching this line means no test found a hit and
        ' False is returned.
        Return CheckIntersect

    End Function

    ''' <summary>
    ''' Builds two faces of the slope from its four corners: the bottom corner at
    ''' (-BottomWebThickness/2, -BottomWebLength/2), the top corner above it, and the two bottom
    ''' corners next to it. It returns the slope angles and, for each face, a list of unit normal,
    ''' helper vector and bottom-corner position, in that order.
    ''' </summary>
    Private Shared Sub ComputeTowerPlaneNormals(ByVal slope As MainViewModel.SlopeGrid, ByVal baseElevation As Decimal,
                         ByRef botFaceVectors As List(Of Media3D.Vector3D), ByRef backFaceVectors As List(Of Media3D.Vector3D),
                         ByRef slopeAngleOnX As Decimal, ByRef slopeAngleOnY As Decimal)

        ''Calculate Top Slope Angles
        ''Set 3rd Point

        Dim _3rd_Point = New Point3(-slope.BottomWebThickness / 2, -slope.BottomWebLength / 2, baseElevation, sk_Grid)

        Dim CrossArm_Point = New Point3(-slope.TopWebThickness / 2, -slope.TopWebLength / 2, baseElevation + slope.Height, sk_Grid)

        Dim Bot_Point = New Point3(+slope.BottomWebThickness / 2, -slope.BottomWebLength / 2, baseElevation, sk_Grid)

        Dim Back_Point = New Point3(-slope.BottomWebThickness / 2, +slope.BottomWebLength / 2, baseElevation, sk_Grid)

        Dim LA = CrossArm_Point.x - _3rd_Point.x

        Dim LB = CrossArm_Point.y - _3rd_Point.y

        Dim LC = CrossArm_Point.z - _3rd_Point.z

        ' Angles come from the edge running from the bottom corner to the top corner. For bottom
        ' length 4, top length 2 and height 10, LB = 1 and LC = 10, so slopeAngleOnX = atan(0.1) ≈
        ' 0.0997. A zero LC gives 1.5708, and zero LB and LC together give 0.7853.
        slopeAngleOnX = If(LB = 0 And LC = 0, 0.7853, If(LC = 0, 1.5708, Math.Atan(LB / LC)))

        slopeAngleOnY = If(LA = 0 And LC = 0, 0.7853, If(LC = 0, 1.5708, Math.Atan(LA / LC)))

        ' ak, bl and cm are the cross product of (top − bottom corner) and (Bot_Point − bottom
        ' corner). With thickness and length 4 at the bottom, 2 at the top, height 10 and base 0,
        ' this gives (0, 40, −4).
        Dim ak As Decimal = (CrossArm_Point.y - _3rd_Point.y) * (Bot_Point.z - _3rd_Point.z) - (CrossArm_Point.z - _3rd_Point.z) * (Bot_Point.y - _3rd_Point.y)

        Dim bl As Decimal = (CrossArm_Point.z - _3rd_Point.z) * (Bot_Point.x - _3rd_Point.x) - (CrossArm_Point.x - _3rd_Point.x) * (Bot_Point.z - _3rd_Point.z)

        Dim cm As Decimal = (CrossArm_Point.x - _3rd_Point.x) * (Bot_Point.y - _3rd_Point.y) - (CrossArm_Point.y - _3rd_Point.y) * (Bot_Point.x - _3rd_Point.x)

        ' The sign is flipped when needed so that the normal's dot product with the bottom corner
        ' is not positive. In the example it is −80, so no flip occurs.
        If (_3rd_Point.x * ak + _3rd_Point.y * bl + _3rd_Point.z * cm > 0) Then

            ak = -ak

            bl = -bl

            cm = -cm

        End If

        Dim _NV0 = New Media3D.Vector3D(CDbl(ak), CDbl(bl), CDbl(cm))

        If _NV0.Length > 0 Then

            _NV0.Normalize()

        End If

        ' With the example numbers this gives (0, (−4 − 0)/40, −1) = (0, −0.1, −1) before
        ' normalising.
        Dim _NV2 = New Media3D.Vector3D(CDbl(ak), CDbl((cm - Math.Pow(CDbl(ak), 2)) / CDbl(bl)), -1)

        If _NV2.Length > 0 Then

            _NV2.Normalize()

        End If

        botFaceVectors = New List(Of Media3D.Vector3D) From {_NV0, _NV2, New Media3D.Vector3D(CDbl(_3rd_Point.x), CDbl(_3rd_Point.y), CDbl(_3rd_Point.z))}

        ' The same steps are repeated with Back_Point, giving the face that lies along the length
        ' instead of the thickness.
        ak = (CrossArm_Point.y - _3rd_Point.y) * (Back_Point.z - _3rd_Point.z) - (CrossArm_Point.z - _3rd_Point.z) * (Back_Point.y - _3rd_Point.y)

        bl = (CrossArm_Point.z - _3rd_Point.z) * (Back_Point.x - _3rd_Point.x) - (CrossArm_Point.x - _3rd_Point.x) * (Back_Point.z - _3rd_Point.z)

        cm = (CrossArm_Point.x - _3rd_Point.x) * (Back_Point.y - _3rd_Point.y) - (CrossArm_Point.y - _3rd_Point.y) * (Back_Point.x - _3rd_Point.x)

        If (_3rd_Point.x * ak + _3rd_Point.y * bl + _3rd_Point.z * cm > 0) Then

            ak = -ak

            bl = -bl

            cm = -cm

        End If

        Dim _NV1 = New Media3D.Vector3D(CDbl(ak), CDbl(bl), CDbl(cm))

        _NV1.Normalize()

        Dim _NV3 = New Media3D.Vector3D(CDbl((cm - Math.Pow(CDbl(bl), 2)) / CDbl(ak)), CDbl(bl), -1)

        _NV3.Normalize()

        backFaceVectors = New List(Of Media3D.Vector3D) From {_NV1, _NV3, New Media3D.Vector3D(CDbl(_3rd_Point.x), CDbl(_3rd_Point.y), CDbl(_3rd_Point.z))}

    End Sub

    ''' <summary>
    ''' Replaces TowerPanels with a new list. Panels from the selected tower combination come first,
    ''' in reverse order, followed by every slope panel in slope and panel order. Panels with no
    ''' PanelType and leg-and-cross-arm panels are left out.
    ''' </summary>
    Private Sub LoadTowerPanels()

        TowerPanels = New List(Of MainViewModel.PanelGrid)

        Dim CheckSpecialComb As Boolean

        ' Combination panels are gathered only when slopes and combinations exist and one is
        ' selected. The slope pass below runs regardless.
        If AppGlobals.ViewModel.SlopesList.Any() = True And AppGlobals.ViewModel.TowCombsList.Any() = True Then

            If AppGlobals.ViewModel.TowCombSelected IsNot Nothing Then

                For Each CrGr As MainViewModel.TowCombPanelsGrid In AppGlobals.ViewModel.TowCombSelected.TowCPanelsList

                    For SlpPexl = 0 To 3

                        Dim cr_Pnl As MainViewModel.PanelGrid

                        ' A panel name containing the leg combination marker (case-sensitive) that has leg
                        ' panels takes one leg panel per pass, up to four. Any other panel adds
                        ' PanelObj once and leaves the loop.
                        If InStr(CrGr.TowPanel, sk_SpecStr_Special, CompareMethod.Binary) <> 0 AndAlso CrGr.LegPanelsList.Any() Then

                            cr_Pnl = CrGr.LegPanelsList?(SlpPexl)

                            CheckSpecialComb = False

                        Else

                            cr_Pnl = CrGr.PanelObj

                            CheckSpecialComb = True

                        End If

                        ' The null-conditional access skips a missing panel as well as one whose
                        ' PanelType is Nothing.
                        If CType(cr_Pnl, PanelsInfo)?.PanelType IsNot Nothing Then

                            If CType(cr_Pnl, PanelsInfo)?.PanelType <> sk_LegAndCrArms Then

                                TowerPanels.Add(cr_Pnl)

                            End If

                        End If

                        If CheckSpecialComb Then

                            Exit For

                        End If

                    Next

                Next

            End If

        End If

        ' Reversing here affects only the combination panels, because the slope panels are
        ' appended afterwards.
        TowerPanels.Reverse()

        For i = 0 To AppGlobals.ViewModel.SlopesList.Count - 1

            For j = 0 To AppGlobals.ViewModel.SlopesList(i).PanelsList.Count - 1

                If CType(AppGlobals.ViewModel.SlopesList(i).PanelsList(j), PanelsInfo).PanelType IsNot Nothing AndAlso
                    CType(AppGlobals.ViewModel.SlopesList(i).PanelsList(j), PanelsInfo).PanelType <> sk_LegAndCrArms Then

                    TowerPanels.Add(AppGlobals.ViewModel.SlopesList(i).PanelsList(j))

                End If

            Next

        Next

    End Sub

#End Region

End Class
End Namespace
