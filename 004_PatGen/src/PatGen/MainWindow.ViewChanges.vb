' Applies view-menu commands to the drawing panel: deleting a view, rechecking which surface
' members lie outside every non-default view, and adding a view. Delete and add take an undo
' snapshot before changing anything and record it under their own label afterwards. Each path
' keeps two lists in step: CADPanel.Views and the split-panel menu items, where numbered items
' hold their view number in Tag and one extra item, for members outside all views, holds a fixed
' string instead.
Imports System.Windows
Imports System.Windows.Controls

Imports AlreTor
Imports App.Text

Namespace PatGen
Partial Public Class MainPWindow
    Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' Any exception from a command is shown in a message box here, because an Async Sub has no
    ''' caller to observe it.
    ''' </summary>
    Private Async Sub ApplyViewChanges(SelectedNumber As Integer, Command As String)

        Try
            ' Stays Nothing for the recheck command, which records no undo state.
            Dim Context As PanelState = Nothing

            If Command = StringTable.GetDeleteViewAction() OrElse Command = StringTable.GetAddViewAction() Then
                Context = CreateUndoSnapshot()
            End If

            Select Case Command
                Case StringTable.GetDeleteViewAction()

                    ' Matches the menu item whose Header equals the view's name; if none matches,
                    ' IndexOf gives -1 and RemoveAt throws into the outer handler.
                    Dim SplitMenuIndexToDelete As Integer = ViewModel.SplitPanelViews.IndexOf(ViewModel.SplitPanelViews.FirstOrDefault(Function(x) CStr(x.Header) = CADPanel.Views(SelectedNumber).Name))
                    ViewModel.SplitPanelViews.RemoveAt(SplitMenuIndexToDelete)

                    'need to recalculate the tag for the view menu 
                    For i = SplitMenuIndexToDelete To ViewModel.SplitPanelViews.Count - 1

                        ' The fixed-tag item is skipped because its Tag is not numeric; later
                        ' items shift down, e.g. tags 3 and 4 become 2 and 3 with headers renamed
                        ' to match.
                        If CStr(ViewModel.SplitPanelViews(i).Tag) <> StringTable.GetString439() Then
                            ViewModel.SplitPanelViews(i).Tag = CInt(ViewModel.SplitPanelViews(i).Tag) - 1
                            ViewModel.SplitPanelViews(i).Header = StringTable.GetViewNamePrefix() & ViewModel.SplitPanelViews(i).Tag

                        End If

                    Next

                    ' Views after the removed one are renumbered the same way, so view names and
                    ' menu headers stay equal for the next lookup.
                    CADPanel.Views.RemoveAt(SelectedNumber)

                    For i = SelectedNumber To CADPanel.Views.Count - 1
                        CADPanel.Views(i).SNum -= 1
                        CADPanel.Views(i).Name = StringTable.GetViewNamePrefix() & CADPanel.Views(i).SNum
                    Next

                    ' The next serial number is one past the last remaining view; removing the
                    ' only view leaves Count at zero and this index throws.
                    SNum = CADPanel.Views(CADPanel.Views.Count - 1).SNum + 1

                    ' A surface member is flagged as outside views unless at least one non-default
                    ' view accepts both its end nodes.
                    For Each m In CADPanel.Members.Where(Function(b) b.Surface = StringTable.GetString519())
                        m.IsNonViewMember = True

                        For Each v In CADPanel.Views.Where(Function(vv) vv.IsDefault = False)
                            If v.MemberViewCheck(m.StartNode, m.EndNode) = True Then
                                m.IsNonViewMember = False
                                Exit For
                            End If
                        Next
                    Next

                    ' Deleting can only add the outside-views item, never remove it; removal
                    ' happens in the recheck command.
                    If CADPanel.Members.Where(Function(b) b.IsNonViewMember).Any() Then

                        If ViewModel.SplitPanelViews.FirstOrDefault(Function(b) CStr(b.Tag) = StringTable.GetString439()) Is Nothing Then
                            ' BlockHandlers is raised while the item is built and added, and
                            ' lowered straight after.
                            BlockHandlers = True
                            Dim MI As New MenuItem With {
                                .IsCheckable = True,
                                .IsChecked = True,
                                .Header = StringTable.GetString439(),
                                .Tag = StringTable.GetString439(),
                                .ToolTip = StringTable.GetString612()
                            }
                            AddHandler MI.Checked, AddressOf OnViewSettingChanged
                            AddHandler MI.Unchecked, AddressOf OnViewSettingChanged

                            ViewModel.SplitPanelViews.Add(MI)
                            BlockHandlers = False
                        End If
                    End If

                    RefreshDrawing()
                    RecordUndoState(StringTable.GetString729(), Context)

                    Exit Select


                ' Recheck command: repeats the membership scan, then adds or removes the
                ' outside-views item so it exists exactly when flagged members exist.
                Case StringTable.GetString613()

                    For Each m In CADPanel.Members.Where(Function(b) b.Surface = StringTable.GetString519())
                        m.IsNonViewMember = True

                        For Each v In CADPanel.Views.Where(Function(vv) vv.IsDefault = False)
                            If v.MemberViewCheck(m.StartNode, m.EndNode) = True Then
                                m.IsNonViewMember = False
                                Exit For
                            End If
                        Next
                    Next

                    ' With no flagged members, the item is removed if present.
                    If CADPanel.Members.Where(Function(b) b.IsNonViewMember).Count() = 0 Then
                        If ViewModel.SplitPanelViews.FirstOrDefault(Function(b) CStr(b.Tag) = StringTable.GetString439()) IsNot Nothing Then
                            ViewModel.SplitPanelViews.RemoveAt(ViewModel.SplitPanelViews.IndexOf(ViewModel.SplitPanelViews.FirstOrDefault(Function(b) CStr(b.Tag) = StringTable.GetString439())))
                        End If
                    Else
                        If ViewModel.SplitPanelViews.FirstOrDefault(Function(b) CStr(b.Tag) = StringTable.GetString439()) Is Nothing Then
                            BlockHandlers = True
                            Dim MI As New MenuItem With {
                                .IsCheckable = True,
                                .IsChecked = True,
                                .Header = StringTable.GetString439(),
                                .Tag = StringTable.GetString439(),
                                .ToolTip = StringTable.GetString612()
                            }
                            AddHandler MI.Checked, AddressOf OnViewSettingChanged
                            AddHandler MI.Unchecked, AddressOf OnViewSettingChanged

                            ViewModel.SplitPanelViews.Add(MI)
                            BlockHandlers = False
                        End If
                    End If


                ' Add command: awaits the node-prefix step for the selected view's serial number.
                Case StringTable.GetAddViewAction()

                    'guard against clicking on the add view button twice 
                    If In_Middle_Of_a_Function Then
                        Return
                    End If
                    In_Middle_Of_a_Function = True

                    Try
                        ' Cancellation is swallowed silently; other failures are shown as a
                        ' critical message.
                        Await SetNodePrefixAsync(CADPanel.Views(SelectedNumber).SNum)

                    Catch ex As OperationCanceledException

                    Catch ex As Exception
                        MsgBox(ex.Message, MsgBoxStyle.Critical, StringTable.GetProductName())
                    Finally
                        ViewModel.StatusBarText = StringTable.GetStatusReady()
                        ClearSelection()
                        If CADPanel IsNot Nothing Then
                            RefreshDrawing()
                        End If
                        RecordUndoState(StringTable.GetString730(), Context)
                        ' Cleared last so a new add is allowed only after cleanup ends.
                        In_Middle_Of_a_Function = False
                    End Try
            End Select

        Catch ex As Exception
            MsgBox(StringTable.GetString731() + ex.Message, MsgBoxStyle.Exclamation, StringTable.GetProductName())
        End Try

    End Sub
End Class
End Namespace
