' Ribbon command handlers for editing nodes and members in the main window. Each handler returns
' at once if another operation is running. Otherwise it sets the shared In_Middle_Of_a_Function
' flag, stores its command in Last_PatGen_Command, takes an undo snapshot and awaits the routine
' that does the interactive work. The split-button handlers first restyle their button so it shows
' the variant just picked. Whatever the outcome, the Finally block resets the status bar, clears
' the selection, redraws if a CAD panel exists, records undo against the snapshot and only then
' releases the flag.
Imports System.Windows

Imports Fluent
Imports HelixToolkit.Wpf.SharpDX

Imports AlreTor
Imports CommonUI
Imports KeyCabinet
Imports System.Windows.Input
Imports App.Text

Namespace PatGen
Partial Public Class MainPWindow
    Inherits RibbonWindow


    ''' <summary>
    ''' Sets the node split button to this command and runs the split routine, passing the same
    ''' string it uses as the button header.
    ''' </summary>
    Private Async Sub RibBtnSplitCreate_Node_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' These are Async Sub handlers, so UI events keep arriving during the await. This guard
        ' makes a second command that arrives meanwhile do nothing, and it leaves the flag and the
        ' snapshot of the running command untouched.
        If In_Middle_Of_a_Function Then
            Return
        End If
        ' The command is stored before any work starts, so it reflects this command even if the
        ' work is cancelled or throws.
        Last_PatGen_Command = PCommands.CmdYRefNode
        In_Middle_Of_a_Function = True

        ' The snapshot is taken before anything changes and passed to RecordUndoState in the
        ' Finally block. This gives the undo step for this command a starting state.
        Dim PatMng = CreateUndoSnapshot()
        ' The button is restyled before the awaited work, so it keeps showing this variant even if
        ' the user cancels.
        RibBtnSplitCreateNodes.Header = StringTable.GetString599()
        RibBtnSplitCreateNodes.Icon = FindResource(StringTable.GetString672())
        RibBtnSplitCreateNodes.MediumIcon = FindResource(StringTable.GetString672())
        RibBtnSplitCreateNodes.LargeIcon = FindResource(StringTable.GetString672())
        RibBtnSplitCreateNodes.KeyTip = StringTable.GetString235()
        RibBtnSplitCreateNodes.Command = PCommands.CmdYRefNode
        Try
            Await SplitMember_CmdUserCtrl_2(StringTable.GetString599(), PatMng)
        Catch vbEx As OperationCanceledException
        Catch ex As Exception
            ' Cancellation is caught above and ignored without a message. Any other exception is
            ' shown in a critical message box and does not propagate out of the handler.
            MsgBox(ex.Message, MsgBoxStyle.Critical, StringTable.GetString134())
        Finally
            ViewModel.StatusBarText = StringTable.GetString4()
            ClearSelection()
            If CADPanel IsNot Nothing Then Me.RefreshDrawing()
            ' Runs on success, cancellation and error alike, so whatever partial changes were made
            ' are still recorded against the snapshot. Each handler passes its own label.
            RecordUndoState(StringTable.GetString673(), PatMng)
            ' The flag is cleared last, so no other command can start while the redraw and undo
            ' recording are still running.
            In_Middle_Of_a_Function = False
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same flow as the handler above, but with the CmdZRefNode command and its own
    ''' header, icon, key tip and undo label.
    ''' </summary>
    Private Async Sub RibBtnSplitCreate_XRefNode_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        If In_Middle_Of_a_Function Then
            Return
        End If
        Last_PatGen_Command = PCommands.CmdZRefNode
        In_Middle_Of_a_Function = True

        Dim PatMng = CreateUndoSnapshot()
        RibBtnSplitCreateNodes.Header = StringTable.GetString674()
        RibBtnSplitCreateNodes.Icon = FindResource(StringTable.GetString675())
        RibBtnSplitCreateNodes.MediumIcon = FindResource(StringTable.GetString675())
        RibBtnSplitCreateNodes.LargeIcon = FindResource(StringTable.GetString675())
        RibBtnSplitCreateNodes.KeyTip = StringTable.GetString676()
        RibBtnSplitCreateNodes.Command = PCommands.CmdZRefNode
        Try
            Await SplitMember_CmdUserCtrl_2(StringTable.GetString674(), PatMng)
        Catch vbEx As OperationCanceledException
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, StringTable.GetString134())
        Finally
            ViewModel.StatusBarText = StringTable.GetString4()
            ClearSelection()
            If CADPanel IsNot Nothing Then Me.RefreshDrawing()
            RecordUndoState(StringTable.GetString677(), PatMng)
            In_Middle_Of_a_Function = False
        End Try
    End Sub

    ''' <summary>
    ''' Does not restyle any button. The snapshot is handed to the awaited routine as well as being
    ''' used for undo in the Finally block.
    ''' </summary>
    Private Async Sub RibBtnDelNode_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        If In_Middle_Of_a_Function Then
            Return
        End If
        Last_PatGen_Command = PCommands.CmdDeleteNode
        In_Middle_Of_a_Function = True

        Dim PatMng = CreateUndoSnapshot()
        Try
            Await BtnCopyMember_Click(PatMng)
        Catch vbEx As OperationCanceledException
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, StringTable.GetString134())
        Finally
            ViewModel.StatusBarText = StringTable.GetString4()
            ClearSelection()
            If CADPanel IsNot Nothing Then Me.RefreshDrawing()
            RecordUndoState(StringTable.GetString678(), PatMng)
            In_Middle_Of_a_Function = False
        End Try
    End Sub

    ''' <summary>
    ''' Restyles the member split button. The string passed to the add routine is different from the
    ''' one used as the header.
    ''' </summary>
    Private Async Sub RibBtnSplitCreate_MemberWithNode_Click(sender As Object, e As ExecutedRoutedEventArgs)
        If In_Middle_Of_a_Function Then
            Return
        End If
        Last_PatGen_Command = PCommands.CmdMemberWithNode
        In_Middle_Of_a_Function = True

        Dim PatMng = CreateUndoSnapshot()
        RibBtnSplitCreateMembers.Header = StringTable.GetString679()
        RibBtnSplitCreateMembers.Icon = FindResource(StringTable.GetString680())
        RibBtnSplitCreateMembers.MediumIcon = FindResource(StringTable.GetString680())
        RibBtnSplitCreateMembers.LargeIcon = FindResource(StringTable.GetString680())
        RibBtnSplitCreateMembers.KeyTip = StringTable.GetString681()
        RibBtnSplitCreateMembers.Command = PCommands.CmdMemberWithNode
        Try
            Await BtnAddmember_Click(StringTable.GetString107())
        Catch vbEx As OperationCanceledException
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, StringTable.GetString134())
        Finally
            ViewModel.StatusBarText = StringTable.GetString4()
            ClearSelection()
            If CADPanel IsNot Nothing Then Me.RefreshDrawing()
            RecordUndoState(StringTable.GetString682(), PatMng)
            In_Middle_Of_a_Function = False
        End Try
    End Sub


    ''' <summary>
    ''' Uses the same string both as the member button header and as the argument to the add
    ''' routine.
    ''' </summary>
    Private Async Sub RibBtnSplitCreate_CrossWithoutNode_Click(sender As Object, e As ExecutedRoutedEventArgs)
        If In_Middle_Of_a_Function Then
            Return
        End If
        Last_PatGen_Command = PCommands.CmdCrossWithoutNode
        In_Middle_Of_a_Function = True

        Dim PatMng = CreateUndoSnapshot()
        RibBtnSplitCreateMembers.Header = StringTable.GetString115()
        RibBtnSplitCreateMembers.Icon = FindResource(StringTable.GetString683())
        RibBtnSplitCreateMembers.MediumIcon = FindResource(StringTable.GetString683())
        RibBtnSplitCreateMembers.LargeIcon = FindResource(StringTable.GetString683())
        RibBtnSplitCreateMembers.KeyTip = StringTable.GetString684()
        RibBtnSplitCreateMembers.Command = PCommands.CmdCrossWithoutNode
        Try
            Await BtnAddmember_Click(StringTable.GetString115())
        Catch vbEx As OperationCanceledException
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, StringTable.GetString134())
        Finally
            ViewModel.StatusBarText = StringTable.GetString4()
            ClearSelection()
            If CADPanel IsNot Nothing Then Me.RefreshDrawing()
            RecordUndoState(StringTable.GetString685(), PatMng)
            In_Middle_Of_a_Function = False
        End Try
    End Sub

    ''' <summary>
    ''' Passes Nothing for both sender and event args, so the awaited routine runs without any event
    ''' context.
    ''' </summary>
    Private Async Sub RibMember_EditMember_Click(sender As Object, e As ExecutedRoutedEventArgs)
        If In_Middle_Of_a_Function Then
            Return
        End If
        Last_PatGen_Command = PCommands.CmdEditMember
        In_Middle_Of_a_Function = True

        Dim PatMng = CreateUndoSnapshot()
        Try
            Await EditMem_B_Click(Nothing, Nothing)
        Catch vbEx As OperationCanceledException
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, StringTable.GetString134())
        Finally
            ViewModel.StatusBarText = StringTable.GetString4()
            ClearSelection()
            If CADPanel IsNot Nothing Then Me.RefreshDrawing()
            RecordUndoState(StringTable.GetString686(), PatMng)
            In_Middle_Of_a_Function = False
        End Try
    End Sub

    ''' <summary>
    ''' Deletes members through an awaited routine that receives no snapshot. The undo step for the
    ''' deletion is recorded only here, in the Finally block.
    ''' </summary>
    Private Async Sub RibSelOpers_DeleteMember_Click(sender As Object, e As ExecutedRoutedEventArgs)
        If In_Middle_Of_a_Function Then
            Return
        End If
        Last_PatGen_Command = PCommands.CmdDeleteMembers
        In_Middle_Of_a_Function = True

        Dim PatMng = CreateUndoSnapshot()
        Try
            Await DeleteMembersAsync()
        Catch vbEx As OperationCanceledException
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, StringTable.GetString134())
        Finally
            ViewModel.StatusBarText = StringTable.GetString4()
            ClearSelection()
            If CADPanel IsNot Nothing Then Me.RefreshDrawing()
            RecordUndoState(StringTable.GetString687(), PatMng)
            In_Middle_Of_a_Function = False
        End Try
    End Sub

End Class

End Namespace
