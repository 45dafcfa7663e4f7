' The window's partial class runs three commands that make the user pick things in the CAD scene:
' hiding members, defining or redefining a view from three nodes, and editing effective-length
' factors. Each command arms shared selection state first. That state is a new cancellation
' source, a selection mode, emptied node-name and member-number lists, and a fresh
' TaskCompletionSource. The command then refreshes the scene, shows a status prompt and awaits
' that task. The code after each await reads the picks from the shared lists, so that state must
' be reset before every await. Each command calls ClearSelection once the picks it needs have been
' read.
Imports AlreTor
Imports App.Text
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls

Namespace PatGen
Partial Public Class MainPWindow

#Region "AsyncComponent"
#Region "WaitForEffecLen"
    ''' <summary>
    ''' Hides every member the user picks in multi-member mode, after the pick task completes.
    ''' </summary>
    Private Async Function HideMembersAsync() As Task
        _selectionCancellation = New System.Threading.CancellationTokenSource()
        _selectionMode = SelectionModeEnum.MultiMember
        _selectedNodeNames.Clear()
        _selectedMemberNumbers.Clear()
        ' RunContinuationsAsynchronously makes the code after the await run as a separate
        ' continuation, not inline inside whatever call completes this task.
        _selectionTcs = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)

        Dim token As System.Threading.CancellationToken = _selectionCancellation.Token
        ' The callback is tied to this command's own cancellation source, which replaced the
        ' previous one on the line above.
        token.Register(AddressOf CancelPendingSelection7)

        Me.RefreshScene()
        ViewModel.StatusBarText = StringTable.GetString719()

        Await Me._selectionTcs.Task
        Dim selectedMembers As New List(Of Pat_Member)()
        ' Any picked number that matches no member in AllMembers is skipped, so the list can end
        ' up shorter than the picks.
        For Each memberNum In _selectedMemberNumbers
            Dim mem As Pat_Member = CADPanel.AllMembers.
                FirstOrDefault(Function(x) x.MemberNum = memberNum)
            If mem IsNot Nothing Then
                selectedMembers.Add(mem)
            End If
        Next

        ' The selection is cleared before the result is reported, so the scene no longer shows the
        ' picks while the message box is open.
        Me.ClearSelection()
        If selectedMembers.Count = 0 Then
            MsgBox(StringTable.GetString718())
        Else
            For Each mem As Pat_Member In selectedMembers
                mem.Visible = False
            Next
        End If
    End Function
#End Region
#Region "Wait for View"
    ''' <summary>
    ''' Makes the user pick three nodes in single-node mode: start, end and a third point. With no
    ''' SplitNum a new view is created; with a value, the view already holding that SNum gets the
    ''' three picked points.
    ''' </summary>
    Private Async Function SetNodePrefixAsync(SplitNum As Integer?) As Task
        Me._selectionCancellation = New System.Threading.CancellationTokenSource()
        Me._selectionMode = SelectionModeEnum.SingleNode
        Me._selectedNodeNames.Clear()
        Me._selectedMemberNumbers.Clear()
        Me._selectionTcs = New TaskCompletionSource(Of Boolean)(
            TaskCreationOptions.RunContinuationsAsynchronously)

        Dim token As System.Threading.CancellationToken = Me._selectionCancellation.Token
        token.Register(AddressOf CancelPendingSelection8)

        Me.RefreshScene()
        ViewModel.StatusBarText = StringTable.GetString720()
        Await Me._selectionTcs.Task
        ' Single-node mode reads only the first picked name, and the node is matched by name in
        ' AllNodes.
        Me.StartN = Me.CADPanel.AllNodes.FirstOrDefault(
            Function(x) x.Name = _selectedNodeNames.First)
        ' A completed task cannot be awaited again for a new pick, so each stage gets a fresh
        ' TaskCompletionSource. The cancellation source stays the same one.
        Me._selectionTcs = New TaskCompletionSource(Of Boolean)(
            TaskCreationOptions.RunContinuationsAsynchronously)

        token = Me._selectionCancellation.Token
        token.Register(AddressOf CancelPendingSelection9)
        Me.RefreshScene()
        ViewModel.StatusBarText = StringTable.GetString721()
        Await Me._selectionTcs.Task
        Me.EndN = Me.CADPanel.AllNodes.FirstOrDefault(
            Function(x) x.Name = Me._selectedNodeNames.First)

        ' Start and end are compared by name; if they are equal, the command stops without
        ' clearing the selection.
        If Me.StartN.Name = Me.EndN.Name Then
            System.Windows.MessageBox.Show(StringTable.GetString694(), StringTable.GetMessageCaption(), MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
            Exit Function
        End If
        Me._selectionTcs = New TaskCompletionSource(Of Boolean)(
            TaskCreationOptions.RunContinuationsAsynchronously)
        token = Me._selectionCancellation.Token
        token.Register(AddressOf CancelPendingSelection10)
        Me.RefreshScene()
        ViewModel.StatusBarText = StringTable.GetString722()
        Await Me._selectionTcs.Task
        Me.StartN2 = Me.CADPanel.AllNodes.FirstOrDefault(
            Function(x) x.Name = Me._selectedNodeNames.First)

        ' The third node must differ by name from both others.
        If Me.StartN2.Name = Me.EndN.Name OrElse Me.StartN2.Name = Me.StartN.Name Then
            System.Windows.MessageBox.Show(StringTable.GetString694(), StringTable.GetMessageCaption(), MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
            Exit Function
        ElseIf Not PanelType.Contains(StringTable.GetString567()) AndAlso
               (Me.StartN.x > 0 Or Me.StartN.y > 0) AndAlso
               (Me.EndN.x > 0 Or Me.EndN.y > 0) AndAlso
               (Me.StartN2.x > 0 Or Me.StartN2.y > 0) Then
            System.Windows.MessageBox.Show(StringTable.GetString723(), StringTable.GetMessageCaption(), MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
            Exit Function
        End If
        ' This is reached only when every check above passes.
        Me.ClearSelection()

        Dim v As Pat_View
        ' A new view takes the running SNum and is named by the view prefix plus that number. A
        ' redefinition keeps the SNum passed in.
        If Not SplitNum.HasValue Then
            v = New Pat_View() With {
                .Point1 = Me.StartN,
                .Point2 = Me.EndN,
                .Point3 = Me.StartN2,
                .SNum = Me.SNum,
                .Name = StringTable.GetViewPrefix() & Me.SNum,
                .IsDefault = False
            }
        Else
            v = New Pat_View() With {
                .Point1 = Me.StartN,
                .Point2 = Me.EndN,
                .Point3 = Me.StartN2,
                .SNum = SplitNum.Value,
                .Name = StringTable.GetViewPrefix() & SplitNum.Value,
                .IsDefault = False
            }
        End If
        ' When there is no conflict, the check returns the default marker; any other result is
        ' added to the warning text and the command stops.
        Dim ValidationResult = Me.CADPanel.DuplicateViewCheck(v, DefVal?.ArmInvert)
        If ValidationResult <> StringTable.GetDefaultMarker() Then
            System.Windows.MessageBox.Show(StringTable.GetString724() & ValidationResult, StringTable.GetMessageCaption(), MessageBoxButton.OK, MessageBoxImage.Exclamation, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
            Exit Function
        End If
        ' Only a new view is added to the list. For a redefinition, just the three points of the
        ' stored entry change, and v is used afterwards only for its number and point names.
        If Not SplitNum.HasValue Then
            Me.CADPanel.Views.Add(v)
        Else
            Dim ViewIndex = Me.CADPanel.Views.IndexOf(
                Me.CADPanel.Views.FirstOrDefault(Function(x) x.SNum = SplitNum))
            Me.CADPanel.Views(ViewIndex).Point1 = Me.StartN
            Me.CADPanel.Views(ViewIndex).Point2 = Me.EndN
            Me.CADPanel.Views(ViewIndex).Point3 = Me.StartN2
        End If

        Me.SaveChanges = False
        Me.UpdateViews(v.SNum, StringTable.GetString613())
        If Not SplitNum.HasValue Then
            ' BlockHandlers stays True only while the menu item for the new view is built and
            ' inserted.
            Me.BlockHandlers = True
            Dim mi As New MenuItem With
                {.IsCheckable = True,
                .IsChecked = True,
                .Header = StringTable.GetViewPrefix() & v.SNum,
                .Tag = v.SNum
            }
            AddHandler mi.Checked, AddressOf OnViewSettingChanged
            AddHandler mi.Unchecked, AddressOf OnViewSettingChanged

            ' If the list holds any non-null entry, the item goes in before the last entry, so
            ' that entry stays last. For example, with [View1, View2, X], Count - 1 = 2 puts the
            ' new item between View2 and X.
            If ViewModel.SplitPanelViews.FirstOrDefault(Function(x) x IsNot Nothing) IsNot Nothing Then 'skip null append
                ViewModel.SplitPanelViews.Insert(ViewModel.SplitPanelViews.Count - 1, mi)
            Else
                ViewModel.SplitPanelViews.Add(mi)
            End If
            Me.BlockHandlers = False
        End If

        Me.CADPanel.SetAllNodesSurfaces()
        ' The format receives the view number, the three point names, and one of two strings
        ' chosen by whether this was a redefinition.
        System.Windows.MessageBox.Show(String.Format(StringTable.GetString725(),
                                                     v.SNum, v.Point1.Name,
                                                     v.Point2.Name, v.Point3.Name,
                                                     If(SplitNum.HasValue,
                                                        StringTable.GetString727(),
                                                        StringTable.GetString726())),
                                                     StringTable.GetMessageCaption(),
                                                     MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)

        ' The counter moves on only after a new view is created, and after the message shows it.
        ' If SNum was 3, the view is named prefix & 3 and SNum becomes 4.
        If Not SplitNum.HasValue Then
            Me.SNum += 1
        End If
        Me.EditViewsWindow.LoadContent()

    End Function
#End Region
    ''' <summary>
    ''' Lets the user pick members, fills a WinEffecLen dialog with their factors, and on
    ''' confirmation writes the dialog values to each picked member. The same values also go to up
    ''' to three members reached through its links.
    ''' </summary>
    Private Async Function EditEffectiveLengthAsync() As Task
        Dim CorrectionWindow As New WinEffecLen With {.Owner = Me}
        ' The member number starts as the default marker and is replaced only when exactly one
        ' member is picked.
        CorrectionWindow.TmpMemberNum = StringTable.GetDefaultMarker()

        _selectionCancellation = New System.Threading.CancellationTokenSource()
        _selectionMode = SelectionModeEnum.MultiMember
        _selectedNodeNames.Clear()
        _selectedMemberNumbers.Clear()
        _selectionTcs = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)

        Dim token As System.Threading.CancellationToken = _selectionCancellation.Token
        token.Register(AddressOf CancelPendingSelection11)

        Me.RefreshScene()
        ViewModel.StatusBarText = StringTable.GetString728()

        Await Me._selectionTcs.Task
        Dim selectedMembers As New List(Of Pat_Member)()
        For Each memberNum In _selectedMemberNumbers
            Dim mem As Pat_Member = CADPanel.AllMembers.
                FirstOrDefault(Function(x) x.MemberNum = memberNum)
            If mem IsNot Nothing Then
                selectedMembers.Add(mem)
            End If
        Next

        Me.ClearSelection()

        If selectedMembers.Count = 0 Then
            MsgBox(StringTable.GetString718())
        Else
            ' With one member, all five values and the predefine flag are copied straight from it.
            If selectedMembers.Count = 1 Then
                CorrectionWindow.TmpMemberNum = selectedMembers(0).MemberNum
                CorrectionWindow.EffectiveInput = selectedMembers(0).PG_EffecLenType
                CorrectionWindow.Rx = selectedMembers(0).PG_Rxfac
                CorrectionWindow.Ry = selectedMembers(0).PG_Ryfac
                CorrectionWindow.Rmin = selectedMembers(0).PG_Rminfac
                CorrectionWindow.BLF = selectedMembers(0).PG_Bendlenfac
                CorrectionWindow.IsPreDefOk = selectedMembers(0).CreationType.Contains(StringTable.GetBendingPreDefine())
            Else
                ' With several members, the fields are seeded from the first one, and any field
                ' where some member differs becomes the default marker. For example, Rx values
                ' 1.0, 1.0 and 0.8 keep 1.0 through the second member and become the marker at the
                ' third. The guard keeps a field on the marker once it is set.
                CorrectionWindow.EffectiveInput = selectedMembers(0).PG_EffecLenType
                CorrectionWindow.Rx = selectedMembers(0).PG_Rxfac
                CorrectionWindow.Ry = selectedMembers(0).PG_Ryfac
                CorrectionWindow.Rmin = selectedMembers(0).PG_Rminfac
                CorrectionWindow.BLF = selectedMembers(0).PG_Bendlenfac
                For Each mem In selectedMembers
                    If CorrectionWindow.EffectiveInput <> StringTable.GetDefaultMarker() AndAlso CorrectionWindow.EffectiveInput <> mem.PG_EffecLenType Then
                        CorrectionWindow.EffectiveInput = StringTable.GetDefaultMarker()
                    End If
                    If CorrectionWindow.Rx <> StringTable.GetDefaultMarker() AndAlso CorrectionWindow.Rx <> mem.PG_Rxfac Then
                        CorrectionWindow.Rx = StringTable.GetDefaultMarker()
                    End If
                    If CorrectionWindow.Ry <> StringTable.GetDefaultMarker() AndAlso CorrectionWindow.Ry <> mem.PG_Ryfac Then
                        CorrectionWindow.Ry = StringTable.GetDefaultMarker()
                    End If
                    If CorrectionWindow.Rmin <> StringTable.GetDefaultMarker() AndAlso CorrectionWindow.Rmin <> mem.PG_Rminfac Then
                        CorrectionWindow.Rmin = StringTable.GetDefaultMarker()
                    End If
                    If CorrectionWindow.BLF <> StringTable.GetDefaultMarker() AndAlso CorrectionWindow.BLF <> mem.PG_Bendlenfac Then
                        CorrectionWindow.BLF = StringTable.GetDefaultMarker()
                    End If
                Next
                ' The flag is True only when every picked member's CreationType contains the
                ' bending-predefine string.
                CorrectionWindow.IsPreDefOk = (selectedMembers.FirstOrDefault(
                    Function(m) Not m.CreationType.Contains(StringTable.GetBendingPreDefine())) Is Nothing)
            End If
            ' Values are written only when the dialog returns True.
            If Not CorrectionWindow.ShowDialog Then
                Return
            End If
            Me.SaveChanges = False
            For Each mem In selectedMembers
                ' The member is looked up again by number, so the writes go to the instance held
                ' in AllMembers.
                Dim m As Pat_Member = CADPanel.AllMembers.
                    FirstOrDefault(Function(x) x.MemberNum = mem.MemberNum)
                m.PG_EffecLenType = CorrectionWindow.EffectiveInput
                m.PG_Rxfac = CorrectionWindow.Rx
                m.PG_Ryfac = CorrectionWindow.Ry
                m.PG_Rminfac = CorrectionWindow.Rmin
                m.PG_Bendlenfac = CorrectionWindow.BLF

                ' The first linked member is found through MemberTo.IsFrom.IsFrom.IsFrom. If any
                ' link in that chain is Nothing, the lambda matches nothing and this member is
                ' skipped.
                Dim corrMem = CADPanel.AllMembers.FirstOrDefault(
                    Function(x) m.MemberTo?.IsFrom?.IsFrom?.IsFrom IsNot Nothing AndAlso
                                x.MemberNum = m.MemberTo.IsFrom.IsFrom.IsFrom.MemberNum)
                If corrMem IsNot Nothing Then
                    corrMem.PG_EffecLenType = CorrectionWindow.EffectiveInput
                    corrMem.PG_Rxfac = CorrectionWindow.Rx
                    corrMem.PG_Ryfac = CorrectionWindow.Ry
                    corrMem.PG_Rminfac = CorrectionWindow.Rmin
                    corrMem.PG_Bendlenfac = CorrectionWindow.BLF
                End If

                ' The second linked member is reached through IsFrom.MemberTo.MemberTo, with the
                ' same guard.
                Dim corrMem2 = CADPanel.AllMembers.FirstOrDefault(
                    Function(x) m.IsFrom?.MemberTo?.MemberTo IsNot Nothing AndAlso
                                x.MemberNum = m.IsFrom.MemberTo.MemberTo.MemberNum)
                If corrMem2 IsNot Nothing Then
                    corrMem2.PG_EffecLenType = CorrectionWindow.EffectiveInput
                    corrMem2.PG_Rxfac = CorrectionWindow.Rx
                    corrMem2.PG_Ryfac = CorrectionWindow.Ry
                    corrMem2.PG_Rminfac = CorrectionWindow.Rmin
                    corrMem2.PG_Bendlenfac = CorrectionWindow.BLF
                End If

                ' The third linked member is reached through IsFrom.IsFrom.IsFrom. A linked member
                ' may also be in the selection, but every write uses the same dialog values, so
                ' the order of writes does not change the result.
                Dim corrMem3 = CADPanel.AllMembers.FirstOrDefault(
                    Function(x) m.IsFrom?.IsFrom?.IsFrom IsNot Nothing AndAlso
                                x.MemberNum = m.IsFrom.IsFrom.IsFrom.MemberNum)
                If corrMem3 IsNot Nothing Then
                    corrMem3.PG_EffecLenType = CorrectionWindow.EffectiveInput
                    corrMem3.PG_Rxfac = CorrectionWindow.Rx
                    corrMem3.PG_Ryfac = CorrectionWindow.Ry
                    corrMem3.PG_Rminfac = CorrectionWindow.Rmin
                    corrMem3.PG_Bendlenfac = CorrectionWindow.BLF
                End If
            Next

        End If
    End Function
#End Region

End Class
End Namespace
