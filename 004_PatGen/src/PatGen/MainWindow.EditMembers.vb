' Handles two ribbon commands on the main window that change structural members: one edits the
' properties of a single picked member, the other deletes picked members. Both commands first
' reset the shared selection fields, switch the drawing into a pick mode and await _selectionTcs,
' so the rest of each method runs only after picking ends. Each member exists in two forms that
' must be kept in step: a delimited text record in MembersText, whose first field lists every
' member number the record produced, and Pat_Member objects in CADPanel.Members together with
' their symmetry copies. Each command finishes by calling LoadMemberState once its changes are
' applied.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports App.Text
Imports DiagramDesigner
Imports Grouping
Imports AlreTor
Imports PatGen.XControls

Namespace PatGen
Partial Public Class MainPWindow
    Inherits Fluent.RibbonWindow
#Region "EDIT BUTTON RIBBON "

    ''' <summary>
    ''' Lets the user pick one member, opens WinMembersInfo filled from that member's record, then
    ''' writes the edited values back to the record and pushes each changed property to the panel
    ''' members. A change of face rebuilds the record and its members from scratch.
    ''' </summary>
    Private Async Function EditMem_B_Click(sender As Object, e As RoutedEventArgs) As Task
        ' The T-prefixed locals keep the values read before the dialog opens, so that later only
        ' the properties that actually changed are applied to the panel members.
        Dim StartGhostName As String = StringTable.S114, Tclass As String = StringTable.S114, TSurface As String = StringTable.S114, Ttype As String = StringTable.S114, TPface As String = StringTable.S114, Tsym As String = StringTable.S114
        Dim TGroup As Long
        Dim UI As New WinMembersInfo() With {.Owner = Me,
                                .ParentWin = Me,
                                .EditCall = True,
                                .VisibleS2 = False,
                                .VisibleE2 = False}

        ' Reset and prepare selection state
        _selectionCancellation = New CancellationTokenSource()
        ' A new token source and TCS are created on each call because the previous ones may
        ' already be completed or cancelled.
        _selectionMode = SelectionModeEnum.SingleMember
        _selectedNodeNames.Clear()
        _selectedMemberNumbers.Clear()

        ' Create a new task completion source that runs continuations asynchronously
        _selectionTcs = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)

        ' Register cancellation callback
        _selectionCancellation.Token.Register(Sub() CancelPendingSelection12())

        RefreshScene()
        ViewModel.StatusBarText = StringTable.GetString713()

        ' Wait for completion
        Await _selectionTcs.Task

        ' The picked member is taken from GhostNodeN, not from _selectedMemberNumbers. Leading
        ' blanks are ignored on both sides of the comparison.
        Dim selectedMember = CADPanel.AllMembers.FirstOrDefault(Function(m) m.MemberNum.TrimStart = GhostNodeN.TrimStart)

        ' Pick mode is cleared and the scene redrawn before the early Return, so the drawing
        ' leaves pick mode even when nothing matched.
        _selectionMode = SelectionModeEnum.None
        RefreshScene()

        If selectedMember Is Nothing Then Return

        Dim MemNum = selectedMember.MemberNum
        Dim memn As Short
        ' Searches for the text record whose first entry matches the picked member. Fields are
        ' read by position: 1 start marker, 2 and 3 node names, 5 face, 6 symmetry, 7 class, 8
        ' type, 9 group, and 11 and 12 second nodes.
        For memn = 0 To MembersText.Count - 1
            If PanelNumbering.MatchesFirstEntry(MembersText(memn), MemNum) Then
                StartGhostName = Split(MembersText(memn), StringTable.S105)(1)
                StartN = CADPanel.FindNode(Split(MembersText(memn), StringTable.S105)(2))
                UI.StartName = StartN.Name

                EndN = CADPanel.FindNode(Split(MembersText(memn), StringTable.S105)(3))
                UI.EndName = EndN.Name

                ' Only records whose field 1 equals S8 carry a second start and end node, so only
                ' then are the second name boxes shown.
                If StartGhostName = StringTable.S8 Then
                    StartN2 = CADPanel.FindNode(Split(MembersText(memn), StringTable.S105)(11))
                    EndN2 = CADPanel.FindNode(Split(MembersText(memn), StringTable.S105)(12))
                    UI.VisibleS2 = True
                    UI.VisibleE2 = True

                    UI.StartName2 = StartN2.Name
                    UI.EndName2 = EndN2.Name
                End If

                UI.MFace = Split(MembersText(memn), StringTable.S105)(5)
                TPface = UI.MFace

                UI.MSymm = Split(MembersText(memn), StringTable.S105)(6)
                Tsym = UI.MSymm

                UI.MCls = Split(MembersText(memn), StringTable.S105)(7)
                Tclass = UI.MCls

                UI.Mtype = Split(MembersText(memn), StringTable.S105)(8)
                Ttype = UI.Mtype

                UI.Mgroup = CInt(Split(MembersText(memn), StringTable.S105)(9))
                TGroup = UI.Mgroup

                UI.MSurface = Split(MembersText(memn), StringTable.S105)(_GhostNodeFieldIndex)
                TSurface = UI.MSurface

                Exit For
            End If
        Next memn

        ' A VB For loop that ends without Exit For leaves memn one past the last index, which is
        ' how a missing record is detected here.
        If memn >= MembersText.Count Then Exit Function

        ' Field 0 holds all member numbers produced by the record, separated by S228. Every later
        ' loop walks this list.
        Dim st = Split(MembersText(memn), StringTable.S105)(0)
        Dim Splittedmem() As String = Split(st, StringTable.S228)

        ' With face S110 the record holds two numbers per member, so the count is halved. For
        ' example, six numbers give TotalMem 3.
        If UI.MFace = StringTable.S110 Then
            UI.TotalMem = (UBound(Splittedmem) + 1) / 2
        Else
            UI.TotalMem = UBound(Splittedmem) + 1
        End If
        ViewModel.StatusBarText = StringTable.GetString703()

        Dim win = UI.ShowDialog()

        If win = False Then Exit Function

        If StartGhostName = StringTable.S8 Then
            UI.TotalMem = 1
        End If
        ' The record is rewritten in place with the new symmetry, class, type, group and surface.
        ' A changed face is handled further down by replacing the whole record.
        Dim MembersP = SetMemberFields(MembersText(memn), UI.MSymm, UI.MCls, UI.Mtype, UI.Mgroup, UI.MSurface)

        MembersText(memn) = MembersP

        ' A group change is copied to every member of the record and passed on to its symmetry
        ' copies.
        If TGroup <> UI.Mgroup Then
            For Each itm In Splittedmem
                For mm = 0 To CADPanel.Members.Count - 1
                    If itm = CADPanel.Members(mm).MemberNum Then
                        CADPanel.Members(mm).GroupNum = UI.Mgroup

                        CADPanel.UpdateSymmetryMembers(CADPanel.Members(mm), StringTable.GetString714(), UI.Mgroup)
                        Exit For
                    End If
                Next mm
            Next itm

        End If

        ' A symmetry change cannot be patched in place. The members and their symmetry copies are
        ' deleted and redrawn from the updated record.
        If CStr(Tsym) <> UI.MSymm Then
            ' The loop walks a copy because it removes items from CADPanel.Members.
            Dim outSym = New List(Of Pat_Member)(CADPanel.Members)
            Dim TCnctTypdic As New Dictionary(Of String, List(Of String))
            For Each itm In Splittedmem
                For mm = outSym.Count - 1 To 0 Step -1
                    ' The effective-length settings are stored under each member number before
                    ' removal, so DisplayMembers can restore them on the redrawn members.
                    If itm = outSym(mm).MemberNum Then
                        ' Save the effective length settings of the current member
                        TCnctTypdic(itm) = New List(Of String) From {
                                    outSym(mm).PG_EffecLenType,
                                    outSym(mm).PG_Rxfac,
                                    outSym(mm).PG_Ryfac,
                                    outSym(mm).PG_Rminfac,
                                    outSym(mm).PG_Bendlenfac
                        }

                        CADPanel.Members.Remove(outSym(mm))
                        CADPanel.RemoveSymmetryMembers(itm, outSym(mm).Symmetry, True)
                        Exit For
                    End If
                Next mm
            Next itm

            DisplayMembers(MembersP, st, True, TCnctTypdic)

        End If


        ' When the surface changes, each member's non-view flag is updated, and the
        ' SplitPanelViews menu entry is added or removed so that it exists only while some member
        ' has the non-view surface.
        If TSurface <> CStr(UI.MSurface) Then
            For Each itm In Splittedmem
                For mm = 0 To CADPanel.Members.Count - 1

                    Dim mem = CADPanel.Members(mm)
                    If itm = mem.MemberNum Then

                        mem.Surface = UI.MSurface
                        CADPanel.UpdateSymmetryMembers(CADPanel.Members(mm), StringTable.GetString652(), UI.MSurface)

                        ' A member on this surface counts as non-view only if no active view
                        ' accepts its start and end nodes.
                        If mem.Surface = StringTable.GetString519() Then
                            mem.IsNonViewMember = True

                            For Each v In CADPanel.Views.Where(Function(t) t.IsActive)
                                If v.MemberViewCheck(mem.StartNode, mem.EndNode) Then
                                    mem.IsNonViewMember = False
                                    Exit For
                                End If
                            Next
                            If mem.IsNonViewMember = False Then Exit For

                            ' The menu entry is added only once. If an entry whose tag contains
                            ' DefaultNonViewSurfaceName already exists, nothing more is done.
                            If ViewModel.SplitPanelViews.FirstOrDefault(Function(t) t.Tag.ToString.Contains(DefaultNonViewSurfaceName)) IsNot Nothing Then Exit For

                            BlockHandlers = True
                            Dim newMenIt As New MenuItem With {
                                                .IsCheckable = True,
                                                .IsChecked = True,
                                                .Header = StringTable.GetString439(),
                                                .Tag = StringTable.GetString439(),
                                                .ToolTip = StringTable.GetString612()
                                            }
                            AddHandler newMenIt.Checked, AddressOf OnViewSettingChanged
                            AddHandler newMenIt.Unchecked, AddressOf OnViewSettingChanged

                            ViewModel.SplitPanelViews.Add(newMenIt)
                            BlockHandlers = False
                            Exit For

                        Else
                            mem.IsNonViewMember = False
                            ' The menu entry is removed only when no panel member is still flagged
                            ' as non-view.
                            If CADPanel.Members.Where(Function(lm) lm.IsNonViewMember = True).Count <> 0 Then Exit For

                            If ViewModel.SplitPanelViews.FirstOrDefault(Function(t) t.Tag.ToString.Contains(DefaultNonViewSurfaceName)) Is Nothing Then Exit For

                            ViewModel.SplitPanelViews.RemoveAt(ViewModel.SplitPanelViews.IndexOf(ViewModel.SplitPanelViews.FirstOrDefault(Function(k) k.Tag.ToString.Contains(DefaultNonViewSurfaceName))))

                            Exit For

                        End If

                    End If
                Next
            Next

        End If

        ' Type and class changes follow the same pattern as group: set the value on each member,
        ' then copy it to the symmetry members under the matching key.
        If CStr(Ttype) <> UI.Mtype Then
            For Each itm In Splittedmem
                For mm = 0 To CADPanel.Members.Count - 1
                    If itm = CADPanel.Members(mm).MemberNum Then

                        CADPanel.Members(mm).DesignType = UI.Mtype
                        CADPanel.UpdateSymmetryMembers(CADPanel.Members(mm), StringTable.GetString715(), UI.Mtype)
                        Exit For
                    End If
                Next mm
            Next itm

        End If

        If CStr(Tclass) <> UI.MCls Then
            For Each itm In Splittedmem
                For mm = 0 To CADPanel.Members.Count - 1
                    If itm = CADPanel.Members(mm).MemberNum Then

                        CADPanel.Members(mm).MClass = UI.MCls
                        CADPanel.UpdateSymmetryMembers(CADPanel.Members(mm), StringTable.GetString716(), UI.MCls)
                        Exit For
                    End If
                Next mm
            Next itm
        End If

        SaveChanges = False

        ' With the face unchanged, the in-place edits above are complete. A new face changes how
        ' many member numbers the record has, so the old record is removed here and a new one is
        ' appended below.
        If TPface <> UI.MFace Then
            MembersText.RemoveAt(memn)
        Else
            LoadMemberState()
            Exit Function


        End If

        MemberPrefix = tempMemprefix
        Dim outM = New List(Of Pat_Member)(CADPanel.Members)
        Dim newIndex As Integer = 0
        Dim TMcnnType As New Dictionary(Of String, List(Of String))

        ' Old members are matched in order to the new numbers in UI.MembersNum, so their
        ' effective-length settings carry over. Any old member without a matching new number is
        ' still removed.
        For Each itm In Splittedmem
            For mm = outM.Count - 1 To 0 Step -1
                If itm = outM(mm).MemberNum Then

                    If Split(UI.MembersNum, StringTable.S228).Length > newIndex Then

                        TMcnnType(Split(UI.MembersNum, StringTable.S228)(newIndex)) = New List(Of String) From {
                            outM(mm).PG_EffecLenType,
                            outM(mm).PG_Rxfac,
                            outM(mm).PG_Ryfac,
                            outM(mm).PG_Rminfac,
                            outM(mm).PG_Bendlenfac
                        }

                        ' With face S110 the new list is twice as long, and the old member at
                        ' position i also supplies settings for number i + Splittedmem.Length. For
                        ' example, with three old members, the first one feeds new numbers 0 and
                        ' 3.
                        If UI.MFace = StringTable.S110 Then
                            TMcnnType(Split(UI.MembersNum, StringTable.S228)(newIndex + Splittedmem.Length)) = New List(Of String) From {
                            outM(mm).PG_EffecLenType,
                            outM(mm).PG_Rxfac,
                            outM(mm).PG_Ryfac,
                            outM(mm).PG_Rminfac,
                            outM(mm).PG_Bendlenfac
                        }

                        End If
                        newIndex = newIndex + 1
                    End If

                    CADPanel.Members.Remove(outM(mm))
                    CADPanel.RemoveSymmetryMembers(itm, outM(mm).Symmetry, True)
                End If
            Next mm
        Next itm
        ' The new record keeps the field order read above: numbers, start marker, start node, end
        ' node, total, face, symmetry, class, type, group, surface. S8 records then get the two
        ' second-node names, and the others get the GetString712 suffix.
        Dim newMem = If(StartGhostName = StringTable.S8, UI.MembersNum & StringTable.S105 & StartGhostName & StringTable.S105 & StartN.Name & StringTable.S105 & EndN.Name & StringTable.S105 & UI.TotalMem & StringTable.S105 & UI.MFace & StringTable.S105 & UI.MSymm & StringTable.S105 & UI.MCls & StringTable.S105 & UI.Mtype & StringTable.S105 & UI.Mgroup & StringTable.S105 & UI.MSurface & StringTable.S105 & StartN2.Name & StringTable.S105 & EndN2.Name, UI.MembersNum & StringTable.S105 & StartGhostName & StringTable.S105 & StartN.Name & StringTable.S105 & EndN.Name & StringTable.S105 & UI.TotalMem & StringTable.S105 & UI.MFace & StringTable.S105 & UI.MSymm & StringTable.S105 & UI.MCls & StringTable.S105 & UI.Mtype & StringTable.S105 & UI.Mgroup & StringTable.S105 & UI.MSurface & StringTable.GetString712())

        MembersText.Add(newMem)

        ' The rebuilt members are drawn under the new numbers, using the settings map built above.
        DisplayMembers(newMem, UI.MembersNum, True, TMcnnType)
        LoadMemberState()

    End Function

    ''' <summary>
    ''' Lets the user pick several members and deletes every record that produced any of them. All
    ''' member numbers in each such record are removed from the panel, including their symmetry
    ''' copies.
    ''' </summary>
    Private Async Function DeleteMembersAsync() As Task
        ' Reset and prepare selection state
        _selectionCancellation = New CancellationTokenSource()
        _selectionMode = SelectionModeEnum.MultiMember
        _selectedNodeNames.Clear()
        _selectedMemberNumbers.Clear()

        ' Create a new task completion source that runs continuations asynchronously
        _selectionTcs = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)

        ' Register cancellation callback
        _selectionCancellation.Token.Register(Sub() CancelPendingSelection13())

        RefreshScene()
        ViewModel.StatusBarText = StringTable.GetString717()

        ' Wait for completion
        Await _selectionTcs.Task


        ' Find members in the CAD panel based on member numbers
        Dim selectedMembers As New List(Of Pat_Member)

        ' Process the collected _selectedMemberNumbers
        For Each memberNum In _selectedMemberNumbers
            ' Find the corresponding member in the CAD panel
            Dim memberToDelete = CADPanel.AllMembers.FirstOrDefault(Function(m) m.MemberNum.TrimStart = memberNum.TrimStart)
            If memberToDelete IsNot Nothing Then
                selectedMembers.Add(memberToDelete)
            End If
        Next

        ClearSelection()

        ' An empty pick shows a message and changes nothing. Selection has already been cleared
        ' above.
        If selectedMembers.Count = 0 Then
            MsgBox(StringTable.GetString718())
            Return
        End If

        ' memberNumbers gathers the trimmed member numbers once each, and recordIndices gathers record
        ' indices once each.
        Dim memberNumbers As New HashSet(Of String)(StringComparer.Ordinal)
        Dim recordIndices As New List(Of Integer)()

        ' Loop through each selected member and mark it for deletion
        For Each mem In selectedMembers
            Dim isFound As Boolean = False

            ' Picking one member of a record deletes the whole record, so all of that record's
            ' numbers are collected. Index and number duplicates are skipped so a record picked
            ' twice is handled once.
            For mm = 0 To MembersText.Count - 1
                If PanelNumbering.MatchesFirstEntry(MembersText(mm), mem.MemberNum) Then

                    isFound = True

                    If Not recordIndices.Contains(mm) Then
                        recordIndices.Add(mm)
                    End If

                    Dim Splmem() As String = Split(Split(MembersText(mm), StringTable.S105)(0), StringTable.S228)
                    For Each v In Splmem
                        ' Use HashSet for fast deduplication
                        memberNumbers.Add(v.Trim())
                    Next

                    Exit For
                End If
            Next mm

            ' Stop the deletion if the member is not found in the member list
            If isFound = False Then
                ' If any picked member has no record, the method stops before anything is removed,
                ' even for members that were found earlier.
                Exit Function
            End If
        Next

        ' If the members have been marked for deletion and are not linked, proceed with deletion
        Dim ms As String = StringTable.S114

        ' TryFindMemberName fills ms with the notification text when it returns False, and
        ' deletion is then refused as a whole.
        If Not TryFindMemberName(memberNumbers, ms) Then
            ShowTimedNotification(ms, False)
            Exit Function
        End If

        ' Delete members from the CAD panel.
        For Each itm In recordIndices.OrderByDescending(Function(t) t)
            ' Records are removed from the highest index down, so earlier removals do not shift
            ' the indices still waiting. For example, indices 2 and 5 are removed as 5 and then 2.
            MembersText.RemoveAt(itm)
        Next

        ' The loop iterates a snapshot of the members while removing them from CADPanel.Members,
        ' and searches backwards for each number.
        Dim outm = New List(Of Pat_Member)(CADPanel.Members)
        For Each selm In memberNumbers
            For mm = outm.Count - 1 To 0 Step -1
                If selm = outm(mm).MemberNum Then

                    CADPanel.Members.Remove(outm(mm))
                    CADPanel.RemoveSymmetryMembers(selm, outm(mm).Symmetry, True)
                    SaveChanges = False
                    Exit For
                End If
            Next mm
        Next

        ' Refresh the tables.
        LoadMemberState()

    End Function

#End Region

End Class

End Namespace
