' Builds and checks a transmission-tower panel's node geometry from delimited text records.
' CreateNodesFromNodeData walks NodesData from index 1 to NodeCount and turns each record into
' nodes by interpolating along a reference vector, intersecting two vectors, or offsetting from a
' constant reference node. For BodySlope records it also builds a paired node on the opposite
' face, and every created node gets its surface, direction, symmetry, connection flags and
' symmetry copies. When a body-slope node or three-point inclined peak is present, the record loop
' runs one extra vector pass before the normal pass. NodesOnPlane is shared between passes, so
' nodes placed on the three-point plane are not rebuilt. CheckBodySlopeNodeExistInPattern and
' CheckForbiddenGhostNodes reject node and member data that ties body-slope nodes or members to
' ghost nodes.
Imports System.IO

Partial Public Class Pat_Panel
    Inherits PanelsInfo

    'PanelData Starting
    Public PanelID As String 'Panel ID
    Public PanelHeight As Decimal 'Panel Height
    Public PanelHeightIncludingPeak As Decimal
    Public TowerShape As String 'Panel Tower Shape
    'PaneData Ending

    Public Arm As Pat_Arm
    Public WithoutRed As Boolean
    Public LegZOffset As Decimal
    Public OuterDim As Pat_Structure

    ''' <summary>
    ''' Number of node records; loops read NodesData(1) through NodesData(NodeCount), so index 0 is
    ''' never read as a record.
    ''' </summary>
    Private NodeCount As Integer
    ''' <summary>
    ''' Receives the nodes built by CreateNodesFromNodeData. The BodySlopeConnection checks read
    ''' entries 0, 1 or 2 from it, so those must exist before later records are processed.
    ''' </summary>
    Public BasicNodes As List(Of Pat_Node)
    Public AllNodes As List(Of Pat_Node)
    ''' <summary>
    ''' When empty, BodySlopeConnection is computed from geometry. Otherwise each new node copies
    ''' the flag from the entry with the same name here.
    ''' </summary>
    Public UnModifiedAllNodes As List(Of Pat_Node)
    ''' <summary>
    ''' Each entry holds SplitString-separated fields: 0 point type, 1 and 2 vector end nodes, 3
    ''' comma-separated ratios, 4 face-point kind, 5 symmetry, 6 comma-separated names of nodes to
    ''' create, 7 and 8 secondary vector ends, 9 constant reference nodes, 10 ghost marker.
    ''' </summary>
    Public NodesData As String()
    Public Node1P As String
    Public Node2P As String
    Private SubNodeCount As Integer

    Public Members As List(Of Pat_Member)
    Public AllMembers As List(Of Pat_Member)
    Public AllSubMembers As List(Of Pat_Member)
    Public QuadMembers As List(Of Pat_Member)
    Public QuadSubMembers As List(Of Pat_Member)
    Public DSymmMembers As List(Of Pat_Member)
    Public IFC_Members As List(Of Pat_IFC_Member)
    Public MemData As String()
    Private MemCount As Integer

    Public Views As List(Of Pat_View)
    Public SurfacesData As String()
    Private SurfaceCount As Integer
    Public EffecLenData As String()
    Public BaseWidthX, BaseWidthY, TopWidthX, TopWidthY As Decimal
    Public BaseHeightZ, TopHeightZ As Decimal
    Public IsBodySlopeAdded As Boolean
    ''' <summary>
    ''' Any value other than Gen makes CreateNodesFromNodeData run its extra vector pass.
    ''' </summary>
    Public BodySlopeNode As String
    Public BodySlopeFaceNode As String
    Public BodySlopeWidTran As Decimal
    Public BodySlopeHgtTran As Decimal
    Public BodySlopeWidLong As Decimal
    Public BodySlopeHgtLong As Decimal
    Public HasGirder As Boolean
    Public WidthOfGirderTran As Decimal
    Public WidthOfGirderLong As Decimal
    Public LegCorner As Integer
    Private LegAngle As String
    Private IsLeg90Degree As Boolean
    Private _Leg90DegArm As Pat_Arm
    Public KinkHeight As Decimal
    Public KinkWidth As Decimal
    Public IsLongDirection As Boolean
    Public UnequalPeak As String
    Public BWTLen As Decimal
    Public BWTHgt As String
    Private Structure1_LegKneeBrace As Decimal
    Private Structure2_LegKneeBrace As Decimal
    Private Width1_LegKneeBrace As Decimal
    Private Width2_LegKneeBrace As Decimal
    Private KneeBraceFace_LegKneeBrace As String
    '_____________For Member
    Public IsAuxilary As Boolean
    Private _IsMirrorXY As Boolean
    Private _IsLightDuty As Boolean
    Private _IsHeavyDuty As Boolean
    Private _HasLeftArm As Boolean
    Public LeftArm As Pat_Arm
    Public LeftCABody1P As String
    Public LeftCABody2P As String
    Private _HasRightArm As Boolean
    Public RightArm As Pat_Arm
    Public RightCABody1P As String
    Public RightCABody2P As String
    Private _HasBackArm As Boolean
    Public BackArm As Pat_Arm
    Public BackCABody1P As String
    Public BackCABody2P As String
    Private _HasFrontArm As Boolean
    Public FrontArm As Pat_Arm
    Public FrontCABody1P As String
    Public FrontCABody2P As String
    Public LeftIP As Pat_Panel
    Public RightIP As Pat_Panel
    Public SameIP As Boolean
    Public LeftIP_Arm As Pat_Panel
    Public RightIP_Arm As Pat_Panel
    Public BackIP_Arm As Pat_Panel
    Public FrontIP_Arm As Pat_Panel
    Public SameIP_Arm As Boolean
    Public IsIPReversed As Boolean
    Public IPCA1P As String
    Public IPCA3P As String
    Public Ip3Axis As Char
    Public Ip3MidPrefix As String

#Region "For Vector"

    ''' <summary>
    ''' Three points defining the plane that IsNodeOnThreePointPlane tests new nodes against during
    ''' vector passes.
    ''' </summary>
    Private PlaneNode1 As Pat_Node 'Plane1 Node1
    Private PlaneNode2 As Pat_Node 'Plane1 Node2
    Private PlaneNode3 As Pat_Node 'Planer1 Node3

    Private PlaneNodeNames As List(Of String)
    ''' <summary>
    ''' Names of nodes already found on the three-point plane. Every later lookup skips them,
    ''' including in the second pass and in later records.
    ''' </summary>
    Private NodesOnPlane As List(Of String)
    Private _HasPlaneNodes As Boolean

#End Region

    Private Shared ReadOnly NodeSurface_Vectors As String() = {WebElementName, VectorX, VectorY, Ring, Mponent, HangerNode}

    ''' <summary>
    ''' Throws if either body-slope name names a node that some ghost record lists among the nodes
    ''' it creates.
    ''' </summary>
    Private Sub CheckBodySlopeNodeExistInPattern()
        ' Keeps only the non-blank names among BodySlopeNode and BodySlopeFaceNode, so an unset
        ' face node is never checked.
        Dim ListVal As List(Of String) = (New String() {BodySlopeNode, BodySlopeFaceNode}).Where(Function(val) Not String.IsNullOrWhiteSpace(val)).ToList()
        ' Nothing to compare when no body-slope names are set or no node records were loaded.
        If ListVal.Count = 0 OrElse NodesData Is Nothing Then
            Exit Sub
        End If

        For Each v2 As String In ListVal
            Dim vNodeWOSign As Integer
            Dim vNIdentifier As String = Gen
            Dim vIsSingleSign As Boolean
            ' Only names that parse as ordinary node names are checked; other names are skipped
            ' silently.
            If Pat_Node.TryParseOrdinaryName(v2, vNodeWOSign, vNIdentifier, vIsSingleSign) Then
                ' Record indexes run from 1 to NodeCount, matching the layout
                ' CreateNodesFromNodeData reads.
                Dim iLen As Integer = NodeCount
                For i = 1 To iLen
                    Dim vNodeSplits As String() = Split(NodesData(i), SplitString)
                    ' Only records whose field 10 says GhostNode, in any letter case, are
                    ' inspected.
                    If vNodeSplits.Length > 10 AndAlso String.Equals(vNodeSplits(10).Trim(), GhostNode, StringComparison.OrdinalIgnoreCase) Then
                        If vNodeSplits.Length > 6 Then
                            Dim s2Nums As String() = vNodeSplits(6).Split(","c)
                            For j = 0 To s2Nums.Length - 1
                                Dim vRetNodeWOSign As Integer
                                Dim vRetNIdentifier As String = Gen
                                Dim vRetIsSingleSign As Boolean
                                ' The match uses only the parsed number, so a sign or identifier
                                ' difference between the two names does not prevent it. For
                                ' example, a body-slope name and a ghost entry that parse to the
                                ' same number still collide.
                                If Pat_Node.TryParseOrdinaryName(s2Nums(j), vRetNodeWOSign, vRetNIdentifier, vRetIsSingleSign) AndAlso vRetNodeWOSign = vNodeWOSign Then
                                    ' Falls back to PanelPattern when PanelID is blank, so the
                                    ' exception always names something.
                                    Throw New GhostBodySlopeNodeException(If(String.IsNullOrWhiteSpace(PanelID), PanelPattern, PanelID), v2)
                                End If
                            Next

                        End If
                    End If
                Next
            End If
        Next v2
    End Sub

    ''' <summary>
    ''' Rejects a member whose start node, end node or single-angle backing node is a ghost. Only
    ''' the first problem found is reported.
    ''' </summary>
    Private Sub CheckForbiddenGhostNodes(member As Pat_Member, memData As String)
        If member IsNot Nothing Then
            ' Member fields are separated by semicolons; a Nothing string is replaced with Gen so
            ' Split never sees Nothing.
            Dim MemSplit = If(memData, Gen).Split(";"c)
            Dim currentPanelID = If(String.IsNullOrWhiteSpace(PanelID), PanelPattern, PanelID) 'For Traceback error
            ' Falls back to GoBackNode when the member has no number, so the message still has a
            ' value.
            Dim currentMemberNumber = If(String.IsNullOrWhiteSpace(member.MemberNum), GoBackNode, member.MemberNum) 'For Traceback error
            ' The start node is checked before the end node, so a member with both ends ghosted
            ' reports only its start.
            If member.StartNode IsNot Nothing AndAlso member.StartNode.IsGhost Then
                Throw New InvalidDataException(String.Format(ErrMsg_InvalidGhostStartNode, currentPanelID, currentMemberNumber, member.StartNode.Name))
            End If

            If member.EndNode IsNot Nothing AndAlso member.EndNode.IsGhost Then
                Throw New InvalidDataException(String.Format(ErrMsg_InvalidGhostEndNode, currentPanelID, currentMemberNumber, member.EndNode.Name))
            End If

            ' Backing nodes are read only for SingleAngle members with at least 13 fields, which
            ' guarantees indexes 11 and 12 exist.
            If MemSplit.Length > 12 AndAlso String.Equals(MemSplit(1).Trim(), SingleAngle, StringComparison.OrdinalIgnoreCase) Then
                Dim startBacingNode = FindNode(MemSplit(11).Trim(), Pat_Enums.NodeNameEnum.DefaultName, False)
                Dim endBacingNode = FindNode(MemSplit(12).Trim(), Pat_Enums.NodeNameEnum.DefaultName, False)
                ' Backing-node names that FindNode cannot resolve are ignored here rather than
                ' reported.
                If startBacingNode IsNot Nothing AndAlso startBacingNode.IsGhost Then
                    Throw New InvalidDataException(String.Format(ErrMsg_InvalidGhostBackingNodeForStartNodeMemberData, currentPanelID, currentMemberNumber, startBacingNode.Name))
                ElseIf endBacingNode IsNot Nothing AndAlso endBacingNode.IsGhost Then
                    Throw New InvalidDataException(String.Format(ErrMsg_InvalidGhostBackingNodeForEndNodeMemberData, currentPanelID, currentMemberNumber, endBacingNode.Name))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates nodes from every record in NodesData. It uses vector passes when a body-slope node
    ''' or three-point inclined peak is present, and adds face nodes for BodySlope records.
    ''' </summary>
    Private Sub CreateNodesFromNodeData()
        Dim FacePoint As String
        Dim ReferencePoint As String
        Dim TypeOfPoint As String
        Dim NodeName As String
        Dim ReferencePointSplit As String()
        Dim FacePointIndex As Integer
        Dim SplitVal As String()
        Dim IsGhost As Boolean
        Dim Ratio As Decimal = 0
        Dim Ref As Pat_Node
        Dim Ref2 As Pat_Node
        Dim SecRef As New Pat_Node
        Dim SecRef2 As New Pat_Node
        Dim ConstRef As New Pat_Node
        Dim IsBodySlopleVector As Boolean
        Dim IsVectorPattern As Boolean
        Dim bsNode As String = Gen
#Region "Variable For Vector Rotation"
        Dim Node1 As String
        Dim Node2 As String
        Dim Node3 As String
        Dim Node4 As String
        Dim PtNode1 As Pat_Node
        Dim PtNode2 As Pat_Node

        Dim InverseRatio As Boolean
        Dim IsRatioAdjusted As Boolean

#End Region
        For i = 1 To NodeCount
            ' Writes the mirrored text back into NodesData, so every later Split of this record in
            ' both passes reads the mirrored form.
            If _IsMirrorXY Then
                NodesData(i) = Replace_X_Y_Symmetry(NodesData(i))
            End If
            ' The record is split once here, but several fields are re-read from NodesData(i)
            ' inside the loop.
            SplitVal = Split(NodesData(i), SplitString)
            TypeOfPoint = SplitVal(0)
            ReferencePointSplit = Split(SplitVal(3), ",") 'To get reference node number 
            FacePoint = SplitVal(4)
            ReferencePoint = SplitVal(6)
            ' A record is ghost only when it has an eleventh field equal to GhostNode, ignoring
            ' case and surrounding spaces.
            IsGhost = SplitVal.Length > 10 AndAlso String.Equals(SplitVal(10).Trim(), GhostNode, StringComparison.OrdinalIgnoreCase)
            ' Number of nodes this record creates, taken from the count of names in field 6.
            FacePointIndex = ReferencePoint.Split(","c).Count
            ' BodySlope records list main names first and face names second, so only the first
            ' half drives the loop. For example, "a,b,c,d" gives 2, pairing a with face c and b
            ' with face d.
            If FacePoint = "BodySlope" Then
                FacePointIndex = CInt(FacePointIndex / 2)
            End If
            ' True whenever BodySlopeNode differs from Gen. Both flags are cleared after the first
            ' pass, so this value only holds for that pass.
            IsBodySlopleVector = BodySlopeNode <> Gen
            IsVectorPattern = IsBodySlopleVector Or IsThreePointInclinedPeak

            ' Runs once for a plain pattern. For a vector pattern it runs a vector pass that looks
            ' nodes up by original name, then clears both flags and runs a normal pass by default
            ' name.
            Do
                Node1 = Split(NodesData(i), SplitString)(1) 'For Vector
                Node2 = Split(NodesData(i), SplitString)(2) 'For Vector
                ' The vector pass resolves references by original name with the extra flag set.
                ' The normal pass uses default names.
                Ref = FindNode(Node1, If(IsVectorPattern, Pat_Enums.NodeNameEnum.OriginalName, Pat_Enums.NodeNameEnum.DefaultName), IsVectorPattern)
                Ref2 = FindNode(Node2, If(IsVectorPattern, Pat_Enums.NodeNameEnum.OriginalName, Pat_Enums.NodeNameEnum.DefaultName), IsVectorPattern)


                PtNode1 = Ref 'For Vector
                PtNode2 = Ref2 'For Vector

                ' Ratio accumulates across the names of one record, so it starts at zero on each
                ' pass.
                Ratio = 0
                InverseRatio = True 'For Vector
                IsRatioAdjusted = False

                Dim DefaultCAList As New List(Of String)
                Dim InverseCAList As New List(Of String)
                ' Ratios are recalculated only when a BodySlopeVector record lists a body-slope
                ' node. The vector pass uses the three-point routine, and the normal pass fills
                ' the two split-ratio lists.
                If TypeOfPoint = "BodySlopeVector" AndAlso (ReferencePoint.Split(","c).Contains(BodySlopeNode) Or ReferencePoint.Split(","c).Contains(BodySlopeFaceNode)) Then
                    If Not IsBodySlopleVector Then
                        AdjustSlopeChangeRatios(FacePointIndex - 1, ReferencePoint, ReferencePointSplit, DefaultCAList, InverseCAList, bsNode)
                    Else
                        ChangeBodySlopeRatiosForThreePoint(ReferencePoint, FacePointIndex)
                    End If
                End If

                InverseRatio = True
                ' Handles the first FacePointIndex names; face names are reached through j +
                ' FacePointIndex.
                For j = 0 To FacePointIndex - 1 'j = Node
                    Dim NewNode As Pat_Node
                    NodeName = Split(ReferencePoint, ",")(j)
                    ' Skips a name already placed on the three-point plane, leaving the earlier
                    ' node as the only one built.
                    If NodesOnPlane.Contains(NodeName) Then
                        Continue For
                    End If
                    ' On the normal pass, the segment from Ref to Ref2 is split at the body-slope
                    ' node bsNode. Names before it interpolate from Ref toward bsNode with
                    ' DefaultCAList, and names after it go from bsNode toward Ref2 with
                    ' InverseCAList.
                    If (Not IsBodySlopleVector) AndAlso (ReferencePoint.Split(","c).Contains(BodySlopeNode) Or ReferencePoint.Split(","c).Contains(BodySlopeFaceNode)) Then
                        IsRatioAdjusted = True
                        ' The body-slope node itself is not rebuilt here. Reaching it switches to
                        ' the second sub-segment and restarts the ratio at zero.
                        If NodeName = bsNode Then
                            InverseRatio = False
                            Ratio = 0
                            Continue For
                        ElseIf InverseRatio Then
                            PtNode1 = Ref
                            PtNode2 = FindNode(bsNode, Pat_Enums.NodeNameEnum.DefaultName, False)
                            Ratio = CDbl(Ratio) + DefaultCAList(j)
                        Else
                            PtNode1 = FindNode(bsNode, Pat_Enums.NodeNameEnum.DefaultName, False)
                            PtNode2 = Ref2
                            Ratio = CDbl(Ratio) + InverseCAList(j - DefaultCAList.Count)
                        End If
                    End If

                    ' StartName and EndName record the segment used, which may be a body-slope
                    ' sub-segment rather than Ref and Ref2.
                    NewNode = New Pat_Node With {
                        .Name = NodeName,
                        .NID = Pat_Node.GetPatGenNodeId(NodeName),
                        .IsGhost = IsGhost,
                        .FrameWorkNode = False,
                        .StartName = PtNode1.Name,
                        .EndName = PtNode2.Name
                    }

                    ' Places the node at fraction Ratio from PtNode1 to PtNode2, rounded to 9
                    ' decimals. For example, PtNode1 x=0, PtNode2 x=10 and Ratio 0.3 give x=3.
                    If TypeOfPoint = "BodySlopeVector" Then
                        If Not IsRatioAdjusted Then
                            ' Without adjustment the field-3 ratios are increments. For example,
                            ' "0.25,0.25" puts the first node at 0.25 and the second at 0.5 of the
                            ' segment.
                            Ratio = CDbl(Ratio) + ReferencePointSplit(j)
                        End If
                        NewNode.x = Math.Round(PtNode1.x + (Ratio * (PtNode2.x - PtNode1.x)), 9)
                        NewNode.y = Math.Round(PtNode1.y + (Ratio * (PtNode2.y - PtNode1.y)), 9)
                        NewNode.z = Math.Round(PtNode1.z + (Ratio * (PtNode2.z - PtNode1.z)), 9)
                        NewNode.Ratio = Ratio

                    ElseIf TypeOfPoint = SecondaryVector Then
                        If IsBodySlopleVector Then
                            Node3 = Split(NodesData(i), SplitString)(7) 'For Vector
                            Node4 = Split(NodesData(i), SplitString)(8) 'For Vector
                            SecRef = FindNode(Node3, Pat_Enums.NodeNameEnum.OriginalName, True)
                            SecRef2 = FindNode(Node4, Pat_Enums.NodeNameEnum.OriginalName, True)
                        Else
                            Node3 = Split(NodesData(i), SplitString)(7) 'For Vector
                            Node4 = Split(NodesData(i), SplitString)(8) 'For Vector
                            SecRef = FindNode(Node3, Pat_Enums.NodeNameEnum.DefaultName, False)
                            SecRef2 = FindNode(Node4, Pat_Enums.NodeNameEnum.DefaultName, False)
                        End If
                        Pat_Math.ComputeCrossPoint(NewNode, PtNode1, PtNode2, SecRef, SecRef2, Gen)

                        'For BWT
                    ElseIf InStr(TypeOfPoint, ConstantVectorText) <> 0 Then
                        If IsBodySlopleVector Then
                            Node3 = Split(Split(NodesData(i), SplitString)(9), ",")(j)
                            ConstRef = FindNode(Node3, Pat_Enums.NodeNameEnum.OriginalName, True)
                        Else
                            Node3 = Split(Split(NodesData(i), SplitString)(9), ",")(j)
                            ConstRef = FindNode(Node3, Pat_Enums.NodeNameEnum.DefaultName, False)
                        End If

                        Pat_Math.ComputeRefPoint(NewNode, PtNode1, PtNode2, ConstRef, TypeOfPoint)
                    End If
                    ' Only during vector passes, a node lying on the three-point plane is recorded
                    ' so no later pass or record creates it again.
                    If IsVectorPattern AndAlso NewNode.IsNodeOnThreePointPlane(PlaneNode1, PlaneNode2, PlaneNode3, True) Then
                        NodesOnPlane.Add(NewNode.Name)
                    End If
                    SetNodeSurface(NewNode, False)

                    ' For a mirrored arm, nodes not on the HeadNode surface are flipped. Auxiliary
                    ' panels negate x and use X-symmetry partners for the end names; others negate
                    ' y and use Y-symmetry partners.
                    If (Arm IsNot Nothing AndAlso Arm.IsMirrored) AndAlso Not NewNode.NodeSurface.Contains(HeadNode) Then
                        NewNode.x *= If(IsAuxilary, -1, 1)
                        NewNode.y *= If(IsAuxilary, 1, -1)

                        NewNode.StartName = If(IsAuxilary, Get_XSymmetryNode(PtNode1.Name), Get_YSymmetryNode(PtNode1.Name)).Name
                        NewNode.EndName = If(IsAuxilary, Get_XSymmetryNode(PtNode2.Name), Get_YSymmetryNode(PtNode2.Name)).Name
                    End If
                    ' Links the node to its opposite-face partner. GhostBody records point the
                    ' node at itself.
                    If FacePoint = "BodySlope" Then
                        NewNode.FacePoint = Split(Split(NodesData(i), SplitString)(6), CommaSplit)(j + FacePointIndex)

                    ElseIf FacePoint = GhostBody Then
                        NewNode.FacePoint = NewNode.Name
                    End If
                    NewNode.Direction = GetDirection(NewNode, Nothing)
                    NewNode.Symmetry = Split(NodesData(i), SplitString)(5)
                    ' BiSymmetry is resolved per node: an X-direction node gets Y, and any other
                    ' direction gets X.
                    If NewNode.Symmetry = BiSymmetry Then
                        NewNode.Symmetry = If(NewNode.Direction = "X", Y, X)
                    End If
                    ' Computed from geometry on the body-slope vector pass or when there is no
                    ' earlier node list. Otherwise copied by name, defaulting to False. Only panel
                    ' types 7, 18 and 1 set it from geometry; types 7 and 1 use a point on the
                    ' negative-y half-width at the top or base height.
                    If IsBodySlopleVector Or (Not UnModifiedAllNodes.Any) Then
                        If PanelType = "7" Then
                            NewNode.BodySlopeConnection = NewNode.BodySlopeCondition(BasicNodes(0), New Pat_Node With {.Name = "BodySlopeNode.Arm", .x = 0D, .y = -TopWidthY / 2, .z = TopHeightZ}, HorizontalBracing)
                        ElseIf PanelType = "18" Then
                            NewNode.BodySlopeConnection = NewNode.BodySlopeCondition(BasicNodes(0), BasicNodes(2), GhostBody)
                        ElseIf PanelType = "1" Then
                            NewNode.BodySlopeConnection = NewNode.BodySlopeCondition(BasicNodes(1), New Pat_Node With {.Name = "BodySlopeNode.Arm", .x = 0D, .y = -BaseWidthY / 2, .z = BaseHeightZ}, HorizontalBracing)
                        End If
                    Else
                        ' Keeps the connection flag of an earlier node with the same name, so
                        ' rebuilding nodes does not reset it.
                        Dim sameNode = UnModifiedAllNodes.FirstOrDefault(Function(n) n.Name = NewNode.Name)
                        NewNode.BodySlopeConnection = If(sameNode Is Nothing, False, sameNode.BodySlopeConnection)
                    End If

                    NewNode.LCAConnection = CAConnectionCondition(NewNode, LCA)
                    NewNode.RCAConnection = CAConnectionCondition(NewNode, RCA)
                    NewNode.BCAConnection = CAConnectionCondition(NewNode, BCA)
                    NewNode.FCAConnection = CAConnectionCondition(NewNode, FCA)
                    NewNode.IPConnection = IPConnectionCondition(NewNode)

                    'Added For InsulatorCondition
                    If PanelType.Contains(ZBrace) Then
                        ' For ZBrace panels, the lower of the two panel heights counts. For
                        ' example, BaseHeightZ 10 and TopHeightZ 20 make only nodes at z=10
                        ' qualify; mid nodes must also lie on x=0 or y=0.
                        NewNode.InsulatorMidConnection = ((NewNode.y = 0) Or (NewNode.x = 0)) And (NewNode.z = If(BaseHeightZ < TopHeightZ, BaseHeightZ, TopHeightZ))
                        NewNode.InsulatorAllConnection = (NewNode.z = If(BaseHeightZ < TopHeightZ, BaseHeightZ, TopHeightZ))
                    ElseIf PanelType.StartsWith(_240) Then
                        NewNode.InsulatorMidConnection = NewNode.NodeSurface.Contains(InsulatingSurface) And (NewNode.y = 0)
                        NewNode.InsulatorAllConnection = NewNode.NodeSurface.Contains(InsulatingSurface)
                    End If
                    ' Clearing runs after all flags are computed, so ghost nodes end up with no
                    ' connection flags, whatever the conditions gave.
                    If NewNode.IsGhost Then
                        NewNode.ClearConnectionFlags()
                    End If

                    ' A vector pass adds only symmetry copies, with the third argument True.
                    ' BasicNodes gets just an adjusted clone of the body-slope node, and bsNode
                    ' records its name for the normal pass.
                    If IsVectorPattern Then
                        CreateSymmetryNodes(NewNode, False, True)
                        If NewNode.Name = BodySlopeNode Or NewNode.Name = BodySlopeFaceNode Then
                            bsNode = NewNode.Name
                            ' Adjusting a clone leaves NewNode, already passed to
                            ' CreateSymmetryNodes, unchanged.
                            Dim ClonedPatNode = NewNode.Clone()
                            AdjustBodySlopeNode(ClonedPatNode)
                            BasicNodes.Add(ClonedPatNode)
                            CreateSymmetryNodes(ClonedPatNode, False, False)
                        End If
                    Else

                        ' A normal pass adds the node itself and then builds its symmetry copies.
                        BasicNodes.Add(NewNode)
                        CreateSymmetryNodes(NewNode, False, False)
                    End If
                    ' Builds the opposite-face node paired with NewNode, using the face-point
                    ' partners of the reference nodes in place of the originals.
                    If FacePoint = "BodySlope" Then
                        Dim FaceNode As Pat_Node
                        NodeName = Split(Split(NodesData(i), SplitString)(6), CommaSplit)(j + FacePointIndex)
                        If NodesOnPlane.Contains(NodeName) Then
                            Continue For
                        End If
                        ' Takes the nodes that PtNode1 and PtNode2 name as face points, so the
                        ' face node follows the same kind of segment on the other face.
                        Dim FacePointForStartNode = FindNode(PtNode1.FacePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                        Dim FacePointForEndNode = FindNode(PtNode2.FacePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                        FaceNode = New Pat_Node() With {
                            .Name = NodeName,
                            .NID = Pat_Node.GetPatGenNodeId(NodeName),
                            .IsGhost = IsGhost,
                            .FrameWorkNode = False,
                            .StartName = FacePointForStartNode.Name,
                            .EndName = FacePointForEndNode.Name
                        }
                        ' Uses NewNode's final ratio, so both face nodes sit at the same fraction
                        ' of their segments.
                        If TypeOfPoint = "BodySlopeVector" Then
                            FaceNode.Ratio = NewNode.Ratio
                            FaceNode.x = Math.Round(FacePointForStartNode.x + (FaceNode.Ratio * (FacePointForEndNode.x - FacePointForStartNode.x)), 9)
                            FaceNode.y = Math.Round(FacePointForStartNode.y + (FaceNode.Ratio * (FacePointForEndNode.y - FacePointForStartNode.y)), 9)
                            FaceNode.z = Math.Round(FacePointForStartNode.z + (FaceNode.Ratio * (FacePointForEndNode.z - FacePointForStartNode.z)), 9)
                        ElseIf TypeOfPoint = SecondaryVector Then
                            Dim PtNodesForStartOfSecondaryVector = FindNode(SecRef.FacePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                            Dim PtNodesForEndOfSecondaryVector = FindNode(SecRef2.FacePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                            Pat_Math.ComputeCrossPoint(FaceNode, FacePointForStartNode, FacePointForEndNode, PtNodesForStartOfSecondaryVector, PtNodesForEndOfSecondaryVector, Gen)

                        ElseIf InStr(TypeOfPoint, ConstantVectorText) <> 0 Then
                            ' Swaps BWHW and BWTW for the face node; any other constant-vector
                            ' type is passed through unchanged.
                            Dim RefAtZeroCenter As String = TypeOfPoint
                            If RefAtZeroCenter = BWHW Then
                                RefAtZeroCenter = BWTW
                            ElseIf RefAtZeroCenter = BWTW Then
                                RefAtZeroCenter = BWHW
                            End If
                            ' Replaces ConstRef with its face partner. The next name reassigns
                            ' ConstRef from field 9 before using it, so this does not carry over.
                            ConstRef = FindNode(ConstRef.FacePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                            Pat_Math.ComputeRefPoint(FaceNode, FacePointForStartNode, FacePointForEndNode, ConstRef, RefAtZeroCenter)
                        End If
                        If IsVectorPattern AndAlso FaceNode.IsNodeOnThreePointPlane(PlaneNode1, PlaneNode2, PlaneNode3, True) Then
                            NodesOnPlane.Add(FaceNode.Name)
                        End If
                        SetNodeSurface(FaceNode, False)

                        ' Completes the two-way link: NewNode.FacePoint names this node, and this
                        ' node names NewNode.
                        FaceNode.FacePoint = NewNode.Name
                        ' Face node direction is "BX" when NewNode's is "X", otherwise "X".
                        FaceNode.Direction = If(NewNode.Direction = "X", "BX", "X")
                        FaceNode.Symmetry = Split(NodesData(i), SplitString)(5)
                        ' NewNode's symmetry is already resolved here, so the face node takes the
                        ' opposite: Y gives X, and anything else gives Y.
                        If FaceNode.Symmetry = BiSymmetry Then
                            FaceNode.Symmetry = If(NewNode.Symmetry = Y, X, Y)
                        End If
                        ' Same rule as for NewNode: geometry on the vector pass or when no earlier
                        ' nodes exist, otherwise copied by name.
                        If IsBodySlopleVector Or Not UnModifiedAllNodes.Any Then
                            If PanelType = "7" Then
                                FaceNode.BodySlopeConnection = FaceNode.BodySlopeCondition(BasicNodes(0), New Pat_Node With {.Name = "BodySlopeNode.Arm", .x = 0D, .y = -TopWidthY / 2, .z = TopHeightZ}, HorizontalBracing)
                            ElseIf PanelType = "18" Then
                                FaceNode.BodySlopeConnection = FaceNode.BodySlopeCondition(BasicNodes(0), BasicNodes(2), GhostBody)
                            ElseIf PanelType = "1" Then
                                FaceNode.BodySlopeConnection = FaceNode.BodySlopeCondition(BasicNodes(1), New Pat_Node With {.Name = "BodySlopeNode.Arm", .x = 0D, .y = -BaseWidthY / 2, .z = BaseHeightZ}, HorizontalBracing)
                            End If
                        Else
                            Dim FacePointSameNode = UnModifiedAllNodes.FirstOrDefault(Function(n) n.Name = FaceNode.Name)
                            FaceNode.BodySlopeConnection = If(FacePointSameNode Is Nothing, False, FacePointSameNode.BodySlopeConnection)
                        End If
                        FaceNode.LCAConnection = CAConnectionCondition(FaceNode, LCA)
                        FaceNode.RCAConnection = CAConnectionCondition(FaceNode, RCA)
                        FaceNode.BCAConnection = CAConnectionCondition(FaceNode, BCA)
                        FaceNode.FCAConnection = CAConnectionCondition(FaceNode, FCA)
                        FaceNode.IPConnection = IPConnectionCondition(FaceNode)
                        If FaceNode.IsGhost Then
                            FaceNode.ClearConnectionFlags()
                        End If

                        ' Same vector-pass and normal-pass handling as for NewNode, so face nodes
                        ' are added to BasicNodes only on the normal pass, except a body-slope
                        ' clone.
                        If IsVectorPattern Then
                            CreateSymmetryNodes(FaceNode, False, True)
                            If FaceNode.Name = BodySlopeNode Or FaceNode.Name = BodySlopeFaceNode Then
                                Dim ClonedPatNode = FaceNode.Clone()
                                AdjustBodySlopeNode(ClonedPatNode)
                                BasicNodes.Add(ClonedPatNode)
                                CreateSymmetryNodes(ClonedPatNode, False, False)
                            End If
                        Else

                            BasicNodes.Add(FaceNode)
                            CreateSymmetryNodes(FaceNode, False, False)
                        End If
                    End If
                Next
                ' After a vector pass both flags are cleared and the record is processed again as
                ' a normal pass. A normal pass ends the loop.
                If Not IsVectorPattern Then
                    Exit Do
                Else
                    IsVectorPattern = False
                    IsBodySlopleVector = False
                End If
            Loop
        Next
    End Sub

End Class
