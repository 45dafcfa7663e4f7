' Holds one beam's position number, description, profile name, material, and start and end points,
' all set by the constructor, plus a view that defaults to Front and a reverse flag that defaults
' to False.
Imports API_Interface.Geometry

Public Class BeamDetail
    Public Property PositionNumber As Integer
    Public Property Description As String
    Public Property ProfileName As String
    Public Property Material As String
    Public Property StartPoint As Point3D
    Public Property EndPoint As Point3D
    Public Property View As ProfileView = ProfileView.Front
    Public Property Reverse As Boolean = False
    Public Sub New(pos As Integer, desc As String, profile As String, mat As String, _start As Point3D, _end As Point3D)
        PositionNumber = pos
        Description = desc
        ProfileName = profile
        Material = mat
        StartPoint = _start
        EndPoint = _end
    End Sub
End Class
