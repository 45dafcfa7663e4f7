Imports AlreTor
''' <summary>
''' Outcome of aligning a crossarm onto the tower body. Lengths are in millimetres and points are in
''' global coordinates.
''' </summary>
Public Class ArmTopBackmarkAlignmentResult
    ''' <summary>
    ''' Kết quả điều chỉnh gông vào thân.
    ''' </summary>
    Public Property Outcome As ArmTopBackmarkAlignmentOutcome
    ''' <summary>
    ''' Thông điệp chẩn đoán ngắn.
    ''' </summary>
    Public Property Message As String
    ''' <summary>
    ''' Segment gông được dùng để điều chỉnh. Có thể null khi thất bại.
    ''' </summary>
    Public Property SupportSegment As IFCMemberSegment
    ''' <summary>
    ''' Giá trị t ban đầu trên trục gông.
    ''' </summary>
    Public Property InitialSupportParameter As Double
    ''' <summary>
    ''' Giá trị t cuối cùng trên trục gông.
    ''' </summary>
    Public Property FinalSupportParameter As Double
    ''' <summary>
    ''' Khoảng sai lệch ban đầu giữa tọa độ vật lý và đầu thân theo trục gông, đơn vị mm.
    ''' </summary>
    Public Property ResidualMillimeters As Double
    ''' <summary>
    ''' Điểm body ban đầu trên bulk guide line, tọa độ global đơn vị mm.
    ''' </summary>
    Public Property OriginalBodyPoint As Point3
    ''' <summary>
    ''' Điểm body đầu theo trục nằm ngang sau khi kẹp t vào miền bulk guide line, tọa độ global đơn vị mm.
    ''' </summary>
    Public Property FinalBodyPoint As Point3
    ''' <summary>
    ''' Điểm end vật lý đã dùng để tạo anchor_mapping.physical_tip_point, tọa độ global đơn vị mm.
    ''' </summary>
    Public Property PhysicalTipPoint As Point3
    ''' <summary>
    ''' Khoảng dời vật lý của đầu theo trục gông, đơn vị mm.
    ''' </summary>
    Public Property MovedDistanceMillimeters As Double

    ''' <summary>
    ''' Trả về True khi gông đã được đưa về trạng thái thân đồng trục.
    ''' </summary>
    Public ReadOnly Property IsSuccess As Boolean
        Get
            ' AlreadyAligned also counts as success, so callers should test IsSuccess rather than
            ' compare Outcome with Succeeded alone.
            Return Outcome = ArmTopBackmarkAlignmentOutcome.Succeeded OrElse Outcome = ArmTopBackmarkAlignmentOutcome.AlreadyAligned
        End Get
    End Property
End Class

Namespace Global.SurfaceAnchors
''' <summary>
''' One anchor point of a special surface. FirstPoint, SecondPoint and the two line ends are anchors
''' themselves, so an anchor can be defined from other anchors.
''' </summary>
Class SpecialSurfacePointAnchor

    Public Property Kind As AlreTor.SpecialSurfacePointAnchorKind
    Public Property AnchorMember As AlreTor.Pat_IFC_Member
    Public Property Ratio As Decimal
    Public Property NodeName As String
    Public Property SegmentStartNodeName As String
    Public Property SegmentEndNodeName As String
    Public Property SegmentRatio As Decimal
    Public Property FirstPoint As SpecialSurfacePointAnchor
    Public Property SecondPoint As SpecialSurfacePointAnchor
    Public Property Line1Start As SpecialSurfacePointAnchor
    Public Property Line1End As SpecialSurfacePointAnchor
    Public Property Line2Start As SpecialSurfacePointAnchor
    Public Property Line2End As SpecialSurfacePointAnchor
    Public Property IgnoreAxis As String

End Class


''' <summary>
''' Three anchor points that together fix the plane of a special surface.
''' </summary>
Class SpecialSurfacePlanePoints

    Public Property Point1 As SpecialSurfacePointAnchor
    Public Property Point2 As SpecialSurfacePointAnchor
    Public Property Point3 As SpecialSurfacePointAnchor

End Class
End Namespace
