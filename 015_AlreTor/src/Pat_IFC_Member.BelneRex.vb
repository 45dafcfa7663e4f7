' Members of Pat_IFC_Member that BelneRex (003: MemberTopology, RuleCatalog, the IFC viewer) calls.
Imports System.Windows.Media.Media3D

Partial Public Class Pat_IFC_Member

#Region "Member lists of the viewer"
    ' Each takes the view model's member collection, which may be Nothing (then empty).

    ''' <summary>The members as a list, in their order (Nothing items kept: callers skip them).</summary>
    Public Shared Function ToMemberList(ByVal members As IEnumerable(Of Pat_IFC_Member)) As List(Of Pat_IFC_Member)
        Return If(members Is Nothing, New List(Of Pat_IFC_Member), New List(Of Pat_IFC_Member)(members))
    End Function

    ''' <summary>Members the viewer can show and search: those with a name.</summary>
    Public Shared Function ReturnVisibles(ByVal members As IEnumerable(Of Pat_IFC_Member)) As List(Of Pat_IFC_Member)
        Return NonNull(members).Where(Function(m) Not String.IsNullOrWhiteSpace(m.Name)).ToList()
    End Function

    ''' <summary>Members the viewer draws: those not hidden in the viewer.</summary>
    Public Shared Function GetShownMembers(ByVal members As IEnumerable(Of Pat_IFC_Member)) As List(Of Pat_IFC_Member)
        Return NonNull(members).Where(Function(m) Not m.IsHiddenInViewer).ToList()
    End Function

    ''' <summary>Members that can be highlighted (selected): named and not hidden in the viewer.</summary>
    Public Shared Function HighlightedMembers(ByVal members As IEnumerable(Of Pat_IFC_Member)) As List(Of Pat_IFC_Member)
        Return ReturnVisibles(members).Where(Function(m) Not m.IsHiddenInViewer).ToList()
    End Function

    ''' <summary>
    ''' One member per panel, member number and flange side (the first one), as the duplicate
    ''' check groups them.
    ''' </summary>
    Public Shared Function FilterOutDuplicates(ByVal members As IEnumerable(Of Pat_IFC_Member)) As List(Of Pat_IFC_Member)
        Return NonNull(members).GroupBy(Function(m) Tuple.Create(Of String, String, Object)(If(m.PanelID, hd.ij.A()), If(m.MemberNum, hd.ij.A()), If(m.FlangeSymmetrySide, hd.ij.A()))).
            Select(Function(g) g.First()).ToList()
    End Function

    ''' <summary>Members that own their logical geometry (no other member owns it).</summary>
    Public Shared Function FilterTopLevelMembers(ByVal members As IEnumerable(Of Pat_IFC_Member)) As List(Of Pat_IFC_Member)
        Return NonNull(members).Where(Function(m) ReferenceEquals(m.GetResolvedLogicalGeometryOwner(), m)).ToList()
    End Function

    ''' <summary>Members mapped to a design group.</summary>
    Public Shared Function GetMembersWithMappings(ByVal members As IEnumerable(Of Pat_IFC_Member)) As List(Of Pat_IFC_Member)
        Return NonNull(members).Where(Function(m) m.DesignGroupData IsNot Nothing).ToList()
    End Function

    ''' <summary>The members ordered by name, then panel and member number.</summary>
    Public Shared Function SortByPatName(ByVal members As IEnumerable(Of Pat_IFC_Member)) As List(Of Pat_IFC_Member)
        Return NonNull(members).OrderBy(Function(m) If(m.Name, hd.ij.A()), StringComparer.OrdinalIgnoreCase).
            ThenBy(Function(m) If(m.PanelID, hd.ij.A()), StringComparer.Ordinal).
            ThenBy(Function(m) If(m.MemberNum, hd.ij.A()), StringComparer.Ordinal).ToList()
    End Function

    Private Shared Function NonNull(ByVal members As IEnumerable(Of Pat_IFC_Member)) As IEnumerable(Of Pat_IFC_Member)
        Return If(members, Enumerable.Empty(Of Pat_IFC_Member)()).Where(Function(m) m IsNot Nothing)
    End Function
#End Region
End Class

Partial Public Class IFCMemberSegment
    ''' <summary>The CAD host's id of the beam made for this segment (0 or less: none).</summary>
    Public Property SylezaID As Integer

    ''' <summary>Moves one end of the segment to a copy of the point.</summary>
    Public Sub SetTopologyEndpoint(ByVal isStart As Boolean, ByVal point As Point3)
        Dim copy As Point3 = If(point Is Nothing, Nothing, New Point3(point))
        If isStart Then StartP = copy Else EndP = copy
    End Sub

    ''' <summary>The orientation vector of the member the segment belongs to.</summary>
    Public ReadOnly Property OrientationV As Vector3D
        Get
            Return If(IFCParent Is Nothing, New Vector3D(), IFCParent.OrientationV)
        End Get
    End Property

    ''' <summary>StartP to EndP (zero while an end is missing).</summary>
    Public ReadOnly Property Member_DirVector As Vector3D
        Get
            If StartP Is Nothing OrElse EndP Is Nothing Then Return New Vector3D()
            Return EndP - StartP
        End Get
    End Property

    Public ReadOnly Property Member_Dir_UnitVector As Vector3D
        Get
            Dim v As Vector3D = Member_DirVector
            If v.LengthSquared > 0 Then v.Normalize()
            Return v
        End Get
    End Property

    ''' <summary>Turn about Z, then about Y, that brings the segment onto +Z (radians, Pat_Math.ComputeMemberAlignmentAngles).</summary>
    Public ReadOnly Property XYAngle2 As Decimal
        Get
            Dim xy, xz As Decimal
            Dim v As Vector3D = Member_Dir_UnitVector
            Pat_Math.ComputeMemberAlignmentAngles(v, xy, xz)
            Return xy
        End Get
    End Property

    Public ReadOnly Property XZAngle2 As Decimal
        Get
            Dim xy, xz As Decimal
            Dim v As Vector3D = Member_Dir_UnitVector
            Pat_Math.ComputeMemberAlignmentAngles(v, xy, xz)
            Return xz
        End Get
    End Property
End Class
