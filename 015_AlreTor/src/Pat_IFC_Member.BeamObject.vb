' Builds the Tekla model part for an IFC member and holds private data types for centroid
' extension and flange search. CreatingBeamObject assigns TeklaBeamObj: a straight Beam for a
' single segment, or a PolyBeam traced through contour points otherwise. CreateBeamObject then
' fills that object's name, finish, profile, material, class and position, inserts it, and writes
' user attributes. TeklaBeamObj must therefore be assigned, as CreatingBeamObject does, before
' CreateBeamObject runs.
Imports System.Windows.Media.Media3D

Partial Public Class Pat_IFC_Member
    Inherits Pat_Member

#Region "Material"
#End Region
#Region "IFCSegments"

#End Region

    Friend Sub CreateBeamObject(ProfileDictionary As IList(Of Tekla.Structures.Catalogs.ProfileItem))
        ' The Finish field stores a flange description built from a resource template. Note that
        ' the horizontal-flange flag is inverted: IsHorizontalFlangeDown = True prints No, while
        ' IsReverseFlange = True prints Yes.
        Dim flangeDescription = String.Format(
            My.Resources.ResourcesIFC.FlangeDescription,
            FlangeDirection,
            Me.MemDirection,
            If(Me.IsReverseFlange,
                My.Resources.ResourcesSystem.Yes,
                My.Resources.ResourcesSystem.No
               ),
            If(Me.IsHorizontalFlangeDown,
                My.Resources.ResourcesSystem.No,
                My.Resources.ResourcesSystem.Yes
            )
        )

        'Creating a beam and inserting
        TeklaBeamObj.Name = Name
        TeklaBeamObj.Finish = flangeDescription
        ' The profile string is resolved against the supplied catalog profile list rather than
        ' taken directly from the member.
        TeklaBeamObj.Profile.ProfileString = GetProfileString(ProfileDictionary)
        TeklaBeamObj.Material.MaterialString = Material
        TeklaBeamObj.Class = ClassNumber
        TeklaBeamObj.Position = TeklaFlangePosition

        ' All geometric and catalog properties are assigned before Insert, so the part enters the
        ' model with them; user attributes are written only afterwards.
        TeklaBeamObj.Insert()

        'Setting user attributes
        TeklaBeamObj.SetUserProperty(My.Resources.ResourcesIFC.UDAMark, MemberNum & My.Resources.ResourcesIFC.UDAMemberNum)

        ' -1 means no connected flange angle was found, matching the FlangeSearchResult default;
        ' in that case nothing is written. Otherwise the Decimal is converted to Double for the
        ' attribute.
        If StartConnectedFlangeAngle_UDA <> -1 Then
            TeklaBeamObj.SetUserProperty(My.Resources.ResourcesIFC.UDASConAng, System.Convert.ToDouble(StartConnectedFlangeAngle_UDA))
        End If

        If EndConnectedFlangeAngle_UDA <> -1 Then
            TeklaBeamObj.SetUserProperty(My.Resources.ResourcesIFC.UDAEConAng, System.Convert.ToDouble(EndConnectedFlangeAngle_UDA))
        End If

        ' A name still equal to the Undefined resource, the FlangeSearchResult default, is skipped
        ' so the attribute is not set.
        If StartConnectedFlangeName_UDA <> My.Resources.ResourcesCommon.Undefined Then
            TeklaBeamObj.SetUserProperty(My.Resources.ResourcesIFC.UDASConName, StartConnectedFlangeName_UDA)
        End If

        If EndConnectedFlangeName_UDA <> My.Resources.ResourcesCommon.Undefined Then
            TeklaBeamObj.SetUserProperty(My.Resources.ResourcesIFC.UDAEConName, EndConnectedFlangeName_UDA)
        End If

    End Sub

    Friend Sub CreatingBeamObject()

        ' Exactly one segment gives a straight beam between the start and end coordinates. Any
        ' other count, zero included, takes the polybeam branch.
        If IFCSegments.Count = 1 Then

            TeklaBeamObj = New Tekla.Structures.Model.Beam With {
                .StartPoint = New Tekla.Structures.Geometry3d.Point(Me.StartX, Me.StartY, Me.StartZ),
                .EndPoint = New Tekla.Structures.Geometry3d.Point(Me.EndX, Me.EndY, Me.EndZ)
            }
        Else

            Dim cont = New Tekla.Structures.Model.PolyBeam

            ' When the user supplied a topology path, its ordered points are used; otherwise the
            ' points come from the IFC segments in their own order.
            Dim contourpts = If(Me.HasUserTopologyPath, Me.GetOrderedIFCPathPoints(), Me.GetIFCSegmentPoints())

            For Each pt In contourpts
                ' Each point is added with a Nothing chamfer argument.
                cont.Contour.AddContourPoint(
                    New Tekla.Structures.Model.ContourPoint(
                        New Tekla.Structures.Geometry3d.Point(pt.x, pt.y, pt.z),
                        Nothing))
            Next

            TeklaBeamObj = cont
        End If

    End Sub

#Region "Centroid Extension"

    Private Class CentroidFF
        Public Property Parameter As Double
        Public Property Residual As Double
    End Class

    Private Class MemberSide
        Public Property Member As Pat_IFC_Member
        Public Property IsStartSide As Boolean
    End Class

    Private Class CommonPointShift
        Public Property Member As Pat_IFC_Member
        Public Property IsStartSide As Boolean
        Public Property CommonNodeKey As String
        Public Property PrimaryMember As Pat_IFC_Member
        Public Property MovedMembers As List(Of Pat_IFC_Member)
        Public Property MovedMemberSides As List(Of MemberSide)
    End Class

    Private Class MemberTerminationInfo
        Public Property Parameter As Double
        Public Property Residual As Double
        Public Property IsValid As Boolean
    End Class

    Private Class ConnectedMemberData
        Public Property MemberA As Pat_IFC_Member
        Public Property MemberB As Pat_IFC_Member
        Public Property CommonNode As Pat_Node
    End Class

    Private Class IFCConnectedMemberData
        Public Property ConnectedSegment As IFCMemberSegment
        Public Property ConnectionNode As Pat_Node
        Public Property ParentMember As Pat_IFC_Member
    End Class


    ''' <summary>
    ''' These defaults, -1 for the angle and Undefined for the name, are the same values
    ''' CreateBeamObject treats as absent when writing attributes.
    ''' </summary>
    Private Class FlangeSearchResult
        Public Property FinalPoint As Point3 = New Point3
        Public Property FlangeAngle As Decimal = -1
        Public Property FlangeName As String = My.Resources.ResourcesCommon.Undefined
    End Class

    Private Class FlangeSearchData
        Public Property Angle As Decimal
        Public Property FlangeName As String
        Public Property FlangePoint As Point3
        Public Property IsValid As Boolean
        Public Property MoveToFlange As Boolean
    End Class

    ''' <summary>
    ''' A Structure, so assigning or passing it copies all fields; changes made to a copy do not
    ''' reach the original.
    ''' </summary>
    Private Structure FlangeSearchDirection
        Public Property ThicknessValue As Decimal
        Public Property ThicknessDirection As Vector3D
        Public Property ThicknessSourceMember As Pat_IFC_Member

        Public Property VerticalValue As Decimal
        Public Property VerticalDirection As Vector3D
        Public Property VerticalSourceMember As Pat_IFC_Member

        Public Property ArmTopVerticalValue As Decimal

        Public Property HorizontalContributionSource As Pat_IFC_Member
    End Structure

#End Region

End Class
