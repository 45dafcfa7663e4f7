' Runs two interactive commands of the main window that work from picked nodes: copying members
' from a set of nodes, and adding a new member between a start node and an end node. Both commands
' reset the shared selection state, which is the cancellation source, the selection mode, the
' selected name and number sets, and _selectionTcs. They then wait on _selectionTcs until it
' completes. LoadNodeAsync repeats that wait once for each node it needs. The add command checks
' the picked nodes, shows WinMembersInfo modally, and builds one separator-joined record from the
' dialog and the nodes. It stores that record in MembersText only when DisplayMembers accepts it.
Imports System.Threading
Imports System.Windows
Imports App.Text
Imports AlreTor

Namespace PatGen
Partial Public Class MainPWindow
    Inherits Fluent.RibbonWindow

    Private Async Function BtnCopyMember_Click(AddMode As PanelState) As Task

        ' A new cancellation source, cleared name and number sets and a new completion source are
        ' set up before waiting, so that no name or completion from an earlier pick is reused.
        ' RunContinuationsAsynchronously keeps the code after the Await from running inline inside
        ' whatever call completes the task.
        _selectionCancellation = New CancellationTokenSource()
        _selectionMode = SelectionModeEnum.MultiNode
        _selectedNodeNames.Clear()
        _selectedMemberNumbers.Clear()
        _selectionTcs = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)

        Dim ct = _selectionCancellation.Token
        ' If the token is cancelled, CancelPendingSelection6 is called.
        ct.Register(AddressOf CancelPendingSelection6)

        RefreshScene()
        ViewModel.StatusBarText = StringTable.GetString705()

        ' نستنّ هنا لحد ما تنكسل _selectionTcs، سواء بـ Enter أو Esc
        Await _selectionTcs.Task

        ' لو مافي عقد مختارة، لا داعي نكمل
        ' نجمّع العقد من الأسماء اللي تم اختيارها أثناء المودة
        Dim nodes As New List(Of Pat_Node)
        ' Each picked name is matched against CADPanel.AllNodes. A name with no matching node is
        ' skipped and does not raise an error.
        For Each name As String In _selectedNodeNames
            Dim TargetName = name
            Dim exist = CADPanel.AllNodes.FirstOrDefault(Function(x) x.Name = TargetName)
            If exist IsNot Nothing Then nodes.Add(exist)
        Next
        ' The selection is cleared before the empty check, so it is cleared whether or not the
        ' command goes on.
        ClearSelection()
        If nodes.Count = 0 Then
            MsgBox(StringTable.GetString706())
            Exit Function
        End If
        RunFramingNodesDeleteAction(nodes, AddMode)
    End Function


    ''' <summary>
    ''' Keeps asking for a node until the last picked name matches a node that is not a ghost, then
    ''' returns that node. It reads _selectionCancellation, so the caller must create that source
    ''' first. Cancelling the token cancels the pending task, which makes the Await throw and ends
    ''' the loop.
    ''' </summary>
    Private Async Function LoadNodeAsync(Prompt As String) As Task(Of Pat_Node)
        Dim innerMsg = Prompt
        While True
            _selectedNodeNames.Clear()
            _selectedMemberNumbers.Clear()
            Dim tcs As New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
            ' Stored in the shared field so the selection code can complete this particular wait.
            _selectionTcs = tcs

            Dim ct = _selectionCancellation.Token
            ' Using removes the registration after each pass, so cancelling later cannot touch a
            ' completion source that has already finished.
            Using ct.Register(Sub() tcs.TrySetCanceled())
                RefreshScene()
                ViewModel.StatusBarText = innerMsg
                Await tcs.Task ' always await the result
            End Using

            Dim pickedNode = CADPanel.AllNodes.FirstOrDefault(Function(N) N.Name = _selectedNodeNames.Last)

            If pickedNode Is Nothing Then
                ' On a retry, the original prompt is wrapped in table text, so the message does
                ' not grow with each failed attempt.
                innerMsg = StringTable.GetString707() & Prompt & StringTable.GetString372()
                Continue While

            ElseIf pickedNode.IsGhost Then
                innerMsg = String.Format(StringTable.GetString708(), pickedNode.Name, Prompt)
                Continue While
            End If

            Return pickedNode
        End While
    End Function

    Private Async Function BtnAddmember_Click(SurfaceType As String) As Task

        Dim Dialog As New WinMembersInfo
        Dialog.Owner = CType(Me, Window)
        Dialog.ParentWin = Me
        Dialog.EditCall = False

        ' Defines a New Selection
        _selectionCancellation = New CancellationTokenSource()
        _selectionMode = SelectionModeEnum.SingleNode
        _selectedNodeNames.Clear()
        _selectedMemberNumbers.Clear()

        RefreshScene()

        ' StartN and EndN are class fields, so the nodes picked here stay available after this
        ' call.
        StartN = Await LoadNodeAsync(StringTable.GetString692())
        Dialog.StartName = StartN.Name

        EndN = Await LoadNodeAsync(StringTable.GetString693())
        Dialog.EndName = EndN.Name

        If StartN.Name = EndN.Name Then
            MessageBox.Show(StringTable.GetString694(), StringTable.GetString134(), MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
            Exit Function
        End If

        ' Unless PanelType contains that table string, the member is rejected when both ends have
        ' a positive coordinate. For example, start (2,0) and end (0,3) are rejected, while start
        ' (-1,0) passes whatever the end is.
        If PanelType.Contains(StringTable.GetString567()) = False Then
            If StartN.x > 0 Or StartN.y > 0 Then
                If EndN.x > 0 Or EndN.y > 0 Then
                    MessageBox.Show(StringTable.GetString695(), StringTable.GetString134(), MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
                    Exit Function
                End If
            End If
        End If

        If SurfaceType = StringTable.GetString115() Then

            StartN2 = Await LoadNodeAsync(StringTable.GetString709())
            Dialog.VisibleS2 = True
            Dialog.StartName2 = StartN2.Name

            If StartN2.Name = EndN.Name OrElse StartN2.Name = StartN.Name Then
                MessageBox.Show(StringTable.GetString694(), StringTable.GetString134(), MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
                Exit Function
            End If

            EndN2 = Await LoadNodeAsync(StringTable.GetString710())
            Dialog.VisibleE2 = True
            Dialog.EndName2 = EndN2.Name

            If EndN2.Name = EndN.Name OrElse EndN2.Name = StartN.Name OrElse EndN2.Name = StartN2.Name Then
                MessageBox.Show(StringTable.GetString694(), StringTable.GetString134(), MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
                Exit Function
            End If

            If PanelType.Contains(StringTable.GetString567()) = False Then
                If StartN2.x > 0 Or StartN2.y > 0 Then
                    If EndN2.x > 0 Or EndN2.y > 0 Then

                        ' A second pair with positive coordinates is still accepted if all four
                        ' absolute coordinates equal half the top widths, or if all four equal
                        ' half the base widths. For example, with TopWidthX=4 and TopWidthY=6, the
                        ' nodes (2,3) and (-2,3) pass.
                        If Math.Abs(StartN2.x) <> CADPanel.TopWidthX / 2 OrElse Math.Abs(StartN2.y) <> CADPanel.TopWidthY / 2 OrElse Math.Abs(EndN2.x) <> CADPanel.TopWidthX / 2 OrElse Math.Abs(EndN2.y) <> CADPanel.TopWidthY / 2 Then
                            If Math.Abs(StartN2.x) <> CADPanel.BaseWidthX / 2 OrElse Math.Abs(StartN2.y) <> CADPanel.BaseWidthY / 2 OrElse Math.Abs(EndN2.x) <> CADPanel.BaseWidthX / 2 OrElse Math.Abs(EndN2.y) <> CADPanel.BaseWidthY / 2 Then
                                MessageBox.Show(StringTable.GetString695(), StringTable.GetString134(), MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
                                Exit Function
                            End If
                        End If
                    End If
                End If
            End If

        End If

        Dim MembQty As Integer
        ClearSelection()
        If SurfaceType = StringTable.GetString115() Then
            ' The dialog is told there are 2 members, but the saved record uses 1, which is set
            ' after the dialog closes.
            MembQty = 2
        Else
            ' Set new member numbers
            Dim Nodes = CADPanel.UpdateNodesArray(StartN, EndN, 1, True, False)
            If Nodes.Count = 0 Then
                MessageBox.Show(StringTable.GetString711(), StringTable.GetString134(), MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
                Exit Function
            End If
            ' The count is the number of nodes between the ends minus one. For example, 4 nodes
            ' give 3 members. A single member turns the surface type into the frame value.
            MembQty = Nodes.Count - 1

            ' Transfer Surface's members to Frame's members
            If MembQty = 1 Then
                SurfaceType = StringTable.GetString108()
            End If
        End If

        Dialog.TotalMem = MembQty
        Dialog.AutoDetectedSurface = ResolveMemberSurface(SurfaceType)
        ViewModel.StatusBarText = StringTable.GetString703()
        ' Show modal dialog and get result
        If Dialog.ShowDialog <> True Then Exit Function

        If SurfaceType = StringTable.GetString115() Then
            MembQty = 1
        End If

        Dim NewMem As String
        ' The fields are joined by FieldSeparator in a fixed order. The four-node form adds the
        ' names of the second pair, while the other form ends with a table suffix instead.
        If SurfaceType <> StringTable.GetString115() Then
            NewMem = Dialog.MembersNum & StringTable.FieldSeparator() & SurfaceType & StringTable.FieldSeparator() & StartN.Name & StringTable.FieldSeparator() & EndN.Name & StringTable.FieldSeparator() & MembQty & StringTable.FieldSeparator() & Dialog.MFace & StringTable.FieldSeparator() & Dialog.MSymm & StringTable.FieldSeparator() & Dialog.MCls & StringTable.FieldSeparator() & Dialog.Mtype & StringTable.FieldSeparator() & Dialog.Mgroup & StringTable.FieldSeparator() & Dialog.MSurface & StringTable.GetString712()
        Else
            NewMem = Dialog.MembersNum & StringTable.FieldSeparator() & SurfaceType & StringTable.FieldSeparator() & StartN.Name & StringTable.FieldSeparator() & EndN.Name & StringTable.FieldSeparator() & MembQty & StringTable.FieldSeparator() & Dialog.MFace & StringTable.FieldSeparator() & Dialog.MSymm & StringTable.FieldSeparator() & Dialog.MCls & StringTable.FieldSeparator() & Dialog.Mtype & StringTable.FieldSeparator() & Dialog.Mgroup & StringTable.FieldSeparator() & Dialog.MSurface & StringTable.FieldSeparator() & StartN2.Name & StringTable.FieldSeparator() & EndN2.Name
        End If

        ' Only an accepted record changes any state. The group counter moves past the group the
        ' dialog used, the prefix is restored from tempMemprefix, and the member state is
        ' reloaded.
        If DisplayMembers(NewMem, Dialog.MembersNum, True, Nothing) Then
            If MemGroup = Dialog.Mgroup Then MemGroup = Dialog.Mgroup + 1
            MembersText.Add(NewMem)
            MemberPrefix = tempMemprefix
            LoadMemberState()
            SaveChanges = False
        End If

    End Function
End Class
End Namespace
