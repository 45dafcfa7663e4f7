' Describes a view plane through three nodes and derives a plane equation and a set of drawing
' angles from it. Each Point setter reruns the plane calculation, so a, b, c and d follow the
' nodes once all three are set. MemberViewCheck and NodeViewCheck test nodes against that plane.
' SetViewAngles reads the same three nodes and fills XAng, YAng, ZAng and ViewArrowAng without
' using the constants. PatViewPointDefinition records how each point was sourced, and
' SetViewSources stores three of these without changing the points.
Imports AlreTor
Namespace Global.A
''' <summary>
''' Each factory sets Kind and only the name fields that kind uses. The other fields stay Nothing,
''' so a reader must branch on Kind before using them.
''' </summary>
Friend Class PatViewPointDefinition
    Public Property Kind As AlreTor.PatViewPointSourceKind
    Public Property NodeName As String
    Public Property NodeName2 As String
    ' For cross point
    Public Property Line1StartNodeName As String
    Public Property Line1EndNodeName As String
    Public Property Line2StartNodeName As String
    Public Property Line2EndNodeName As String
    Public Property IgnoreAxis As String

    Friend Shared Function Node(ByVal singleNodeName As String) As PatViewPointDefinition
        Return New PatViewPointDefinition() With {
            .Kind = AlreTor.PatViewPointSourceKind.Node,
            .NodeName = singleNodeName
        }
    End Function

    Friend Shared Function MidPoint(ByVal node1Name As String, ByVal node2Name As String) As PatViewPointDefinition
        Return New PatViewPointDefinition() With {
            .Kind = AlreTor.PatViewPointSourceKind.MidPoint,
            .NodeName = node1Name,
            .NodeName2 = node2Name
        }
    End Function

    Friend Shared Function CrossPoint(ByVal line1Start As String, ByVal line1End As String,
                                      ByVal line2Start As String, ByVal line2End As String,
                                      Optional ByVal axisToIgnore As String = "") As PatViewPointDefinition
        Return New PatViewPointDefinition() With {
            .Kind = AlreTor.PatViewPointSourceKind.CrossPoint,
            .Line1StartNodeName = line1Start,
            .Line1EndNodeName = line1End,
            .Line2StartNodeName = line2Start,
            .Line2EndNodeName = line2End,
            .IgnoreAxis = axisToIgnore
        }
    End Function
End Class
End Namespace

Public Class Pat_View : Implements IDisposable

    Public Name As String
    Public SNum As Integer
    Public IsDefault As Boolean
    Public ReverseDirection As Boolean
    Public a As Double, b As Double, c As Double, d As Double
    Public XAng, YAng, ZAng, ViewArrowAng As Decimal
    Public AngleStartPoint, AngleEndPoint As Point3

    ''' <summary>
    ''' Assign these through Point1 to Point3, because only the property setters refresh a, b, c and
    ''' d.
    ''' </summary>
    Private vP1 As Pat_Node
    Private vP2 As Pat_Node
    Private vP3 As Pat_Node

    Friend Property Point1Source As Global.A.PatViewPointDefinition

    Friend Property Point2Source As Global.A.PatViewPointDefinition

    Friend Property Point3Source As Global.A.PatViewPointDefinition

    Public Property Point1 As Pat_Node
        Get
            Return vP1
        End Get
        Set(ByVal value As Pat_Node)
            vP1 = value
            RecalculateViewConstants()
        End Set
    End Property

    Public Property Point2 As Pat_Node
        Get
            Return vP2
        End Get
        Set(ByVal value As Pat_Node)
            vP2 = value
            RecalculateViewConstants()
        End Set
    End Property

    Public Property Point3 As Pat_Node
        Get
            Return vP3
        End Get
        Set(ByVal value As Pat_Node)
            vP3 = value
            RecalculateViewConstants()
        End Set
    End Property

    ''' <summary>
    ''' The constants are recomputed only when no point has x equal to 1, which is the x that the
    ''' parameterless Pat_Node constructor gives. A point that is still Nothing makes the lifted
    ''' comparison Nothing, and the If treats that as False.
    ''' </summary>
    Private Sub RecalculateViewConstants()
        If Point1?.x <> 1 And Point2?.x <> 1 And Point3?.x <> 1 Then CalculateConstants()
    End Sub

    ''' <summary>
    ''' All three placeholder nodes have x = 1, so a, b, c and d stay 0 until real nodes are
    ''' assigned.
    ''' </summary>
    Public Sub New()
        Point1 = New Pat_Node
        Point2 = New Pat_Node
        Point3 = New Pat_Node
        IsDefault = True
    End Sub

    ''' <summary>
    ''' The first two setters run while later points are still Nothing, so the constants are
    ''' computed at most once here, on the third assignment.
    ''' </summary>
    Public Sub New(ByVal _P1 As Pat_Node, ByVal _P2 As Pat_Node, ByVal _P3 As Pat_Node, Optional ByVal _Snum As Integer = 0, Optional ByVal _IsDefault As Boolean = True)
        Point1 = _P1
        Point2 = _P2
        Point3 = _P3
        SNum = _Snum
        IsDefault = _IsDefault
    End Sub

    ''' <summary>
    ''' The copy is shallow: the clone shares the same three Pat_Node objects and the same point
    ''' sources as the original.
    ''' </summary>
    Public Function Clone() As Pat_View
        Clone = DirectCast(Me.MemberwiseClone(), Pat_View)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        GC.SuppressFinalize(Me)
    End Sub

    Friend Sub SetViewSources(ByVal source1 As Global.A.PatViewPointDefinition,
                              ByVal source2 As Global.A.PatViewPointDefinition,
                              ByVal source3 As Global.A.PatViewPointDefinition)
        Me.Point1Source = source1
        Me.Point2Source = source2
        Me.Point3Source = source3
    End Sub

    ''' <summary>
    ''' (a, b, c) is the cross product (P2 − P1) × (P3 − P1), the plane normal, and d is that normal
    ''' dotted with P1. For example, P1 = (0,0,0), P2 = (1,0,0) and P3 = (0,1,0) give a = 0, b = 0,
    ''' c = 1, d = 0, which is the plane z = 0.
    ''' </summary>
    Public Sub CalculateConstants()
        a = CDbl(((Point2.y - Point1.y) * (Point3.z - Point1.z)) - ((Point2.z - Point1.z) * (Point3.y - Point1.y)))
        b = CDbl(((Point2.z - Point1.z) * (Point3.x - Point1.x)) - ((Point2.x - Point1.x) * (Point3.z - Point1.z)))
        c = CDbl(((Point2.x - Point1.x) * (Point3.y - Point1.y)) - ((Point2.y - Point1.y) * (Point3.x - Point1.x)))
        d = CDbl(Point1.x) * a + CDbl(Point1.y) * b + CDbl(Point1.z) * c
    End Sub

    ''' <summary>
    ''' The constants are refreshed first, because the setters may have skipped them and the fields
    ''' are public. If EndNode is omitted, only StartNode is tested.
    ''' </summary>
    Public Function MemberViewCheck(StartNode As Pat_Node, Optional EndNode As Pat_Node = Nothing) As Boolean
        CalculateConstants()
        Return NodeViewCheck(StartNode) And
                (EndNode Is Nothing OrElse NodeViewCheck(EndNode))
    End Function

    ''' <summary>
    ''' Does not refresh the constants itself, so call CalculateConstants or MemberViewCheck first.
    ''' With the plane z = 0, the node (5, 3, 0.00001) gives 0.00001 against d = 0 under tolerance
    ''' 0.00002.
    ''' </summary>
    Public Function NodeViewCheck(PNode As Pat_Node) As Boolean
        Return (Pat_Math.EqualApprox(CDec(a * PNode.x + b * PNode.y + c * PNode.z), CDec(d), 0.00002D))
    End Function

    ''' <summary>
    ''' ZAng is the atan of the x over y parts of the mean of P2 − P1 and P3 − P1. XAng is the atan
    ''' of that mean's z over its horizontal component along ZAng. ViewArrowAng comes from the
    ''' scaled end points.
    ''' </summary>
    Public Sub SetViewAngles(ByVal _PanelType As String, ByVal _PanelID As String, ByVal _IsAuxilary As Boolean)
        XAng = 0 : YAng = 0 : ZAng = 0 : ViewArrowAng = 0
        ' The factor 1000 scales every coordinate, so the ratios used for the arrow angle are
        ' unchanged.
        AngleStartPoint = New Point3(Point1, 1000)
        If Point2.Direction = SpecializedPanels.BodyDirection Or Point2.Direction = SpecializedPanels.LegDirection Then
            AngleEndPoint = New Point3(Point2, 1000)
        Else
            AngleEndPoint = New Point3(Point3, 1000)
        End If


        'Z Angle
        Dim l2 As Decimal = Point2.x - Point1.x : Dim m2 As Decimal = Point2.y - Point1.y : Dim n2 As Decimal = Point2.z - Point1.z
        Dim l3 As Decimal = Point3.x - Point1.x : Dim m3 As Decimal = Point3.y - Point1.y : Dim n3 As Decimal = Point3.z - Point1.z
        Dim lT As Double = (l2 + l3) / 2 : Dim mT As Double = (m2 + m3) / 2
        ' With P1 = (0,0,0), P2 = (2,4,0) and P3 = (0,2,0), lT = 1 and mT = 3, so ZAng = atan(1/3)
        ' ≈ 0.3218. A zero mT gives about π/2, and zero in both gives about π/4.
        ZAng = If(lT = 0 And mT = 0, 0.7853, If(mT = 0, 1.5708, Math.Atan(lT / mT)))

        ' InStr returns a position or 0, so the Or is nonzero when either column name appears in
        ' the panel type. Column panels then get ZAng = π/2.
        If InStr(_PanelType, SpecializedPanels.FrameColumn) Or InStr(_PanelType, SpecializedPanels.TowerColumn) Then ZAng = 1.5708D

        'X Angle
        XAng = Math.Atan((n2 + n3) / 2 / (lT * Math.Sin(ZAng) + mT * Math.Cos(ZAng)))

        'Y Angle For ViewArrow
        lT = AngleEndPoint.z - AngleStartPoint.z
        ' Auxiliary views measure the horizontal run along y, and other views along x. End points
        ' on the same side of 0 subtract their magnitudes, and points on opposite sides add them.
        If _IsAuxilary Then
            If (AngleStartPoint.y > 0) = (AngleEndPoint.y > 0) Then
                mT = Math.Abs(AngleEndPoint.y) - Math.Abs(AngleStartPoint.y)
            Else
                mT = Math.Abs(AngleEndPoint.y) + Math.Abs(AngleStartPoint.y)
            End If
        Else
            If (AngleStartPoint.x > 0) = (AngleEndPoint.x > 0) Then
                mT = Math.Abs(AngleEndPoint.x) - Math.Abs(AngleStartPoint.x)
            Else
                mT = Math.Abs(AngleEndPoint.x) + Math.Abs(AngleStartPoint.x)
            End If
        End If
        ' The angle keeps its sign only when the panel ID contains the bottom or top bar name, and
        ' is negated otherwise.
        ViewArrowAng = If(lT = 0 And mT = 0, 0.7853, If(mT = 0, 1.5708, Math.Atan(lT / mT))) * If(InStr(_PanelID, SpecializedPanels.BottomBarName) Or InStr(_PanelID, SpecializedPanels.TopBarName), 1, -1)

        ' The single-line If below puts all three colon-separated statements under its Then, so an
        ' auxiliary view swaps XAng and YAng.
        YAng = ViewArrowAng
        ' Exchange x and y angle for auxilary view
        If _IsAuxilary Then Dim t = XAng : XAng = YAng : YAng = t

    End Sub


End Class
