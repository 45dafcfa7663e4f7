' Turns one comma-separated member definition line and a dash-separated list of member numbers
' into Pat_Member objects on CADPanel. It splits the span between the shared StartN and EndN nodes
' into consecutive node pairs. On rectangular faces each member also gets a partner built on the
' face points of the same nodes. Cross members alternate between the divided span and
' StartN2/EndN2 through the MemCross and MemCrossLong fields, which keep their state from one call
' to the next. Every member created in a call is flagged with DuplicateCheck, so a failed check
' can roll back the whole batch, and success clears the flags.
Imports System.Windows.Threading
Imports Fluent
Imports AlreTor
Imports System.Windows
Imports System.Windows.Media.Animation
Imports PatLoadCombGen
Imports System.Windows.Controls.Primitives
Imports Pricer
Imports AlreTor.DocTags
Imports App.Text

Namespace PatGen
Partial Public Class MainPWindow
    Inherits RibbonWindow


    ''' <summary>
    ''' Returns True once all members are added, or False if a ghost node is involved or a check
    ''' fails under CheckErrors. DicEffecLen is keyed by member number and must hold at least five
    ''' entries per key: effective length type, Rx, Ry and Rmin factors, and bend length factor.
    ''' Keys it lacks get the defaults.
    ''' </summary>
    Function DisplayMembers(MemberTextLine As String, MembersNum As String, Optional ByVal CheckErrors As Boolean = False, Optional ByVal DicEffecLen As Dictionary(Of String, List(Of String)) = Nothing) As Boolean
        ' Field 1 of the definition line is the creation type. Only cross members also depend on
        ' the second node pair, StartN2/EndN2.
        Dim IsCrossMember As Boolean = String.Equals(Split(MemberTextLine, comma)(1), CrossMemberText, StringComparison.OrdinalIgnoreCase)
        ' The null-conditional means a missing node does not count as a ghost here. Only nodes
        ' that exist and are flagged IsGhost stop the method.
        If StartN?.IsGhost OrElse EndN?.IsGhost OrElse
            (IsCrossMember AndAlso (StartN2?.IsGhost OrElse EndN2?.IsGhost)) Then
            ' The dialog appears only when checking errors, but the method returns False in either
            ' case, before anything has been created.
            If CheckErrors Then MessageBox.Show(NodeIsGhost, ErrorCaption, MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
            Return False
        End If

        Dim Nnodes() As Pat_Node
        ' Numinc is the highest index of the member number list, so the loop below makes Numinc +
        ' 1 members. For example, "21-22-23" gives Numinc 2 and three members.
        Dim Numinc As Integer = UBound(Split(MembersNum, dash))
        Dim nnarray As Integer

        ' On a rectangular face the number list holds the primary members first and their partners
        ' second. With "21-22-23-24", UBound is 3 and Numinc becomes (3-1)/2 = 1. The loop then
        ' makes 21 and 22, and their partners take 23 and 24.
        If Split(MemberTextLine, comma)(5) = MembRectText Then Numinc = (Numinc - 1) / 2

        ' Tests whether the body slope node or the body slope face node lies between the nodes
        ' named in fields 2 and 3, within a 0.00002 tolerance. The test is skipped when no body
        ' slope node is set. The result changes how UpdateNodesArray divides the span.
        Dim IsMemInBetween As Boolean = (DefVal.BodySlopeNode <> NoCabText AndAlso (
            CADPanel.FindNode(DefVal.BodySlopeNode, Pat_Enums.NodeNameEnum.DefaultName, True).InBetween(
            CADPanel.FindNode(Split(MemberTextLine, comma)(2), Pat_Enums.NodeNameEnum.DefaultName, True), CADPanel.FindNode(Split(MemberTextLine, comma)(3), Pat_Enums.NodeNameEnum.DefaultName, True), False, 0.00002D) OrElse
            CADPanel.FindNode(DefVal.BodySlopeFaceNode, Pat_Enums.NodeNameEnum.DefaultName, True).InBetween(
            CADPanel.FindNode(Split(MemberTextLine, comma)(2), Pat_Enums.NodeNameEnum.DefaultName, True), CADPanel.FindNode(Split(MemberTextLine, comma)(3), Pat_Enums.NodeNameEnum.DefaultName, True), False, 0.00002D)))

        ' Field 4 is the number of divisions. Member i always runs from Nnodes(i) to Nnodes(i +
        ' 1).
        Nnodes = CADPanel.UpdateNodesArray(StartN, EndN, Split(MemberTextLine, comma)(4), False, IsMemInBetween)
        For i As Integer = 0 To Numinc
            Dim NewMember As New Pat_Member()
            With NewMember
                ' Member i takes the i-th number from the list. The rectangular partner takes its
                ' number from the second half of the list.
                .MemberNum = Split(MembersNum, dash)(i)
                .CreationType = Split(MemberTextLine, comma)(1)
                .Face = Split(MemberTextLine, comma)(5)
                ' Marks the member as part of this batch. The rollback at removemem and the
                ' clean-up loops at the end both select members by this flag.
                .DuplicateCheck = True
            End With
            With NewMember
                ' Members listed in DicEffecLen keep their stored effective length settings. All
                ' others start with factors of 1 and the default type strings.
                If DicEffecLen IsNot Nothing AndAlso DicEffecLen.ContainsKey(.MemberNum) Then
                    .PG_EffecLenType = DicEffecLen(.MemberNum)(0)
                    .PG_Rxfac = DicEffecLen(.MemberNum)(1)
                    .PG_Ryfac = DicEffecLen(.MemberNum)(2)
                    .PG_Rminfac = DicEffecLen(.MemberNum)(3)
                    .PG_Bendlenfac = DicEffecLen(.MemberNum)(4)
                Else
                    .PG_EffecLenType = DefaultStr
                    .PG_Rxfac = 1
                    .PG_Ryfac = 1
                    .PG_Rminfac = 1
                    .PG_Bendlenfac = BendDefStr
                End If
                ' MemCross is a class field that flips on each cross member. The first cross
                ' member uses the divided span and sets the flag. The next one uses StartN2/EndN2
                ' and clears it, whether it comes in this loop or in a later call.
                If .CreationType = CrossMemberText And MemCross = False Then
                    MemCross = True
                    .StartNode = Nnodes(i)
                    .EndNode = Nnodes(i + 1)
                ElseIf .CreationType = CrossMemberText And MemCross = True Then
                    MemCross = False
                    .StartNode = StartN2
                    .EndNode = EndN2
                Else
                    .StartNode = Nnodes(i)
                    .EndNode = Nnodes(i + 1)
                End If
                .Divisions = Split(MemberTextLine, comma)(4)
                ' Panels whose PanelType contains VWPanel make every member vertical. Other panels
                ' work out the direction from the two end nodes.
                If InStr(PanelType, VWPanel) <> 0 Then
                    .MemDirection = VerticalTextCap
                Else
                    .MemDirection = CADPanel.GetDirection(.StartNode, .EndNode)
                End If
                .MClass = Split(MemberTextLine, comma)(7)
                .DesignType = Split(MemberTextLine, comma)(8)
                .GroupNum = Split(MemberTextLine, comma)(9)
                ' The surface value is taken from the ghost node field after removing the
                ' TorModifier and EccTextLine markers. It is compared below to decide whether the
                ' member is outside every view.
                .Surface = Split(MemberTextLine, comma)(_GhostNodeFieldIndex).Replace(TorModifier, NoText).Replace(EccTextLine, NoText)
                .Symmetry = Split(MemberTextLine, comma)(6)
                ' For the primary member the capitalised horizontal symmetry is normalised to
                ' HorizontalText. The partner member maps the same value to X instead.
                If .Symmetry = HorizontalTextCap Then .Symmetry = HorizontalText
                ' All checks run before the member is added and before its nodes' OrphanFlag
                ' counts rise. A failing member therefore leaves nothing behind to undo, and only
                ' earlier members in the batch are removed.
                If CheckErrors Then
                    For k = 0 To CADPanel.AllMembers.Count - 1
                        ' And binds tighter than Or. The test matches an existing member with the
                        ' same end node names in either order, so a reversed copy also counts as a
                        ' duplicate.
                        If .StartNode.Name = CADPanel.AllMembers(k).StartNode.Name And .EndNode.Name = CADPanel.AllMembers(k).EndNode.Name Or .StartNode.Name = CADPanel.AllMembers(k).EndNode.Name And .EndNode.Name = CADPanel.AllMembers(k).StartNode.Name Then
                            MsgBox(MemberNumError & CADPanel.AllMembers(k).MemberNum, vbOKOnly, ErrorCaption)
                            GoTo removemem
                        End If
                    Next
                    ' Under X symmetry a member must not be its own mirror. That happens when
                    ' start.x = -end.x with equal y and z, or when both ends lie on x = 0, because
                    ' its mirrored copy would fall on itself.
                    If .Symmetry = X Or .Symmetry = HV Then
                        If .StartNode.x = -.EndNode.x And .StartNode.y = .EndNode.y And .StartNode.z = .EndNode.z Or (.StartNode.x = 0 And .EndNode.x = 0) Then
                            MsgBox(NodeSymError, MsgBoxStyle.OkOnly, ErrorCaption)
                            GoTo removemem
                        End If
                        For k = 0 To CADPanel.AllMembers.Count - 1
                            ' Rejects the member if its mirror across x (x negated, y and z kept)
                            ' already exists in either direction. The mirror would then duplicate
                            ' an existing member.
                            If -.StartNode.x = CADPanel.AllMembers(k).StartNode.x And .StartNode.y = CADPanel.AllMembers(k).StartNode.y And .StartNode.z = CADPanel.AllMembers(k).StartNode.z And
                               -.EndNode.x = CADPanel.AllMembers(k).EndNode.x And .EndNode.y = CADPanel.AllMembers(k).EndNode.y And .EndNode.z = CADPanel.AllMembers(k).EndNode.z Or
                                -.StartNode.x = CADPanel.AllMembers(k).EndNode.x And .StartNode.y = CADPanel.AllMembers(k).EndNode.y And .StartNode.z = CADPanel.AllMembers(k).EndNode.z And
                               -.EndNode.x = CADPanel.AllMembers(k).StartNode.x And .EndNode.y = CADPanel.AllMembers(k).StartNode.y And .EndNode.z = CADPanel.AllMembers(k).StartNode.z Then
                                MsgBox(MemberNumSymError & CADPanel.AllMembers(k).MemberNum, vbOKOnly, ErrorCaption)
                                GoTo removemem
                            End If
                        Next
                    End If
                    ' Same checks as for X, but mirrored across y. The member is rejected if it
                    ' mirrors onto itself, lies wholly on y = 0, or its y-mirror already exists.
                    If .Symmetry = Y Or .Symmetry = HV Then
                        If .StartNode.x = .EndNode.x And .StartNode.y = -.EndNode.y And .StartNode.z = .EndNode.z Or (.StartNode.y = 0 And .EndNode.y = 0) Then
                            MsgBox(NodeSymError2, MsgBoxStyle.OkOnly, ErrorCaption)
                            GoTo removemem
                        End If
                        For k = 0 To CADPanel.AllMembers.Count - 1
                            If .StartNode.x = CADPanel.AllMembers(k).StartNode.x And -.StartNode.y = CADPanel.AllMembers(k).StartNode.y And .StartNode.z = CADPanel.AllMembers(k).StartNode.z And
                               .EndNode.x = CADPanel.AllMembers(k).EndNode.x And -.EndNode.y = CADPanel.AllMembers(k).EndNode.y And .EndNode.z = CADPanel.AllMembers(k).EndNode.z Or
                               .StartNode.x = CADPanel.AllMembers(k).EndNode.x And -.StartNode.y = CADPanel.AllMembers(k).EndNode.y And .StartNode.z = CADPanel.AllMembers(k).EndNode.z And
                               .EndNode.x = CADPanel.AllMembers(k).StartNode.x And -.EndNode.y = CADPanel.AllMembers(k).StartNode.y And .EndNode.z = CADPanel.AllMembers(k).StartNode.z Then
                                MsgBox(MemberNumSymError2 & CADPanel.AllMembers(k).MemberNum, vbOKOnly, ErrorCaption)
                                GoTo removemem
                            End If
                        Next
                    End If
                    ' HV symmetry runs both checks above and also this point mirror, with x and y
                    ' both negated and z kept.
                    If .Symmetry = HV Then
                        If .StartNode.x = -.EndNode.x And .StartNode.y = -.EndNode.y And .StartNode.z = .EndNode.z Then
                            MsgBox(NodeSymError3, MsgBoxStyle.OkOnly, ErrorCaption)
                            GoTo removemem
                        End If
                        For k = 0 To CADPanel.AllMembers.Count - 1
                            If -.StartNode.x = CADPanel.AllMembers(k).StartNode.x And -.StartNode.y = CADPanel.AllMembers(k).StartNode.y And .StartNode.z = CADPanel.AllMembers(k).StartNode.z And -.EndNode.x = CADPanel.AllMembers(k).EndNode.x And -.EndNode.y = CADPanel.AllMembers(k).EndNode.y And .EndNode.z = CADPanel.AllMembers(k).EndNode.z Or
                               -.StartNode.x = CADPanel.AllMembers(k).EndNode.x And -.StartNode.y = CADPanel.AllMembers(k).EndNode.y And .StartNode.z = CADPanel.AllMembers(k).EndNode.z And -.EndNode.x = CADPanel.AllMembers(k).StartNode.x And -.EndNode.y = CADPanel.AllMembers(k).StartNode.y And .EndNode.z = CADPanel.AllMembers(k).StartNode.z Then
                                MsgBox(MemberNumSymError3 & CADPanel.AllMembers(k).MemberNum, vbOKOnly, ErrorCaption)
                                GoTo removemem
                            End If
                        Next
                    End If
                End If
                ' OrphanFlag counts the members using each node. The rollback decrements it again
                ' for every flagged member it removes from AllMembers.
                .StartNode.OrphanFlag += 1
                .EndNode.OrphanFlag += 1
                ' Members on this particular surface are checked against every view that is not
                ' marked NotInView. They count as non-view members only if no such view accepts
                ' both end nodes.
                If .Surface = StringTable.GetString519() Then
                    .IsNonViewMember = True
                    For Each vw As Pat_View In CADPanel.Views.Where(Function(n As Pat_View) Not n.NotInView)
                        If vw.MemberViewCheck(.StartNode, .EndNode) Then .IsNonViewMember = False : Exit For
                    Next
                    ' The GhostNodeFaces menu item is created once, when the first non-view member
                    ' appears. Later members find it by its tag and skip this block. It starts
                    ' checked and sends both toggles to OnViewSettingChanged.
                    If .IsNonViewMember And ViewModel.SplitPanelViews.FirstOrDefault(Function(n As System.Windows.Controls.MenuItem) n.Tag = GhostNodeFaces) Is Nothing Then
                        ' BlockHandlers is raised only while the menu item is built and added. It
                        ' is lowered again right after.
                        BlockHandlers = True
                        Dim nm As New System.Windows.Controls.MenuItem With {.IsCheckable = True, .IsChecked = True, .Header = GhostNodeFaces, .Tag = GhostNodeFaces, .ToolTip = ToolTipNonViewFaceNodes}
                        AddHandler nm.Checked, AddressOf OnViewSettingChanged
                        AddHandler nm.Unchecked, AddressOf OnViewSettingChanged
                        ViewModel.SplitPanelViews.Add(nm)
                        BlockHandlers = False
                    End If
                End If
                ' The member is added to Members before its symmetry copies are created. Later
                ' members in the same loop are checked against these copies through AllMembers.
                CADPanel.Members.Add(NewMember)
                CADPanel.CreateSymmetryMembers(NewMember, False, NoCabText)

                ' Rectangular faces get a second member for each primary one. It is built from the
                ' face points of the same two nodes.
                If NewMember.Face = MembRectText Then
                    Dim NewMember2 As New Pat_Member
                    With NewMember2
                        ' Picks the partner's number from the second half of the list. With
                        ' "21-22-23-24", CInt(4 / 2) + i gives indices 2 and 3, so the partners
                        ' are 23 and 24.
                        .MemberNum = Split(MembersNum, dash)(CInt((UBound(Split(MembersNum, dash)) + 1) / 2) + i)
                        .CreationType = Split(MemberTextLine, comma)(1)
                        .Face = Split(MemberTextLine, comma)(5)
                        .DuplicateCheck = True
                    End With
                    With NewMember2
                        If DicEffecLen IsNot Nothing AndAlso DicEffecLen.ContainsKey(.MemberNum) Then
                            .PG_EffecLenType = DicEffecLen(.MemberNum)(0)
                            .PG_Rxfac = DicEffecLen(.MemberNum)(1)
                            .PG_Ryfac = DicEffecLen(.MemberNum)(2)
                            .PG_Rminfac = DicEffecLen(.MemberNum)(3)
                            .PG_Bendlenfac = DicEffecLen(.MemberNum)(4)
                        Else
                            .PG_EffecLenType = DefaultStr
                            .PG_Rxfac = 1
                            .PG_Ryfac = 1
                            .PG_Rminfac = 1
                            .PG_Bendlenfac = BendDefStr
                        End If
                        ' MemCrossLong toggles for partner members the same way MemCross does for
                        ' primary ones. It is a separate field, so the two sequences alternate
                        ' independently.
                        If .CreationType = CrossMemberText And MemCrossLong = False Then
                            MemCrossLong = True
                            ' Partner end nodes are found by the face point of the primary nodes,
                            ' not taken directly from Nnodes. A face point with no matching node
                            ' leaves the partner without that end.
                            .StartNode = CADPanel.FindNode(Nnodes(i).FacePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                            .EndNode = CADPanel.FindNode(Nnodes(i + 1).FacePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                        ElseIf .CreationType = CrossMemberText And MemCrossLong = True Then
                            MemCrossLong = False
                            .StartNode = CADPanel.FindNode(StartN2.FacePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                            .EndNode = CADPanel.FindNode(EndN2.FacePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                        Else
                            .StartNode = CADPanel.FindNode(Nnodes(i).FacePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                            .EndNode = CADPanel.FindNode(Nnodes(i + 1).FacePoint, Pat_Enums.NodeNameEnum.DefaultName, False)
                        End If
                        .Divisions = Split(MemberTextLine, comma)(4)
                        ' The partner always lies across the primary member. It is perpendicular
                        ' when the primary is vertical, and vertical otherwise.
                        If NewMember.MemDirection = VerticalTextCap Then
                            .MemDirection = PerpendTextcap
                        Else
                            .MemDirection = VerticalTextCap
                        End If
                        .MClass = Split(MemberTextLine, comma)(7)
                        .DesignType = Split(MemberTextLine, comma)(8)
                        .GroupNum = Split(MemberTextLine, comma)(9)
                        .Surface = Split(MemberTextLine, comma)(_GhostNodeFieldIndex).Replace(TorModifier, NoText).Replace(EccTextLine, NoText)
                        .Symmetry = Split(MemberTextLine, comma)(6)
                        ' Here the capitalised horizontal symmetry becomes X, so the partner is
                        ' checked and mirrored as an X-symmetric member.
                        If .Symmetry = HorizontalTextCap Then .Symmetry = X
                        ' Repeats the duplicate and symmetry checks of the primary member on the
                        ' partner's face nodes. Any failure rolls back every flagged member,
                        ' including the primary member just added.
                        If CheckErrors Then
                            For k = 0 To CADPanel.AllMembers.Count - 1
                                If .StartNode.Name = CADPanel.AllMembers(k).StartNode.Name And .EndNode.Name = CADPanel.AllMembers(k).EndNode.Name Or .StartNode.Name = CADPanel.AllMembers(k).EndNode.Name And .EndNode.Name = CADPanel.AllMembers(k).StartNode.Name Then
                                    MsgBox(MemberNumError & CADPanel.AllMembers(k).MemberNum, vbOKOnly, ErrorCaption)
                                    GoTo removemem
                                End If
                            Next
                            If .Symmetry = X Or .Symmetry = HV Then
                                If .StartNode.x = -.EndNode.x And .StartNode.y = .EndNode.y And .StartNode.z = .EndNode.z Or (.StartNode.x = 0 And .EndNode.x = 0) Then
                                    MsgBox(NodeSymError, MsgBoxStyle.OkOnly, ErrorCaption)
                                    GoTo removemem
                                End If
                                For k = 0 To CADPanel.AllMembers.Count - 1
                                    If -.StartNode.x = CADPanel.AllMembers(k).StartNode.x And .StartNode.y = CADPanel.AllMembers(k).StartNode.y And .StartNode.z = CADPanel.AllMembers(k).StartNode.z And
                                   -.EndNode.x = CADPanel.AllMembers(k).EndNode.x And .EndNode.y = CADPanel.AllMembers(k).EndNode.y And .EndNode.z = CADPanel.AllMembers(k).EndNode.z Or
                                    -.StartNode.x = CADPanel.AllMembers(k).EndNode.x And .StartNode.y = CADPanel.AllMembers(k).EndNode.y And .StartNode.z = CADPanel.AllMembers(k).EndNode.z And
                                   -.EndNode.x = CADPanel.AllMembers(k).StartNode.x And .EndNode.y = CADPanel.AllMembers(k).StartNode.y And .EndNode.z = CADPanel.AllMembers(k).StartNode.z Then
                                        MsgBox(MemberNumSymError & CADPanel.AllMembers(k).MemberNum, vbOKOnly, ErrorCaption)
                                        GoTo removemem
                                    End If
                                Next
                            End If
                            If .Symmetry = Y Or .Symmetry = HV Then
                                If .StartNode.x = .EndNode.x And .StartNode.y = -.EndNode.y And .StartNode.z = .EndNode.z Or (.StartNode.y = 0 And .EndNode.y = 0) Then
                                    MsgBox(NodeSymError2, MsgBoxStyle.OkOnly, ErrorCaption)
                                    GoTo removemem
                                End If
                                For k = 0 To CADPanel.AllMembers.Count - 1
                                    If .StartNode.x = CADPanel.AllMembers(k).StartNode.x And -.StartNode.y = CADPanel.AllMembers(k).StartNode.y And .StartNode.z = CADPanel.AllMembers(k).StartNode.z And
                                   .EndNode.x = CADPanel.AllMembers(k).EndNode.x And -.EndNode.y = CADPanel.AllMembers(k).EndNode.y And .EndNode.z = CADPanel.AllMembers(k).EndNode.z Or
                                   .StartNode.x = CADPanel.AllMembers(k).EndNode.x And -.StartNode.y = CADPanel.AllMembers(k).EndNode.y And .StartNode.z = CADPanel.AllMembers(k).EndNode.z And
                                   .EndNode.x = CADPanel.AllMembers(k).StartNode.x And -.EndNode.y = CADPanel.AllMembers(k).StartNode.y And .EndNode.z = CADPanel.AllMembers(k).StartNode.z Then
                                        MsgBox(MemberNumSymError2 & CADPanel.AllMembers(k).MemberNum, vbOKOnly, ErrorCaption)
                                        GoTo removemem
                                    End If
                                Next
                            End If
                            If .Symmetry = HV Then
                                If .StartNode.x = -.EndNode.x And .StartNode.y = -.EndNode.y And .StartNode.z = .EndNode.z Then
                                    MsgBox(NodeSymError3, MsgBoxStyle.OkOnly, ErrorCaption)
                                    GoTo removemem
                                End If
                                For k = 0 To CADPanel.AllMembers.Count - 1
                                    If -.StartNode.x = CADPanel.AllMembers(k).StartNode.x And -.StartNode.y = CADPanel.AllMembers(k).StartNode.y And .StartNode.z = CADPanel.AllMembers(k).StartNode.z And -.EndNode.x = CADPanel.AllMembers(k).EndNode.x And -.EndNode.y = CADPanel.AllMembers(k).EndNode.y And .EndNode.z = CADPanel.AllMembers(k).EndNode.z Or
                                   -.StartNode.x = CADPanel.AllMembers(k).EndNode.x And -.StartNode.y = CADPanel.AllMembers(k).EndNode.y And .StartNode.z = CADPanel.AllMembers(k).EndNode.z And -.EndNode.x = CADPanel.AllMembers(k).StartNode.x And -.EndNode.y = CADPanel.AllMembers(k).StartNode.y And .EndNode.z = CADPanel.AllMembers(k).StartNode.z Then
                                        MsgBox(MemberNumSymError3 & CADPanel.AllMembers(k).MemberNum, vbOKOnly, ErrorCaption)
                                        GoTo removemem
                                    End If
                                Next
                            End If
                        End If
                        ' As for the primary member, node use is counted only after every check
                        ' has passed.
                        .StartNode.OrphanFlag += 1
                        .EndNode.OrphanFlag += 1
                        ' The partner goes through the same non-view test and may create the same
                        ' single GhostNodeFaces menu item.
                        If .Surface = StringTable.GetString519() Then
                            .IsNonViewMember = True
                            For Each vw As Pat_View In CADPanel.Views.Where(Function(n As Pat_View) Not n.NotInView)
                                If vw.MemberViewCheck(.StartNode, .EndNode) Then .IsNonViewMember = False : Exit For
                            Next
                            If .IsNonViewMember And ViewModel.SplitPanelViews.FirstOrDefault(Function(n As System.Windows.Controls.MenuItem) n.Tag = GhostNodeFaces) Is Nothing Then
                                BlockHandlers = True
                                Dim nm As New System.Windows.Controls.MenuItem With {.IsCheckable = True, .IsChecked = True, .Header = GhostNodeFaces, .Tag = GhostNodeFaces, .ToolTip = ToolTipNonViewFaceNodes}
                                AddHandler nm.Checked, AddressOf OnViewSettingChanged
                                AddHandler nm.Unchecked, AddressOf OnViewSettingChanged
                                ViewModel.SplitPanelViews.Add(nm)
                                BlockHandlers = False
                            End If
                        End If
                        ' The partner is added and mirrored only after its primary member, so its
                        ' checks already see the primary's symmetry copies.
                        CADPanel.Members.Add(NewMember2)
                        CADPanel.CreateSymmetryMembers(NewMember2, False, NoCabText)
                    End With
                End If
            End With
        Next
        ' Success path: clears the batch flag on both collections so a later failure cannot roll
        ' back these members.
        For Each m As Pat_Member In CADPanel.Members
            m.DuplicateCheck = False
        Next
        For Each m As Pat_Member In CADPanel.AllMembers
            m.DuplicateCheck = False
        Next
        Return True
' Reached only through GoTo from a failed check. Members created earlier in this call, and their
' symmetry copies, are still flagged and are removed here.
removemem:
        ' Loops over a copy of the collection so that removing members does not change the
        ' collection being enumerated.
        For Each newmember As Pat_Member In (New List(Of Pat_Member)(CADPanel.Members))
            If newmember.DuplicateCheck Then CADPanel.Members.Remove(newmember)
        Next
        ' Members leaving AllMembers also give back one OrphanFlag use on each of their end nodes.
        For Each newmember As Pat_Member In (New List(Of Pat_Member)(CADPanel.AllMembers))
            If newmember.DuplicateCheck Then
                newmember.StartNode.OrphanFlag -= 1
                newmember.EndNode.OrphanFlag -= 1
                CADPanel.AllMembers.Remove(newmember)
            End If
        Next
        ' False tells the caller that nothing from this call remains. The MemCross and
        ' MemCrossLong toggles are not reset here.
        Return False
    End Function
End Class
End Namespace
