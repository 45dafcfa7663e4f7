' Turns an arm member's straight start–end line into a chain of bend points and segments, keeps
' per-segment flange direction references, and works out common-point brace offsets and member
' connection ordering. SetBendConnectingPoints builds the bend points for MB and HB members and
' passes them to SetIFCSegments. SetExtensionBasedOnSegments then moves the member's start and end
' onto the bend points nearest the old ends and records those segment numbers.
' CaptureLockedFlangeSideReferences stores normalised FlangeH/FlangeE directions, one per segment,
' for flange-surface members, and TryGetLockedFlangeSideReference reads them back by segment
' position. The brace-offset methods move both ends by the profile's FirstBM along flange side
' directions before applying offsets to one end or both. The connection-order helpers rank
' connected members by the _MClassConnectionOrder table and test whether two member classes are
' related.
Imports Tekla.Structures.Geometry3d
Imports Tekla.Structures.Model
Imports Tekla.Structures.Catalogs
Imports Tekla.Structures.Filtering
Imports Tekla.Structures.Filtering.Categories
Imports syleza3d
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Runtime

Partial Public Class Pat_IFC_Member
    Inherits Pat_Member
    Implements IDisposable
    Implements INotifyPropertyChanged

#Region "Fields"
    ''' <summary>
    ''' Normalised FlangeH direction for each IFCSegments entry, at the same index; a segment that
    ''' was Nothing is stored as a zero vector so the indexes stay aligned.
    ''' </summary>
    Private LockedFlangeHReferences As List(Of Windows.Media.Media3D.Vector3D)
    Private LockedFlangeEReferences As List(Of Windows.Media.Media3D.Vector3D)
    ''' <summary>
    ''' True only when the last capture stored at least one vector longer than the epsilon
    ''' threshold.
    ''' </summary>
    Private HasLockedFlangeSideReferences As Boolean
    ''' <summary>
    ''' Indexes into the bend point list that became the member's start and end, in that order.
    ''' </summary>
    Private LockedMemberSegmentNumbers As List(Of Integer)
    Private LockedIFCSegments As List(Of IFCMemberSegment)
    ''' <summary>
    ''' Bend length clamped at zero; a negative ArmTipBendLength stores 0.
    ''' </summary>
    Private BendExtensionLength As Decimal
    ''' <summary>
    ''' Length of the tip shift measured along the member direction; stays 0 unless an MB or HB bend
    ''' was built.
    ''' </summary>
    Private BendEndOffsetLength As Decimal
    Private disposedValue As Boolean
    ''' <summary>
    ''' Compared with LengthSquared, so a vector counts as non-zero only when its length is above
    ''' 1e-6.
    ''' </summary>
    Private Const LockedFlangeSideReferenceEpsilon As Double = 0.000000000001

    ' Defines the relative connection order used when assigning member-member connections.
    ' Lower numbers are processed first, and equal numbers form the "same order" group.
    ' Multiple MClass values can share one number.
#End Region

    ''' <summary>
    ''' Matches two members by PanelID and MemberNum, case-sensitive; a Nothing on either side gives
    ''' False. With CompareFlangeSide set, FlangeSymmetrySide must also match, and a missing side
    ''' compares as empty text.
    ''' </summary>
    Private Shared Function IsSameMemberIdentity(ByVal FirstMember As Pat_IFC_Member, ByVal SecondMember As Pat_IFC_Member, Optional ByVal CompareFlangeSide As Boolean = False) As Boolean
        If FirstMember Is Nothing OrElse SecondMember Is Nothing Then Return False
        Return String.Equals(FirstMember.PanelID, SecondMember.PanelID, StringComparison.Ordinal) AndAlso String.Equals(FirstMember.MemberNum, SecondMember.MemberNum, StringComparison.Ordinal) AndAlso (CompareFlangeSide = False OrElse String.Equals(CStr(If(FirstMember.FlangeSymmetrySide, "")), CStr(If(SecondMember.FlangeSymmetrySide, "")), StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' Applies offsets at both ends in one call and then always runs
    ''' SetAllMasterArmToArmConnOffset. The side-specific variants handle a single end and skip the
    ''' arm-to-arm step, and no profile lookup function is passed here.
    ''' </summary>
    <Obsolete>
    Public Sub SetCommonPointBraceOffset(ByVal TowerIFCMembers As ObservableCollection(Of Pat_IFC_Member), ByVal TranBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)), ByVal LongBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)), ByVal DiaBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)), ByVal ArmTipBendLength As Decimal, ByVal ArmTipPlateWidth As Decimal)
        'Here we assume that the member subjected to bracing will have a symmectrical profile (Channel,Equal Angle)
        If TowerIFCMembers Is Nothing Then Exit Sub
        If Me.DesignGroupData Is Nothing OrElse Me.DesignGroupData.TGProfile Is Nothing Then Exit Sub

        ' Lookups run against this list snapshot, so changes to the observable collection during
        ' the offset calls do not affect which member is found.
        Dim TowerMemberList As List(Of Pat_IFC_Member) = TowerIFCMembers.ToList
        ' Finds the first tower member whose PanelID and MemberNum match the linked member,
        ' without comparing flange side; gives Nothing when none matches.
        Dim ResolveConnectedMember As Func(Of IFCMemConnect, Pat_IFC_Member) = Function(ConnData) TowerMemberList.FirstOrDefault(Function(TowerMember) IsSameMemberIdentity(TowerMember, ConnData.LinkedMember))
        Dim Dict_BraceConn As Dictionary(Of String, List(Of IFCMemConnect)) = GetDict_BraceConn(TranBraceConnDict, LongBraceConnDict, DiaBraceConnDict)
        Dim ShearEdgeDistance As Decimal = Me.DesignGroupData.BoltParameters.ShearEdgeDistance
        Dim MemberFirstBM As Decimal = Me.DesignGroupData.TGProfile.FirstBM
        ' The start end uses the FlangeH reference and the end uses the FlangeE reference, so the
        ' two ends can move in different directions.
        Dim FlangeHRefDir As Windows.Media.Media3D.Vector3D = GetLockedOrCurrentFlangeSideReference(True)
        Dim FlangeERefDir As Windows.Media.Media3D.Vector3D = GetLockedOrCurrentFlangeSideReference(False)
        ' Shifts each end by FirstBM along its flange direction. For example, start (1000, 0, 0),
        ' FirstBM 20 and direction (0, 1, 0) give (1000, 20, 0).
        Dim StartCentralPt As New Point3(StartX + MemberFirstBM * FlangeHRefDir.X, StartY + MemberFirstBM * FlangeHRefDir.Y, StartZ + MemberFirstBM * FlangeHRefDir.Z)
        Dim EndCentralPt As New Point3(EndX + MemberFirstBM * FlangeERefDir.X, EndY + MemberFirstBM * FlangeERefDir.Y, EndZ + MemberFirstBM * FlangeERefDir.Z)

        ' Runs before any offset call so that both offset methods receive the same adjusted
        ' central points.
        Call SetFlangeOffsetPointToExtendedLimit(StartCentralPt, EndCentralPt)
        Dim apply_Start_BraceCl_Offset_Vector As New Windows.Media.Media3D.Vector3D
        Dim apply_End_BraceCl_Offset_Vector As New Windows.Media.Media3D.Vector3D

        ' An end at a common-point node, or one whose offset is already included, is skipped so
        ' its offset is not applied twice.
        Dim isStartCommonPointNode As Boolean = IsMemberCommonPointNode(Me.PG_StartNode)
        Dim isEndCommonPointNode As Boolean = IsMemberCommonPointNode(Me.PG_EndNode)

        If Me.Already_Start_CommonPoint_Offset_Included = False AndAlso isStartCommonPointNode = False Then Call SetCommonPointBraceOffsetFactMethod(TowerIFCMembers, Dict_BraceConn, StartCentralPt, EndCentralPt, ShearEdgeDistance, ArmTipBendLength, ArmTipPlateWidth, apply_Start_BraceCl_Offset_Vector, ResolveConnectedMember, Nothing)

        If Me.Already_End_CommonPoint_Offset_Included = False AndAlso isEndCommonPointNode = False Then Call SetCommonPointBraceOffsetFactMethodForEndOffset(TowerIFCMembers, Dict_BraceConn, StartCentralPt, EndCentralPt, ShearEdgeDistance, ArmTipBendLength, ArmTipPlateWidth, apply_End_BraceCl_Offset_Vector, ResolveConnectedMember, Nothing)
        ' Called whether or not either end offset was applied.
        Call SetAllMasterArmToArmConnOffset(TowerIFCMembers, Nothing, ArmTipBendLength, ArmTipPlateWidth)

    End Sub

    ''' <summary>
    ''' Public entry that builds its own member resolver from a snapshot of the collection and
    ''' supplies no profile lookup function.
    ''' </summary>
    Public Sub SetCommonPointBraceOffsetAtSide(ByVal TowerIFCMembers As ObservableCollection(Of Pat_IFC_Member), ByVal TranBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)), ByVal LongBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)), ByVal DiaBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)), ByVal ArmTipBendLength As Decimal, ByVal ArmTipPlateWidth As Decimal, ByVal IsStartSide As Boolean)
        If TowerIFCMembers Is Nothing Then Exit Sub
        Dim TowerMemberList As List(Of Pat_IFC_Member) = TowerIFCMembers.ToList
        Call SetCommonPointBraceOffsetFromSideCore(TowerIFCMembers, TranBraceConnDict, LongBraceConnDict, DiaBraceConnDict, ArmTipBendLength, ArmTipPlateWidth, IsStartSide, Function(ConnData) TowerMemberList.FirstOrDefault(Function(TowerMember) IsSameMemberIdentity(TowerMember, ConnData.LinkedMember)), Nothing)
    End Sub

    ''' <summary>
    ''' The caller supplies the resolver and the per-profile member lookup, so one set of functions
    ''' can be reused across many members.
    ''' </summary>
    Friend Sub SetCommonPointBraceOffsetAtSideCore(ByVal TowerIFCMembers As ObservableCollection(Of Pat_IFC_Member),
                                                   ByVal TranBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)),
                                                   ByVal LongBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)),
                                                   ByVal DiaBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)),
                                                   ByVal ArmTipBendLength As Decimal,
                                                   ByVal ArmTipPlateWidth As Decimal,
                                                   ByVal IsStartSide As Boolean,
                                                   ByVal ResolveConnectedMember As Func(Of IFCMemConnect, Pat_IFC_Member),
                                                   ByVal GetCachedMembersOfProfile As Func(Of String, IReadOnlyList(Of Pat_IFC_Member)))
        ' This variant is side-specific and updates only one member end.
        SetCommonPointBraceOffsetFromSideCore(TowerIFCMembers, TranBraceConnDict, LongBraceConnDict, DiaBraceConnDict, ArmTipBendLength, ArmTipPlateWidth, IsStartSide, ResolveConnectedMember, GetCachedMembersOfProfile)
    End Sub

    ''' <summary>
    ''' Shared body of both side-specific entries; it computes the same central points as the
    ''' two-end version but applies the offset only to the requested end.
    ''' </summary>
    Private Sub SetCommonPointBraceOffsetFromSideCore(ByVal TowerIFCMembers As ObservableCollection(Of Pat_IFC_Member),
                                                      ByVal TranBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)),
                                                      ByVal LongBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)),
                                                      ByVal DiaBraceConnDict As Dictionary(Of String, List(Of IFCMemConnect)),
                                                      ByVal ArmTipBendLength As Decimal,
                                                      ByVal ArmTipPlateWidth As Decimal,
                                                      ByVal IsStartSide As Boolean,
                                                      ByVal ResolveConnectedMember As Func(Of IFCMemConnect, Pat_IFC_Member),
                                                      ByVal GetCachedMembersOfProfile As Func(Of String, IReadOnlyList(Of Pat_IFC_Member)))
        If TowerIFCMembers Is Nothing Then Exit Sub
        If Me.DesignGroupData Is Nothing OrElse Me.DesignGroupData.TGProfile Is Nothing Then Exit Sub

        ' Merges the transverse, longitudinal and diagonal brace dictionaries into one lookup
        ' keyed by string.
        Dim Dict_BraceConn As Dictionary(Of String, List(Of IFCMemConnect)) = GetDict_BraceConn(TranBraceConnDict, LongBraceConnDict, DiaBraceConnDict)
        Dim ShearEdgeDistance As Decimal = Me.DesignGroupData.BoltParameters.ShearEdgeDistance
        Dim MemberFirstBM As Decimal = Me.DesignGroupData.TGProfile.FirstBM
        Dim FlangeHRefDir As Windows.Media.Media3D.Vector3D = GetLockedOrCurrentFlangeSideReference(True)
        Dim FlangeERefDir As Windows.Media.Media3D.Vector3D = GetLockedOrCurrentFlangeSideReference(False)
        ' Both central points are always computed, because each side's offset method takes the
        ' start and end points together.
        Dim StartCentralPt As New Point3(StartX + MemberFirstBM * FlangeHRefDir.X, StartY + MemberFirstBM * FlangeHRefDir.Y, StartZ + MemberFirstBM * FlangeHRefDir.Z)
        Dim EndCentralPt As New Point3(EndX + MemberFirstBM * FlangeERefDir.X, EndY + MemberFirstBM * FlangeERefDir.Y, EndZ + MemberFirstBM * FlangeERefDir.Z)

        ' May move both central points before they are used.
        Call SetFlangeOffsetPointToExtendedLimit(StartCentralPt, EndCentralPt)
        Dim apply_BraceCl_Offset_Vector As New Windows.Media.Media3D.Vector3D

        ' One offset vector is shared, since only one branch runs per call.
        If IsStartSide = True Then
            ' Start side: only the start offset is updated.
            If Me.Already_Start_CommonPoint_Offset_Included = False AndAlso IsMemberCommonPointNode(Me.PG_StartNode) = False Then Call SetCommonPointBraceOffsetFactMethod(TowerIFCMembers, Dict_BraceConn, StartCentralPt, EndCentralPt, ShearEdgeDistance, ArmTipBendLength, ArmTipPlateWidth, apply_BraceCl_Offset_Vector, ResolveConnectedMember, GetCachedMembersOfProfile)
        Else
            ' End side: only the end offset is updated.
            If Me.Already_End_CommonPoint_Offset_Included = False AndAlso IsMemberCommonPointNode(Me.PG_EndNode) = False Then Call SetCommonPointBraceOffsetFactMethodForEndOffset(TowerIFCMembers, Dict_BraceConn, StartCentralPt, EndCentralPt, ShearEdgeDistance, ArmTipBendLength, ArmTipPlateWidth, apply_BraceCl_Offset_Vector, ResolveConnectedMember, GetCachedMembersOfProfile)
        End If

    End Sub
    ''' <summary>
    ''' Builds bend points from the bend length and plate width, stores them as IFC segments, and
    ''' then moves the member's ends onto them. Only MB and HB members get geometry; any other class
    ''' only resets the two bend length fields.
    ''' </summary>
    Public Sub SetBendConnectingPoints(ByVal _ArmTipBendLength As Decimal, ByVal _ArmTipPlateWidth As Decimal)

        Dim Point_1, Point_2, Point_3, Point_4 As New Point3

        ' For example, -5 is stored as 0.
        Me.BendExtensionLength = Math.Max(0, _ArmTipBendLength)
        ' Nothing on a Decimal is 0, so any previous bend end offset is cleared before a new one
        ' is calculated.
        Me.BendEndOffsetLength = Nothing

        ' A main arm bends along X and is widened by half the plate width along Y; an auxiliary
        ' arm swaps the two axes. For example, bend 100 and plate 60 on a main arm give Offset_X
        ' 100, Offset_Y 0, Auxilary_Offset_X 0 and Auxilary_Offset_Y 30.
        Dim Offset_X As Decimal = If(Me.IsAuxilaryArm = False, _ArmTipBendLength, 0)
        Dim Offset_Y As Decimal = If(Me.IsAuxilaryArm = False, 0, _ArmTipBendLength)
        Dim Auxilary_Offset_X As Decimal = If(Me.IsAuxilaryArm = False, 0, _ArmTipPlateWidth / 2)
        Dim Auxilary_Offset_Y As Decimal = If(Me.IsAuxilaryArm = False, _ArmTipPlateWidth / 2, 0)

        Dim P1 As Point3 = New Point3(Me.StartX, Me.StartY, Me.StartZ)
        Dim P2 As Point3 = New Point3(Me.EndX, Me.EndY, Me.EndZ)
        ' Without reverse flange, the root is the member's end and the other point is its start;
        ' reverse flange swaps them. P1 and P2 keep the original ends for the later nearest-point
        ' match.
        Dim RootPoint As Point3 = If(Me.IsReverseFlange = False, New Point3(Me.EndX, Me.EndY, Me.EndZ), New Point3(Me.StartX, Me.StartY, Me.StartZ))
        Dim EndPoint As Point3 = If(Me.IsReverseFlange = False, New Point3(Me.StartX, Me.StartY, Me.StartZ), New Point3(Me.EndX, Me.EndY, Me.EndZ))

        ' If FlangeSymmetrySide matches none of the four cases, the points stay as freshly
        ' constructed Point3 values.
        If Me.MClass = MainClass.MB Then
            If Me.FlangeSymmetrySide = MemberSymmetrySide.Left Then
                ' Left side worked example with bend 100, plate 60, root (0,0,0) and other end
                ' (2000,0,500): Point_1 (-100,0,0), Point_2 (0,0,0), Point_3 (1900,30,500),
                ' Point_4 (2000,30,500). Right flips the Y signs, Top flips the X signs, and
                ' Bottom flips both.
                Point_1 = New Point3(RootPoint.x - Offset_X, RootPoint.y + Offset_Y, RootPoint.z)
                Point_2 = New Point3(RootPoint.x, RootPoint.y, RootPoint.z)
                Point_3 = New Point3(EndPoint.x + Auxilary_Offset_X - Offset_X, EndPoint.y + Offset_Y + Auxilary_Offset_Y, EndPoint.z)
                Point_4 = New Point3(EndPoint.x + Auxilary_Offset_X, EndPoint.y + Auxilary_Offset_Y, EndPoint.z)
            ElseIf Me.FlangeSymmetrySide = MemberSymmetrySide.Right Then
                Point_1 = New Point3(RootPoint.x - Offset_X, RootPoint.y - Offset_Y, RootPoint.z)
                Point_2 = New Point3(RootPoint.x, RootPoint.y, RootPoint.z)
                Point_3 = New Point3(EndPoint.x + Auxilary_Offset_X - Offset_X, EndPoint.y - Offset_Y - Auxilary_Offset_Y, EndPoint.z)
                Point_4 = New Point3(EndPoint.x + Auxilary_Offset_X, EndPoint.y - Auxilary_Offset_Y, EndPoint.z)
            ElseIf Me.FlangeSymmetrySide = MemberSymmetrySide.Top Then
                Point_1 = New Point3(RootPoint.x + Offset_X, RootPoint.y + Offset_Y, RootPoint.z)
                Point_2 = New Point3(RootPoint.x, RootPoint.y, RootPoint.z)
                Point_3 = New Point3(EndPoint.x - Auxilary_Offset_X + Offset_X, EndPoint.y + Offset_Y + Auxilary_Offset_Y, EndPoint.z)
                Point_4 = New Point3(EndPoint.x - Auxilary_Offset_X, EndPoint.y + Auxilary_Offset_Y, EndPoint.z)
            ElseIf Me.FlangeSymmetrySide = MemberSymmetrySide.Bottom Then
                Point_1 = New Point3(RootPoint.x + Offset_X, RootPoint.y - Offset_Y, RootPoint.z)
                Point_2 = New Point3(RootPoint.x, RootPoint.y, RootPoint.z)
                Point_3 = New Point3(EndPoint.x - Auxilary_Offset_X + Offset_X, EndPoint.y - Offset_Y - Auxilary_Offset_Y, EndPoint.z)
                Point_4 = New Point3(EndPoint.x - Auxilary_Offset_X, EndPoint.y - Auxilary_Offset_Y, EndPoint.z)
            End If

            ' The direction uses the middle run between the two bends; SetExtensionBasedOnSegments
            ' later replaces it.
            Me.Member_DirVector = Point_3 - Point_2

            ' The segment number order flips with reverse flange, so the numbering follows the
            ' root-to-tip order of the points.
            Dim SegMemNum As List(Of Integer) = If(Me.IsReverseFlange = False, New List(Of Integer) From {2, 1}, New List(Of Integer) From {1, 2})
            Dim Points As List(Of Point3) = New List(Of Point3) From {Point_1, Point_2, Point_3, Point_4}
            ' Only the component of the tip shift along the member direction is kept as the end
            ' offset.
            Me.BendEndOffsetLength = LengthAlongDirectionVector(Point_4 - New Point3(EndPoint.x, EndPoint.y, EndPoint.z), GetMemberDirectionVector(Me))
            Call Me.SetIFCSegments(Points, SegMemNum)

            ' Uses the ends captured before any change, so the match is against the original
            ' geometry.
            Call Me.SetExtensionBasedOnSegments(Points:=Points, Start_P1:=P1, End_P2:=P2)


        ElseIf Me.MClass = MainClass.HB Then

            ' HB uses three points: a straight run from the root to the bend point, then a short
            ' leg to the shifted tip.
            Point_1 = New Point3(RootPoint.x, RootPoint.y, RootPoint.z)
            If Me.FlangeSymmetrySide = MemberSymmetrySide.Left Then
                Point_3 = New Point3(EndPoint.x + Auxilary_Offset_X, EndPoint.y + Auxilary_Offset_Y, EndPoint.z)
                Point_2.x = EndPoint.x - Offset_X + Auxilary_Offset_X
                Point_2.y = EndPoint.y + Offset_Y + Auxilary_Offset_Y
                ' Point_2's Z is taken from the line Point_1–Point_3 through Pat_Math.LinePoint,
                ' keyed on the coordinate the bend moves along: Y for auxiliary arms, X otherwise.
                ' Left example with bend 100 and plate 60 on a main arm: Point_3 is the tip plus
                ' (0,30,0) and Point_2 is the tip plus (-100,30) in X and Y.
                Point_2.z = If(Me.IsAuxilaryArm = True, Pat_Math.LinePoint(Point_1, Point_3, 0, Point_2.y, 0, "Z", "X"), Pat_Math.LinePoint(Point_1, Point_3, Point_2.x, 0, 0, "Z", "Y"))

            ElseIf Me.FlangeSymmetrySide = MemberSymmetrySide.Right Then
                Point_3 = New Point3(EndPoint.x + Auxilary_Offset_X, EndPoint.y - Auxilary_Offset_Y, EndPoint.z)
                Point_2.x = EndPoint.x - Offset_X + Auxilary_Offset_X
                Point_2.y = EndPoint.y - Offset_Y - Auxilary_Offset_Y
                Point_2.z = If(Me.IsAuxilaryArm = True, Pat_Math.LinePoint(Point_1, Point_3, 0, Point_2.y, 0, "Z", "X"), Pat_Math.LinePoint(Point_1, Point_3, Point_2.x, 0, 0, "Z", "Y"))


            ElseIf Me.FlangeSymmetrySide = MemberSymmetrySide.Top Then
                Point_3 = New Point3(EndPoint.x - Auxilary_Offset_X, EndPoint.y + Auxilary_Offset_Y, EndPoint.z)
                Point_2.x = EndPoint.x + Offset_X - Auxilary_Offset_X
                Point_2.y = EndPoint.y + Offset_Y + Auxilary_Offset_Y
                Point_2.z = If(Me.IsAuxilaryArm = True, Pat_Math.LinePoint(Point_1, Point_3, 0, Point_2.y, 0, "Z", "X"), Pat_Math.LinePoint(Point_1, Point_3, Point_2.x, 0, 0, "Z", "Y"))
            ElseIf Me.FlangeSymmetrySide = MemberSymmetrySide.Bottom Then
                Point_3 = New Point3(EndPoint.x - Auxilary_Offset_X, EndPoint.y - Auxilary_Offset_Y, EndPoint.z)
                Point_2.x = EndPoint.x + Offset_X - Auxilary_Offset_X
                Point_2.y = EndPoint.y - Offset_Y - Auxilary_Offset_Y
                Point_2.z = If(Me.IsAuxilaryArm = True, Pat_Math.LinePoint(Point_1, Point_3, 0, Point_2.y, 0, "Z", "X"), Pat_Math.LinePoint(Point_1, Point_3, Point_2.x, 0, 0, "Z", "Y"))
            End If
            ' The direction runs from the root to the bend point, not to the tip.
            Me.Member_DirVector = Point_2 - Point_1

            ' With only three points, HB segment numbers start at 0, unlike the MB list.
            Dim SegMemNum As List(Of Integer) = If(Me.IsReverseFlange = False, New List(Of Integer) From {1, 0}, New List(Of Integer) From {0, 1})
            Dim Points As List(Of Point3) = New List(Of Point3) From {Point_1, Point_2, Point_3}

            ' Same projection as in the MB case, here taken from the HB tip point Point_3.
            Me.BendEndOffsetLength = LengthAlongDirectionVector(Point_3 - New Point3(EndPoint.x, EndPoint.y, EndPoint.z), GetMemberDirectionVector(Me))
            Call Me.SetIFCSegments(Points, SegMemNum)
            Call Me.SetExtensionBasedOnSegments(Points:=Points, Start_P1:=P1, End_P2:=P2)

        End If
    End Sub

    ''' <summary>
    ''' Moves the member's start and end onto the bend points nearest the original ends and locks
    ''' that choice. Any invalid index, or both ends mapping to the same point, leaves the member
    ''' unchanged.
    ''' </summary>
    Private Sub SetExtensionBasedOnSegments(ByVal Points As List(Of Point3), ByVal Start_P1 As Point3, ByVal End_P2 As Point3)
        If Points Is Nothing OrElse Points.Count < 2 OrElse Start_P1 Is Nothing OrElse End_P2 Is Nothing Then Exit Sub
        ' In the MB example above, the original end P2 equals Point_2, and the start lies 30 from
        ' Point_4 but about 104 from Point_3, so a nearest-point pick gives indexes 3 and 1.
        Dim StartPointIndex As Integer = GetClosestPointIndex(Points, Start_P1)
        Dim EndPointIndex As Integer = GetClosestPointIndex(Points, End_P2)

        If StartPointIndex < 0 OrElse EndPointIndex < 0 Then Exit Sub
        If StartPointIndex >= Points.Count OrElse EndPointIndex >= Points.Count Then Exit Sub
        ' Prevents a zero-length member.
        If StartPointIndex = EndPointIndex Then Exit Sub

        Dim Start_Point As Point3 = Points(StartPointIndex)
        Dim End_Point As Point3 = Points(EndPointIndex)
        If Start_Point Is Nothing OrElse End_Point Is Nothing Then Exit Sub
        Me.StartX = Start_Point.X
        Me.StartY = Start_Point.Y
        Me.StartZ = Start_Point.Z

        Me.EndX = End_Point.X
        Me.EndY = End_Point.Y
        Me.EndZ = End_Point.Z
        ' Rebuilt from the new ends, replacing the direction set by SetBendConnectingPoints.
        Me.Member_DirVector = New Windows.Media.Media3D.Vector3D(EndX - StartX, EndY - StartY, EndZ - StartZ)
        Me.LockedMemberSegmentNumbers = New List(Of Integer) From {StartPointIndex, EndPointIndex}
        ' A separate list, so later additions or removals in IFCSegments do not change the locked
        ' set.
        Me.LockedIFCSegments = If(Me.IFCSegments Is Nothing, Nothing, New List(Of IFCMemberSegment)(Me.IFCSegments))
    End Sub


    ''' <summary>
    ''' Asks each segment, in list order, to set its own rotation and orientation.
    ''' </summary>
    Public Sub SetFlangeRotationAndOrientation()
        Dim MemberSegment As IFCMemberSegment

        For Each MemberSegment In Me.IFCSegments
            MemberSegment.SetSegmentsRotationAndOrientation()
        Next

    End Sub

    ''' <summary>
    ''' Only flange-surface members keep locked side references.
    ''' </summary>
    Public Function ShouldLockFlangeSideReferences() As Boolean
        Return Surface = IFCModelSurfaceType.Flange
    End Function

    ''' <summary>
    ''' Empties both lists in place and drops the flag, so TryGetLockedFlangeSideReference returns
    ''' False until the next capture.
    ''' </summary>
    Public Sub ClearLockedFlangeSideReferences()
        Me.LockedFlangeHReferences.Clear()
        Me.LockedFlangeEReferences.Clear()
        Me.HasLockedFlangeSideReferences = False
    End Sub

    ''' <summary>
    ''' Rebuilds the cache from scratch. When the member is not a flange surface or has no segments,
    ''' the cache stays empty and the flag stays False.
    ''' </summary>
    Public Sub CaptureLockedFlangeSideReferences()
        ' Cache the current FlangeH/FlangeE directions of each segment.
        Call ClearLockedFlangeSideReferences()
        If ShouldLockFlangeSideReferences() = False OrElse Me.IFCSegments Is Nothing OrElse Me.IFCSegments.Count = 0 Then Exit Sub

        Dim iSeg As IFCMemberSegment
        For Each iSeg In Me.IFCSegments
            Dim FlangeH As New Windows.Media.Media3D.Vector3D()
            Dim FlangeE As New Windows.Media.Media3D.Vector3D()
            ' A Nothing segment still adds a zero vector to each list, keeping both lists
            ' index-aligned with IFCSegments.
            If iSeg IsNot Nothing Then
                ' Vector3D is a structure, so normalising these local copies leaves the segment's
                ' own vectors unchanged.
                FlangeH = iSeg.FlangeH_DirVector
                FlangeE = iSeg.FlangeE_DirVector
                ' Vectors at or below the threshold are stored as they are instead of being
                ' normalised.
                If FlangeH.LengthSquared > LockedFlangeSideReferenceEpsilon Then FlangeH.Normalize()
                If FlangeE.LengthSquared > LockedFlangeSideReferenceEpsilon Then FlangeE.Normalize()
            End If
            Me.LockedFlangeHReferences.Add(FlangeH)
            Me.LockedFlangeEReferences.Add(FlangeE)
        Next

        ' The flag is set if any single vector in either list is above the threshold.
        Me.HasLockedFlangeSideReferences = Me.LockedFlangeHReferences.Any(Function(Dir) Dir.LengthSquared > LockedFlangeSideReferenceEpsilon) OrElse Me.LockedFlangeEReferences.Any(Function(Dir) Dir.LengthSquared > LockedFlangeSideReferenceEpsilon)
    End Sub

    ''' <summary>
    ''' Returns the cached pair for a segment, found by the segment's position in IFCSegments. This
    ''' relies on the list still being in the order it had at capture time.
    ''' </summary>
    Public Function TryGetLockedFlangeSideReference(ByVal TargetSegment As IFCMemberSegment, ByRef LockedFlangeH As Windows.Media.Media3D.Vector3D, ByRef LockedFlangeE As Windows.Media.Media3D.Vector3D) As Boolean
        ' Both out values start as zero vectors, so every early False return leaves them at zero.
        LockedFlangeH = New Windows.Media.Media3D.Vector3D()
        LockedFlangeE = New Windows.Media.Media3D.Vector3D()

        If ShouldLockFlangeSideReferences() = False OrElse Me.HasLockedFlangeSideReferences = False OrElse TargetSegment Is Nothing OrElse Me.IFCSegments Is Nothing Then Return False

        ' A segment no longer in the list gives -1 and therefore False.
        Dim SegmentIndex As Integer = Me.IFCSegments.IndexOf(TargetSegment)
        If SegmentIndex < 0 OrElse SegmentIndex >= Me.LockedFlangeHReferences.Count OrElse SegmentIndex >= Me.LockedFlangeEReferences.Count Then Return False

        LockedFlangeH = Me.LockedFlangeHReferences(SegmentIndex)
        LockedFlangeE = Me.LockedFlangeEReferences(SegmentIndex)
        ' True if either vector is non-negligible, so one of the two returned values may still be
        ' zero.
        Return LockedFlangeH.LengthSquared > LockedFlangeSideReferenceEpsilon OrElse LockedFlangeE.LengthSquared > LockedFlangeSideReferenceEpsilon
    End Function

    ''' <summary>
    ''' Finds the order value of the table key found inside the MClass text, ignoring case; a blank
    ''' value or no match gives -1.
    ''' </summary>
    Public Shared Function GetMClassConnectionOrderValue(ByVal _MClass As String) As Decimal
        If String.IsNullOrWhiteSpace(_MClass) Then Return -1

        Dim MatchedOrderValue As Decimal = -1
        Dim MatchedKeyLength As Integer = -1
        Dim ConnectionOrderItem As KeyValuePair(Of String, Decimal)


        For Each ConnectionOrderItem In Pat_IFC_Member._MClassConnectionOrder

            ' A substring test, so a key matches anywhere inside a composite MClass value.
            If InStr(_MClass, ConnectionOrderItem.Key, vbTextCompare) <= 0 Then Continue For

            ' Prefer the longest matching MClass token so composite values keep their most specific order.
            If ConnectionOrderItem.Key.Length > MatchedKeyLength OrElse (ConnectionOrderItem.Key.Length = MatchedKeyLength AndAlso (MatchedOrderValue < 0 OrElse ConnectionOrderItem.Value < MatchedOrderValue)) Then
                ' With the keys "B" at 1 and "AB" at 2, the value "xab" matches both, and "AB"
                ' wins because it is longer. Between equal-length keys, the smaller value wins.
                MatchedOrderValue = ConnectionOrderItem.Value
                MatchedKeyLength = ConnectionOrderItem.Key.Length
            End If

        Next

        Return MatchedOrderValue
    End Function

    ''' <summary>
    ''' Drops the fraction, so values 2 and 2.7 fall into group 2; an unknown class stays -1.
    ''' </summary>
    Private Function GetMClassConnectionOrderIndex(ByVal _MClass As String) As Integer
        Dim ConnectionOrderValue As Decimal = GetMClassConnectionOrderValue(_MClass)
        If ConnectionOrderValue < 0 Then Return -1

        ' Multiple MClass values may share one order number.
        Return CInt(Math.Truncate(ConnectionOrderValue))
    End Function

    ''' <summary>
    ''' Orders the eligible candidates by connection-order group, lowest group first, keeping input
    ''' order within each group, and puts unordered candidates last. Nothing entries, the current
    ''' connection and duplicates are left out, and a Nothing list gives an empty result.
    ''' </summary>
    Private Function GetConnectedMemberCandidatesForOrdering(ByVal ConnGroupMClass As String,
                                                             ByVal ConnectedMemCandidates As List(Of IFCMemConnect),
                                                             ByVal CurrentConnectionData As IFCMemConnect) As List(Of IFCMemConnect)
        Dim OrderedMemberCandidates As New List(Of IFCMemConnect)
        If ConnectedMemCandidates Is Nothing Then Return OrderedMemberCandidates

        ' Gathers the distinct truncated groups in the table, sorted ascending.
        Dim ConnectionOrderIndexes As New List(Of Integer)
        Dim ConnectionOrderItem As KeyValuePair(Of String, Decimal)
        For Each ConnectionOrderItem In Pat_IFC_Member._MClassConnectionOrder
            Dim ConnectionOrderIndex As Integer = CInt(Math.Truncate(ConnectionOrderItem.Value))
            If ConnectionOrderIndexes.Contains(ConnectionOrderIndex) = False Then ConnectionOrderIndexes.Add(ConnectionOrderIndex)
        Next
        ConnectionOrderIndexes.Sort()

        ' For example, with the group class at 2 and candidates A at 3, B unknown and C at 1: C is
        ' ineligible and dropped, A is added here, and B is appended below, giving A, B.
        For Each ConnectionOrderIndex In ConnectionOrderIndexes
            For Each ConnectionData In ConnectedMemCandidates
                If ConnectionData Is Nothing Then Continue For
                If CurrentConnectionData IsNot Nothing AndAlso ConnectionData.Equals(CurrentConnectionData) Then Continue For
                If MemberGroupTypeEligibleInLengthShortening(ConnGroupMClass, ConnectionData.MClass) = False Then Continue For
                If GetMClassConnectionOrderIndex(ConnectionData.MClass) <> ConnectionOrderIndex Then Continue For
                If OrderedMemberCandidates.Contains(ConnectionData) = False Then OrderedMemberCandidates.Add(ConnectionData)
            Next
        Next

        ' Candidates whose class has no order group come after every ordered one.
        For Each ConnectionData In ConnectedMemCandidates
            If ConnectionData Is Nothing Then Continue For
            If CurrentConnectionData IsNot Nothing AndAlso ConnectionData.Equals(CurrentConnectionData) Then Continue For
            If MemberGroupTypeEligibleInLengthShortening(ConnGroupMClass, ConnectionData.MClass) = False Then Continue For
            If GetMClassConnectionOrderIndex(ConnectionData.MClass) >= 0 Then Continue For
            If OrderedMemberCandidates.Contains(ConnectionData) = False Then OrderedMemberCandidates.Add(ConnectionData)
        Next

        Return OrderedMemberCandidates
    End Function

    ''' <summary>
    ''' An unknown order on either side always allows shortening.
    ''' </summary>
    Private Function MemberGroupTypeEligibleInLengthShortening(ByVal CurrentMClass As String, ByVal ConnMClass As String) As Boolean
        ' Decide whether the connected member is allowed to trigger shortening for the current member group.
        Dim CurrentOrderIndex As Integer = GetMClassConnectionOrderIndex(CurrentMClass)
        Dim ConnectedOrderIndex As Integer = GetMClassConnectionOrderIndex(ConnMClass)
        ' For example, a current group of 2 against a connected group of 1 gives False, and
        ' against 2 or 3 gives True.
        If CurrentOrderIndex < 0 OrElse ConnectedOrderIndex < 0 Then Return True

        ' The current member only shortens against members that are equal or later in connection order.
        Return ConnectedOrderIndex >= CurrentOrderIndex
    End Function

    ''' <summary>
    ''' Tests whether two member classes are related by case-insensitive containment, first on the
    ''' whole text and then line by line. Blank or Nothing input gives False.
    ''' </summary>
    Friend Shared Function AreMembersEligibleForConnectedSearch(ByVal ToCheckMember_MClass As String, ByVal ConnectedMember_MClass As String) As Boolean
        Dim _ToCheckMember_MClass As String = If(ToCheckMember_MClass, "").Trim
        Dim _ConnectedMember_MClass As String = If(ConnectedMember_MClass, "").Trim
        If _ToCheckMember_MClass = "" OrElse _ConnectedMember_MClass = "" Then Return False

        ' For example, "HB" inside "HB1" already counts as a match in either direction.
        If InStr(_ToCheckMember_MClass, _ConnectedMember_MClass, vbTextCompare) > 0 OrElse InStr(_ConnectedMember_MClass, _ToCheckMember_MClass, vbTextCompare) > 0 Then Return True

        Dim AreMemberGroupTypeEligibleForConnectedSearch As Boolean = False

        ' Splitting on line feed alone still handles CR-LF text, because Trim removes the trailing
        ' carriage return from each token.
        Dim ToCheckMemberClassSplit() As String = _ToCheckMember_MClass.Split(New String() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim ToCheckMemberClassList As List(Of String) = (From Port In ToCheckMemberClassSplit Select Port.Trim).Where(Function(Port) Port <> "").ToList
        Dim ConnectedMemberClassSplit() As String = _ConnectedMember_MClass.Split(New String() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim ConnectedMemberClassList As List(Of String) = (From Port In ConnectedMemberClassSplit Select Port.Trim).Where(Function(Port) Port <> "").ToList

        ' For example, "A" + line feed + "B" against "B" + line feed + "C" fails the whole-text
        ' test but matches on the shared token "B".
        For Each GroupName As String In ToCheckMemberClassList
            For Each Memb In ConnectedMemberClassList
                If InStr(GroupName, Memb, vbTextCompare) > 0 OrElse InStr(Memb, GroupName, vbTextCompare) > 0 Then
                    AreMemberGroupTypeEligibleForConnectedSearch = True
                    Exit For
                End If
            Next
            If AreMemberGroupTypeEligibleForConnectedSearch Then Exit For
        Next

        ' Exiting both loops at the first match leaves the result True; with no match it stays
        ' False.
        Return AreMemberGroupTypeEligibleForConnectedSearch
    End Function

End Class
