''' <summary>
''' Computes the bottom and top widths, in two horizontal directions, and the elevations for one
''' height slice of a linearly tapering structure. It then derives face normals and in-plane slope
''' vectors from that slice's corner points. The constructor fills the six width and elevation
''' properties first, because the corner points built from them feed GetRoofVectors, which stores
''' its results in the public vector fields. Clone copies every member, and the vector structures
''' are copied by value.
''' </summary>
Public Class Pat_Structure
    Public Property BWT As Double
    Public Property BWL As Double
    Public Property BElev As Double
    Public Property TElev As Double
    Public Property TWT As Double
    Public Property TWL As Double
    Public Function Clone() As Pat_Structure
        Return Me.MemberwiseClone()
    End Function

    Public Sub New(_Sbwt As Double, _Sbwl As Double, _Stwt As Double, _Stwl As Double,
        _Sheight As Double, _Pheight As Double, _cumulativeheight As Double, _totalheight As Double,
        Optional prev_width As Double = 0, Optional prev_widthY As Double = 0, Optional _IsExtensions As Boolean = False)
        ' In extension mode the slice starts from the previous widths and continues the same taper
        ' rate, so BWT = TWT − (_Sbwt − _Stwt)·_Pheight/_Sheight. For example, base 10, top 4,
        ' height 30, previous width 6 and slice height 5 give t = 25 and BWT = 5.
        If _IsExtensions = True Then
            TWT = prev_width
            TWL = prev_widthY
            TElev = _cumulativeheight
            BElev = _Pheight + _cumulativeheight
            Dim t As Double = _Sheight - ((TWT - _Stwt) * _Sheight / (_Sbwt - _Stwt))
            t += _Pheight
            Dim s As Double = _Sheight - ((TWL - _Stwl) * _Sheight / (_Sbwl - _Stwl))
            s += _Pheight
            ' When the base and top widths are equal, the division above yields Infinity or NaN,
            ' so the width is carried over unchanged.
            If Double.IsInfinity(t) = True Or Double.IsNaN(t) = True Then
                BWT = TWT
            Else
                BWT = _Stwt + ((_Sbwt - _Stwt) * (_Sheight - t)) / _Sheight
            End If

            If Double.IsInfinity(s) = True Or Double.IsNaN(s) = True Then
                BWL = TWL
            Else
                BWL = _Stwl + ((_Sbwl - _Stwl) * (_Sheight - s)) / _Sheight
            End If
        Else
            ' Otherwise widths are interpolated linearly from the base width at height 0 to the
            ' top width at _Sheight. For example, widths 10 and 4 over height 30, with cumulative
            ' height 15 and slice height 5, give BWT 7 and TWT 6.
            BWT = _Stwt + ((_Sbwt - _Stwt) * (_Sheight - _cumulativeheight) / (_Sheight))
            BWL = _Stwl + ((_Sbwl - _Stwl) * (_Sheight - _cumulativeheight) / (_Sheight))
            BElev = _totalheight
            TElev = BElev + _Pheight
            TWT = _Stwt + ((_Sbwt - _Stwt) * (_Sheight - (_cumulativeheight + _Pheight)) / (_Sheight))
            TWL = _Stwl + ((_Sbwl - _Stwl) * (_Sheight - (_cumulativeheight + _Pheight)) / (_Sheight))
        End If

        Dim BL As System.Windows.Media.Media3D.Vector3D
        Dim BR As System.Windows.Media.Media3D.Vector3D
        Dim TL As System.Windows.Media.Media3D.Vector3D
        Dim TR As System.Windows.Media.Media3D.Vector3D
        ' V0 is the (−x,−y) bottom corner, V1 is the matching top corner, V2 is the (+x,−y) bottom
        ' corner and V3 is the (−x,+y) bottom corner. A zero-height slice uses the whole
        ' structure's dimensions instead.
        If _Pheight = 0 Then
            BL = New System.Windows.Media.Media3D.Vector3D(-_Sbwt / 2, -_Sbwl / 2, _totalheight)
            BR = New System.Windows.Media.Media3D.Vector3D(-_Stwt / 2, -_Stwl / 2, _totalheight + _Sheight)
            TL = New System.Windows.Media.Media3D.Vector3D(_Sbwt / 2, -_Sbwl / 2, _totalheight)
            TR = New System.Windows.Media.Media3D.Vector3D(-_Sbwt / 2, _Sbwl / 2, _totalheight)
        Else
            BL = New System.Windows.Media.Media3D.Vector3D(-BWT / 2, -BWL / 2, BElev)
            BR = New System.Windows.Media.Media3D.Vector3D(-TWT / 2, -TWL / 2, TElev)
            TL = New System.Windows.Media.Media3D.Vector3D(BWT / 2, -BWL / 2, BElev)
            TR = New System.Windows.Media.Media3D.Vector3D(-BWT / 2, BWL / 2, BElev)
        End If
        GetRoofVectors(BL, BR, TL, TR)
    End Sub

    Private Sub GetRoofVectors(V0 As System.Windows.Media.Media3D.Vector3D, V1 As System.Windows.Media.Media3D.Vector3D, V2 As System.Windows.Media.Media3D.Vector3D, V3 As System.Windows.Media.Media3D.Vector3D)
        'Transverse Plane: CHECK CLOCKWISE/ANTI CLOCKWISE https://stackoverflow.com/questions/18151155/get-a-normal-vector-from-3-points
        SlopeRefPoint = New System.Windows.Media.Media3D.Vector3D(V0.X, V0.Y, V0.Z)
        ' The cross product (V1−V0)×(V2−V0) gives the normal of the face lying at −y and spanning
        ' the x direction.
        Dim n_x As Decimal = (V1.Y - V0.Y) * (V2.Z - V0.Z) - (V1.Z - V0.Z) * (V2.Y - V0.Y)
        Dim n_y As Decimal = (V1.Z - V0.Z) * (V2.X - V0.X) - (V1.X - V0.X) * (V2.Z - V0.Z)
        Dim n_z As Decimal = (V1.X - V0.X) * (V2.Y - V0.Y) - (V1.Y - V0.Y) * (V2.X - V0.X)
        ' Flipping the normal so that its dot product with V0 is not positive makes it point
        ' toward the side of the plane that contains the origin.
        If CDec((V0.X * n_x) + (V0.Y * n_y) + (V0.Z * n_z)) > 0 Then
            n_x *= -1
            n_y *= -1
            n_z *= -1
        End If
        T_OrthoVector = New System.Windows.Media.Media3D.Vector3D(n_x, n_y, n_z) 'On the example code
        ' Normalize changes the stored value here because these are fields; called on a property,
        ' it would change only a copy.
        T_OrthoVector.Normalize()

        ' The dot product with the normal is n_x² + (n_z − n_x²) − n_z = 0, so this vector lies in
        ' the face and has a downward z; it needs n_y to be nonzero.
        T_PlaneVector = New System.Windows.Media.Media3D.Vector3D(n_x, ((n_z - (n_x ^ 2)) / n_y), -1)
        T_PlaneVector.Normalize()

        'Linear Plane: CHECK CLOCKWISE/ANTI CLOCKWISE
        n_x = (V1.Y - V0.Y) * (V3.Z - V0.Z) - (V1.Z - V0.Z) * (V3.Y - V0.Y)
        n_y = (V1.Z - V0.Z) * (V3.X - V0.X) - (V1.X - V0.X) * (V3.Z - V0.Z)
        n_z = (V1.X - V0.X) * (V3.Y - V0.Y) - (V1.Y - V0.Y) * (V3.X - V0.X)
        ' The same steps are repeated for the face lying at −x, using V3 in place of V2.
        If CDec((V0.X * n_x) + (V0.Y * n_y) + (V0.Z * n_z)) > 0 Then
            n_x *= -1
            n_y *= -1
            n_z *= -1
        End If
        L_OrthoVector = New System.Windows.Media.Media3D.Vector3D(n_x, n_y, n_z) 'On the example code
        L_OrthoVector.Normalize()

        ' The dot product with the normal is (n_z − n_y²) + n_y² − n_z = 0, so this vector lies in
        ' the face; here n_x must be nonzero.
        L_PlaneVector = New System.Windows.Media.Media3D.Vector3D(((n_z - (n_y ^ 2)) / n_x), n_y, -1)
        L_PlaneVector.Normalize()
    End Sub
    Public T_OrthoVector As System.Windows.Media.Media3D.Vector3D
    Public T_PlaneVector As System.Windows.Media.Media3D.Vector3D
    Public L_OrthoVector As System.Windows.Media.Media3D.Vector3D
    Public L_PlaneVector As System.Windows.Media.Media3D.Vector3D
    Public SlopeRefPoint As System.Windows.Media.Media3D.Vector3D
End Class
