' Creates a two-member brace connection in the Syleza model from the sides of a BraceConnection.
' TryConnectSides chooses a primary member with FindPrimaryMemberFromSelections and gathers the
' distinct secondary members. It then builds a report list and a geometry command list through
' BuildConnectionCommands, runs them together on SylezaModel.Commands, and marks the sides as used
' with MarkSidesUsed. Members are matched by PanelID and MemberNum through IsSameMember and
' AddIfMissing. Every failure returns False or an empty list and passes its reason back through
' the ByRef message string.
Imports System.Windows.Markup
Imports System.Windows.Media.Media3D
Imports API_Interface.Geometry
Imports Fluent
Imports AlreTor
Imports Resources2

Namespace BelneRex
Partial Public Class MainWindow
    Inherits RibbonWindow
    Implements IComponentConnector, IStyleConnector

#Region "Syleza"

#End Region

''' <summary>
''' 통합 2부재 브레이스 연결 접합부 생성 핵심 함수입니다.
''' 커맨드 리스트를 구성한 뒤 Syleza 접합부 모델을 생성합니다.
''' </summary>
''' <param name="BraceConnectionBeam">단부연결 접합부를 구성하는 side 정보를 담는 객체입니다.</param>
Private Function TryConnectSides(BraceConnectionBeam As BraceConnection, ByVal is_dihedral_right As Boolean, ByRef NotCreatedMessagebox As String) As Boolean

    ' The message is set first so that every return path leaves it defined; each later failure
    ' overwrites it with its own text.
    NotCreatedMessagebox = ResourceStrings.c()

    ' 입력 검증
    If BraceConnectionBeam Is Nothing OrElse BraceConnectionBeam.PointId <= 0 OrElse
       BraceConnectionBeam.CommonPoint Is Nothing OrElse
       BraceConnectionBeam.Sides Is Nothing OrElse Not BraceConnectionBeam.Sides.Any() Then
        ' Validation stops before any member lookup if the object is Nothing, the PointId is zero
        ' or negative, the common point is missing, or there are no sides.
        NotCreatedMessagebox = ResourceStrings.oP()
        Return False
    End If

    ' 공통 주부재 조회
    Dim primaryMember = FindPrimaryMemberFromSelections(BraceConnectionBeam)
    If primaryMember Is Nothing Then
        NotCreatedMessagebox = ResourceStrings.op()
        Return False
    End If

    ' 부부재 목록 구성 (주부재와 동일한 부재 제외)
    Dim allSecondaryMembers As New List(Of Pat_IFC_Member)()
    ' Sides with no Member are skipped, and members that match the primary by PanelID and
    ' MemberNum are left out. AddIfMissing merges duplicates, so two sides that name the same
    ' member add only one entry.
    For Each side In BraceConnectionBeam.Sides
        If side.Member Is Nothing Then Continue For
        If Not IsSameMember(side.Member, primaryMember) Then
            AddIfMissing(allSecondaryMembers, side.Member)
        End If
    Next

    ' If every side refers to the primary member, there is nothing to connect it to.
    If Not allSecondaryMembers.Any() Then
        NotCreatedMessagebox = ResourceStrings.oQ()
        Return False
    End If

    ' 부부재 분류 및 정렬
    Dim markedSecondaryMembers As List(Of Pat_IFC_Member) =
        allSecondaryMembers _
        .Where(Function(x) Not String.IsNullOrEmpty(x.PanelID)) _
        .OrderBy(Function(x) If(x.MemberNum, String.Empty)) _
        .ToList()

    ' Members with a non-empty PanelID go to the marked list and the rest go to the sorted list.
    ' Both are ordered by MemberNum, and a null MemberNum sorts as an empty string.
    Dim sortedSecondaryMembers As List(Of Pat_IFC_Member) =
        allSecondaryMembers _
        .Where(Function(x) Not markedSecondaryMembers.Contains(x)) _
        .OrderBy(Function(x) If(x.MemberNum, String.Empty)) _
        .ToList()

    ' 기준 부부재(cuttingMember)
    Dim cuttingMember As Pat_IFC_Member =
        allSecondaryMembers _
        .FirstOrDefault()

    ' The cutting member is the first secondary member in side order, not the first entry of
    ' either sorted list.
    If cuttingMember Is Nothing Then
        NotCreatedMessagebox = ResourceStrings.oq()
        Return False
    End If

    ' The report is built before the connection commands, so an empty report stops the method
    ' before anything reaches the model.
    Dim reportCommands As List(Of String) = BuildBraceConnectionReport(primaryMember, markedSecondaryMembers, sortedSecondaryMembers, BraceConnectionBeam.PointId)
    If Not reportCommands.Any() Then
        NotCreatedMessagebox = ResourceStrings.oR()
        Return False
    End If

    ' 커맨드 리스트 생성
    Dim commandMessage As String = ResourceStrings.c()
    ' A separate local holds the builder's failure text, and it is copied to the caller only when
    ' the returned list is empty.
    Dim commandList As List(Of String) = BuildConnectionCommands(BraceConnectionBeam.PointId, BraceConnectionBeam.CommonPoint, is_dihedral_right, primaryMember, cuttingMember, commandMessage)
    If Not commandList.Any() Then
        NotCreatedMessagebox = commandMessage
        Return False
    End If

    ' syleza 접합부빔 생성
    commandList.Add(ResourceStrings.[or]())
    commandList.AddRange(reportCommands)
    Try
        ' Setup runs in this order: action type, then Initialize with the default plane and global
        ' coordinates, then the command list is appended, then Execute runs it.
        SylezaModel.Commands.ActionType = CommandsActionType.Single
        SylezaModel.Commands.Initialize(CreateDefaultPlane(), CoordinateType.Global, 1, ResourceStrings.c())
        SylezaModel.Commands.CommandList.AddRange(commandList)
        SylezaModel.Commands.Execute(2, True, True)
        ' Sides are flagged only after Execute returns without an exception, so a failed run
        ' leaves them free for another attempt.
        MarkSidesUsed(BraceConnectionBeam)
    Catch ex As Exception
        ' The exception text goes back to the caller and is also logged.
        NotCreatedMessagebox = ex.Message
        Global.MemberTopology.AppGlobals.LoggerFor(ResourceStrings.oS()).Error(ex, ex.Message)
        Return False
    End Try

    Return True
End Function

' 선택된 side들에서 그룹 주부재 결정
Private Shared Function FindPrimaryMemberFromSelections(ByVal BraceConnectionBeam As BraceConnection) As Pat_IFC_Member
    If BraceConnectionBeam Is Nothing OrElse BraceConnectionBeam.Sides Is Nothing Then Return Nothing

    ' primaryMember 중복 검사 (이미 추가된 부재는 패스)
    Dim allPrimaryMembers As New List(Of Pat_IFC_Member)()
    ' Primary members named by the sides are collected once each; sides with no primary member add
    ' nothing.
    For Each side In BraceConnectionBeam.Sides
        If side.PrimaryMember Is Nothing Then Continue For
        AddIfMissing(allPrimaryMembers, side.PrimaryMember)
    Next

    ' The lowest connection order value wins, and ties are broken by MClass and then by MemberNum.
    If allPrimaryMembers.Any() Then
        ' 여러개 중에 결정
        Return allPrimaryMembers _
            .OrderBy(Function(x) GetOrderValue(x)) _
            .ThenBy(Function(x) x.MClass) _
            .ThenBy(Function(x) x.MemberNum) _
            .First()
    End If

    ' 만일 primaryMember 못찾을 경우는 → 여러개 중에 결정
    Dim allMembers As New List(Of Pat_IFC_Member)()
    ' This fallback runs when no side names a primary member, and it applies the same ordering to
    ' the sides' own members. AddIfMissing drops Nothing, so if no side has a member the result is
    ' Nothing.
    For Each side In BraceConnectionBeam.Sides
        AddIfMissing(allMembers, side.Member)
    Next

    Return allMembers _
        .OrderBy(Function(x) GetOrderValue(x)) _
        .ThenBy(Function(x) x.MClass) _
        .ThenBy(Function(x) x.MemberNum) _
        .FirstOrDefault()
End Function


''' <summary>
''' A null member and a negative class order value both map to Decimal.MaxValue. For example, a
''' class value of -1 ranks after any member whose value is 0 or higher.
''' </summary>
Private Shared Function GetOrderValue(ByVal member As Pat_IFC_Member) As Decimal
    If member Is Nothing Then Return Decimal.MaxValue
    Dim temp As Decimal = Pat_IFC_Member.GetMClassConnectionOrderValue(member.MClass)
    Return If(temp < 0, Decimal.MaxValue, temp)
End Function

''' <summary>
''' Any null argument is ignored, and the duplicate check is a linear scan that uses IsSameMember.
''' </summary>
Private Shared Sub AddIfMissing(ByVal members As List(Of Pat_IFC_Member), ByVal newMember As Pat_IFC_Member)
    If members Is Nothing OrElse newMember Is Nothing Then Return
    If members.Any(Function(m) IsSameMember(m, newMember)) Then Return
    members.Add(newMember)
End Sub

''' <summary>
''' Both fields are compared ordinally and ignore case, so "P1"/"m3" equals "p1"/"M3". String.Equals
''' treats two Nothing values as equal.
''' </summary>
Private Shared Function IsSameMember(ByVal a As Pat_IFC_Member, ByVal b As Pat_IFC_Member) As Boolean
    If a Is Nothing OrElse b Is Nothing Then Return False
    Return String.Equals(a.PanelID, b.PanelID, StringComparison.OrdinalIgnoreCase) AndAlso
           String.Equals(a.MemberNum, b.MemberNum, StringComparison.OrdinalIgnoreCase)
End Function

' 접합부에 사용된 부재 단부 표시
Private Shared Sub MarkSidesUsed(ByVal BraceConnectionBeam As BraceConnection)
    If BraceConnectionBeam Is Nothing OrElse BraceConnectionBeam.Sides Is Nothing Then Return

    ' The flag that is set depends on IsStartSide, so across separate connections one member can
    ' end up with both its start flag and its end flag set.
    For Each side In BraceConnectionBeam.Sides
        If side.Member Is Nothing Then Continue For
        If side.IsStartSide Then
            side.Member.Already_Start_Used_In_2BraceConnection = True
        Else
            side.Member.Already_End_Used_In_2BraceConnection = True
        End If
    Next
End Sub

''' <summary>
''' Syleza 접합부 모델 생성을 위한 명령 커맨드 리스트를 반환합니다.
''' </summary>
''' <param name="beam_num">새로 생성된 빔에 할당할 고유한 번호입니다.</param>
''' <param name="point">접합부 공통점 좌표입니다.</param>
''' <returns></returns>
Private Shared Function BuildConnectionCommands(ByVal beam_num As Integer, ByVal point As Point3, ByVal is_dihedral_right As Boolean,
                                                   ByVal primaryMember As Pat_IFC_Member, ByVal cuttingMember As Pat_IFC_Member,
                                                   ByRef NotCreatedMessagebox As String) As List(Of String)
    Dim commandList As New List(Of String)
    NotCreatedMessagebox = ResourceStrings.c()

    ' Every failure returns the empty list, and TryConnectSides treats an empty list as failure.
    If beam_num <= 0 OrElse point Is Nothing Then
        NotCreatedMessagebox = ResourceStrings.os()
        Return commandList
    End If

    If primaryMember Is Nothing OrElse cuttingMember Is Nothing Then
        NotCreatedMessagebox = ResourceStrings.oT()
        Return commandList
    End If

    ' 주부재(primaryMember) 축을 기준으로 벡터 연산
    Dim member_start As New Point3(primaryMember.StartX, primaryMember.StartY, primaryMember.StartZ, ResourceStrings.c())
    Dim member_end As New Point3(primaryMember.EndX, primaryMember.EndY, primaryMember.EndZ, ResourceStrings.c())

    ' The primary axis runs from the primary member's start point to its end point.
    Dim axisVector3D As System.Windows.Media.Media3D.Vector3D = member_end - member_start

    ' 부부재(cuttingMember)의 PLAN VIEW 벡터 결정 (방향/panel id에 따라 L_PlaneVector/T_PlaneVector 전환)
    Dim useTPlane As Boolean
    ' The T plane is used when MemDirection equals the bK resource or PanelID contains bv;
    ' otherwise it is used only if PanelID contains bW. A null PanelID is replaced before Contains
    ' is called, so it cannot throw.
    If cuttingMember.MemDirection <> ResourceStrings.bK() AndAlso
       Not If(cuttingMember.PanelID, ResourceStrings.c()).Contains(ResourceStrings.bv()) Then
        useTPlane = If(cuttingMember.PanelID, ResourceStrings.c()).Contains(ResourceStrings.bW())
    Else
        useTPlane = True
    End If

    ' The vector that is not chosen here is still kept as the last candidate.
    Dim primaryT_Or_L_Vector3D As System.Windows.Media.Media3D.Vector3D = If(useTPlane, cuttingMember.T_PlaneVector, cuttingMember.L_PlaneVector)
    Dim primaryNot_T_Or_L_Vector3D As System.Windows.Media.Media3D.Vector3D = If(useTPlane, cuttingMember.L_PlaneVector, cuttingMember.T_PlaneVector)
    Dim cuttingAxisVector3D As New System.Windows.Media.Media3D.Vector3D(CDbl(cuttingMember.EndX - cuttingMember.StartX), CDbl(cuttingMember.EndY - cuttingMember.StartY), CDbl(cuttingMember.EndZ - cuttingMember.StartZ)) ' 부부재 축 벡터
    Dim planVector3D As System.Windows.Media.Media3D.Vector3D = point - member_start ' 주부재 시작점에서 공통점을 향하는 벡터

    ' PlaneView 결정을 위한 후보 벡터 리스트입니다.
    Dim restSearchTargets As New List(Of System.Windows.Media.Media3D.Vector3D)
    ' The candidates, in this order, are the chosen plane vector, the cutting axis, the vector
    ' from the primary start to the common point, and the other plane vector. They are tested
    ' against the primary axis with a tolerance of 1.0E-12.
    restSearchTargets.AddRange({primaryT_Or_L_Vector3D, cuttingAxisVector3D, planVector3D, primaryNot_T_Or_L_Vector3D})
    Dim PlaneView As System.Windows.Media.Media3D.Vector3D
    ' The failure message names both the primary member and the cutting member.
    If Not Pat_Math.TryResolvePerpendicularVector(axisVector3D, restSearchTargets, PlaneView, 1.0E-12) Then
        ' PlaneView 벡터를 결정할 수 없습니다.
        NotCreatedMessagebox = String.Format(ResourceStrings.ot(), If(primaryMember.MemberNum, ResourceStrings.c()), If(cuttingMember.MemberNum, ResourceStrings.c()))
        Return commandList
    End If

    ' PlaneView 방향으로 점을 평행이동시킵니다.
    Dim PlaneMoved_point As Point3 = member_start.Translate(PlaneView * 200.0)


    ' The command lines that follow depend on PlaneMoved_point, which is the primary start moved
    ' 200 units along PlaneView. For example, a start of (1000,0,0) and a PlaneView of (0,0,1)
    ' give (1000,0,200).
    commandList.Add(ResourceStrings.oJ())
    commandList.Add(ResourceStrings.oi())
    ' The beam number is written with the common point, and each coordinate is passed through
    ' FormatCoordinate.
    commandList.Add(String.Format(ResourceStrings.oj(), beam_num, FormatCoordinate(CDbl(point.x)), FormatCoordinate(CDbl(point.y)), FormatCoordinate(CDbl(point.z))))

    ' The primary start and end come before the offset point, which fixes the plan view direction
    ' relative to the member axis.
    commandList.Add(String.Format(ResourceStrings.oU(), FormatCoordinate(CDbl(member_start.x)), FormatCoordinate(CDbl(member_start.y)), FormatCoordinate(CDbl(member_start.z))))
    commandList.Add(String.Format(ResourceStrings.ou(), FormatCoordinate(CDbl(member_end.x)), FormatCoordinate(CDbl(member_end.y)), FormatCoordinate(CDbl(member_end.z))))


    ' 부재축 기준, Syleza PLAN VIEW 방향 결정을 위한 점
    commandList.Add(String.Format(ResourceStrings.oV(), FormatCoordinate(CDbl(PlaneMoved_point.x)), FormatCoordinate(CDbl(PlaneMoved_point.y)), FormatCoordinate(CDbl(PlaneMoved_point.z))))
    commandList.Add(ResourceStrings.oK())
    ' When is_dihedral_right is set, one extra command is added that uses the beam number twice.
    If is_dihedral_right Then
        commandList.Add(String.Format(ResourceStrings.ov(), beam_num, beam_num))
    End If

    ' A non-empty list is the only signal of success.
    Return commandList
End Function

End Class
End Namespace
