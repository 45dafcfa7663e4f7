' Shared geometry and numeric helpers for nodes, members and points: tolerant equality, line and
' plane intersections, perpendicular feet and offsets, rotations, angle conversions and a small
' bracket-expression evaluator. Several public overloads only unpack Pat_Node, Point3 or Vector3D
' coordinates and forward to one worker, such as ComputeCrossPoint, CalculateLinePoint,
' SolvePlaneCoordinate or Point_Along_the_3D_Line. Rotation_3D, Sin and Cos take degrees, while
' RotateZ, RotateY, ComputeMemberAlignmentAngles, GetAngleWithHorizontal and CalculateLegDiaAngle
' work in radians. RemoveBracketsAndCalculate evaluates nested groups before their enclosing
' group, using ComputeValue for each flat piece. The module keeps no state, so results come back
' as return values or ByRef parameters.
Imports System.Windows
Imports System.Windows.Media.Media3D

Public Module Pat_Math

    ''' <summary>
    ''' Compares with a strict less-than against an absolute tolerance. With the default factor and
    ''' both magnitudes above 100, the tolerance grows to 0.02. For example, 150.01 and 150.02
    ''' differ by 0.01 and match, but 50.00001 and 50.00004 differ by 0.00003 and do not. Passing
    ''' 0.00002 explicitly cannot be told apart from the default, so it scales in the same way.
    ''' </summary>
    Public Function EqualApprox(srcValue As Decimal, compValue As Decimal, Optional factor As Decimal = 0.00002) As Boolean

        If factor = 0.00002 Then
            If Math.Abs(srcValue) > 100 And Math.Abs(compValue) > 100 Then
                factor *= 1000
            End If
        End If
        Return Math.Abs(srcValue - compValue) < factor

    End Function

    Public Function EqualApprox(Node1 As Pat_Node, Node2 As Pat_Node, Optional factor As Decimal = 0.00002) As Boolean

        If factor = 0.00002 Then
            ' VB's And binds tighter than Or, so this reads as three per-axis pairs joined by Or.
            ' Any one axis where both nodes are large, using 200 for z, widens the tolerance for
            ' all three axes at once.
            If Math.Abs(Node1.x) > 100 And Math.Abs(Node2.x) > 100 Or Math.Abs(Node1.y) > 100 And Math.Abs(Node2.y) > 100 _
                Or Math.Abs(Node1.z) > 200 And Math.Abs(Node2.z) > 200 Then
                factor *= 1000
            End If
        End If
        Return Math.Abs(Node1.x - Node2.x) < factor And Math.Abs(Node1.y - Node2.y) < factor And Math.Abs(Node1.z - Node2.z) < factor

    End Function

    ''' <summary>
    ''' Scales a transverse width by the longitudinal-to-transverse ratio of the TW pair. If those
    ''' two are equal, it uses the BW pair instead. For example, TWL 4, TWT 2 and BSWidTran 3 give
    ''' 6. When OuterDim is Nothing or both pairs are equal, the input comes back unchanged.
    ''' </summary>
    Public Function GetSlopeLongWidth(OuterDim As Pat_Structure, BSWidTran As Decimal) As Decimal

        Dim ThicknessL As Double
        Dim ThicknessT As Double
        Dim WidthL As Double
        Dim WidthT As Double

        If OuterDim IsNot Nothing Then
            ThicknessL = OuterDim.TWL
            ThicknessT = OuterDim.TWT
            WidthL = OuterDim.BWL
            WidthT = OuterDim.BWT
            If ThicknessT <> ThicknessL Then
                Return BSWidTran * ThicknessL / ThicknessT
            ElseIf WidthT <> WidthL Then
                Return BSWidTran * WidthL / WidthT
            End If
        End If
        Return BSWidTran

    End Function

#Region "3D Math"

    ''' <summary>
    ''' Passing 0.00002 explicitly still equals the default, so the scalar overload applies its
    ''' above-100 widening to each component separately.
    ''' </summary>
    Public Function EqualApprox(_Vec1 As Vector3D,
                                _Vec2 As Vector3D)

        Return EqualApprox(_Vec1.X, _Vec2.X, 0.00002) And EqualApprox(_Vec1.Y, _Vec2.Y, 0.00002) _
            And EqualApprox(_Vec1.Z, _Vec2.Z, 0.00002)

    End Function

    ''' <summary>
    ''' Removes each candidate's component along the axis, one Gram-Schmidt step, and returns the
    ''' first remainder that is long enough, normalised. For example, with axis (0,0,2) and
    ''' candidates (0,0,5) then (1,0,3), the first reduces to zero and is skipped, and the second
    ''' reduces to (1,0,0).
    ''' </summary>
    Public Function TryResolvePerpendicularVector(
        _Axis As Vector3D,
        _Candidates As IEnumerable(Of Vector3D),
        ByRef _ResolvedVector As Vector3D,
        Optional _MinLengthSquared As Double = 0.000000000001) As Boolean

        ' The output is reset first, so every False return leaves a zero vector behind rather than
        ' the caller's old value.
        _ResolvedVector = New Vector3D()

        If _Candidates Is Nothing Then Return False

        ' A NaN, infinite or non-positive tolerance falls back to 1e-12. The same squared
        ' tolerance also rejects a near-zero axis.
        Dim toleranceSq As Double = If(Double.IsNaN(_MinLengthSquared) OrElse Double.IsInfinity(_MinLengthSquared) OrElse _MinLengthSquared <= 0R,
                                       0.000000000001,
                                       _MinLengthSquared)
        Dim axisLengthSq As Double = _Axis.LengthSquared

        If Double.IsNaN(axisLengthSq) OrElse Double.IsInfinity(axisLengthSq) OrElse axisLengthSq <= toleranceSq Then
            Return False
        End If

        ' Vector3D is a structure, so normalising this copy leaves the caller's axis untouched.
        Dim normalizedAxis As Vector3D = _Axis
        normalizedAxis.Normalize()

        For Each candidate In _Candidates
            Dim reduced As Vector3D = candidate - normalizedAxis * Vector3D.DotProduct(candidate, normalizedAxis)
            Dim reducedLengthSq As Double = reduced.LengthSquared

            If Double.IsNaN(reducedLengthSq) OrElse Double.IsInfinity(reducedLengthSq) OrElse reducedLengthSq <= toleranceSq Then
                Continue For
            End If

            reduced.Normalize()
            _ResolvedVector = reduced

            Return True
        Next

        Return False

    End Function

    ''' <summary>
    ''' Uses the first point only when both of its coordinates are non-zero, and otherwise
    ''' classifies the second point. Quadrants are numbered 1 to 4 counter-clockwise from +x+y, and
    ''' 0 means a point on an axis. For example, (0,5) with (-3,2) gives 2.
    ''' </summary>
    Public Function Get2DQuadrant(x1 As Decimal, y1 As Decimal, x2 As Decimal, y2 As Decimal) As Integer

        Dim x As Decimal
        Dim y As Decimal

        If x1 <> 0 AndAlso y1 <> 0 Then
            x = x1
            y = y1
        Else
            x = x2
            y = y2
        End If

        If x > 0 AndAlso y > 0 Then
            Get2DQuadrant = 1
        ElseIf x < 0 AndAlso y > 0 Then
            Get2DQuadrant = 2
        ElseIf x < 0 AndAlso y < 0 Then
            Get2DQuadrant = 3
        ElseIf x > 0 AndAlso y < 0 Then
            Get2DQuadrant = 4
        Else
            Get2DQuadrant = 0
        End If

    End Function

    ''' <summary>
    ''' Shoelace formula over the vertices in order, wrapping the last vertex back to the first, so
    ''' it works for any simple polygon and not only quads. For example, the unit square
    ''' (0,0),(1,0),(1,1),(0,1) sums to 2 and gives 1. The absolute value makes clockwise and
    ''' counter-clockwise input agree, and an empty list gives 0.
    ''' </summary>
    Public Function CalculateQuadArea(Points As List(Of Point)) As Decimal

        Dim Area As Decimal

        For K = 0 To Points.Count - 1
            If K = Points.Count - 1 Then
                Area += (Points(K).X * Points(0).Y) - (Points(K).Y * Points(0).X)
            Else
                Area += (Points(K).X * Points(K + 1).Y) - (Points(K).Y * Points(K + 1).X)
            End If
        Next

        Return Math.Abs(Area / 2)

    End Function

    ''' <summary>
    ''' Rotates RotatePoint about axes through CenterPoint, with angles in degrees through this
    ''' module's Sin and Cos. The order is fixed: YZAngle turns about X, then XZAngle turns about Y,
    ''' then XYAngle turns about Z. Because rotations do not commute, changing this order changes
    ''' the result. A zero angle skips its step.
    ''' </summary>
    Public Function Rotation_3D(
        CenterPoint As Vector3D,
        RotatePoint As Vector3D,
        Optional XYAngle As Decimal = 0,
        Optional YZAngle As Decimal = 0,
        Optional XZAngle As Decimal = 0) As Vector3D

        Dim ResVec As Vector3D = New Vector3D(RotatePoint.X, RotatePoint.Y, RotatePoint.Z)

        ' Trans Rotation
        If YZAngle <> 0 Then
            With ResVec
                ' Vector3D is a value type, so Temp holds the pre-rotation coordinates. Without
                ' it, the Z formula would read the Y value already overwritten a line above. The
                ' same holds for the other two steps.
                Dim Temp As Vector3D = ResVec
                Dim CosYZ As Decimal = Cos(YZAngle)
                Dim SinYZ As Decimal = Sin(YZAngle)
                .X = Temp.X
                .Y = CenterPoint.Y + CosYZ * (Temp.Y - CenterPoint.Y) - SinYZ * (Temp.Z - CenterPoint.Z)
                .Z = CenterPoint.Z + SinYZ * (Temp.Y - CenterPoint.Y) + CosYZ * (Temp.Z - CenterPoint.Z)
            End With
        End If

        ' Length Rotation
        If XZAngle <> 0 Then

            With ResVec
                Dim Temp As Vector3D = ResVec
                Dim CosXZ As Decimal = Cos(XZAngle)
                Dim SinXZ As Decimal = Sin(XZAngle)
                .X = CenterPoint.X + CosXZ * (Temp.X - CenterPoint.X) - SinXZ * (Temp.Z - CenterPoint.Z)
                .Y = Temp.Y
                .Z = CenterPoint.Z + SinXZ * (Temp.X - CenterPoint.X) + CosXZ * (Temp.Z - CenterPoint.Z)
            End With
        End If

        ' Stright Rotation
        If XYAngle <> 0 Then
            With ResVec
                Dim Temp As Vector3D = ResVec
                Dim CosXY As Decimal = Cos(XYAngle)
                Dim SinXY As Decimal = Sin(XYAngle)
                .X = CenterPoint.X + CosXY * (Temp.X - CenterPoint.X) - SinXY * (Temp.Y - CenterPoint.Y)
                .Y = CenterPoint.Y + SinXY * (Temp.X - CenterPoint.X) + CosXY * (Temp.Y - CenterPoint.Y)
                .Z = Temp.Z
            End With

        End If

        Return ResVec

    End Function

    ''' <summary>
    ''' Passes Z as the ignored-axis name and writes the intersection into a new node.
    ''' </summary>
    Public Function ComputeCrossPoint(ANode As Pat_Node, BNode As Pat_Node, CNode As Pat_Node, DNode As Pat_Node) As Pat_Node

        Dim Point As New Pat_Node

        ComputeCrossPoint(Point, ANode, BNode, CNode, DNode, Z)

        Return Point

    End Function
    ''' <summary>
    ''' Wraps the four points in nodes so the ByRef worker below can be reused, then converts the
    ''' result back to a Point3.
    ''' </summary>
    Public Function ComputeCrossPoint(APoint As Point3, BPoint As Point3, CPoint As Point3,
                                      DPoint As Point3, Optional _Ignore As String = "") As Point3

        Dim PtValue As New Pat_Node()

        ComputeCrossPoint(PtValue, New Pat_Node(APoint), New Pat_Node(BPoint), New Pat_Node(CPoint), New Pat_Node(DPoint), _Ignore)

        Return New Point3(PtValue, 1)

    End Function

    ''' <summary>
    ''' Finds where line CD meets the plane that contains AB and is perpendicular to plane ABC, so
    ''' for coplanar lines this is the AB/CD intersection. For example, A(0,0,0), B(2,0,0),
    ''' C(1,-1,0), D(1,1,0) give normal (0,0,-2) and in-plane vector (0,4,0). That makes Parameter3
    ''' 4 and t 8, so Param is 0.5 and the point is (1,0,0) with Ratio 0.5.
    ''' </summary>
    Public Sub ComputeCrossPoint(ByRef res_node As Pat_Node, ANode As Pat_Node, BNode As Pat_Node, CNode As Pat_Node, DNode As Pat_Node, Optional _Ignore As String = "")

        Dim Pax, Pay, Paz, Pbx, Pby, Pbz, Pcx, Pcy, Pcz, Pdx, Pdy, Pdz, x1x2, y1x2, z1x2, _
        Value1, Value2, value3, Parameter3, t As Decimal

        Dim Zero = decimal.Zero

        ' When _Ignore names an axis, that coordinate is zeroed on all four points. This projects
        ' onto a coordinate plane, and the result's coordinate on that axis comes out 0.
        Pax = If(_Ignore = PX, Zero, ANode.x) : PaY = If(_Ignore = PY, Zero, ANode.y) : PaZ = If(_Ignore = PZ, Zero, ANode.z)
        Pbx = If(_Ignore = PX, Zero, BNode.x) : PbY = If(_Ignore = PY, Zero, BNode.y) : PbZ = If(_Ignore = PZ, Zero, BNode.z)
        Pcx = If(_Ignore = PX, Zero, CNode.x) : PcY = If(_Ignore = PY, Zero, CNode.y) : PcZ = If(_Ignore = PZ, Zero, CNode.z)
        Pdx = If(_Ignore = PX, Zero, DNode.x) : PdY = If(_Ignore = PY, Zero, DNode.y) : PdZ = If(_Ignore = PZ, Zero, DNode.z)

        ' The normal of plane ABC, AB × AC.
        x1x2 = ((Pby - Pay) * (PcZ - PaZ)) - ((PbZ - PaZ) * (PcY - PaY)) '1
        y1x2 = ((PbZ - PaZ) * (Pcx - Pax)) - ((Pbx - Pax) * (PcZ - PaZ))
        z1x2 = ((Pbx - Pax) * (PcY - PaY)) - ((Pby - Pay) * (Pcx - Pax))

        ' AB × normal: a vector lying in plane ABC at right angles to AB.
        Value1 = (((PbY - PaY) * z1x2) - ((Pbz - PaZ) * y1x2)) ' 2
        Value2 = (((Pbz - PaZ) * x1x2) - ((Pbx - Pax) * z1x2))
        value3 = (((Pbx - Pax) * y1x2) - ((Pby - PaY) * x1x2))

        ' Parameter3 is V·(A−C), and t is V·(D−C). Their quotient is how far along C→D the point
        ' reaches the plane through A.
        Parameter3 = ((Pax * Value1) + (PaY * Value2) + (PaZ * value3)) _
                - ((Value1 * Pcx) + (Value2 * Pcy) + (value3 * PcZ)) ' 4
        t = ((Value1 * (Pdx - Pcx)) + (Value2 * (Pdy - Pcy)) + (value3 * (Pdz - PcZ))) ' 5

        ' t is zero when CD runs parallel to that plane, for example parallel to AB. The inputs go
        ' into the exception message.
        If t = Zero Then Throw New DivideByZeroException(String.Format(ComputeCrossPoint_f2, _Ignore, PAX, PAY, PAZ, PBX, PBY, PBZ, PCX, PCY, PCZ, PDX, PDY, PDZ, Parameter3, t))

        Dim Param = Parameter3 / t

        res_node.x = Math.Round(((Pdx - Pcx) * Param) + Pcx, 9) 'Cross Point X' Handled 9 decimal as minimum limit for length calculation of long Column or long member      w,r.t Black Book Page No:114/57
        res_node.y = Math.Round(((Pdy - Pcy) * Param) + Pcy, 9) 'Cross Point Y' Handled 9 decimal as minimum limit for length calculation of long Column or long member      w,r.t Black Book Page No:114/57
        res_node.z = Math.Round(((Pdz - PcZ) * Param) + PcZ, 9) 'Cross Point Z' Handled 9 decimal as minimum limit for length calculation of long Column or long member      w,r.t Black Book Page No:114/57

        ' Ratio is the unsigned distance from A to the crossing divided by |AB|. It is measured on
        ' the possibly-zeroed coordinates, and it exceeds 1 beyond B.
        res_node.Ratio = (Math.Sqrt(Math.Pow(CDbl(res_node.x - Pax), 2) + Math.Pow(CDbl(res_node.y - Pay), 2) _
            + Math.Pow(CDbl(res_node.z - PaZ), 2)) / Math.Sqrt(Math.Pow(CDbl(Pbx - Pax), 2) _
            + Math.Pow(CDbl(Pby - Pay), 2) + Math.Pow(CDbl(Pbz - PaZ), 2)))

    End Sub

    ''' <summary>
    ''' Finds the point on line AB whose coordinate named by RefName equals RefNode's, and returns
    ''' the interpolation parameter as Ratio. If RefName matches none of PX, PY or PZ, Param stays 0
    ''' and the result is A. Equal A and B values on the chosen axis make the Decimal division
    ''' throw.
    ''' </summary>
    Public Sub ComputeRefPoint(ByRef res_node As Pat_Node, ANode As Pat_Node, BNode As Pat_Node, _
                               RefNode As Pat_Node, RefName As String)
        Dim Param As Decimal
        If RefName = PX Then
            Param = (RefNode.x - ANode.x) / (BNode.x - ANode.x)
        ElseIf RefName = PY Then
            Param = (RefNode.y - ANode.y) / (BNode.y - ANode.y)
        ElseIf RefName = PZ Then
            Param = (RefNode.z - ANode.z) / (BNode.z - ANode.z)
        End If
        res_node.x = Math.Round(ANode.x + (Param * (BNode.x - ANode.x)), 9)
        res_node.y = Math.Round(ANode.y + (Param * (BNode.y - ANode.y)), 9)
        res_node.z = Math.Round(ANode.z + (Param * (BNode.z - ANode.z)), 9)

        res_node.Ratio = Param

    End Sub

    ''' <summary>
    ''' Each LinePoint overload only unpacks its endpoints for CalculateLinePoint.
    ''' </summary>
    Public Function LinePoint(
        ANode As Pat_Node,
        BNode As Pat_Node,
        x As Decimal, y As Decimal, z As Decimal, _Get As String,
        Optional _Known As String = "") As Decimal

        Return CalculateLinePoint(ANode.x, ANode.y, ANode.z, BNode.x, BNode.y, BNode.z, x, y, z, _Get, _Known)

    End Function
    Public Function LinePoint(APoint As Point3, BPoint As Point3, x As Decimal, y As Decimal, z As Decimal, _Get As String,
                              Optional _Known As String = "") As Decimal

        Return CalculateLinePoint(APoint.x, APoint.y, APoint.z, BPoint.x, BPoint.y, BPoint.z, x, y, z, _Get, _Known)

    End Function

    ''' <summary>
    ''' Solves one coordinate of the line through A and B from another known coordinate by similar
    ''' triangles. When _Known is not the one handled, X is taken from y, Y from z and Z from x. For
    ''' example, A(0,0,0), B(2,4,6), asking for PX with y = 2 gives 2·2/4 = 1. An unmatched _Get
    ''' falls through and returns 0.
    ''' </summary>
    Private Function CalculateLinePoint(Ax As Decimal, Ay As Decimal, Az As Decimal,
                                        bx As Decimal, By As Decimal, Bz As Decimal,
                                        x As Decimal, y As Decimal, z As Decimal, _Get As String,
                                        Optional _Known As String = "") As Decimal

        If _Get = PX Then
            If _Known = PZ Then
                Return (((z - Az) * (bx - Ax)) / (Bz - Az)) + Ax
            Else
                Return (((y - Ay) * (bx - Ax)) / (BY - Ay)) + Ax
            End If

        ElseIf _Get = PY Then
            If _Known = PX Then
                Return (((x - Ax) * (By - Ay)) / (bx - Ax)) + Ay
            Else
                Return (((z - Az) * (By - Ay)) / (Bz - Az)) + Ay
            End If

        ElseIf _Get = PZ Then
            If _Known = PY Then
                Return (((y - Ay) * (Bz - Az)) / (By - Ay)) + Az
            Else
                Return (((x - Ax) * (Bz - Az)) / (bx - Ax)) + Az
            End If
        End If

    End Function

    ''' <summary>
    ''' Offsets the segment midpoint by d along the direction of (P1−P2) turned 90°
    ''' counter-clockwise. For example, (0,0) and (2,0) with d = 1 give midpoint (1,0),
    ''' perpendicular (0,−1) and result (1,−1). A negative d goes to the other side.
    ''' </summary>
    Public Function Get_Perpendicular_Point_From_MidPoint_Of_Line(ByVal x1 As Decimal, ByVal y1 As Decimal, ByVal x2 As Decimal, ByVal y2 As Decimal, ByVal d As Decimal) As Point

        Dim p1 As New Point(CDec((x1 + x2) / 2), CDec((y1 + y2) / 2))
        Dim vec As System.Windows.Point
        vec.X = x1 - x2
        vec.Y = y1 - y2

        Dim perp As New System.Windows.Point(-vec.Y, vec.X)

        Dim mag As Double = Math.Sqrt(perp.X * perp.X + perp.Y * perp.Y)
        perp.X = perp.X / mag
        perp.Y = perp.Y / mag

        Dim p2 As New Point(p1.X + d * perp.X, p1.Y + d * perp.Y)
        Return p2

    End Function

    ''' <summary>
    ''' Drops a perpendicular from (x3,y3) to the line, then walks d from (x3,y3) toward that foot.
    ''' rd receives |distance to foot − d|.
    ''' </summary>
    Public Function Perpendicular_Point_at_Distance_from_2D_Line(ByVal x1 As Decimal, ByVal y1 As Decimal,
                                                                 ByVal x2 As Decimal, ByVal y2 As Decimal, ByVal x3 As Decimal,
                                                                 ByVal y3 As Decimal, ByVal d As Decimal, Optional ByRef rd As Decimal = 0) As Point

        Dim Point As Point = Perpendicular_Point_On_2D_Line_From_Given_Point(x1, y1, x2, y2, x3, y3)

        Return Point_Along_the_2D_Line(x3, y3, CType(Point.X, Decimal), CType(Point.Y, Decimal), d, rd)

    End Function

    Public Function Perpendicular_Point_On_2D_Line_From_Given_Point(ByVal x1 As Decimal, ByVal y1 As Decimal,
                                                                    ByVal x2 As Decimal, ByVal y2 As Decimal, ByVal x3 As Decimal,
                                                                    ByVal y3 As Decimal) As Point

        ' K is the 2D cross product over the squared length. Subtracting K times the rotated
        ' direction moves the point onto the line. For example, line (0,0)-(2,0) and point (1,3)
        ' give K = −1.5 and foot (1,0).
        Dim K As Decimal = CDec(((y2 - y1) * (x3 - x1) - (x2 - x1) * (y3 - y1)) / (((y2 - y1) ^ 2) + ((x2 - x1) ^ 2)))
        Return New Point(x3 - (K * (y2 - y1)), y3 + (K * (x2 - x1)))

    End Function
    ''' <summary>
    ''' Replaces (x3,y3,z3) with its perpendicular foot on the line through points 1 and 2, where t
    ''' = (P3−P1)·L / |L|². For example, line (0,0,0)-(10,0,0) and point (4,5,6) give t = 0.4 and
    ''' (4,0,0). A line shorter than 1e-6 leaves the ByRef values untouched.
    ''' </summary>
    Public Sub Perpendicular_Point_On_3D_Line_From_Given_Point(x1 As Decimal, y1 As Decimal, z1 As Decimal, x2 As Decimal, y2 As Decimal, z2 As Decimal, ByRef x3 As Decimal, ByRef y3 As Decimal, ByRef z3 As Decimal)

        Dim lx As Double = x2 - x1
        Dim ly As Double = y2 - y1
        Dim lz As Double = z2 - z1

        Dim dx As Double = lx * (x1 - x3) + ly * (y1 - y3) + lz * (z1 - z3)

        Dim d As Double = lx * lx + ly * ly + lz * lz
        If ((d <= 0.000000000001)) Then
            Return
        End If

        Dim t As Double = -dx / d
        x3 = x1 + t * lx
        y3 = y1 + t * ly
        z3 = z1 + t * lz

    End Sub

    ''' <summary>
    ''' Linear interpolation from point 1 toward point 2 with ratio d / length, so a d longer than
    ''' the segment extrapolates past point 2. Coincident points give ratio 0, return point 1 and
    ''' set rd to |d|. rd is the remaining length |length − d|.
    ''' </summary>
    Public Function Point_Along_the_2D_Line(ByVal x1 As Decimal, ByVal y1 As Decimal, ByVal x2 As Decimal,
                                            ByVal y2 As Decimal, ByVal d As Decimal, Optional ByRef rd As Decimal = 0, Optional ByRef ratio As Decimal = 0) As Point

        Dim RLen As Decimal = Math.Sqrt(Math.Pow(CDbl(x1 - x2), 2) + Math.Pow(CDbl(y1 - y2), 2))
        ratio = If(RLen = 0, 0, d / RLen)
        rd = Math.Abs(RLen - d)
        Return New Point(((1 - ratio) * x1) + (ratio * x2), ((1 - ratio) * y1) + (ratio * y2))
    End Function

    Public Function Point_Along_the_3D_Line(ByVal StartPoint As Point3, ByVal EndPoint As Point3,
                                            ByVal d As Decimal, _IsStartSide As Boolean) As Point3

        Return Point_Along_the_3D_Line(StartPoint.x, StartPoint.y, StartPoint.z, EndPoint.x, EndPoint.y, EndPoint.z, d, _IsStartSide)

    End Function

    ''' <summary>
    ''' Moves d from the first point along the unit direction toward the second. _IsStartSide flips
    ''' the sign, so the point lands beyond the first point, away from the second.
    ''' </summary>
    Public Function Point_Along_the_3D_Line(ByVal x1 As Decimal, ByVal y1 As Decimal, ByVal z1 As Decimal, ByVal x2 As Decimal,
                                            ByVal y2 As Decimal, ByVal z2 As Decimal, ByVal d As Decimal, _IsStartSide As Boolean) As Point3

        Dim UnitVector As New Vector3D(x2 - x1, y2 - y1, z2 - z1)

        UnitVector.Normalize()

        Dim n As Integer = If(_IsStartSide, -1, 1)

        Return New Point3(x1 + (n * d * UnitVector.X), y1 + (n * d * UnitVector.Y), z1 + (n * d * UnitVector.Z), Z)

    End Function

    ''' <summary>
    ''' Shifts both endpoints by the same vector of length distance, keeping the segment parallel to
    ''' itself. The offset is (−DifZ, 0, DifX) for the transverse case and (0, −DifZ, DifY)
    ''' otherwise. Each has a zero dot product with the segment direction. For example, a segment
    ''' along +Z of length 10 in the transverse case moves by (−distance, 0, 0).
    ''' </summary>
    Public Sub Points_Perpendicular_To_3D_Line(ByRef StartPoint As Point3, ByRef EndPoint As Point3,
                                               ByVal distance As Decimal, _IsTranDirection As Boolean)

        Dim DifX As Decimal = EndPoint.x - StartPoint.x
        Dim DifY As Decimal = EndPoint.y - StartPoint.y
        Dim DifZ As Decimal = EndPoint.z - StartPoint.z

        Dim X As Decimal, Y As Decimal, Z As Decimal

        If _IsTranDirection Then X = -DifZ Else Y = -DifZ


        If _IsTranDirection Then Z = DifX Else Z = DifY

        Dim Length As Double = Math.Sqrt(X * X + Y * Y + Z * Z)

        X /= Length
        Y /= Length
        Z /= Length

        X *= distance
        Y *= distance
        Z *= distance

        StartPoint.x += X
        StartPoint.y += Y
        StartPoint.z += Z

        EndPoint.x += X
        EndPoint.y += Y
        EndPoint.z += Z


    End Sub

    ''' <summary>
    ''' Returns radians in [0, π/2]: atan of |Δz| over the horizontal distance. A vertical pair
    ''' divides by zero in Double, giving infinity and therefore π/2.
    ''' </summary>
    Public Function GetAngleWithHorizontal(ByVal Point1 As Pat_Node, ByVal Point2 As Pat_Node) As Decimal

        Return Math.Atan(Math.Abs((Point1.z - Point2.z) / Math.Sqrt(Math.Pow(CDbl(Point1.x - Point2.x), 2) + Math.Pow(CDbl(Point1.y - Point2.y), 2))))

    End Function

    ''' <summary>
    ''' Produces two radian angles that turn the direction onto +Z: first about Z by _XYAngle2, then
    ''' about Y by _XZAngle2, using RotateZ and RotateY below. The ByRef vector is not modified, and
    ''' the rotated copy is discarded. For example, (1,1,0) gives −π/4, which moves it to (√2,0,0),
    ''' and then π/2.
    ''' </summary>
    Public Sub ComputeMemberAlignmentAngles(ByRef _Member_Dir_UnitVector As Vector3D,
                                            ByRef _XYAngle2 As Decimal, ByRef _XZAngle2 As Decimal)

        ' Guard clause
        If _Member_Dir_UnitVector.Length = 0 Then
            _XYAngle2 = 0
            _XZAngle2 = 0
            Return
        End If

        Dim v As Vector3D = _Member_Dir_UnitVector
        Dim eps As Double = 0.000000000001

        ' Step 1: Rotate about Z until v.Y ≈ 0
        Dim yzAngle As Double
        If Math.Abs(v.X) < eps AndAlso Math.Abs(v.Y) < eps Then
            yzAngle = 0
        Else
            yzAngle = Math.Atan2(v.Y, v.X)
        End If

        ' Rotating by the negated atan2 puts the vector in the XZ plane with a non-negative X.
        _XYAngle2 = -yzAngle
        v = RotateZ(v, _XYAngle2)

        ' Step 2: Rotate about Y until v.X ≈ 0
        If Math.Abs(v.X) < eps AndAlso Math.Abs(v.Z) < eps Then
            _XZAngle2 = 0
        Else
            ' With RotateY's sign convention, atan2(x, z) makes the new X equal x·z/r − z·x/r = 0
            ' and the new Z equal r.
            _XZAngle2 = Math.Atan2(v.X, v.Z)
        End If

        v = RotateY(v, _XZAngle2)

        ' Normalize
        v.Normalize()

    End Sub

    ''' <summary>
    ''' Counter-clockwise rotation about Z by ang radians; Z passes through unchanged.
    ''' </summary>
    Public Function RotateZ(ByVal v As Vector3D, ByVal ang As Double) As Vector3D

        Dim c As Double = Math.Cos(ang)
        Dim s As Double = Math.Sin(ang)
        Return New Vector3D(v.X * c - v.Y * s, v.X * s + v.Y * c, v.Z)

    End Function

    ''' <summary>
    ''' A positive ang turns +X toward +Z, the reverse of the right-hand rule about Y.
    ''' ComputeMemberAlignmentAngles relies on this sign.
    ''' </summary>
    Public Function RotateY(ByVal v As Vector3D, ByVal ang As Double) As Vector3D

        Dim c As Double = Math.Cos(ang)
        Dim s As Double = Math.Sin(ang)

        Return New Vector3D(v.X * c - v.Z * s, v.Y, v.X * s + v.Z * c)

    End Function

    ''' <summary>
    ''' Angle in radians at CommonNode between the leg, pointing to its far node, and the diagonal,
    ''' pointing to its far node. LegP1 is always the common node. For example, leg (0,0,0)-(0,0,10)
    ''' with diagonal far node (5,0,5), IsTrans and 2D, gives cos = 50/70.71, which is π/4.
    ''' </summary>
    Public Function CalculateLegDiaAngle(LegMem As Pat_Member, DiaMem As Pat_Member,
                                         CommonNode As Pat_Node, Is3D As Boolean, Optional IsTrans As Boolean = True) As Decimal

        Dim LegP1, LegP2, SupP As Point3

        ' Uses reference identity, so CommonNode must be the very object held by the member.
        If LegMem.StartNode Is CommonNode Then
            LegP1 = New Point3(LegMem.StartNode, 1)
            LegP2 = New Point3(LegMem.EndNode, 1)
        Else
            LegP1 = New Point3(LegMem.EndNode, 1)
            LegP2 = New Point3(LegMem.StartNode, 1)
        End If

        ' Without a diagonal, the reference point is the leg's far node mirrored across x = 0
        ' (IsTrans) or y = 0.
        If DiaMem Is Nothing Then
            If IsTrans Then
                SupP = New Point3(-LegP2.x, LegP2.y, LegP2.z, Z)
            Else
                SupP = New Point3(LegP2.x, -LegP2.y, LegP2.z, Z)
            End If
        ElseIf DiaMem.StartNode.Name = LegP1.Name Then
            SupP = New Point3(DiaMem.EndNode, 1)
        Else
            SupP = New Point3(DiaMem.StartNode, 1)
        End If

        Dim ax, ay, bx, by As Decimal
        ' When Is3D is False, the off-plane component is zeroed: y in the transverse case, x
        ' otherwise. The angle is then measured in the XZ or YZ plane.
        If IsTrans Then
            ax = LegP2.x - LegP1.x
            ay = If(Is3D, LegP2.y - LegP1.y, 0)
            bx = SupP.x - LegP1.x
            by = If(Is3D, SupP.y - LegP1.y, 0)
        Else
            ax = If(Is3D, LegP2.x - LegP1.x, 0)
            ay = LegP2.y - LegP1.y
            bx = If(Is3D, SupP.x - LegP1.x, 0)
            by = SupP.y - LegP1.y
        End If

        Dim az = LegP2.z - LegP1.z
        Dim bz = SupP.z - LegP1.z

        Return Math.Acos((ax * bx + ay * by + az * bz) / Math.Sqrt((ax * ax + ay * ay + az * az) * (bx * bx + by * by + bz * bz)))

    End Function

    ''' <summary>
    ''' Builds the plane through three nodes as normal (a,b,c) = (P2−P1) × (P3−P1) with d = n·P1,
    ''' then solves for the one coordinate left as Nothing. For example, (0,0,5), (1,0,5), (0,1,5)
    ''' give (0,0,1) and d = 5, so z = 5.
    ''' </summary>
    Public Function Find_Node_Position_In_a_Given_Plane(point1 As Pat_Node, point2 As Pat_Node,
                                                         point3 As Pat_Node, _
                                                         Optional x As Decimal? = Nothing, _
                                                         Optional y As Decimal? = Nothing, _
                                                         Optional z As Decimal? = Nothing) As Decimal

        ' point 1
        Dim px1 = point1.x
        Dim py1 = point1.y
        Dim pz1 = point1.z

        ' point 2
        Dim px2 = point2.x
        Dim py2 = point2.y
        Dim pz2 = point2.z

        ' point 3
        Dim px3 = point3.x
        Dim py3 = point3.y
        Dim pz3 = point3.z

        Dim a As Decimal = ((py2 - py1) * (pz3 - pz1)) - ((pz2 - pz1) * (py3 - py1))
        Dim b As Decimal = ((pz2 - pz1) * (px3 - px1)) - ((px2 - px1) * (pz3 - pz1))
        Dim c As Decimal = ((px2 - px1) * (py3 - py1)) - ((py2 - py1) * (px3 - px1))
        Dim d As Decimal = (px1 * a) + (py1 * b) + (pz1 * c)

        Return SolvePlaneCoordinate(a, b, c, d, x, y, z)

    End Function

    ''' <summary>
    ''' The normal need not be unit length, because d is built from the same components.
    ''' </summary>
    Public Function Find_Node_Position_In_a_Given_Plane(planePoint As Point3,
                                                         planeNormal As Vector3D,
                                                         Optional x As Decimal? = Nothing, _
                                                         Optional y As Decimal? = Nothing, _
                                                         Optional z As Decimal? = Nothing) As Decimal

        Dim a As Decimal = planeNormal.X
        Dim b As Decimal = planeNormal.Y
        Dim c As Decimal = planeNormal.Z
        Dim d As Decimal = a * planePoint.x + b * planePoint.y + c * planePoint.z

        Return SolvePlaneCoordinate(a, b, c, d, x, y, z)

    End Function

    ''' <summary>
    ''' The first coordinate without a value is solved from the other two, which must both be given.
    ''' When all three are given, the result is 0.
    ''' </summary>
    Private Function SolvePlaneCoordinate(a As Decimal, b As Decimal, c As Decimal,
                                          d As Decimal, Optional x As Decimal? = Nothing,
                                          Optional y As Decimal? = Nothing,
                                          Optional z As Decimal? = Nothing) As Decimal

        If Not x.HasValue Then
            Return (d - b * y - c * z) / a
        ElseIf Not y.HasValue Then
            Return (d - c * z - a * x) / b
        ElseIf Not z.HasValue Then
            Return (d - a * x - b * y) / c
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Tests whether (Da,Db,Dc,Dd) is a scalar multiple of (a,b,c,d), as two equations for the same
    ''' plane would be. The multiplier comes from the first pair where both values are non-zero. For
    ''' example, (1,2,3,4) against (2,4,6,8) gives 2 and True. If no pair qualifies, the multiplier
    ''' stays 0 and only near-zero D values can pass.
    ''' </summary>
    Public Function CheckValuesAreSame(a As Decimal?, b As Decimal?, c As Decimal?, d As Decimal?,
                                       Da As Decimal?, Db As Decimal?, Dc As Decimal?, Dd As Decimal?) As Boolean

        Dim multiplier As Decimal

        If Da <> 0 AndAlso a <> 0 Then
            multiplier = Da / a
        ElseIf Db <> 0 AndAlso b <> 0 Then
            multiplier = Db / b
        ElseIf Dc <> 0 AndAlso c <> 0 Then
            multiplier = Dc / c
        ElseIf Dd <> 0 AndAlso d <> 0 Then
            multiplier = Dd / d
        End If

        Return EqualApprox(Da.Value, a * multiplier) And EqualApprox(Db.Value, b * multiplier) And
            EqualApprox(Dc.Value, c * multiplier) And EqualApprox(Dd.Value, d * multiplier)

    End Function

    ''' <summary>
    ''' Finds the first outermost BracketOpen…BracketClose group, reduces its contents to a number,
    ''' and replaces every identical occurrence of that group in the string. It then rescans from
    ''' where the group began. Once no closing bracket remains, the flat rest goes to ComputeValue.
    ''' </summary>
    Public Function RemoveBracketsAndCalculate(inputString As String) As Decimal

        Dim s As Integer
        Do While s < inputString.Length
            Dim openingBracketsCount As Integer = 0
            Dim startIndex As Integer = -1
            Do
                ' This scan counts every opener up to the first BracketClose. The next loop can
                ' then consume closers until the count is balanced.
                If inputString(s) = BracketOpen Then
                    If startIndex = -1 Then startIndex = s
                    openingBracketsCount += 1
                End If
                s += 1
                ' Reaching the end without a closer means no bracket group is left.
                If s = inputString.Length Then Exit Do
            Loop Until inputString(s) = BracketClose
            ' All brackets are closed.
            If s = inputString.Length Then Exit Do
            ' Remove opening and closing brackets.
            Do
                If inputString(s) = BracketOpen Then openingBracketsCount += 1
                If inputString(s) = BracketClose Then openingBracketsCount -= 1
                s += 1
            Loop While openingBracketsCount <> 0
            ' "s" is now the index of the char after the last closing bracket.
            Dim value As String = inputString.Substring(startIndex + 1, s - 2 - startIndex)

            ' Check if there is a nested value in subexpression
            If InStr(value, BracketOpen) Then
                ' Contents that still hold brackets are reduced recursively first. The returned
                ' Decimal becomes text before ComputeValue parses it.
                Dim nestedValue As String = RemoveBracketsAndCalculate(value)
                inputString = inputString.Replace(BracketOpen & value & BracketClose, ComputeValue(nestedValue))
            Else
                inputString = inputString.Replace(BracketOpen & value & BracketClose, ComputeValue(value))
            End If

            ' Make sure to not skip so may characters because the string changes.
            s -= s - startIndex
        Loop
        Return ComputeValue(inputString)
    End Function

    ''' <summary>
    ''' Handles one operator kind per string, checked in the order Divide, Multiply, Add, Sub_, so a
    ''' mixed string is split on the first kind found. Division uses the first two pieces, while
    ''' multiplication and addition fold over every piece.
    ''' </summary>
    Public Function ComputeValue(strExpr As String) As Decimal

        If InStr(strExpr, Divide) Then
            ' This part should handle both positive and negative division
            Dim FD As Decimal = CDec(Split(strExpr, Divide)(0))   ' First value (dividend)
            Dim SD As Decimal = CDec(Split(strExpr, Divide)(1))   ' Second value (divisor)
            Return FD / SD
        ElseIf InStr(strExpr, Multiply) Then
            ' Multiply logic handles both positive and negative values
            Dim PV As Decimal = 1
            Dim Values(Split(strExpr, Multiply).Length - 1) As Decimal
            For i = 0 To Values.Length - 1
                Values(i) = CDbl(Split(strExpr, Multiply)(i))
                PV *= Values(i)
            Next
            Return PV
        ElseIf InStr(strExpr, Add) Then
            ' Add logic handles both positive and negative values
            Dim PV As Decimal = 0
            Dim Values(Split(strExpr, Add).Length - 1) As Decimal
            For i = 0 To Values.Length - 1
                Values(i) = CDbl(Split(strExpr, Add)(i))
                PV += Values(i)
            Next
            Return PV
        ElseIf InStr(strExpr, Sub_) Then
            ' This part should handle both positive and negative subtraction
            If Split(strExpr, Sub_)(0) = "" Then
                Dim Parts() As String = Split(strExpr, Sub_)
                Return -CDec(Parts(1)) - If(Parts.Length > 2, CDec(Parts(2)), 0D)
            Else
                Dim FD As Decimal = CDec(Split(strExpr, Sub_)(0))  ' First value (minuend)
                Dim SD As Decimal = CDec(Split(strExpr, Sub_)(1))  ' Second value (subtrahend)
                Return FD - SD
            End If
        Else
            Return CDbl(strExpr)  ' Return the value directly
        End If
    End Function

    ''' <summary>
    ''' atan2 converted to degrees and folded into [−90, 90], so a direction and its reverse report
    ''' the same slope. For example, (y=1, x=−1) gives 135, which becomes −45, matching (−1, 1).
    ''' </summary>
    Public Function GetSlopeAngleDegrees(y_Cordinate As Double,
                                         x_Cordinate As Double) As Double

        Dim result As Double = ToDeg(Math.Atan2(y_Cordinate, x_Cordinate))

        If result > 90.0 Then
            result -= 180.0
        ElseIf result < -90.0 Then
            result += 180.0
        End If

        Return result

    End Function

    ''' <summary>
    ''' Mod keeps the sign of the dividend, so negative odd numbers give −1, which is still
    ''' non-zero.
    ''' </summary>
    Public Function IsEven(ByVal Number As Integer) As Boolean

        Return (Number Mod 2) = 0

    End Function

    Public Function ToRad(ByVal Value As Double) As Double

        Return Value * Math.PI / 180

    End Function

    ''' <summary>
    ''' Math.PI is a Double, so this Decimal overload computes in Double and converts the result
    ''' back.
    ''' </summary>
    Public Function ToRad(ByVal Value As Decimal) As Decimal

        Return Value * Math.PI / 180

    End Function

    Public Function ToDeg(ByVal Value As Double) As Double

        Return Value * 180 / Math.PI

    End Function

    Public Function ToDeg(ByVal Value As Decimal) As Decimal

        Return Value * 180 / Math.PI

    End Function

    ''' <summary>
    ''' Sin and Cos take degrees; Rotation_3D relies on that.
    ''' </summary>
    Public Function Sin(_Angle As Decimal) As Decimal

        Return Math.Sin(ToRad(_Angle))

    End Function

    Public Function Cos(_Angle As Decimal) As Decimal

        Return Math.Cos(ToRad(_Angle))

    End Function

    ''' <summary>
    ''' Decimal keeps trailing scale, so 2.500 prints differently from 2.5. The string round trip
    ''' drops that scale. The check for DC keeps whole numbers such as 100 from losing their zeros,
    ''' and 1.000 becomes "1." and then 1.
    ''' </summary>
    Public Function RemoveTrailingZeroes(num As Decimal) As Decimal

        Dim valueStr As String = num.ToString()
        If valueStr.Contains(DC) Then
            valueStr = valueStr.TrimEnd("0"c)
            valueStr = valueStr.TrimEnd("."c)
        End If

        Return CDec(valueStr)
    End Function

#End Region

End Module
