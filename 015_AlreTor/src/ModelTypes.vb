' Types the model's files use.
Imports System.Windows.Media.Media3D

''' <summary>
''' The segment of another member that a member end connects to, at the connection node.
''' </summary>
Friend Class SegmentConnection
    Public Property ConnectedSegment As IFCMemberSegment
    Public Property ConnectionNode As Pat_Node
    Public Property ParentMember As Pat_IFC_Member
End Class

''' <summary>
''' Thickness and vertical offsets found for one member end, with the members they come from.
''' </summary>
Friend Class ThicknessOffsetResult
    Public Property ThicknessValue As Decimal
    Public Property ThicknessDirection As Vector3D
    Public Property ThicknessSourceMember As Pat_IFC_Member
    Public Property VerticalValue As Decimal
    Public Property VerticalDirection As Vector3D
    Public Property VerticalSourceMember As Pat_IFC_Member
    Public Property ArmTopVerticalValue As Decimal
    Public Property HorizontalContributionSource As Pat_IFC_Member
End Class

''' <summary>
''' The member whose horizontal thickness was added at one end (Nothing when none was).
''' </summary>
Friend Structure HorizontalThicknessContribution
    Public HorizontalContributionSource As Pat_IFC_Member
End Structure

''' <summary>
''' A root of a residual function on the canonical parameter range [0, 1].
''' </summary>
Friend Class IFCFunctionRootCandidate
    Public Property Parameter As Double
    Public Property Residual As Double

    ''' <summary>
    ''' Two candidates name the same root when their parameters differ by no more than 1e-9.
    ''' </summary>
    Public Function IsSameParameter(ByVal other As IFCFunctionRootCandidate) As Boolean
        Return other IsNot Nothing AndAlso Math.Abs(other.Parameter - Parameter) <= 0.000000001
    End Function
End Class

Partial Public Class Pat_IFC_Member

    ''' <summary>
    ''' Sense of an out-of-plane angle.
    ''' </summary>
    Public Enum VerticalAngleSense
        None
        Upward
        Downward
    End Enum

    ''' <summary>
    ''' Where a point resolved onto a connected flange ends up, and which flange it took.
    ''' </summary>
    Private Class hr
        Public FinalPoint As Point3
        Public FlangeName As String
        Public FlangeAngle As Double
    End Class

    ''' <summary>
    ''' One flange checked as the target of a point.
    ''' </summary>
    Private Class hs
        Public IsValid As Boolean
        Public Angle As Double
        Public MoveToFlange As Boolean
        Public FlangePoint As Point3
        Public FlangeName As String
    End Class

    ''' <summary>
    ''' Two straight back-to-back members meeting at a common node.
    ''' </summary>
    Private Class hp
        Public MemberA As Pat_IFC_Member
        Public MemberB As Pat_IFC_Member
        Public CommonNode As Pat_Node
    End Class
End Class

Namespace Global.A
    ''' <summary>
    ''' State holder of a member (no member is read).
    ''' </summary>
    Friend Class a
    End Class
End Namespace

Namespace Global.BaseOperationContract
    ''' <summary>
    ''' Markers inside a member class name that tell how the member is labelled.
    ''' </summary>
    Friend NotInheritable Class SectionMark
        Public Const Diagonal_Member_Labeling_Marker As String = "D"
        Public Const Redundant_Member_Labeling_Marker As String = "R"
        Public Const Top_Leg_Labeling_Marker As String = "TL"
        Public Const Top_Arm_Labeling_Marker As String = "TA"
    End Class
End Namespace

Partial Public Class IFCMemConnect
    ' Other names the callers read the member number under.
    Public ReadOnly Property MemberName1 As String
        Get
            Return MemberNum
        End Get
    End Property
    Public ReadOnly Property MemberID As String
        Get
            Return MemberNum
        End Get
    End Property
    Public ReadOnly Property ConnNodeNum As String
        Get
            Return MemberNum
        End Get
    End Property
    ''' <summary>
    ''' Direction of the connected member at the node, and the section text it was matched by.
    ''' </summary>
    Public Property ConnNodeType As String
    Public Property SectionString As String

    ''' <summary>
    ''' The connected member as an identity (panel and member number) to match tower members by.
    ''' </summary>
    Public ReadOnly Property LinkedMember As Pat_IFC_Member
        Get
            Return New Pat_IFC_Member() With {.PanelID = Me.PanelID, .MemberNum = Me.MemberNum, .MClass = Me.MClass}
        End Get
    End Property
End Class

Partial Public Class IFCMemberConnectionAnchor
    Public Property SourceMember As Pat_IFC_Member
    Public Property SegmentIndex As Integer
    Public Property MemberPoint As Point3

    Public Sub New()
    End Sub

    Public Sub New(ByVal _SourceMember As Pat_IFC_Member, ByVal _AnchorID As String, ByVal _SegmentIndex As Integer, ByVal _MemberPoint As Point3)
        SourceMember = _SourceMember
        AnchorID = _AnchorID
        SegmentIndex = _SegmentIndex
        MemberPoint = If(_MemberPoint Is Nothing, Nothing, New Point3(_MemberPoint))
        Point = MemberPoint
    End Sub
End Class

''' <summary>
''' One probe of a residual function: the parameter, whether it could be evaluated, and the residual.
''' </summary>
Friend Structure ArmTopBackmarkProbeSample
    Public Parameter As Double
    Public IsValid As Boolean
    Public Residual As Double
End Structure
