' Members the BelneRex main window (003 windows) reads on model types. Plain state
' unless noted: nothing in the model sets them, the window code reads and sets them.

Partial Public Class Pat_Node
    Public Property Type As Pat_Enums.NodeTypeEnum
    ''' <summary>The same state as Type (the window reads it under both names).</summary>
    Public Property NodeType As Pat_Enums.NodeTypeEnum
        Get
            Return Type
        End Get
        Set(value As Pat_Enums.NodeTypeEnum)
            Type = value
        End Set
    End Property
    Public Property CanModify As Boolean
    Public Property PanelPosition As Pat_Enums.PanelPositionEnum
    Public Property Remarks As Pat_Enums.ArmClrEnum
    Public Property Visible As Boolean = True
    Public Property IsPinned As Boolean
    Public Property NoBraceBwConnecting As Boolean
    Public Property NodeAttachType As Integer
    Public Property CanConnectToInsHole As Boolean
    Public Property CanConnectToInsHoleV As Boolean
    Public Property CanConnectToInsHoleY As Boolean
    ''' <summary>Insulator kinds the node takes ("None" when it takes none, as the window compares).</summary>
    Public Property InsulTypeConductor1 As String = "None"
    Public Property InsulTypeConductor2 As String = "None"
    Public Property InsulTypeFG As String = "None"
    Public Property InsulTypeYArm As String = "None"
    ' Hidden-style flags (scrambled names) the window tests: no source sets them.
    Public Property y1467 As Boolean
    Public Property y1467p As Boolean
    Public Property y1473 As Boolean
    Public Property y1473r As Boolean

    ''' <summary>The node's coordinates in its own grid (an arm grid holds its nodes in arm coordinates).</summary>
    Public ReadOnly Property LocalLocation As Point3
        Get
            Return New Point3(x, y, z, hd.ij.A())
        End Get
    End Property
End Class

Partial Public Class Pat_Arm
    Partial Public Class Clearance
        ''' <summary>The clearance's ID, under the name the workbook's clearance lookups use (the clearance cell holds the ID).</summary>
        Public ReadOnly Property PointToPoint As Decimal
            Get
                Return ID
            End Get
        End Property
    End Class
End Class

Partial Public Class PanelsInfo
    ''' <summary>Panel type of the panels whose base lines are included/excluded together.</summary>
    Public Const IncExcBaseLines As String = "IncExcBaseLines"
End Class

Partial Public Class IFCMemConnect
    ''' <summary>Identity text of the connected member: its panel followed by its member number.</summary>
    Public ReadOnly Property Id As String
        Get
            Return If(PanelID, hd.ij.A()) & If(MemberNum, hd.ij.A())
        End Get
    End Property
    ''' <summary>CAD host id of the part the connection was assigned to (Nothing until assigned).</summary>
    Public Property AssignedToSylezaId As String
End Class

Partial Public Class Pat_IFC_Member
    ''' <summary>Identity text of the member as connections name it (see IFCMemConnect.Id).</summary>
    Public ReadOnly Property InitialID As String
        Get
            Return If(PanelID, hd.ij.A()) & If(MemberNum, hd.ij.A())
        End Get
    End Property
    ''' <summary>Identity text under the merged (continuous) member number when the member was merged.</summary>
    Public ReadOnly Property FinalID As String
        Get
            Return If(PanelID, hd.ij.A()) & If(If(MergeContinuos, MergeContMemNum, MemberNum), hd.ij.A())
        End Get
    End Property
    Public Property SylezaId As Long
    Public Property IsValid As Boolean
    Public Property IsSubMember As Boolean
    Public Property IsGirtMember As Boolean
    ''' <summary>
    ''' A member the CAD host gets connections for: one with a connection listed at either end.
    ''' (The class also has a Private Shared IsConnectionMember(member, connection, ...).)
    ''' </summary>
    Public Function IsConnectionMember() As Boolean
        Return (StartIFCMemConnect IsNot Nothing AndAlso StartIFCMemConnect.Any(Function(c) c IsNot Nothing)) OrElse
               (EndIFCMemConnect IsNot Nothing AndAlso EndIFCMemConnect.Any(Function(c) c IsNot Nothing))
    End Function
    ''' <summary>A member is basic unless it is a sub or girt member.</summary>
    Public ReadOnly Property IsBasicMember As Boolean
        Get
            Return Not (IsSubMember OrElse IsGirtMember)
        End Get
    End Property

    ''' <summary>The profile name the CAD host's profile is made under: the angle section the member shows.</summary>
    Public ReadOnly Property Description As String
        Get
            Return UI_AngleSection
        End Get
    End Property

    ''' <summary>Reassigns the member's slope (its angle with the horizontal) from its present end nodes.</summary>
    Public Sub ReassignSlope()
        If StartNode Is Nothing OrElse EndNode Is Nothing Then Return
        ComputeLengths()
        ' A member without length has no slope (the angle would be 0/0).
        If Length3D > 0 Then ComputeAngleWithHorizontal()
    End Sub

    ''' <summary>Rebuilds the member's row of the viewer: its flange direction and angle section texts from the model.</summary>
    Public Sub CreateIFCSpecRow()
        UI_FlangeDirection = FlangeDirection.ToString()
        UI_AngleSection = If(DesignGroupData?.TGProfile IsNot Nothing, DesignGroupData.TGProfile.AngleSize, hd.ij.A())
    End Sub

    ''' <summary>
    ''' Points the special-surface anchors of the members at the members of this list: an anchor made on a
    ''' panel names its member, which is replaced by the list's member with the same panel, member number
    ''' and flange side (nested anchors included). Anchors whose member is not in the list keep it.
    ''' </summary>
    Public Shared Sub BuildSpecialSurfaceAnchors(ByVal members As IEnumerable(Of Pat_IFC_Member))
        Dim live As List(Of Pat_IFC_Member) = NonNull(members).ToList()
        Dim visited As New HashSet(Of SpecialSurfacePointAnchor)
        Dim relink As Action(Of SpecialSurfacePointAnchor) = Nothing
        relink = Sub(anchor As SpecialSurfacePointAnchor)
                     If anchor Is Nothing OrElse Not visited.Add(anchor) Then Return
                     If anchor.AnchorMember IsNot Nothing AndAlso Not live.Contains(anchor.AnchorMember) Then
                         Dim match As Pat_IFC_Member = live.FirstOrDefault(Function(m) ArePatIFCMembersEqual(m, anchor.AnchorMember, True))
                         If match IsNot Nothing Then anchor.AnchorMember = match
                     End If
                     For Each child In {anchor.FirstPoint, anchor.SecondPoint, anchor.Line1Start, anchor.Line1End, anchor.Line2Start, anchor.Line2End}
                         relink(child)
                     Next
                 End Sub
        For Each member In live
            Dim anchors As SpecialSurfacePlanePoints = member.SpecialSurfaceViewAnchors
            If anchors Is Nothing Then Continue For
            relink(anchors.Point1) : relink(anchors.Point2) : relink(anchors.Point3)
        Next
    End Sub

    ''' <summary>The same member (panel, member number and flange side).</summary>
    Public Function IsSameMember(ByVal other As Pat_IFC_Member) As Boolean
        Return other IsNot Nothing AndAlso ArePatIFCMembersEqual(Me, other, True)
    End Function

    ''' <summary>
    ''' Two braces that cross: their axes meet (closer than 0.001) at a point inside both, not at an
    ''' end of either.
    ''' </summary>
    Public Shared Function IsIntersectedBraces(ByVal first As Pat_IFC_Member, ByVal second As Pat_IFC_Member) As Boolean
        If first Is Nothing OrElse second Is Nothing OrElse ReferenceEquals(first, second) Then Return False
        Dim p1 As New Vector(first.StartX, first.StartY, first.StartZ), d1 As Vector = New Vector(first.EndX, first.EndY, first.EndZ) - p1
        Dim p2 As New Vector(second.StartX, second.StartY, second.StartZ), d2 As Vector = New Vector(second.EndX, second.EndY, second.EndZ) - p2
        Dim a As Double = d1 * d1, b As Double = d1 * d2, c As Double = d2 * d2
        Dim w As Vector = p1 - p2
        Dim d As Double = d1 * w, e As Double = d2 * w
        Dim den As Double = a * c - b * b
        If a <= 0 OrElse c <= 0 OrElse Math.Abs(den) <= 0.000000000001 * a * c Then Return False ' a point or parallel axes
        Dim s As Double = (b * e - c * d) / den, t As Double = (a * e - b * d) / den
        Const EndMargin As Double = 0.000001
        If s <= EndMargin OrElse s >= 1 - EndMargin OrElse t <= EndMargin OrElse t >= 1 - EndMargin Then Return False
        Dim gap As Vector = (p1 + s * d1) - (p2 + t * d2)
        Return gap * gap <= 0.001 * 0.001
    End Function

    ''' <summary>Plain 3D vector of doubles for the crossing test (no WPF types).</summary>
    Private Structure Vector
        Public X, Y, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared Operator -(a As Vector, b As Vector) As Vector
            Return New Vector(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator +(a As Vector, b As Vector) As Vector
            Return New Vector(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator *(k As Double, a As Vector) As Vector
            Return New Vector(k * a.X, k * a.Y, k * a.Z)
        End Operator
        Public Shared Operator *(a As Vector, b As Vector) As Double
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Operator
    End Structure
End Class
