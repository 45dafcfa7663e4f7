' Represents a fixed straight segment between two Point3 values. Its length and unit direction are
' computed once in the constructor and then only read through the properties.
Imports System.Windows.Media.Media3D

Public Class Line

#Region "Properties"
    Private _StartPoint As Point3
    Private _EndPoint As Point3
    Private _Length As Double
    Private _Direction As Vector3D

#End Region

#Region "Access Properties"
    Public ReadOnly Property StartPoint As Point3
        Get
            Return _StartPoint
        End Get
    End Property
    Public ReadOnly Property EndPoint As Point3
        Get
            Return _EndPoint
        End Get
    End Property
    Public ReadOnly Property Length As Double
        Get
            Return _Length
        End Get
    End Property
    Public ReadOnly Property Direction As Vector3D
        Get
            Return _Direction
        End Get
    End Property
#End Region

    Public Sub New(ByVal newStartPoint As Point3, ByVal newEndPoint As Point3)
        _StartPoint = newStartPoint
        _EndPoint = newEndPoint
        ' This is the Euclidean distance; for example, start (0,0,0) and end (3,4,0) give 5.
        _Length = Math.Sqrt((newStartPoint.x - newEndPoint.x) ^ 2 + (newStartPoint.y - newEndPoint.y) ^ 2 + (newStartPoint.z - newEndPoint.z) ^ 2)

        Dim dx As Double = newEndPoint.x - newStartPoint.x
        Dim dy As Double = newEndPoint.y - newStartPoint.y
        Dim dz As Double = newEndPoint.z - newStartPoint.z

        ' Hyp equals _Length because squaring ignores sign, so dividing by it normalises the
        ' end-minus-start vector: (3,4,0) becomes (0.6,0.8,0). If the two points coincide, 0/0
        ' makes every component NaN.
        Dim Hyp As Double = Math.Sqrt(dx * dx + dy * dy + dz * dz)

        Dim VX As Double = dx / Hyp
        Dim VY As Double = dy / Hyp
        Dim VZ As Double = dz / Hyp

        _Direction = New Vector3D(VX, VY, VZ)
    End Sub
End Class
