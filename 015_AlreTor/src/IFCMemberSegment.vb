' One straight piece of an IFC member.
Imports System.Windows.Media.Media3D

''' <summary>
''' One straight piece of a member between two path points (millimetres), with the directions of
''' its two angle legs and its angle cross-section at the start.
''' </summary>
Partial Public Class IFCMemberSegment
    Public Property IFCParent As Pat_IFC_Member
    Public Property StartP As Point3
    Public Property EndP As Point3
    Public Property MatchingMem As Pat_IFC_Member
    ''' <summary>Leg A and leg B of the angle, unit vectors from the heel.</summary>
    Public Property FlangeA_DirVector As Vector3D
    Public Property FlangeB_DirVector As Vector3D
    ''' <summary>The leg lying in the member's face (E) and the leg standing out of it (H).</summary>
    Public Property FlangeE_DirVector As Vector3D
    Public Property FlangeH_DirVector As Vector3D
    ''' <summary>
    ''' The six corners of the angle section at StartP: heel, leg A tip outer and inner, inner
    ''' corner, leg B tip inner and outer (S1 + A*wA = S2, S2 + B*t = S3, S1 + (A+B)*t = S4,
    ''' S6 + A*t = S5, S1 + B*wB = S6). Nothing while the member has no profile.
    ''' </summary>
    Public Property Flange3DPoints As List(Of Point3)
    Public Property StartSpliceMemConn As IFCMemConnect
    Public Property EndSpliceMemConn As IFCMemConnect

    Public Sub New(ByVal _Parent As Pat_IFC_Member, ByVal _StartP As Point3, ByVal _EndP As Point3, ByVal _MatchingMem As Pat_IFC_Member)
        IFCParent = _Parent
        StartP = _StartP
        EndP = _EndP
        MatchingMem = _MatchingMem
    End Sub

    ''' <summary>
    ''' Copy of the segment (points copied) that belongs to another member.
    ''' </summary>
    Public Function CloneForTopologyParent(ByVal _Parent As Pat_IFC_Member) As IFCMemberSegment
        Return New IFCMemberSegment(_Parent, If(StartP Is Nothing, Nothing, New Point3(StartP)), If(EndP Is Nothing, Nothing, New Point3(EndP)), MatchingMem) With {
            .FlangeA_DirVector = FlangeA_DirVector, .FlangeB_DirVector = FlangeB_DirVector,
            .FlangeE_DirVector = FlangeE_DirVector, .FlangeH_DirVector = FlangeH_DirVector,
            .Flange3DPoints = If(Flange3DPoints Is Nothing, Nothing, Flange3DPoints.Select(Function(p) If(p Is Nothing, Nothing, New Point3(p))).ToList()),
            .StartSpliceMemConn = StartSpliceMemConn, .EndSpliceMemConn = EndSpliceMemConn}
    End Function

    ''' <summary>
    ''' Sets the leg directions from the member's face and flange setting. The face normal is the
    ''' member's orthogonal vector of its direction (T for transverse, else L). The E leg lies in
    ''' the face, square to the segment; the H leg stands out of the face along the normal. Inner
    ''' (I...) flanges turn E to the positive side, outer (O...) ones to the negative; ...PO
    ''' flanges turn H outward, ...PI and Leg inward. Locked flange side references win. A is E and
    ''' B is H unless the member swaps A and B; a horizontal flange set down points H downward.
    ''' </summary>
    Public Sub SetSegmentsRotationAndOrientation()
        Flange3DPoints = Nothing
        If IFCParent Is Nothing OrElse StartP Is Nothing OrElse EndP Is Nothing Then Exit Sub
        Dim axis As Vector3D = EndP - StartP
        If axis.LengthSquared <= 0.000000000001 Then Exit Sub
        axis.Normalize()

        Dim normal As Vector3D = If(String.Equals(If(IFCParent.MemDirection, hd.ij.A()), hd.ij.co()), IFCParent.T_OrthoVector, IFCParent.L_OrthoVector)
        If normal.LengthSquared <= 0.000000000001 Then normal = IFCParent.SurfacePlaneNormal
        ' Only the part of the normal square to the axis is used.
        normal = normal - Vector3D.DotProduct(normal, axis) * axis
        If normal.LengthSquared <= 0.000000000001 Then
            ' No face: any direction square to the axis, preferring the vertical plane.
            normal = Vector3D.CrossProduct(axis, New Vector3D(0, 0, 1))
            If normal.LengthSquared <= 0.000000000001 Then normal = Vector3D.CrossProduct(axis, New Vector3D(1, 0, 0))
        End If
        normal.Normalize()
        Dim inFace As Vector3D = Vector3D.CrossProduct(normal, axis)
        inFace.Normalize()

        Dim flange As Pat_IFC_Member.Flange = IFCParent.FlangeDirection
        Dim eSign As Double = If(flange = Pat_IFC_Member.Flange.OTPI OrElse flange = Pat_IFC_Member.Flange.OTPO, -1.0, 1.0)
        Dim hSign As Double = If(flange = Pat_IFC_Member.Flange.ITPO OrElse flange = Pat_IFC_Member.Flange.OTPO, 1.0, -1.0)
        Dim legE As Vector3D = eSign * inFace
        Dim legH As Vector3D = hSign * normal

        Dim lockedH, lockedE As Vector3D
        If IFCParent.TryGetLockedFlangeSideReference(Me, lockedH, lockedE) Then
            If lockedH.LengthSquared > 0.000000000001 Then legH = lockedH
            If lockedE.LengthSquared > 0.000000000001 Then legE = lockedE
        End If
        If IFCParent.IsHorizontalFlangeDown AndAlso legH.Z > 0 Then legH = -legH

        FlangeE_DirVector = legE
        FlangeH_DirVector = legH
        FlangeA_DirVector = If(IFCParent.IsFlangeABSwapped, legH, legE)
        FlangeB_DirVector = If(IFCParent.IsFlangeABSwapped, legE, legH)

        Dim profile As AnglesDB = IFCParent.DesignGroupData?.TGProfile
        If profile Is Nothing OrElse profile.Thickness <= 0 Then Exit Sub
        Dim a As Vector3D = FlangeA_DirVector, b As Vector3D = FlangeB_DirVector
        Dim t As Double = CDbl(profile.Thickness)
        Dim s1 As Vector3D = New Vector3D(CDbl(StartP.x), CDbl(StartP.y), CDbl(StartP.z))
        Dim s2 As Vector3D = s1 + CDbl(profile.WidthA) * a
        Dim s3 As Vector3D = s2 + t * b
        Dim s4 As Vector3D = s1 + t * a + t * b
        Dim s6 As Vector3D = s1 + CDbl(profile.WidthB) * b
        Dim s5 As Vector3D = s6 + t * a
        Flange3DPoints = New List(Of Point3) From {New Point3(s1), New Point3(s2), New Point3(s3), New Point3(s4), New Point3(s5), New Point3(s6)}
    End Sub
End Class

Partial Public Class Point3
    Public Function Clone() As Point3
        Return New Point3(Me)
    End Function
End Class

Partial Public Class IFCMemberSegmentTraversal
    Public Function Clone() As IFCMemberSegmentTraversal
        Return New IFCMemberSegmentTraversal(Segment, IsReversed)
    End Function
End Class
