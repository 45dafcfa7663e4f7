Imports System.Collections.ObjectModel
Imports System.Windows.Media.Media3D
Imports Tekla.Structures
Imports Tekla.Structures.Geometry3d
Imports BOC = BaseOperationContract

Partial Public Class Pat_IFC_Member
    Inherits Pat_Member

    ''' <summary>
    ''' Per-side flags written by SetInstanceNodeProgressionFlag and read by
    ''' HasInstanceNodeProgression; nothing in this file sets either one back to False once it is
    ''' True.
    ''' </summary>
    Private StartNodeProgression As Boolean
    Private EndNodeProgression As Boolean

    ''' <summary>
    ''' Walks the connections in list order and resolves each one to its member, using the resolver
    ''' if given and otherwise a panel ID plus member number search. It skips members that would
    ''' form a back-to-back arrangement with this one at the node, then accepts the first connection
    ''' whose surface fits this member's surface. A null list yields Nothing.
    ''' </summary>
    Private Function GetConnectedMember(ByVal TowerIFCMembers As List(Of Pat_IFC_Member),
                                        ByVal MemberConnections As List(Of IFCMemConnect),
                                        ByVal CommonNode As Pat_Node,
                                        Optional ByVal MemberConnectionResolver As Func(Of IFCMemConnect, Pat_IFC_Member) = Nothing) As IFCMemConnect

        'Returns the first recorded member connection that still points to a valid barcode on the requested common node.
        If MemberConnections Is Nothing Then Return Nothing

        ' Depends only on this member and the node, so it is evaluated once before the loop.
        Dim VB_IsBackToBackNode As Boolean = Me.IsBackToBackNode(CommonNode)

        For Each VClass_MemberConnection As IFCMemConnect In MemberConnections
            If VClass_MemberConnection Is Nothing Then Continue For

            ' If the connection resolves to Nothing, both back-to-back tests below let it through,
            ' because IsBackToBackPair returns False for a null member, and only the surface test
            ' decides.
            Dim CO_ConnectedMember As Pat_IFC_Member = If(MemberConnectionResolver Is Nothing,
                                                          GetIFCMemberByConnection(TowerIFCMembers, VClass_MemberConnection),
                                                          MemberConnectionResolver(VClass_MemberConnection))

            ' Skipped only when the node is back-to-back for the other member and not for this
            ' one; when both treat it as back-to-back, this test does not skip.
            If VB_IsBackToBackNode = False _
               AndAlso CO_ConnectedMember IsNot Nothing _
               AndAlso CO_ConnectedMember.IsBackToBackNode(CommonNode) = True Then
                Continue For
            End If

            ' A straight opposite pair with this member is never returned as the connected member.
            If IsBackToBackPair(CO_ConnectedMember, CommonNode) Then Continue For

            ' A member with No_Surface accepts a connection on any surface; otherwise the
            ' connection's surface must match.
            If Me.Surface = BLL_Constru_No.No_Surface _
               OrElse IsSurfaceMatched(VClass_MemberConnection.Surface, Me.Surface) Then
                Return VClass_MemberConnection
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' True only when the two members are distinct, both are diagonal or redundant, both end at
    ''' CommonNode, and their unit away-vectors are nearly opposite. Example: away vectors (1,0,0)
    ''' and (-1,0,0) give a dot product of -1, so True. Vectors (1,0,0) and (-1,0.01,0), which
    ''' normalises to about (-0.99995,0.0099995,0), give about -0.99995, so False.
    ''' </summary>
    Public Function IsBackToBackPair(ByVal ConnectedMember As Pat_IFC_Member,
                                     ByVal CommonNode As Pat_Node) As Boolean

        Dim VPG_ThisMember As Vector3D
        Dim VPG_OtherMember As Vector3D

        If ConnectedMember Is Nothing OrElse CommonNode Is Nothing Then Return False
        ' Guards against pairing a member with itself, either by reference or by an identical
        ' panel ID and member number compared ordinally.
        If Object.ReferenceEquals(Me, ConnectedMember) Then Return False
        If String.Equals(Me.PanelID, ConnectedMember.PanelID, StringComparison.Ordinal) _
           AndAlso String.Equals(Me.MemberNum, ConnectedMember.MemberNum, StringComparison.Ordinal) Then
            Return False
        End If
        If Me.IsDiagonalOrRedundantMember = False OrElse ConnectedMember.IsDiagonalOrRedundantMember = False Then Return False
        If Me.TryGetAwayVectorFromCommonNode(CommonNode, VPG_ThisMember) = False Then Return False
        If ConnectedMember.TryGetAwayVectorFromCommonNode(CommonNode, VPG_OtherMember) = False Then Return False
        ' Both vectors were normalised by TryGetAwayVectorFromCommonNode, so this only repeats its
        ' degenerate-length guard against the tolerance dI.
        If VPG_ThisMember.LengthSquared <= dI OrElse VPG_OtherMember.LengthSquared <= dI Then Return False

        'Straight pair should point away from the common node in nearly opposite directions.
        Return Vector3D.DotProduct(VPG_ThisMember, VPG_OtherMember) <= -0.999999

    End Function

    ''' <summary>
    ''' Substring test on MClass: InStr returns 0 when the marker is absent, so any occurrence of
    ''' either marker makes the member diagonal or redundant.
    ''' </summary>
    Public Function IsDiagonalOrRedundantMember() As Boolean


        If InStr(MClass, BOC.SectionMark.Diagonal_Member_Labeling_Marker) > 0 _
                Or InStr(MClass, BOC.SectionMark.Redundant_Member_Labeling_Marker) > 0 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Same substring test with the top leg and top arm markers; GetTopGussetAfterMember abandons
    ''' its search when any candidate passes this test.
    ''' </summary>
    Public Function IsSinglePeakLegOrArmTopMember() As Boolean

        If InStr(MClass, BOC.SectionMark.Top_Leg_Labeling_Marker) > 0 _
        Or InStr(MClass, BOC.SectionMark.Top_Arm_Labeling_Marker) > 0 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Compares the start node first with a tolerance of 0.00002, so if both ends lie on the node
    ''' the start side wins. IsStartSide is reset to False before any check, so on failure it always
    ''' reads False.
    ''' </summary>
    Public Function TryGetMemberSideAtCommonNode(ByVal CommonNode As Pat_Node,
                                                 ByRef IsStartSide As Boolean) As Boolean

        'Returns True only when this member really touches "CommonNode" with one of its external ends.
        IsStartSide = False

        If CommonNode Is Nothing Then Return False

        'A member only has START and END sides, so the control node must resolve to one of those two sides.
        If PG_StartNode.IsEqual(CommonNode, 0.00002D) Then
            IsStartSide = True
            Return True
        ElseIf PG_EndNode.IsEqual(CommonNode, 0.00002D) Then
            IsStartSide = False
            Return True
        End If

        'No external end touches the requested control node.
        Return False

    End Function

    ''' <summary>
    ''' The away vector is the other end minus CommonNode, normalised. Example: node (0,0,0) and
    ''' other end (3,4,0) give (0.6,0.8,0). On failure AwayVector stays the zero vector set below.
    ''' </summary>
    Public Function TryGetAwayVectorFromCommonNode(ByVal CommonNode As Pat_Node,
                                                   ByRef AwayVector As Vector3D) As Boolean


        'Returns the outward direction from CommonNode toward the other end of this straight member.
        AwayVector = New Vector3D()

        If CommonNode Is Nothing Then Return False

        Dim VPG_OtherNode As Pat_Node = Nothing

        If PG_StartNode IsNot Nothing AndAlso PG_StartNode.IsEqual(CommonNode, 0.00002D) Then
            VPG_OtherNode = Me.PG_EndNode
        ElseIf PG_EndNode IsNot Nothing AndAlso PG_EndNode.IsEqual(CommonNode, 0.00002D) Then
            VPG_OtherNode = Me.PG_StartNode
        End If

        ' Reached as Nothing when neither end matches the node within tolerance, or when the
        ' matching end's partner node is Nothing.
        If VPG_OtherNode Is Nothing Then Return False

        AwayVector = VPG_OtherNode - CommonNode
        ' A member whose ends coincide would give a zero vector that cannot be normalised, so it
        ' is rejected against dI.
        If AwayVector.LengthSquared <= dI Then Return False
        AwayVector.Normalize()

        Return True

    End Function

    ''' <summary>
    ''' Builds an order-independent key "Panel::Num|Panel::Num" by placing the ordinally smaller ID
    ''' first, so (A,B) and (B,A) map to the same key. Example: A is "P2::7" and B is "P1::9"; '2'
    ''' sorts after '1', so the result is "P1::9|P2::7".
    ''' </summary>
    Public Shared Function GetStraightBackToBackDiagonalPairKey(ByVal MemberA As Pat_IFC_Member,
                                                                ByVal MemberB As Pat_IFC_Member) As String
        Dim VN_LeftID As String
        Dim VN_RightID As String

        ' A missing partner yields vbNullString instead of a key.
        If MemberB Is Nothing Then Return vbNullString

        VN_LeftID = $"{MemberA.PanelID }::{MemberA.MemberNum }"
        VN_RightID = $"{MemberB.PanelID }::{MemberB.MemberNum }"

        If String.CompareOrdinal(VN_LeftID, VN_RightID) <= 0 Then
            Return $"{VN_LeftID}|{VN_RightID}"
        End If

        Return $"{VN_RightID}|{VN_LeftID}"

    End Function

    ''' <summary>
    ''' Linear search that returns the first member whose member number and panel ID both equal the
    ''' connection's; later duplicates are never reached.
    ''' </summary>
    Public Shared Function GetIFCMemberByConnection(
    ByVal TowerIFCMembers As List(Of Pat_IFC_Member),
    ByVal MemberConnection As IFCMemConnect) As Pat_IFC_Member

        'This routine returns the member object that matches the stored member number
        'and panel ID from an IFCMemConnect payload.
        If TowerIFCMembers Is Nothing OrElse MemberConnection Is Nothing Then Return Nothing

        Return TowerIFCMembers.
            FirstOrDefault(Function(IFC_Member) _
                           IFC_Member.MemberNum = MemberConnection.MemberNum _
                           AndAlso IFC_Member.PanelID = MemberConnection.PanelID)

    End Function

    ''' <summary>
    ''' Both anchor points must be found first, otherwise nothing moves and no progression flag is
    ''' set. With equal offsets the pair is only flagged, and only when the anchors already coincide
    ''' or the pair passes both IsBackToBackPair and PT_Not_Parallel_Check. With unequal offsets the
    ''' smaller-offset member is translated and both are then flagged.
    ''' </summary>
    Public Shared Sub AlignStraightBackToBackDiagonalBackmarkPair(
        ByVal MemberA As Pat_IFC_Member,
        ByVal MemberB As Pat_IFC_Member,
        ByVal CommonNode As Pat_Node)
        Dim PG_MemberA_CommonPoint As Point3 = Nothing
        Dim PG_MemberB_CommonPoint As Point3 = Nothing
        Dim VN_MemberA_TotalOffset As Decimal
        Dim VN_MemberB_TotalOffset As Decimal
        Dim VC_MovedMember As Pat_IFC_Member
        Dim VPG_MovedMember_CommonPoint As Point3
        Dim VPG_SharedMovement As Vector3D

        'This routine keeps a proven straight diagonal back-to-back pair together.
        'If both sides carry the same top gusset offset, their common points must stay coincident.
        'If the offsets differ, only the member with the smaller offset is moved onto the other one.
        If TryGetAnchorCommonWorkingPoint(MemberA, CommonNode, PG_MemberA_CommonPoint, VN_MemberA_TotalOffset) = False Then Exit Sub
        If TryGetAnchorCommonWorkingPoint(MemberB, CommonNode, PG_MemberB_CommonPoint, VN_MemberB_TotalOffset) = False Then Exit Sub

        ' Offsets are compared with a tolerance of 0.00002, so 40 and 40.00001 count as equal and
        ' take this branch.
        If Pat_Math.EqualApprox(VN_MemberA_TotalOffset, VN_MemberB_TotalOffset, 0.00002D) = True Then
            'Same offset on both sides means the two member ends must already coincide here.
            Dim VPG_SharedDiff As Vector3D = PG_MemberB_CommonPoint - PG_MemberA_CommonPoint
            Dim VC_PairCheck As New PT_Not_Parallel_Check_Param With {.MemberA = MemberA,
                                                                     .MemberB = MemberB,
                                                                     .CommonNode = CommonNode}
            Dim VB_IsBackToBackPair As Boolean = (MemberA.IsBackToBackPair(MemberB, CommonNode) AndAlso
                                                  PT_Not_Parallel_Check(VC_PairCheck, False))
            ' When the anchors differ and the pair is not proven, the routine ends here without
            ' moving either member and without setting any flag.
            If VPG_SharedDiff.LengthSquared <= dI OrElse VB_IsBackToBackPair = True Then
                AlignBackToBackMembersAtCommonNode(MemberA, MemberB, CommonNode)
                Exit Sub
            End If
        Else
            'The member with the smaller offset is moved onto the common point of the other member.
            VC_MovedMember = If(VN_MemberA_TotalOffset < VN_MemberB_TotalOffset, MemberA, MemberB)
            VPG_MovedMember_CommonPoint = If(VN_MemberA_TotalOffset < VN_MemberB_TotalOffset, PG_MemberA_CommonPoint, PG_MemberB_CommonPoint)
            VPG_SharedMovement = If(VN_MemberA_TotalOffset < VN_MemberB_TotalOffset, PG_MemberB_CommonPoint, PG_MemberA_CommonPoint) - VPG_MovedMember_CommonPoint
            ' A movement within dI is ignored, and the pair is only flagged.
            If VPG_SharedMovement.LengthSquared <= dI Then
                AlignBackToBackMembersAtCommonNode(MemberA, MemberB, CommonNode)
                Exit Sub
            End If

            MoveBackToBackBarcodeToOffset(VC_MovedMember, VPG_SharedMovement)
            AlignBackToBackMembersAtCommonNode(MemberA, MemberB, CommonNode)

        End If

    End Sub

    ''' <summary>
    ''' The anchor is the member's end point at CommonNode shifted by FirstBM along the normalised
    ''' direction from GetAwayVectorFromSide for that side. Example: end (0,0,0), direction (0,0,1)
    ''' and FirstBM 60 give (0,0,60). It fails for a null member, DesignGroupData or TGProfile, a
    ''' FirstBM of zero or less, a node at neither end, or a degenerate direction.
    ''' </summary>
    Private Shared Function TryGetAnchorCommonWorkingPoint(ByVal MemberToCheck As Pat_IFC_Member,
                                                           ByVal CommonNode As Pat_Node,
                                                           ByRef CommonPoint As Point3,
                                                           ByRef TotalOffset As Decimal) As Boolean

        Dim VB_IsStartSide As Boolean

        'Returns the member end point moved along the member by the first backmark of its top gusset profile.
        CommonPoint = Nothing
        TotalOffset = 0

        If MemberToCheck Is Nothing OrElse MemberToCheck.DesignGroupData?.TGProfile Is Nothing Then Return False

        TotalOffset = MemberToCheck.DesignGroupData.TGProfile.FirstBM
        If TotalOffset <= 0 Then Return False
        If MemberToCheck.TryGetMemberSideAtCommonNode(CommonNode, VB_IsStartSide) = False Then Return False

        Dim VPG_Direction As Vector3D = MemberToCheck.GetAwayVectorFromSide(VB_IsStartSide)
        If VPG_Direction.LengthSquared <= dI Then Return False
        VPG_Direction.Normalize()

        ' Uses the member's StartX..EndZ coordinates instead of PG_StartNode and PG_EndNode, so an
        ' earlier translation by MoveBackToBackBarcodeToOffset is reflected here.
        Dim VPG_EndPoint As Point3 = If(VB_IsStartSide,
                                        New Point3(MemberToCheck.StartX, MemberToCheck.StartY, MemberToCheck.StartZ),
                                        New Point3(MemberToCheck.EndX, MemberToCheck.EndY, MemberToCheck.EndZ))

        ' The direction components are Double, so each is converted with CDec before being scaled
        ' by the Decimal backmark.
        CommonPoint = New Point3(VPG_EndPoint.x + TotalOffset * CDec(VPG_Direction.X),
                                 VPG_EndPoint.y + TotalOffset * CDec(VPG_Direction.Y),
                                 VPG_EndPoint.z + TotalOffset * CDec(VPG_Direction.Z))

        Return True

    End Function

    ''' <summary>
    ''' Rigid translation: both ends shift by the same vector, so the member keeps its length and
    ''' direction. SyncMemberFromEndpoints runs only after all six coordinates are updated.
    ''' </summary>
    Private Shared Sub MoveBackToBackBarcodeToOffset(ByVal MemberToMove As Pat_IFC_Member,
                                                     ByVal SharedMovement As Vector3D)

        If MemberToMove Is Nothing Then Exit Sub

        'Translates both end points of the member by the shared movement.
        MemberToMove.StartX += CDec(SharedMovement.X)
        MemberToMove.EndX += CDec(SharedMovement.X)
        MemberToMove.StartY += CDec(SharedMovement.Y)
        MemberToMove.EndY += CDec(SharedMovement.Y)
        MemberToMove.StartZ += CDec(SharedMovement.Z)
        MemberToMove.EndZ += CDec(SharedMovement.Z)
        MemberToMove.SyncMemberFromEndpoints()

    End Sub

    ''' <summary>
    ''' Only records progression on both members; it changes no geometry.
    ''' </summary>
    Private Shared Sub AlignBackToBackMembersAtCommonNode(ByVal MemberA As Pat_IFC_Member,
                                                          ByVal MemberB As Pat_IFC_Member,
                                                          ByVal CommonNode As Pat_Node)

        If MemberA Is Nothing OrElse MemberB Is Nothing OrElse CommonNode Is Nothing Then Exit Sub

        'Marks the common node as progressed on both members of the pair.
        MemberA.SetInstanceNodeProgressionFlag(CommonNode)
        MemberB.SetInstanceNodeProgressionFlag(CommonNode)

    End Sub

    ''' <summary>
    ''' If the node touches neither end, nothing is recorded. A flag that is already True stays
    ''' True.
    ''' </summary>
    Private Sub SetInstanceNodeProgressionFlag(ByVal CommonNode As Pat_Node)

        Dim VB_IsStartSide As Boolean

        'Records which side of this member progresses through the given common node.
        If TryGetMemberSideAtCommonNode(CommonNode, VB_IsStartSide) = False Then Return

        ' StartNodeProgression records the start side and EndNodeProgression the end side. A node
        ' that touches neither end records nothing.
        If VB_IsStartSide = True Then
            StartNodeProgression = True
        Else
            EndNodeProgression = True
        End If

    End Sub

    ''' <summary>
    ''' A node at neither end gives False whatever the flags hold.
    ''' </summary>
    Private Function HasInstanceNodeProgression(ByVal CommonNode As Pat_Node) As Boolean

        Dim VB_IsStartSide As Boolean

        'Returns True only when this member really progresses through "CommonNode".
        If TryGetMemberSideAtCommonNode(CommonNode, VB_IsStartSide) = False Then Return False

        Return If(VB_IsStartSide = True, StartNodeProgression, EndNodeProgression)

    End Function

    ''' <summary>
    ''' Creates the node's list on first use and ignores a connection the list already contains, so
    ''' repeated calls for the same node and connection add it once.
    ''' </summary>
    Private Sub AppendOffsetToTopBarcodeConnectionList(
        ByRef TopBarcodeConnectionsByNodeKey As Dictionary(Of String, List(Of IFCMemConnect)),
        ByVal CommonNodeKey As String,
        ByVal MemberConnection As IFCMemConnect)

        If TopBarcodeConnectionsByNodeKey Is Nothing OrElse MemberConnection Is Nothing Then Return

        If TopBarcodeConnectionsByNodeKey.ContainsKey(CommonNodeKey) = False Then
            TopBarcodeConnectionsByNodeKey(CommonNodeKey) = New List(Of IFCMemConnect) From {MemberConnection}
        ElseIf TopBarcodeConnectionsByNodeKey(CommonNodeKey).Contains(MemberConnection) = False Then
            TopBarcodeConnectionsByNodeKey(CommonNodeKey).Add(MemberConnection)
        End If

    End Sub

    ''' <summary>
    ''' Despite its name, this handles this member's start side: the beam from PrimStartConnBeamID,
    ''' PG_StartNode, AxisPoint_BeforeOffset as the start common point, and UI_AxisStartOffset. It
    ''' leaves the ByRef axis points and direction untouched when there is no start beam, the beam
    ''' or its TGProfile is not found, or no barcodes are connected at the start node.
    ''' </summary>
    Private Sub AddBeamOffsetToSingleBarcodes(ByVal TowerIFCMembers As ObservableCollection(Of Pat_IFC_Member),
                                              ByVal TopBarcodeConnectionsByNodeKey As Dictionary(Of String, List(Of IFCMemConnect)),
                                              ByRef AxisPoint_BeforeOffset As Point3,
                                              ByRef AxisPoint_AfterOffset As Point3,
                                              ByVal BackToBackOffset As Decimal,
                                              ByVal BeamOffsetPositive As Decimal,
                                              ByVal BeamOffsetNegative As Decimal,
                                              ByRef NonFirstBoltAxis_MemberCoversDiagonal As Vector3D,
                                              Optional ByVal MemberConnectionResolver As Func(Of IFCMemConnect, Pat_IFC_Member) = Nothing,
                                              Optional ByVal ConnectedMembersByBarcodeKeyResolver As Func(Of String, IReadOnlyList(Of Pat_IFC_Member)) = Nothing)

        'If the member is connected to beam at its start side
        'If the beam is in same panel or added
        '  If start side point of beam and member are not same
        '    Add Offset to the barcode
        If PrimStartConnBeamID IsNot Nothing Then
            Dim BeamMember As Pat_IFC_Member = If(MemberConnectionResolver Is Nothing,
                                                  TowerIFCMembers.FirstOrDefault(Function(T) _
                                       T.MemberNum = PrimStartConnBeamID.MemberNum _
                                       AndAlso T.PanelID = PrimStartConnBeamID.PanelID),
                                                  MemberConnectionResolver(PrimStartConnBeamID))

            If BeamMember IsNot Nothing AndAlso BeamMember.DesignGroupData?.TGProfile IsNot Nothing Then

                Dim VliList_Connected_Members As List(Of Pat_IFC_Member) = GetBarcodesConnectedToConnectionNode(
                                        TowerIFCMembers,
                                        TopBarcodeConnectionsByNodeKey,
                                        Me.PG_StartNode,
                                        MemberConnectionResolver)

                If VliList_Connected_Members.Any Then
                    Dim VL_BacktoBackPair As Boolean = IsBackToBackPairOnBarcode(TowerIFCMembers,
                                                                                 TopBarcodeConnectionsByNodeKey,
                                                                                 Me.PG_StartNode,
                                                                                 True,
                                                                                 VliList_Connected_Members,
                                                                                 MemberConnectionResolver)
                    'Captures the common point coordinate before offset for the start end.
                    Dim VPG_AxisPoint_BeforeOffset As New Point3()
                    Dim VPG_AxisPoint_AfterOffset As New Point3()
                    Me.AxisPointOnBeam(BeamMember,
                                       PrimStartConnBeamID,
                                       Me.PG_StartNode,
                                       AxisPoint_BeforeOffset,
                                       AxisPoint_AfterOffset,
                                       VPG_AxisPoint_BeforeOffset,
                                       VPG_AxisPoint_AfterOffset)

                    ' The axis direction runs from the before-offset point to the after-offset
                    ' point; when they coincide it stays the zero vector instead of being
                    ' normalised.
                    NonFirstBoltAxis_MemberCoversDiagonal = VPG_AxisPoint_AfterOffset - VPG_AxisPoint_BeforeOffset
                    If NonFirstBoltAxis_MemberCoversDiagonal.Length > 0 Then NonFirstBoltAxis_MemberCoversDiagonal.Normalize()

                    Dim VO_TG_MemberAfterThisMember As Pat_IFC_Member = Nothing
                    Dim VN_TG_MemberAfterThisMemberOffset As Decimal = 0
                    ' The top-gusset search receives 2.5 times the back-to-back offset. Example:
                    ' an offset of 8 makes 20 the magnitude for the chosen top-gusset member's
                    ' first-bolt offset.
                    Call GetTopGussetAfterMember(TowerIFCMembers, VliList_Connected_Members, Me.PG_StartNode,
                                             CDec(2.5 * BackToBackOffset), VO_TG_MemberAfterThisMember, VN_TG_MemberAfterThisMemberOffset,
                                             ConnectedMembersByBarcodeKeyResolver)

                    Dim VS_SingleMemberSurface As String =
                        Me.GetSingleMemberSurface(VliList_Connected_Members)

                    'Gets new axis point for the start end.
                    Dim VPG_AxisPoint As Point3 = GetCommonAxisPoint(VPG_AxisPoint_BeforeOffset,
                                                                     VPG_AxisPoint_AfterOffset,
                                                                     AxisPoint_BeforeOffset,
                                                                     AxisPoint_AfterOffset,
                                                                     VliList_Connected_Members)
                    VPG_AxisPoint = GetPositiveOrNegative_AxisOffsetPoint(VPG_AxisPoint,
                                                                          VPG_AxisPoint_BeforeOffset,
                                                                          VPG_AxisPoint_AfterOffset,
                                                                          NonFirstBoltAxis_MemberCoversDiagonal,
                                                                          BackToBackOffset,
                                                                          VS_SingleMemberSurface)

                    ' A copy of the start point taken before the move call, so the pre-move
                    ' coordinates are still available to it.
                    Dim VPG_AxisPoint_Original As New Point3(AxisPoint_BeforeOffset.x, AxisPoint_BeforeOffset.y,
                                                                  AxisPoint_BeforeOffset.z)

                    'Sets the first bolt offset of this member in the start end.
                    Dim VN_First_Bolt_Offset_Start As Decimal =
                        SetOffsetToMemberNode(Me, Me.PG_StartNode,
                                              VO_TG_MemberAfterThisMember,
                                              VN_TG_MemberAfterThisMemberOffset)

                    'Moves the start common point.
                    MovePointToNewAxisLocation_and_UpdateNewAxis(
                                        TowerIFCMembers, Me,
                                        AxisPoint_BeforeOffset, VPG_AxisPoint_Original,
                                        VPG_AxisPoint,
                                        NonFirstBoltAxis_MemberCoversDiagonal,
                                        VN_First_Bolt_Offset_Start,
                                        VS_SingleMemberSurface,
                                        VL_BacktoBackPair, True,
                                        MemberConnectionResolver)

                    'Stores the moved start common point before the back-to-back offset is added.
                    StartBraceCommonWorkingPoint = New Point3(AxisPoint_BeforeOffset)

                    'Adds the back-to-back offset to the start common point.
                    MovePointToBeamOffset(AxisPoint_BeforeOffset, True, BackToBackOffset)

                    ' Marks that the start common point already carries its offset.
                    Already_Start_CommonPoint_Offset_Included = True

                    'Finds the offset on other members connected to this member (dia member or redundant member)
                    For Each Other_Member As Pat_IFC_Member In VliList_Connected_Members
                        If ReferenceEquals(Other_Member, Me) Then Continue For
                        'Add offset to the barcode of the other connected members
                        AddOffsetToOtherMembersConnectedToThisMember(TowerIFCMembers, Other_Member, Me.PG_StartNode,
                                                                         VPG_AxisPoint,
                                                                         BackToBackOffset,
                                                                         NonFirstBoltAxis_MemberCoversDiagonal,
                                                                         VO_TG_MemberAfterThisMember,
                                                                         VN_TG_MemberAfterThisMemberOffset,
                                                                         BeamOffsetPositive,
                                                                         BeamOffsetNegative,
                                                                         VL_BacktoBackPair,
                                                                         VS_SingleMemberSurface,
                                                                         MemberConnectionResolver)
                    Next

                End If

            End If
        End If


    End Sub

    ''' <summary>
    ''' Mirror of AddBeamOffsetToSingleBarcodes for this member's end side: PrimEndConnBeamID,
    ''' PG_EndNode, AxisPoint_AfterOffset as the end common point, UI_AxisEndOffset,
    ''' EndBraceCommonWorkingPoint and Already_End_CommonPoint_Offset_Included, with False passed
    ''' wherever the start variant passes True.
    ''' </summary>
    Private Sub AddBeamOffsetToDoubleBarcodes(ByVal TowerIFCMembers As ObservableCollection(Of Pat_IFC_Member),
                                              ByVal TopBarcodeConnectionsByNodeKey As Dictionary(Of String, List(Of IFCMemConnect)),
                                              ByRef AxisPoint_BeforeOffset As Point3,
                                              ByRef AxisPoint_AfterOffset As Point3,
                                              ByVal BackToBackOffset As Decimal,
                                              ByVal BeamOffsetPositive As Decimal,
                                              ByVal BeamOffsetNegative As Decimal,
                                              ByRef NonFirstBoltAxis_MemberCoversDiagonal As Vector3D,
                                              Optional ByVal MemberConnectionResolver As Func(Of IFCMemConnect, Pat_IFC_Member) = Nothing,
                                              Optional ByVal ConnectedMembersByBarcodeKeyResolver As Func(Of String, IReadOnlyList(Of Pat_IFC_Member)) = Nothing)

        'If the member is connected to beam at its end side
        'If the beam is in same panel or added
        '  If end side point of beam and member are not same
        '    Add Offset to the barcode
        If PrimEndConnBeamID IsNot Nothing Then
            Dim BeamMember As Pat_IFC_Member = If(MemberConnectionResolver Is Nothing,
                                                  TowerIFCMembers.FirstOrDefault(Function(T) _
                                       T.MemberNum = PrimEndConnBeamID.MemberNum _
                                       AndAlso T.PanelID = PrimEndConnBeamID.PanelID),
                                                  MemberConnectionResolver(PrimEndConnBeamID))

            If BeamMember IsNot Nothing AndAlso BeamMember.DesignGroupData?.TGProfile IsNot Nothing Then

                Dim VliList_Connected_Members As List(Of Pat_IFC_Member) = GetBarcodesConnectedToConnectionNode(
                                        TowerIFCMembers,
                                        TopBarcodeConnectionsByNodeKey,
                                        Me.PG_EndNode,
                                        MemberConnectionResolver)

                If VliList_Connected_Members.Any Then
                    Dim VL_BacktoBackPair As Boolean = IsBackToBackPairOnBarcode(TowerIFCMembers,
                                                                                 TopBarcodeConnectionsByNodeKey,
                                                                                 Me.PG_EndNode,
                                                                                 False,
                                                                                 VliList_Connected_Members,
                                                                                 MemberConnectionResolver)
                    'Captures the common point coordinate before offset for the end end.
                    Dim VPG_AxisPoint_BeforeOffset As New Point3()
                    Dim VPG_AxisPoint_AfterOffset As New Point3()
                    Me.AxisPointOnBeam(BeamMember,
                                       PrimEndConnBeamID,
                                       Me.PG_EndNode,
                                       AxisPoint_BeforeOffset,
                                       AxisPoint_AfterOffset,
                                       VPG_AxisPoint_BeforeOffset,
                                       VPG_AxisPoint_AfterOffset)
                    NonFirstBoltAxis_MemberCoversDiagonal = VPG_AxisPoint_AfterOffset - VPG_AxisPoint_BeforeOffset
                    If NonFirstBoltAxis_MemberCoversDiagonal.Length > 0 Then NonFirstBoltAxis_MemberCoversDiagonal.Normalize()

                    Dim VO_TG_MemberAfterThisMember As Pat_IFC_Member = Nothing
                    Dim VN_TG_MemberAfterThisMemberOffset As Decimal = 0
                    Call GetTopGussetAfterMember(TowerIFCMembers, VliList_Connected_Members, Me.PG_EndNode,
                                             CDec(2.5 * BackToBackOffset), VO_TG_MemberAfterThisMember, VN_TG_MemberAfterThisMemberOffset,
                                             ConnectedMembersByBarcodeKeyResolver)

                    Dim VS_SingleMemberSurface As String =
                        Me.GetSingleMemberSurface(VliList_Connected_Members)

                    'Gets new axis point (after offset) for the end end.
                    Dim VPG_AxisPoint As Point3 = GetCommonAxisPoint(VPG_AxisPoint_BeforeOffset,
                                                                     VPG_AxisPoint_AfterOffset,
                                                                     AxisPoint_BeforeOffset,
                                                                     AxisPoint_AfterOffset,
                                                                     VliList_Connected_Members)
                    VPG_AxisPoint = GetPositiveOrNegative_AxisOffsetPoint(VPG_AxisPoint,
                                                                          VPG_AxisPoint_BeforeOffset,
                                                                          VPG_AxisPoint_AfterOffset,
                                                                          NonFirstBoltAxis_MemberCoversDiagonal,
                                                                          BackToBackOffset,
                                                                          VS_SingleMemberSurface)

                    ' The end point is copied before the move call for the same reason as on the
                    ' start side.
                    Dim VPG_AxisPoint_Original As New Point3(AxisPoint_AfterOffset.x, AxisPoint_AfterOffset.y,
                                                                  AxisPoint_AfterOffset.z)

                    'Sets the first bolt offset of this member in the end end.
                    Dim VN_First_Bolt_Offset_End As Decimal =
                        SetOffsetToMemberNode(Me, Me.PG_EndNode,
                                              VO_TG_MemberAfterThisMember,
                                              VN_TG_MemberAfterThisMemberOffset)

                    'Moves the end common point.
                    MovePointToNewAxisLocation_and_UpdateNewAxis(
                                        TowerIFCMembers, Me,
                                        AxisPoint_AfterOffset, VPG_AxisPoint_Original,
                                        VPG_AxisPoint,
                                        NonFirstBoltAxis_MemberCoversDiagonal,
                                        VN_First_Bolt_Offset_End,
                                        VS_SingleMemberSurface,
                                        VL_BacktoBackPair, False,
                                        MemberConnectionResolver)

                    'Stores the moved end common point before the back-to-back offset is added.
                    EndBraceCommonWorkingPoint = New Point3(AxisPoint_AfterOffset)

                    'Adds the back-to-back offset to the end common point.
                    MovePointToBeamOffset(AxisPoint_AfterOffset, False, BackToBackOffset)

                    Already_End_CommonPoint_Offset_Included = True

                    For Each Other_Member As Pat_IFC_Member In VliList_Connected_Members
                        If ReferenceEquals(Other_Member, Me) Then Continue For

                        'Add offset to the other connected members
                        AddOffsetToOtherMembersConnectedToThisMember(TowerIFCMembers, Other_Member, Me.PG_EndNode,
                                                                         VPG_AxisPoint,
                                                                         BackToBackOffset,
                                                                         NonFirstBoltAxis_MemberCoversDiagonal,
                                                                         VO_TG_MemberAfterThisMember,
                                                                         VN_TG_MemberAfterThisMemberOffset,
                                                                         BeamOffsetPositive,
                                                                         BeamOffsetNegative,
                                                                         VL_BacktoBackPair,
                                                                         VS_SingleMemberSurface,
                                                                         MemberConnectionResolver)
                    Next

                End If

            End If
        End If


    End Sub

    ''' <summary>
    ''' Chooses which member at CNode takes the top-gusset offset, ignoring diagonal and redundant
    ''' members. An auto-offset member wins first with offset 50. Otherwise at least three
    ''' candidates are needed; they are sorted by axis offset at the node, and the first or last is
    ''' chosen with a negative or positive offset. The outputs stay Nothing and 0 when no rule
    ''' applies.
    ''' </summary>
    Private Sub GetTopGussetAfterMember(
                    ByVal TowerIFCMembers As ObservableCollection(Of Pat_IFC_Member),
                    ByVal ConnectedToChainMembers As List(Of Pat_IFC_Member),
                    ByVal CNode As Pat_Node,
                    ByVal BackToBackOffset As Decimal,
                    ByRef TG_MemberAfterThisMember As Pat_IFC_Member,
                    ByRef TG_MemberAfterThisMemberOffset As Decimal,
                    Optional ByVal ConnectedMembersByBarcodeKeyResolver As Func(Of String, IReadOnlyList(Of Pat_IFC_Member)) = Nothing)

        TG_MemberAfterThisMember = Nothing
        TG_MemberAfterThisMemberOffset = 0

        If CNode Is Nothing OrElse ConnectedToChainMembers Is Nothing Then Exit Sub

        'Keeps the members of the chain that can act as the top gusset.
        Dim VliList_A_Members As List(Of Pat_IFC_Member) = ConnectedToChainMembers _
                                            .Where(Function(T) _
                                            Not T.IsDiagonalOrRedundantMember() _
                                            ).ToList

        'Leg tops and arm tops leave the top gusset unresolved.
        If VliList_A_Members.Any(Function(T) _
                                    T.IsSinglePeakLegOrArmTopMember()) = True Then Exit Sub

        ' Candidates with auto offset enabled on the side at CNode are ordered by TeklaID, then
        ' MemberNum, then PanelID, so the choice does not depend on list order.
        Dim VX_Member_Position_For_TG As Pat_IFC_Member =
            VliList_A_Members.Where(Function(T) GetSidewiseIsAutoOffset(T, CNode)).
            OrderBy(Function(T) T.TeklaID).
            ThenBy(Function(T) T.MemberNum).
            ThenBy(Function(T) T.PanelID).FirstOrDefault

        If VX_Member_Position_For_TG IsNot Nothing Then
            TG_MemberAfterThisMember = VX_Member_Position_For_TG
            TG_MemberAfterThisMemberOffset = 50
        Else
            ' Fewer than three non-diagonal candidates, or none that passes
            ' IsNotTopAndBottomMember, leaves the top gusset unresolved.
            If VliList_A_Members.Count < 3 Then Exit Sub
            If VliList_A_Members.Where(Function(T) IsNotTopAndBottomMember(T)).ToList.Any = False Then Exit Sub

            'Sorts the members in the chain by their axis offset at the common node.
            Dim VliST_BarcodeMembers_In_Chain As List(Of Pat_IFC_Member) =
                            VliList_A_Members.OrderBy(Function(T) GetMemberNodeAxisOffset(T, CNode)).
                            ThenBy(Function(T) T.MemberNum).
                            ThenBy(Function(T) T.PanelID).ToList

            ' First and last after sorting by GetMemberNodeAxisOffset, with MemberNum and PanelID
            ' breaking ties.
            Dim VO_PreviousTopMember As Pat_IFC_Member =
                VliST_BarcodeMembers_In_Chain.First
            Dim VO_AfterTopMember As Pat_IFC_Member =
                VliST_BarcodeMembers_In_Chain.Last
            ' Magnitude of the signed result; a non-positive input falls back to 1. Example: 20
            ' gives ±20 and 0 gives ±1.
            Dim VN_BackToBackOffset As Decimal =
                    Math.Abs(If(BackToBackOffset > 0, BackToBackOffset, 1D))

            ' Holds only the last and the first sorted members; they are the only ones tested for
            ' a top member on the other side.
            Dim VliList_Three_Members As List(Of Pat_IFC_Member) =
                New List(Of Pat_IFC_Member) From
                {
                VO_AfterTopMember,
                VO_PreviousTopMember
                }

            ' IsTopMemberPresentOnOtherSide receives the raw BackToBackOffset, not the magnitude
            ' that was clamped to at least 1.
            Dim VliList_Members_With_TG As List(Of Pat_IFC_Member) =
                   VliList_Three_Members.Where(Function(T) IsTopMemberPresentOnOtherSide(T, CNode, BackToBackOffset)).ToList

            If VliList_Members_With_TG.Any = True Then
                Dim VliList_Members_With_Other_Dia As List(Of Pat_IFC_Member) =
                    VliList_Members_With_TG.Where(Function(T) HasDifferentBarcodeDia(T)).ToList

                ' When a candidate's bolt diameter differs from this member's, the one with the
                ' most visible chain members wins, with PanelID and MemberNum breaking ties. It
                ' gets +magnitude if it is the last sorted member and -magnitude otherwise.
                If VliList_Members_With_Other_Dia.Any = True Then
                    'Takes the top gusset from the barcode whose connected-member list is larger.
                    TG_MemberAfterThisMember = VliList_Members_With_Other_Dia.
                                  OrderByDescending(Function(T) T.GetTopBarcodeChainVisibleConnectedMembers(
                                      TowerIFCMembers:=TowerIFCMembers,
                                      MemberConnectionResolver:=Nothing,
                                      ConnectedMembersByBarcodeKeyResolver:=ConnectedMembersByBarcodeKeyResolver).Count).
                                  ThenBy(Function(T) T.PanelID).
                                  ThenBy(Function(T) T.MemberNum).
                                  First

                    TG_MemberAfterThisMemberOffset = If(TG_MemberAfterThisMember Is VO_AfterTopMember,
                                                        VN_BackToBackOffset,
                                                        -VN_BackToBackOffset)
                    Exit Sub
                End If

                ' With equal bolt diameters the last sorted member is preferred and gets the
                ' positive magnitude.
                If VliList_Members_With_TG.Contains(VO_AfterTopMember) = True Then
                    TG_MemberAfterThisMember = VO_AfterTopMember
                    TG_MemberAfterThisMemberOffset = VN_BackToBackOffset
                    Exit Sub
                End If

                ' Otherwise only the first sorted member qualified, so it takes the negative
                ' magnitude.
                TG_MemberAfterThisMember = VO_PreviousTopMember
                TG_MemberAfterThisMemberOffset = -VN_BackToBackOffset

            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns the start offset when the start node matches CNode, and the end offset in every
    ''' other case, including a node at neither end.
    ''' </summary>
    Private Function GetMemberNodeAxisOffset(ByVal MBarcode As Pat_IFC_Member,
                                             ByVal CNode As Pat_Node) As Decimal

        If MBarcode Is Nothing OrElse CNode Is Nothing Then Return 0

        Return If(MBarcode.PG_StartNode IsNot Nothing AndAlso MBarcode.PG_StartNode.IsEqual(CNode, 0.00002D),
                  MBarcode.UI_AxisStartOffset,
                  MBarcode.UI_AxisEndOffset)

    End Function

    ''' <summary>
    ''' Returns the end opposite to CNode: the end node when the start matches, and the start node
    ''' otherwise.
    ''' </summary>
    Private Function GetMemberNodePosition(ByVal MBarcode As Pat_IFC_Member,
                                           ByVal CNode As Pat_Node) As Point3

        If MBarcode Is Nothing OrElse CNode Is Nothing Then Return New Point3(0D, 0D, 0D)

        If MBarcode.PG_StartNode IsNot Nothing AndAlso
           MBarcode.PG_StartNode.IsEqual(CNode, 0.00002D) Then
            Return New Point3(MBarcode.PG_EndNode, Decimal.One)
        Else
            Return New Point3(MBarcode.PG_StartNode, Decimal.One)
        End If

    End Function

    ''' <summary>
    ''' Picks the side at CNode, treating a non-matching node as the end side. If auto offset is off
    ''' there, the current offset is kept. If it is on, the current offset is kept when no top
    ''' gusset was chosen, the top-gusset offset is used when MBarcode is the top gusset, and 0 is
    ''' used when another member is. Example: auto on and MBarcode chosen with -20 gives -20. The
    ''' value is written to the side and returned.
    ''' </summary>
    Private Function SetOffsetToMemberNode(ByVal MBarcode As Pat_IFC_Member,
                                           ByVal CNode As Pat_Node,
                                           ByVal TG_MemberAfterThisMember As Pat_IFC_Member,
                                           ByVal TG_MemberAfterThisMemberOffset As Decimal) As Decimal

        If MBarcode Is Nothing OrElse CNode Is Nothing Then Return 0

        Dim VB_IsStartNode As Boolean = MBarcode.PG_StartNode IsNot Nothing AndAlso
                                        MBarcode.PG_StartNode.IsEqual(CNode, 0.00002D)

        Dim VB_IsSideWithIsAuto As Boolean =
            If(VB_IsStartNode = True,
               MBarcode.IsAutoAxisStartOffsetEnabled,
               MBarcode.IsAutoAxisEndOffsetEnabled)

        Dim VN_FirstBoltOffsetOnBarcode As Decimal =
            GetMemberNodeAxisOffset(MBarcode, CNode)

        Dim VN_FirstBoltOffsetOnBarcodeAfterTopGussetOffsetAdded As Decimal =
            If(VB_IsSideWithIsAuto = True,
            If(TG_MemberAfterThisMember Is Nothing,
               VN_FirstBoltOffsetOnBarcode,
               If(Object.ReferenceEquals(MBarcode, TG_MemberAfterThisMember),
                  TG_MemberAfterThisMemberOffset,
                  0D)),
               VN_FirstBoltOffsetOnBarcode)

        If VB_IsStartNode = True Then
            MBarcode.UI_AxisStartOffset = VN_FirstBoltOffsetOnBarcodeAfterTopGussetOffsetAdded
        Else
            MBarcode.UI_AxisEndOffset = VN_FirstBoltOffsetOnBarcodeAfterTopGussetOffsetAdded
        End If

        Return VN_FirstBoltOffsetOnBarcodeAfterTopGussetOffsetAdded

    End Function

    ''' <summary>
    ''' Uses the same side rule as SetOffsetToMemberNode: the start flag when the start node
    ''' matches, otherwise the end flag.
    ''' </summary>
    Private Function GetSidewiseIsAutoOffset(ByVal MBarcode As Pat_IFC_Member,
                                             ByVal CNode As Pat_Node) As Boolean

        If MBarcode Is Nothing OrElse CNode Is Nothing Then Return False

        Dim VB_IsStartNode As Boolean = MBarcode.PG_StartNode IsNot Nothing AndAlso
                                        MBarcode.PG_StartNode.IsEqual(CNode, 0.00002D)

        Return If(VB_IsStartNode = True,
                  MBarcode.IsAutoAxisStartOffsetEnabled,
                  MBarcode.IsAutoAxisEndOffsetEnabled)

    End Function

    ''' <summary>
    ''' Compares bolt diameters with this member; when either side lacks DesignGroupData the result
    ''' is False, so such members never count as different.
    ''' </summary>
    Private Function HasDifferentBarcodeDia(ByVal OtherMember As Pat_IFC_Member) As Boolean

        If OtherMember Is Nothing OrElse OtherMember.DesignGroupData Is Nothing OrElse
           Me.DesignGroupData Is Nothing Then Return False

        Return Me.DesignGroupData.BoltDia <> OtherMember.DesignGroupData.BoltDia

    End Function

    ''' <summary>
    ''' Appends the node coordinates rounded to five decimals. Example: x = 1.234567 appears as
    ''' 1.23457.
    ''' </summary>
    Private Function DebugMemberSourceKey(ByVal CNode As Pat_Node) As String

        If CNode Is Nothing Then Return vbNullString

        Return $"{Pat_IFC_Member.GetMemberSourceKey(Me, CNode)} @{Math.Round(CNode.x, 5)},{Math.Round(CNode.y, 5)},{Math.Round(CNode.z, 5)}"

    End Function

    ''' <summary>
    ''' The base key is "Top_Gusset" for a top-gusset member and "IFC" otherwise, and also "IFC" for
    ''' a null member. It gains "_Panel_Num_Start" or "_End" only when a node is given, the member
    ''' touches it, and that side reports progression. Example: a top gusset in panel P1, number 12,
    ''' progressing at its start, gives "Top_Gusset_P1_12_Start".
    ''' </summary>
    Private Shared Function GetMemberSourceKey(
        ByVal MemberToCheck As Pat_IFC_Member,
        Optional ByVal CNode As Pat_Node = Nothing) As String
        Const NoSourceKey As String = "IFC"
        Const TopGussetMemberSourceKey As String = "Top_Gusset"

        If MemberToCheck Is Nothing Then Return NoSourceKey

        Dim VS_SourceKey As String =
            If(IsTopGussetMember(MemberToCheck),
               TopGussetMemberSourceKey,
               NoSourceKey)

        If CNode Is Nothing Then Return VS_SourceKey

        Dim VB_IsStartSide As Boolean

        If MemberToCheck.TryGetMemberSideAtCommonNode(CNode, VB_IsStartSide) = False OrElse
           MemberToCheck.HasSideProgression(VB_IsStartSide) = False Then
            Return VS_SourceKey
        End If

        Return $"{VS_SourceKey}_{MemberToCheck.PanelID}_{MemberToCheck.MemberNum}_{If(VB_IsStartSide = True, "Start", "End")}"

    End Function

    ''' <summary>
    ''' Ordinal comparison of the two source keys. Without a node, two different ordinary members
    ''' both yield "IFC" and so compare as the same.
    ''' </summary>
    Private Shared Function HasSameMemberSourceKey(
        ByVal MemberA As Pat_IFC_Member,
        ByVal MemberB As Pat_IFC_Member,
        Optional ByVal CNode As Pat_Node = Nothing) As Boolean

        Return String.Equals(Pat_IFC_Member.GetMemberSourceKey(MemberA, CNode),
                             Pat_IFC_Member.GetMemberSourceKey(MemberB, CNode),
                             StringComparison.Ordinal)

    End Function

End Class
