' Runs the ribbon commands that hide members, add a view and edit effective length, and runs the
' interactive member split. Each command handler ignores the click while another command is busy,
' takes an undo snapshot, awaits its async operation, and then always resets the status bar,
' clears the selection, redraws, records the undo step and releases the busy flag. The split
' routine collects node picks by awaiting a TaskCompletionSource that the canvas selection code
' completes. It then validates the picks, shows a dialog, and numbers new nodes from a running
' counter. It packs the parameters into one delimited record and keeps it only if the nodes
' display.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports App.Text
Imports AlreTor

Namespace PatGen
Partial Public Class MainPWindow
    Inherits Fluent.RibbonWindow

    Private Async Sub HideMembers_Command(sender As Object, e As ExecutedRoutedEventArgs)
        ' The shared busy flag makes a second command started during an await return silently, not
        ' interleave with this one.
        If In_Middle_Of_a_Function Then Return
        Last_PatGen_Command = PCommands.CmdHideMembers
        In_Middle_Of_a_Function = True
        ' The snapshot is taken before any change so the Finally block can record an undo step
        ' that restores this state.
        Dim Context As PanelState = CreateUndoSnapshot()
        Try
            Await HideMembersAsync()
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' Cancellation is caught and dropped without a message, while any other failure is
            ' shown to the user; the Finally block runs in both cases.
            MsgBox(ex.Message, MsgBoxStyle.Critical, StringTable.GetCaption())
        Finally
            ViewModel.StatusBarText = StringTable.GetDefaultText()
            ClearSelection()
            If Not CADPanel Is Nothing Then Me.RefreshDrawing()
            ' The undo step is recorded on every path through Try, including cancel and error,
            ' using the snapshot taken before the operation.
            RecordUndoState(StringTable.GetString688(), Context)
            In_Middle_Of_a_Function = False
        End Try
    End Sub

    Private Async Sub AddView_Command(sender As Object, e As ExecutedRoutedEventArgs)
        If In_Middle_Of_a_Function Then Return
        Last_PatGen_Command = PCommands.CmdAddView
        In_Middle_Of_a_Function = True
        ' Same guard, snapshot and cleanup pattern as the hide-members handler, differing only in
        ' the awaited operation and undo caption.
        Dim Context As PanelState = CreateUndoSnapshot()
        Try
            Await SetNodePrefixAsync(Nothing)
        Catch ex As OperationCanceledException
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, StringTable.GetCaption())
        Finally
            ViewModel.StatusBarText = StringTable.GetDefaultText()
            ClearSelection()
            If Not CADPanel Is Nothing Then Me.RefreshDrawing()
            RecordUndoState(StringTable.GetString689(), Context)
            In_Middle_Of_a_Function = False
        End Try
    End Sub

    Private Async Sub EffectiveLength_Command(sender As Object, e As ExecutedRoutedEventArgs)
        If In_Middle_Of_a_Function Then Return
        Last_PatGen_Command = PCommands.CmdEffecLenInputs
        In_Middle_Of_a_Function = True
        Dim Context As PanelState = CreateUndoSnapshot()
        ' This early exit is outside the Try, so the Finally cleanup and undo recording do not
        ' run; the busy flag must be cleared by hand here or every later command would be ignored.
        If PanelType = StringTable.GetDefaultText() Then
            MsgBox(StringTable.GetString690(), MsgBoxStyle.Information, StringTable.GetCaption())
            In_Middle_Of_a_Function = False
            Exit Sub
        End If
        Try
            Await EditEffectiveLengthAsync()
        Catch ex As OperationCanceledException
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, StringTable.GetCaption())
        Finally
            ViewModel.StatusBarText = StringTable.GetDefaultText()
            ClearSelection()
            If Not CADPanel Is Nothing Then Me.RefreshDrawing()
            RecordUndoState(StringTable.GetString691(), Context)
            In_Middle_Of_a_Function = False
        End Try
    End Sub

    ''' <summary>
    ''' Gathers the start and end nodes, plus an extra pair or single node for some kinds, then
    ''' confirms the split through the dialog and stores it as a record in NodesText. Every
    ''' validation failure returns before the dialog, leaving no record and an unchanged counter.
    ''' </summary>
    Private Async Function SplitMember_CmdUserCtrl_2(CommandKind As String, Context As PanelState) As Task
        Dim S As String = StringTable.GetDefaultText()
        ' NodeNames staying equal to the default text marks the first pass of the naming loop
        ' below.
        Dim NodeNames As String = StringTable.GetDefaultText()
        Dim Dialog As New WinNodesInfo(Me) With {.Owner = Me}

        Dialog.TxtDivisions.IsEnabled = True
        Dialog.RdbEqual.IsEnabled = True
        Dialog.RdbUnequal.IsEnabled = True

        ' One cancellation source covers the whole session, and every pick registers its own
        ' cancel callback on the same token.
        _selectionCancellation = New CancellationTokenSource()
        _selectionMode = SelectionModeEnum.SingleNode
        _selectedNodeNames.Clear()
        _selectedMemberNumbers.Clear()
        ' RunContinuationsAsynchronously keeps the rest of this method from running inline inside
        ' the handler that completes the source.
        _selectionTcs = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        Dim token As CancellationToken = _selectionCancellation.Token
        token.Register(AddressOf CancelPendingSelection1)
        RefreshScene()
        Me.ViewModel.StatusBarText = StringTable.GetString692()
        ' Execution pauses here until the user picks a node or the session is cancelled.
        Await _selectionTcs.Task

        Me.StartN = CADPanel.AllNodes.FirstOrDefault(AddressOf IsSelectedNodeByName1)
        Dialog.StartName = StartN.Name
        ' A completed task cannot be reset, so every pick needs a new source before awaiting
        ' again.
        _selectionTcs = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
        Dim token1 As CancellationToken = _selectionCancellation.Token
        token1.Register(AddressOf CancelPendingSelection2)
        RefreshScene()
        Me.ViewModel.StatusBarText = StringTable.GetString693()
        Await _selectionTcs.Task

        Me.EndN = CADPanel.AllNodes.FirstOrDefault(AddressOf IsSelectedNodeByName2)
        Dialog.EndName = EndN.Name
        ' Picking the same node for both ends is rejected.
        If StartN.Name = EndN.Name Then
            MessageBox.Show(StringTable.GetString694(), StringTable.GetCaption(),
                                         System.Windows.MessageBoxButton.OK,
                                         MessageBoxImage.Error, System.Windows.MessageBoxResult.OK,
                                         MessageBoxOptions.DefaultDesktopOnly)
            Return
        End If

        If Not Me.PanelType.Contains(StringTable.GetString567()) Then
            ' Unless the panel type contains that text, both ends may not each have a positive x
            ' or y; e.g. start (2,0) and end (0,3) are rejected, while start (-1,-2) passes.
            If (StartN.x > 0 Or StartN.y > 0) AndAlso (Me.EndN.x > 0 Or Me.EndN.y > 0) Then
                MessageBox.Show(StringTable.GetString695(), StringTable.GetCaption(),
                                         System.Windows.MessageBoxButton.OK,
                                         MessageBoxImage.Error, System.Windows.MessageBoxResult.OK,
                                         MessageBoxOptions.DefaultDesktopOnly)
                Return
            End If
        End If
        ' An exact match on the first text asks for a second start/end pair, a kind containing the
        ' second text asks for one extra node, and any other kind asks for nothing more.
        Select Case CommandKind
            Case StringTable.GetString588()
                ' These kinds take no division count, so the count and equal/unequal inputs are
                ' disabled.
                Dialog.LblDivision.Text = StringTable.GetString696()
                Dialog.TxtDivisions.IsEnabled = False
                Dialog.RdbEqual.IsEnabled = False
                Dialog.RdbUnequal.IsEnabled = False
                _selectionTcs = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
                Dim token2 As CancellationToken = _selectionCancellation.Token
                token2.Register(AddressOf CancelPendingSelection3)
                RefreshScene()
                Me.ViewModel.StatusBarText = StringTable.GetString697()
                Await _selectionTcs.Task
                Me.StartN2 = CADPanel.AllNodes.FirstOrDefault(AddressOf IsSelectedNodeByName3)
                Dialog.StartNode2Name = StringTable.GetString698()
                Dialog.VisibleS2 = True
                Dialog.StartName2 = StartN2.Name

                If StartN2.Name = EndN.Name OrElse StartN2.Name = StartN.Name Then
                    MessageBox.Show(StringTable.GetString694(), StringTable.GetCaption(),
                                         System.Windows.MessageBoxButton.OK,
                                         MessageBoxImage.Error, System.Windows.MessageBoxResult.OK,
                                         MessageBoxOptions.DefaultDesktopOnly)
                    Return
                End If
                _selectionTcs = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
                Dim token1FirstName2 As CancellationToken = _selectionCancellation.Token
                token1FirstName2.Register(AddressOf CancelPendingSelection4)
                RefreshScene()
                Me.ViewModel.StatusBarText = StringTable.GetString699()
                Await _selectionTcs.Task

                Me.EndN2 = CADPanel.AllNodes.FirstOrDefault(AddressOf IsSelectedNodeByName4)
                Dialog.VisibleE2 = True
                Dialog.EndName2 = Me.EndN2.Name
                ' All four picked nodes must be distinct.
                If EndN2.Name = StartN.Name OrElse EndN2.Name = EndN.Name OrElse EndN2.Name = StartN2.Name Then
                    MessageBox.Show(StringTable.GetString694(), StringTable.GetCaption(),
     System.Windows.MessageBoxButton.OK,
     MessageBoxImage.Error, System.Windows.MessageBoxResult.OK,
     MessageBoxOptions.DefaultDesktopOnly)
                    Return
                End If
                If Not Me.PanelType.Contains(StringTable.GetString567()) Then
                    If (StartN2.x > 0 Or StartN2.y > 0) AndAlso (Me.EndN2.x > 0 Or Me.EndN2.y > 0) Then
                        ' The second pair is still allowed if both nodes sit on top corners or
                        ' both sit on base corners; with TopWidthX 4 and TopWidthY 2, (2,1) and
                        ' (-2,1) pass. The equality test is exact.
                        If Not (Math.Abs(StartN2.x) = CADPanel.TopWidthX / 2 AndAlso
                                Math.Abs(StartN2.y) = CADPanel.TopWidthY / 2 AndAlso
                                Math.Abs(EndN2.x) = CADPanel.TopWidthX / 2 AndAlso
                                Math.Abs(EndN2.y) = CADPanel.TopWidthY / 2) AndAlso
                                Not (Math.Abs(StartN2.x) = CADPanel.BaseWidthX / 2 AndAlso
                                     Math.Abs(StartN2.y) = CADPanel.BaseWidthY / 2 AndAlso
                                     Math.Abs(EndN2.x) = CADPanel.BaseWidthX / 2 AndAlso
                                     Math.Abs(EndN2.y) = CADPanel.BaseWidthY / 2) Then
                            MessageBox.Show(StringTable.GetString695(), StringTable.GetCaption(),
                                                 System.Windows.MessageBoxButton.OK,
                                                 MessageBoxImage.Error, System.Windows.MessageBoxResult.OK,
                                                 MessageBoxOptions.DefaultDesktopOnly)
                            Return
                        End If
                    End If
                End If
            Case Else
                ' InStr returns 0 when the text is absent, and Exit Select then skips the extra
                ' pick.
                If InStr(CommandKind, StringTable.GetString589()) = 0 Then Exit Select
                Dialog.LblDivision.Text = StringTable.GetString696()
                Dialog.TxtDivisions.IsEnabled = False
                Dialog.RdbEqual.IsEnabled = False
                Dialog.RdbUnequal.IsEnabled = False
                _selectionTcs = New TaskCompletionSource(Of Boolean)(TaskCreationOptions.RunContinuationsAsynchronously)
                Dim token2 As CancellationToken = _selectionCancellation.Token
                token2.Register(AddressOf CancelPendingSelection5)
                RefreshScene()
                Me.ViewModel.StatusBarText = StringTable.GetString700() & CommandKind & StringTable.GetString701()
                Await _selectionTcs.Task

                Me.StartN2 = CADPanel.AllNodes.FirstOrDefault(AddressOf IsSelectedNodeByName5)
                Dialog.StartNode2Name = CommandKind & StringTable.GetString702()
                Dialog.VisibleS2 = True
                Dialog.StartName2 = Me.StartN2.Name
                If StartN2.Name = EndN.Name OrElse StartN2.Name = StartN.Name Then
                    MessageBox.Show(StringTable.GetString694(), StringTable.GetCaption(),
                                         System.Windows.MessageBoxButton.OK,
                                         MessageBoxImage.Error, System.Windows.MessageBoxResult.OK,
                                         MessageBoxOptions.DefaultDesktopOnly)
                    Return
                End If
        End Select
        ' The selection is cleared before the modal dialog opens.
        ClearSelection()
        Me.ViewModel.StatusBarText = StringTable.GetString703()
        Dim result As Boolean? = Dialog.ShowDialog()
        ' GetValueOrDefault(True) treats a Nothing result as acceptance, so only an explicit False
        ' skips creation.
        If result.GetValueOrDefault(True) Then
            Dim Face = Dialog.NFace
            Dim Symm = Dialog.NSymm
            Dim mRatio As String() = Split(Dialog.NodeRatio, StringTable.GetSeparator())
            ' Names are numbered from a temporary copy, and NodePrefix takes the advanced value
            ' only after the nodes display.
            TempNodePrefix = NodePrefix

            Dim i As Integer
            ' Ratio "1,2,3" splits into three entries, UBound 2, so i is 1 and the loop makes two
            ' passes.
            i = UBound(mRatio) - 1
            ' Splitting an empty ratio gives one element, so i is -1. Every kind except the third
            ' text is forced to one pass, while that kind makes none and gets no names.
            If i < 0 Then If CommandKind <> StringTable.GetString591() Then i = 0

            For n As Integer = 0 To i
                ' On the first pass the temporary counter still equals NodePrefix, so both choices
                ' yield the same number, and every name advances the counter.
                Dim NewName As String = Pat_Node.FormatOrdinaryName(If(NodeNames = StringTable.GetDefaultText(), NodePrefix, TempNodePrefix), StringTable.GetString704(), Dialog.IsGhost)
                If NodeNames = StringTable.GetDefaultText() Then
                    NodeNames = NewName
                    TempNodePrefix += 1
                Else
                    NodeNames = NodeNames & StringTable.GetSeparator() & NewName
                    TempNodePrefix += 1
                End If

                ' For the face option each pass adds a second name, so two passes produce four
                ' names.
                If Face = StringTable.GetFaceText() Then
                    NodeNames = NodeNames & StringTable.GetSeparator() & Pat_Node.FormatOrdinaryName(TempNodePrefix, StringTable.GetString704(), Dialog.IsGhost)
                    TempNodePrefix += 1
                End If

            Next
            ' NewStr(10) has eleven slots, and unset slots are joined as empty fields, keeping
            ' positions fixed for every kind.
            Dim NewStr(10) As String
            NewStr(0) = CommandKind
            NewStr(1) = StartN.Name
            NewStr(2) = EndN.Name
            ' The ratio text is stored only for the third kind and is left blank for the rest.
            NewStr(3) = If(CommandKind = StringTable.GetString591(), Dialog.NodeRatio, StringTable.GetDefaultText())
            NewStr(4) = Face
            NewStr(5) = Symm
            NewStr(6) = NodeNames
            If CommandKind = StringTable.GetString588() Then
                NewStr(7) = StartN2.Name
                NewStr(8) = EndN2.Name
            End If
            If InStr(CommandKind, StringTable.GetString589()) <> 0 Then NewStr(9) = StartN2.Name
            NewStr(_GhostNodeFieldIndex) = If(Dialog.IsGhost, StringTable.GetString585(), StringTable.GetDefaultText())
            S = String.Join(StringTable.GetDelimiter(), NewStr)
            ' The record is appended and the counter committed only when DisplayNodes reports
            ' success.
            If DisplayNodes(CommandKind, NodeNames, mRatio, Face, Symm, True, False, False, Dialog.IsGhost) Then
                NodesText.Add(S)
                NodePrefix = TempNodePrefix
                SaveChanges = False
                ' Ghost nodes skip the frame-connectivity check, which is given the snapshot taken
                ' before the command.
                If Not Dialog.IsGhost Then ValidatePanelFrameConnectivityBeforeAddition(NodeNames, Context)
            End If
        End If
    End Function

End Class
End Namespace
