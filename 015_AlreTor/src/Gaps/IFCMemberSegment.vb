' One straight piece of an IFC member (no file of the first commit defines it; written from its callers).
Imports System.Windows.Media.Media3D

''' <summary>
''' One straight piece of a member between two path points, with the directions of its two
''' flanges and its angle cross-section at the start.
''' </summary>
Public Class IFCMemberSegment
    Public Property IFCParent As Pat_IFC_Member
    Public Property StartP As Point3
    Public Property EndP As Point3
    Public Property MatchingMem As Pat_IFC_Member
    Public Property FlangeA_DirVector As Vector3D
    Public Property FlangeB_DirVector As Vector3D
    Public Property FlangeE_DirVector As Vector3D
    Public Property FlangeH_DirVector As Vector3D
    Public Property Flange3DPoints As List(Of Point3)
    Public Property StartSpliceMemConn As Pat_IFC_Member
    Public Property EndSpliceMemConn As Pat_IFC_Member

    Public Sub New(ByVal _Parent As Pat_IFC_Member, ByVal _StartP As Point3, ByVal _EndP As Point3, ByVal _MatchingMem As Pat_IFC_Member)
        IFCParent = _Parent
        StartP = _StartP
        EndP = _EndP
        MatchingMem = _MatchingMem
    End Sub
End Class
