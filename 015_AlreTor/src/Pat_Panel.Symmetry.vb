' Builds the mirrored copies of a panel's nodes and members and keeps the shared node and member
' lists in step with them. A node or member's Symmetry string selects which mirrors are made: each
' mirror negates x, y or both coordinates and appends a matching suffix to the name. Member
' mirrors find their end nodes through FindNode at mirrored coordinates and raise each node's
' OrphanFlag, so the mirrored nodes from CreateSymmetryNodes have to be in place first;
' RemoveSymmetryMembers lowers those counts again. The two Replace_X_Y_Symmetry overloads swap the
' x and y mirror suffixes in names, and the Get_ lookups find a node's mirror partner by
' coordinates.
Imports AlreTor.Pat_Enums

Partial Public Class Pat_Panel
    Inherits PanelsInfo

    'then we get x as Ip3Axis.
    'ip3axis defined in a panel. Every axis defines an inclined plane, so the number of ip3N_ nodes will be two or more and
    'also number of middle node (Ip3MN_M1/2, where ip3Axis will be same for all ex:y/x) will have to be more. To differentiate
    'among them, we have prefix of that axis ex: for y-axis Ip3MidPrefix is M1 and for x-axis it is M2
    Private Eb As List(Of String)
#Region "Symmetry Methods"
    ''' <summary>
    ''' Reverses the sign of node which has either x/y/z Prefix but not both
    ''' </summary>
    Public Shared Function Replace_X_Y_Symmetry(ByVal TextLine As String) As String
        ' Walks the string one character at a time and swaps the x-mirror suffix S_X_M and the
        ' y-mirror suffix S_Y_P in both directions. An S_X_M directly followed by S_Y_P is kept as
        ' a pair, so a combined marker is not scrambled. For example, with A = S_X_M and B =
        ' S_Y_P, N1A becomes N1B, N1B becomes N1A, and N1AB stays N1AB. An empty string returns an
        ' empty string.
        Dim Output As String = ""
        For X As Integer = 0 To TextLine.Count - 1
            If TextLine(X) = S_X_M Then
                ' The bound check stops the look-ahead from reading past the last character.
                If Not X = TextLine.Count - 1 AndAlso TextLine(X + 1) = S_Y_P Then
                    Output &= TextLine(X)
                Else
                    Output &= S_Y_P
                End If
            ElseIf TextLine(X) = S_Y_P Then
                ' The X = 0 check keeps the look-behind inside the string; together with the
                ' look-ahead above, it leaves both characters of an adjacent pair alone.
                If Not X = 0 AndAlso TextLine(X - 1) = S_X_M Then
                    Output &= TextLine(X)
                Else
                    Output &= S_X_M
                End If
            Else
                Output &= TextLine(X)
            End If
        Next
        Return Output
    End Function

    ''' <summary>
    ''' Reverses the sign of node which has either x/y/z Prefix but not both for 3 nodes
    ''' </summary>
    Public Shared Sub Replace_X_Y_Symmetry(ByRef V1 As String, ByRef V2 As String, ByRef V3 As String)
        ' Each of the three names is handled on its own. A name ending in S_X_M has every S_X_M
        ' turned into S_Y_P. A name ending in S_Y_P that holds no S_X_M anywhere has every S_Y_P
        ' turned into S_X_M. Any other name is left unchanged, including one that ends in S_Y_P
        ' but also holds S_X_M. Last throws on an empty string, so each argument needs at least
        ' one character.
        If V1.Last = S_X_M Then
            ' Replace changes every occurrence in the name, not only the trailing suffix.
            V1 = V1.Replace(S_X_M, S_Y_P)
        ElseIf V1.Last = S_Y_P And Not V1.Contains(S_X_M) Then
            V1 = V1.Replace(S_Y_P, S_X_M)
        End If
        If V2.Last = S_X_M Then
            V2 = V2.Replace(S_X_M, S_Y_P)
        ElseIf V2.Last = S_Y_P And Not V2.Contains(S_X_M) Then
            V2 = V2.Replace(S_Y_P, S_X_M)
        End If
        If V3.Last = S_X_M Then
            V3 = V3.Replace(S_X_M, S_Y_P)
            Exit Sub
        ElseIf V3.Last = S_Y_P And Not V3.Contains(S_X_M) Then
            V3 = V3.Replace(S_Y_P, S_X_M)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Returns the xSymmetry's node Name of PName Node
    ''' At present it supports two symmetry, x & xy
    ''' </summary>
    Public Function Get_XSymmetryNode_Name(ByVal PName As String) As String
        ' Returns the name of the x-mirrored node, or Nothing when Get_XSymmetryNode gives
        ' Nothing.
        Dim objNode As Pat_Node = Get_XSymmetryNode(PName)
        If objNode IsNot Nothing Then Return objNode.Name
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the xSymmetry's node of PName Node
    ''' At present it supports two symmetry, x & xy
    ''' </summary>
    Public Function Get_XSymmetryNode(ByVal PName As String) As Pat_Node
        ' Looks the node up by its default name, then searches for the node with x negated and y
        ' and z unchanged. For example, a node at (3, 5, 0) pairs with whatever node sits at (-3,
        ' 5, 0).
        Dim objNode As Pat_Node = FindNode(PName, Pat_Enums.NodeNameEnum.DefaultName, False)
        ' A found object with no Name is treated as no match, so no coordinate search is made.
        If objNode.Name Is Nothing Then Return Nothing
        Return FindNode(-objNode.x, objNode.y, objNode.z)
    End Function

    ''' <summary>
    ''' Returns the ySymmetry's node Name of PName Node
    ''' At present it supports two symmetry, x & xy
    ''' </summary>
    Public Function Get_YSymmetryNode_Name(ByVal PName As String) As String
        ' Returns the name of the y-mirrored node, or Nothing when Get_YSymmetryNode gives
        ' Nothing.
        Dim objNode As Pat_Node = Get_YSymmetryNode(PName)
        If objNode IsNot Nothing Then Return objNode.Name
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the ySymmetry's node of PName Node
    ''' At present it supports two symmetry, x & xy
    ''' </summary>
    Public Function Get_YSymmetryNode(ByVal PName As String) As Pat_Node
        ' Same lookup as the x case, but with y negated: a node at (3, 5, 0) pairs with the node
        ' at (3, -5, 0).
        Dim objNode As Pat_Node = FindNode(PName, Pat_Enums.NodeNameEnum.DefaultName, False)
        If objNode.Name Is Nothing Then Return Nothing
        Return FindNode(objNode.x, -objNode.y, objNode.z)
    End Function

    ''' <summary>
    ''' Creates symmetric node of the provided node
    ''' </summary>
    ''' <param name="ConnSide">If the symmetry is for Connection side</param>
    ''' <param name="AddUnmodifiedNodes">The function modifies the name post co-ordinate change, which may result in duplicate names.
    ''' To filter out these duplicates, the based on attribute 'NodeSurface' nodes are directed into
    ''' 'AllNodes' or 'UnModifiedNodes' list. So, using the flag triggered, new symmetrical node is added into one of these lists.</param>
    Public Sub CreateSymmetryNodes(ByVal point As Pat_Node, Optional ConnSide As Boolean = False, Optional ByVal AddUnmodifiedNodes As Boolean = False)
        ' AddUnmodifiedNodes picks which shared list receives the original node and all of its
        ' mirrors; every Add below writes to this one list.
        Dim AllNodesList As List(Of Pat_Node) = If(AddUnmodifiedNodes, UnModifiedAllNodes, AllNodes)

        Try
            Dim Ip3MidNode As String
            ' Inclined-plane axis reversal runs only for the main list. When the point is the
            ' middle node itself, or lies on the segment from S_Ip3_N1 to that middle node within
            ' 0.00002, its Symmetry is flipped about Ip3Axis. This happens before the mirror
            ' blocks, so the mirrors that follow come from the reversed Symmetry.
            If IsThreePointInclinedPeak And AddUnmodifiedNodes = False Then
                ' The middle node's name is the axis prefix followed by S_One_Space.
                Ip3MidNode = Ip3MidPrefix & S_One_Space
                'Mirroring of ip3Axis is only done if middle node of inclined plane is being modified (Ipe3_Mid_M1/2).
                If point.Name = Ip3MidNode Or point.InBetween(FindNode(S_Ip3_N1, Pat_Enums.NodeNameEnum.DefaultName, AddUnmodifiedNodes), FindNode(Ip3MidNode, Pat_Enums.NodeNameEnum.DefaultName, AddUnmodifiedNodes), False, 0.00002D) Then
                    point.Symmetry = ReverseSymmAxisSymm(point.Symmetry, Ip3Axis)
                    ' Eb collects the NIDs of nodes whose symmetry was reversed here.
                    Eb.Add(point.NID)
                End If
            End If

            ' Ghost nodes lose their connection flags before they are stored. Their mirrors also
            ' get every connection flag False, because each flag expression starts with Not
            ' .IsGhost.
            If point.IsGhost = True Then
                point.ClearConnectionFlags()
            End If

            ' The original goes in first, followed by up to three mirrors, one for each suffix its
            ' Symmetry contains. A Symmetry holding all three gives four entries that share one
            ' NID.
            AllNodesList.Add(point)
            If point.Symmetry.Contains(S_X_M) Then
                ' For the x-mirror, x is negated and the name keeps the text before the first
                ' S_One_Space plus S_X_M, while FacePoint takes the opposite suffix S_Y_P. Inside
                ' the initializer, .IsGhost, .FrameWorkNode, .x, .y, .z and .NodeSurface read the
                ' new node, and assignments run in written order. Those fields must therefore stay
                ' above the flags that read them. ConnSide forces RCA on for non-ghost nodes, and
                ' RCA alone ignores FrameWorkNode. The insulator flags are set only here, for
                ' S_Single_I_P panels whose surface contains S_I_M; the mid flag also needs y = 0.
                AllNodesList.Add(New Pat_Node With
                                 {
                                     .NID = point.NID,
                                     .Name = Split(point.Name, S_One_Space)(0) & S_X_M,
                                     .x = -point.x,
                                     .y = point.y,
                                     .z = point.z,
                                     .Ratio = point.Ratio,
                                     .Direction = point.Direction,
                                     .FacePoint = Split(point.FacePoint, S_One_Space)(0) & S_Y_P,
                                     .FrameWorkNode = point.FrameWorkNode,
                                     .IsGhost = point.IsGhost,
                                     .DuplicateCheck = point.DuplicateCheck,
                                     .NodeSurface = If(point.NodeSurface IsNot Nothing, point.NodeSurface, String.Empty),
                                     .LCAConnection = If(Not .IsGhost AndAlso Not .FrameWorkNode AndAlso IsOnConnectionSide(New Point3(.x, .y, .z, String.Empty), S_LCA), True, False),
                                     .RCAConnection = If(Not .IsGhost AndAlso (ConnSide OrElse IsOnConnectionSide(New Point3(.x, .y, .z, String.Empty), S_RCA)), True, False),
                                     .BCAConnection = If(Not .IsGhost AndAlso Not .FrameWorkNode AndAlso IsOnConnectionSide(New Point3(.x, .y, .z, String.Empty), S_BCA), True, False),
                                     .FCAConnection = If(Not .IsGhost AndAlso Not .FrameWorkNode AndAlso IsOnConnectionSide(New Point3(.x, .y, .z, String.Empty), S_FCA), True, False),
                                     .InsulatorMidConnection = If(Not .IsGhost AndAlso PanelType.StartsWith(S_Single_I_P) AndAlso .NodeSurface.Contains(S_I_M) AndAlso .y = 0, True, False),
                                     .InsulatorAllConnection = If(Not .IsGhost AndAlso PanelType.StartsWith(S_Single_I_P) AndAlso .NodeSurface.Contains(S_I_M), True, False),
                                     .SymmetrySide = True
                                 })
            End If
            If point.Symmetry.Contains(S_Y_P) Then
                ' For the y-mirror, y is negated, the name gets S_Y_P and FacePoint gets S_X_M.
                ' Here ConnSide forces BCA rather than RCA, and the insulator flags are not
                ' assigned. NodeSurface comes last, but no flag in this block reads it.
                AllNodesList.Add(New Pat_Node With
                                 {
                                    .NID = point.NID,
                                    .Name = Split(point.Name, S_One_Space)(0) & S_Y_P,
                                    .x = point.x,
                                    .y = -point.y,
                                    .z = point.z,
                                    .Ratio = point.Ratio,
                                    .Direction = point.Direction,
                                    .FacePoint = Split(point.FacePoint, S_One_Space)(0) & S_X_M,
                                    .FrameWorkNode = point.FrameWorkNode,
                                    .IsGhost = point.IsGhost,
                                    .DuplicateCheck = point.DuplicateCheck,
                                    .LCAConnection = If(Not .IsGhost AndAlso Not .FrameWorkNode AndAlso IsOnConnectionSide(New Point3(.x, .y, .z, String.Empty), S_LCA), True, False),
                                    .RCAConnection = If(Not .IsGhost AndAlso Not .FrameWorkNode AndAlso IsOnConnectionSide(New Point3(.x, .y, .z, String.Empty), S_RCA), True, False),
                                    .BCAConnection = If(Not .IsGhost AndAlso (ConnSide OrElse IsOnConnectionSide(New Point3(.x, .y, .z, String.Empty), S_BCA)), True, False),
                                    .FCAConnection = If(Not .IsGhost AndAlso Not .FrameWorkNode AndAlso IsOnConnectionSide(New Point3(.x, .y, .z, String.Empty), S_FCA), True, False),
                                    .SymmetrySide = True,
                                    .NodeSurface = If(point.NodeSurface IsNot Nothing, point.NodeSurface, String.Empty)
                                 })
            End If
            If point.Symmetry.Contains(S_XY_M) Then
                ' For the xy-mirror, both x and y are negated, and the name and FacePoint both
                ' take S_XY_M. ConnSide has no effect on this copy: each flag comes from
                ' IsOnConnectionSide at the mirrored point, excluding ghost and framework nodes.
                ' For example, a point at (4, 2, 1) yields a copy at (-4, -2, 1).
                AllNodesList.Add(New Pat_Node With
                                 {
                                     .NID = point.NID,
                                     .Name = Split(point.Name, S_One_Space)(0) & S_XY_M,
                                     .x = -point.x,
                                     .y = -point.y,
                                     .z = point.z,
                                     .Ratio = point.Ratio,
                                     .Direction = point.Direction,
                                     .FacePoint = Split(point.FacePoint, S_One_Space)(0) & S_XY_M,
                                     .FrameWorkNode = point.FrameWorkNode,
                                     .IsGhost = point.IsGhost,
                                     .DuplicateCheck = point.DuplicateCheck,
                                     .LCAConnection = If(Not .IsGhost AndAlso Not .FrameWorkNode AndAlso IsOnConnectionSide(New Point3(.x, .y, .z, String.Empty), S_LCA), True, False),
                                     .RCAConnection = If(Not .IsGhost AndAlso Not .FrameWorkNode AndAlso IsOnConnectionSide(New Point3(.x, .y, .z, String.Empty), S_RCA), True, False),
                                     .BCAConnection = If(Not .IsGhost AndAlso Not .FrameWorkNode AndAlso IsOnConnectionSide(New Point3(.x, .y, .z, String.Empty), S_BCA), True, False),
                                     .FCAConnection = If(Not .IsGhost AndAlso Not .FrameWorkNode AndAlso IsOnConnectionSide(New Point3(.x, .y, .z, String.Empty), S_FCA), True, False),
                                     .SymmetrySide = True,
                                     .NodeSurface = If(point.NodeSurface IsNot Nothing, point.NodeSurface, String.Empty)
                                 })
            End If
        Catch ex As Exception
            ' Any failure inside the block is rethrown with the panel, node name and Symmetry in
            ' the message; the inner exception survives only as its message text.
            Throw New Exception(String.Format(S_Panel_Dimension_Node_Symmetry, PanelID, point.Name, point.Symmetry, vbCrLf, ex.Message))
        End Try
    End Sub

    'function to create symmetry for members and submembers
    Public Sub CreateSymmetryMembers(ByRef objMember As Pat_Member, Optional ByVal IsSubMember As Boolean = False, Optional ByVal _CrossMemNum As String = "")
        ' CreateIFC is built only for main members. The mirror IFC members below copy its
        ' IsReverseFlange, and that copying happens only in the non-submember branches, where
        ' CreateIFC has been set.
        Dim CreateIFC As Pat_IFC_Member

        CreateIFC = Nothing

        Try
            ' The original always goes into the quadrant list as well as the full list; mirrors
            ' join the quadrant list only under the coordinate checks below. Submembers get no IFC
            ' member.
            If IsSubMember Then
                AllSubMembers.Add(objMember)
                QuadSubMembers.Add(objMember)
            Else
                AllMembers.Add(objMember)
                QuadMembers.Add(objMember)
                CreateIFC = New Pat_IFC_Member(objMember, PanelID, OuterDim, IsAuxilary, _CrossMemNum, String.Empty)
                IFC_Members.Add(CreateIFC)
            End If



            With objMember
                Dim symmetryMemberX As Pat_Member = Nothing
                Dim symmetryMemberXY As Pat_Member = Nothing
                Dim symmetryMemberY As Pat_Member = Nothing


                'Check for middle member
                If .Symmetry = S_Symm_None Then
                    ' Each matching block below overwrites Symm and MultFactor, so the last one
                    ' that applies wins. Only X gives S_A_M and 2, only Y gives S_A_Y and 1, and X
                    ' with Y and XY gives S_A_Y and 2.
                    .Symm = S_A_M
                    .MultFactor = 1
                End If

                If .Symmetry.Contains(S_X_M) Then
                    ' The clone's ends are swapped for the existing nodes at x-mirrored
                    ' coordinates, and each of those nodes has its OrphanFlag raised by one.
                    symmetryMemberX = .Clone(True)
                    .Symm = S_A_M
                    .MultFactor = 2
                    symmetryMemberX.MemberNum += S_A_P
                    symmetryMemberX.StartNode = FindNode(-.StartNode.x, .StartNode.y, .StartNode.z)
                    symmetryMemberX.EndNode = FindNode(-.EndNode.x, .EndNode.y, .EndNode.z)
                    symmetryMemberX.StartNode.OrphanFlag += 1
                    symmetryMemberX.EndNode.OrphanFlag += 1
                    symmetryMemberX.IsSymmetrySide = True

                    ' The node order array is rebuilt because the clone's end nodes changed.
                    symmetryMemberX.OrderNodesArray = Me.UpdateNodesArray(symmetryMemberX, False, False)

                    If IsSubMember Then
                        AllSubMembers.Add(symmetryMemberX)
                    Else
                        AllMembers.Add(symmetryMemberX)
                        ' The last IFC argument carries the original member number only for
                        ' members whose MClass contains S_MClass_A and that run along the length;
                        ' otherwise it is empty. InStr gives a match position, which And combines
                        ' bitwise with True (-1), so any position above zero counts as true.
                        IFC_Members.Add(New Pat_IFC_Member(symmetryMemberX, PanelID, OuterDim, IsAuxilary, _CrossMemNum,
                                                           If(InStr(.MClass, S_MClass_A) And .MemDirection = S_Dir_Length, .MemberNum, String.Empty)) With {.IsReverseFlange = CreateIFC.IsReverseFlange}
                                        )
                    End If

                    ' The test uses the clone's coordinates, with x negated and y kept, and holds
                    ' when either end lies where x < 0 and y < 0. For example, an original end at
                    ' (2, -3) mirrors to (-2, -3) and qualifies, while (2, 3) mirrors to (-2, 3)
                    ' and does not.
                    If (-.StartNode.x < 0 And .StartNode.y < 0) Or (-.EndNode.x < 0 And .EndNode.y < 0) Then
                        If IsSubMember Then
                            QuadSubMembers.Add(symmetryMemberX)
                        Else
                            QuadMembers.Add(symmetryMemberX)
                        End If
                    End If

                End If


                If .Symmetry.Contains(S_Y_P) Then
                    ' The same steps as the x-mirror, but with y negated and S_Mem_Y_P appended to
                    ' the member number.
                    symmetryMemberY = .Clone(True)
                    .Symm = S_A_Y
                    .MultFactor = 1
                    symmetryMemberY.MemberNum += S_Mem_Y_P
                    symmetryMemberY.StartNode = FindNode(.StartNode.x, -.StartNode.y, .StartNode.z)
                    symmetryMemberY.EndNode = FindNode(.EndNode.x, -.EndNode.y, .EndNode.z)
                    symmetryMemberY.StartNode.OrphanFlag += 1
                    symmetryMemberY.EndNode.OrphanFlag += 1
                    symmetryMemberY.IsSymmetrySide = True

                    symmetryMemberY.OrderNodesArray = Me.UpdateNodesArray(symmetryMemberY, False, False)

                    If IsSubMember Then
                        AllSubMembers.Add(symmetryMemberY)
                    Else
                        AllMembers.Add(symmetryMemberY)
                        ' Here the original number is passed only for S_MClass_A members that run
                        ' along the width.
                        IFC_Members.Add(New Pat_IFC_Member(symmetryMemberY, PanelID, OuterDim, IsAuxilary, _CrossMemNum,
                                                           If(InStr(.MClass, S_MClass_A) And .MemDirection = S_Dir_Width, .MemberNum, String.Empty)) With {.IsReverseFlange = CreateIFC.IsReverseFlange}
                                        )
                    End If

                    ' The clone's ends are (x, -y). For example, an original end at (-2, 3)
                    ' becomes (-2, -3) and puts the clone in the quadrant list.
                    If (.StartNode.x < 0 And -.StartNode.y < 0) Or (.EndNode.x < 0 And -.EndNode.y < 0) Then
                        If IsSubMember Then
                            QuadSubMembers.Add(symmetryMemberY)
                        Else
                            QuadMembers.Add(symmetryMemberY)
                        End If
                    End If
                End If

                ' The diagonal mirror is also made when Symmetry equals S_Symm_XY_Ip3_N3_N1 as a
                ' whole string.
                If (.Symmetry.Contains(S_XY_M) Or .Symmetry = S_Symm_XY_Ip3_N3_N1) Then
                    symmetryMemberXY = .Clone(True)
                    .Symm = S_A_Y
                    .MultFactor = 2
                    symmetryMemberXY.MemberNum += S_Mem_XY_M
                    symmetryMemberXY.StartNode = FindNode(-.StartNode.x, -.StartNode.y, .StartNode.z)
                    symmetryMemberXY.EndNode = FindNode(-.EndNode.x, -.EndNode.y, .EndNode.z)
                    symmetryMemberXY.StartNode.OrphanFlag += 1
                    symmetryMemberXY.EndNode.OrphanFlag += 1
                    symmetryMemberXY.IsSymmetrySide = True

                    symmetryMemberXY.OrderNodesArray = Me.UpdateNodesArray(symmetryMemberXY, False, False)

                    If IsSubMember Then
                        AllSubMembers.Add(symmetryMemberXY)
                    Else
                        AllMembers.Add(symmetryMemberXY)
                        ' For S_XY_M members of class S_MClass_A, the IFC member takes the
                        ' y-mirror's number when the member runs along the length and the
                        ' x-mirror's number otherwise, so that mirror has to have been made
                        ' earlier in this call. In every other case the argument is empty.
                        IFC_Members.Add(New Pat_IFC_Member(symmetryMemberXY, PanelID, OuterDim, IsAuxilary, _CrossMemNum,
                                                           If(.Symmetry.Contains(S_XY_M), If(InStr(.MClass, S_MClass_A), If(.MemDirection = S_Dir_Length, symmetryMemberY.MemberNum, symmetryMemberX.MemberNum), String.Empty), String.Empty)
                                                           ) With {.IsReverseFlange = CreateIFC.IsReverseFlange}
                                        )
                    End If

                    '|        _____                          _____                        _____|
                    '|       |     |                        |     |                      |     |       |
                    '|       |     |                        |     |                      |     |, <--- |
                    '|       |     |                        |     |                      |     |       |
                    '|______________|                        |     |                ______|_____|_______|
                    '           <--|                        |     |
                    '           <--|                        |     |
                    '           <--|                        |     |
                    '              |                        |     |
                    '              |                        |     |
                    '              |                        |     |
                    '              |                        |     |
                    '              |                        |     |
                    '              |                        |     |
                    '              |                        |     |
                    '              |                        |     |
                    '              |                        |     |
                    '      _______|________        ________|_____|________
                    '     |       |        |      |        |     |        |
                    '     |       |        |      |        |     |        |
                    '     |       |        |      |        |     |        |
                    If ((-.StartNode.x < 0 And -.StartNode.y < 0) Or (-.EndNode.x < 0 And -.EndNode.y < 0)) Then
                        ' The clone's ends are (-x, -y), so it joins the quadrant list when an
                        ' original end has positive x and y; for example, (2, 3) becomes (-2, -3).
                        If IsSubMember Then
                            QuadSubMembers.Add(symmetryMemberXY)
                        Else
                            QuadMembers.Add(symmetryMemberXY)
                        End If
                    End If
                End If

            End With
        Catch Ex As Exception
            ' The error is rethrown with the panel, member number, group and Symmetry in the
            ' message text.
            Throw New Exception(String.Format(S_Member_Symmetry_Error, PanelID, objMember.MemberNum, objMember.GroupNum, objMember.Symmetry, vbCrLf, Ex.Message))
        End Try

    End Sub


    ''' <summary>
    ''' Removes the member and its symmetric members based on Symmetry
    ''' </summary>
    Public Sub RemoveSymmetryMembers(ByVal Name As String, ByVal Symmetry As String, Optional ByVal DeleteCall As Boolean = True)
        ' The member is matched by Name and the first match is removed; First throws when nothing
        ' matches, and that is not caught here. Only AllMembers changes, while the quadrant,
        ' submember and IFC lists keep their entries. With DeleteCall True, each removed member
        ' lowers the OrphanFlag of both its end nodes by one; with False, the counts stay as they
        ' are.
        Dim FirstMember As Pat_Member = AllMembers.Where(Function(m) m.Name = Name).First
        AllMembers.Remove(FirstMember)
        If DeleteCall Then
            FirstMember.StartNode.OrphanFlag -= 1
            FirstMember.EndNode.OrphanFlag -= 1
        End If
        ' Symmetry is compared as a whole string, not with Contains. S_Symm_XY_N3_P1 removes three
        ' companions named Name plus S_X_M, S_Y_P and S_XY_M. S_Symm_X_M and S_Symm_Y_P remove one
        ' companion each, and S_Symm_XY_Ip3_N3_N1 removes only the S_XY_M one. Any other value
        ' removes the named member alone.
        If Symmetry = S_Symm_XY_N3_P1 Then
            Dim SecondMember As Pat_Member = AllMembers.Where(Function(m) m.Name = Name & S_X_M).First
            AllMembers.Remove(SecondMember)
            If DeleteCall Then
                SecondMember.StartNode.OrphanFlag -= 1
                SecondMember.EndNode.OrphanFlag -= 1
            End If
            Dim ThirdMember As Pat_Member = AllMembers.Where(Function(m) m.Name = Name & S_Y_P).First
            AllMembers.Remove(ThirdMember)
            If DeleteCall Then
                ThirdMember.StartNode.OrphanFlag -= 1
                ThirdMember.EndNode.OrphanFlag -= 1
            End If
            Dim Fourth_Member As Pat_Member = AllMembers.Where(Function(m) m.Name = Name & S_XY_M).First
            AllMembers.Remove(Fourth_Member)
            If DeleteCall Then
                Fourth_Member.StartNode.OrphanFlag -= 1
                Fourth_Member.EndNode.OrphanFlag -= 1
            End If
        ElseIf Symmetry = S_Symm_X_M Then
            Dim SecondMember As Pat_Member = AllMembers.Where(Function(m) m.Name = Name & S_X_M).First
            AllMembers.Remove(SecondMember)
            If DeleteCall Then
                SecondMember.StartNode.OrphanFlag -= 1
                SecondMember.EndNode.OrphanFlag -= 1
            End If
        ElseIf Symmetry = S_Symm_Y_P Then
            Dim SecondMember As Pat_Member = AllMembers.Where(Function(m) m.Name = Name & S_Y_P).First
            AllMembers.Remove(SecondMember)
            If DeleteCall Then
                SecondMember.StartNode.OrphanFlag -= 1
                SecondMember.EndNode.OrphanFlag -= 1
            End If
        ElseIf Symmetry = S_Symm_XY_Ip3_N3_N1 Then
            Dim SecondMember As Pat_Member = AllMembers.Where(Function(m) m.Name = Name & S_XY_M).First
            AllMembers.Remove(SecondMember)
            If DeleteCall Then
                SecondMember.StartNode.OrphanFlag -= 1
                SecondMember.EndNode.OrphanFlag -= 1
            End If
        End If
    End Sub

#End Region

End Class
