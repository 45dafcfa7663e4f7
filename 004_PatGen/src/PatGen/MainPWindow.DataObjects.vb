' Defines plain property-bag classes for panel and display settings, and handles three ribbon
' commands that create nodes by splitting members. PanelState holds PanelItem entries in Views and
' nests a DisplaySettings, which in turn holds PanelViewCheck and ToggleSelection lists. The three
' handlers share one sequence. Each refuses to start while In_Middle_Of_a_Function is set, takes
' an undo snapshot, retargets the RibBtnSplitCreateNodes split button to its mode and awaits
' SplitMember_CmdUserCtrl_2. A Finally block then resets the status bar, clears the selection,
' redraws and records the undo state before clearing the flag.
Imports HelixToolkit.Wpf.SharpDX
Imports System.Globalization.CultureInfo
Imports System.Globalization.NumberStyles
Imports SharpDX
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media.Effects


Namespace PatGen
Partial Public Class MainPWindow
    Inherits Fluent.RibbonWindow

#Region "Data Objects"
    'Begin data object definitions
    Friend Class PanelState
        Public Property NodesText As List(Of String)
        Public Property MembersText As List(Of String)
        Public Property Views As List(Of PanelItem)
        Public Property EffecLenText As List(Of String)
        Public Property NodePrefix As Integer
        Public Property MemberPrefix As Integer
        Public Property TempMemberPrefix As Integer
        Public Property MemGroup As Integer
        Public Property SNum As Integer
        Public Property LastClsIndex As Short
        Public Property LastFaceIndex As Short
        Public Property LastSymmIndex As Short
        Public Property LastSurfIndex As Short
        Public Property LastDesgnIndex As Short
        Public Property SaveChanges As Boolean
        ''' <summary>
        ''' No constructor is defined, so Display and every List property start as Nothing until a
        ''' caller assigns them; readers must not assume they exist.
        ''' </summary>
        Public Property Display As DisplaySettings

    End Class

    Friend Class PanelItem
        Public Property SNum As Integer
        Public Property Name As String
        Public Property Point1Name As String
        Public Property Point2Name As String
        Public Property Point3Name As String

    End Class

    Friend Class PanelViewCheck
        Public Property Header As String
        Public Property Tag As String
        Public Property IsChecked As Boolean

    End Class

    Friend Class ToggleSelection
        Public Property Name As String
        Public Property Content As String
        Public Property IsSelected As Boolean

    End Class

    Friend Class DisplaySettings
        Public Property ModelColor As String
        Public Property BGBLack As Boolean
        Public Property ShowAxes As Boolean
        Public Property ShowText As Boolean
        Public Property ShowViewCube As Boolean
        Public Property NodeSize As Decimal
        Public Property NodeTextSize As Decimal
        Public Property MemberSize As Decimal
        Public Property MemberTextSize As Decimal
        Public Property FadeBacksideObjects As Boolean
        Public Property ShowMemberTopologyNotifications As Boolean
        Public Property ToggleNodes As Boolean
        Public Property ToggleNodesText As Boolean
        Public Property ToggleSymmetryNodes As Boolean
        Public Property ToggleMembersText As Boolean
        Public Property ToggleGroupsText As Boolean
        Public Property ToggleSymmetryMembers As Boolean
        Public Property ToggleRedundants As Boolean
        ''' <summary>
        ''' Indexing this dictionary with a key it lacks throws, so lookups for members not yet
        ''' registered need ContainsKey or TryGetValue.
        ''' </summary>
        Public Property MemberVisibility As Dictionary(Of String, Boolean)
        Public Property PanelViewChecks As List(Of PanelViewCheck)
        Public Property ToggleButtonSelections As List(Of ToggleSelection)

    End Class
    'End data object definitions

#End Region

#Region "Execute Commands"

#Region "Tab Nodes"
#Region "Panel Nodes"
#Region "Split/Create Group"
    ' Main Nodes Command

#Region "Split/Create Intermediate Command"

    Private Async Sub RibBtnSplitCreateIntermediateNode_Click(sender As Object, e As ExecutedRoutedEventArgs)
        ' Re-entrancy guard. Because the handler is Async Sub, another ribbon command can fire
        ' while this one is still awaiting; returning here keeps two split operations from running
        ' over the same model and undo snapshot.
        If In_Middle_Of_a_Function Then Return
        Last_PatGen_Command = PCommands.CmdIntermediateNode
        In_Middle_Of_a_Function = True
        ' The snapshot is taken before any change, and the same object is handed both to the split
        ' routine and to RecordUndoState in the Finally block.
        Dim data = CreateUndoSnapshot()

        ' Retargets the split button's header, icons, key tip and Command to this mode, so the
        ' button's main action now runs the intermediate-node command.
        RibBtnSplitCreateNodes.Header = ResourceHeaders.CreateNode.CreateIntermediate
        RibBtnSplitCreateNodes.Icon = Me.FindResource(ResourceHeaders.CreateNode.CreateIntermediateIcon)
        RibBtnSplitCreateNodes.MediumIcon = Me.FindResource(ResourceHeaders.CreateNode.CreateIntermediateIcon)
        RibBtnSplitCreateNodes.LargeIcon = Me.FindResource(ResourceHeaders.CreateNode.CreateIntermediateIcon)
        RibBtnSplitCreateNodes.KeyTip = ResourceHeaders.CreateNode.IntermediateKeyTip
        RibBtnSplitCreateNodes.Command = PCommands.CmdIntermediateNode

        Try
            ' Passes this mode's header text and the snapshot to the shared split routine. The
            ' three handlers differ only in these resources, the command and the undo label.
            Await SplitMember_CmdUserCtrl_2(ResourceHeaders.CreateNode.CreateIntermediate, data)
        Catch ex As OperationCanceledException
            'Do nothing
        Catch ex As Exception
            ' An OperationCanceledException is ignored above. Any other exception is shown in a
            ' critical message box instead of propagating, since an Async Sub has no caller to
            ' catch it.
            MsgBox(ex.Message, MsgBoxStyle.Critical, MainWindowTitle)
        Finally
            ' Finally runs on success, cancellation and error alike, so the status bar, selection
            ' and busy flag are restored on every path.
            ViewModel.StatusBarText = My.Resources.ShortForms.StatusBarText
            ClearSelection()
            ' The redraw is skipped when CADPanel is Nothing.
            If CADPanel IsNot Nothing Then
                RefreshDrawing()
            End If
            ' The undo state is recorded on every path, cancellation included, against the
            ' snapshot taken before the work began.
            RecordUndoState(ResourceHeaders.CreateNode.CreatedIntermediate, data)
            ' The flag is cleared last, after undo recording, so a new command cannot start while
            ' cleanup is still running.
            In_Middle_Of_a_Function = False
        End Try

    End Sub
#End Region
#Region "Split/Create Cross Command"
    Private Async Sub RibBtnSplitCreateCrossNode_Click(sender As Object, e As ExecutedRoutedEventArgs)
        ' This is the same guard and sequence as the intermediate handler, with the cross-node
        ' resources and command.
        If In_Middle_Of_a_Function Then Return
        Last_PatGen_Command = PCommands.CmdCrossNode
        In_Middle_Of_a_Function = True
        Dim data = CreateUndoSnapshot()

        RibBtnSplitCreateNodes.Header = ResourceHeaders.CreateNode.CreateCross
        RibBtnSplitCreateNodes.Icon = Me.FindResource(ResourceHeaders.CreateNode.CreateCrossIcon)
        RibBtnSplitCreateNodes.MediumIcon = Me.FindResource(ResourceHeaders.CreateNode.CreateCrossIcon)
        RibBtnSplitCreateNodes.LargeIcon = Me.FindResource(ResourceHeaders.CreateNode.CreateCrossIcon)
        RibBtnSplitCreateNodes.KeyTip = ResourceHeaders.CreateNode.CrossKeyTip
        RibBtnSplitCreateNodes.Command = PCommands.CmdCrossNode

        Try
            ' The cross mode's header selects the split behaviour passed to the shared routine,
            ' together with the snapshot taken above.
            Await SplitMember_CmdUserCtrl_2(ResourceHeaders.CreateNode.CreateCross, data)
        Catch ex As OperationCanceledException
            'Do nothing
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, MainWindowTitle)
        Finally
            ViewModel.StatusBarText = My.Resources.ShortForms.StatusBarText
            ClearSelection()
            If CADPanel IsNot Nothing Then
                RefreshDrawing()

            End If
            ' Recorded under the cross-node label, whether the split completed, was cancelled or
            ' failed.
            RecordUndoState(ResourceHeaders.CreateNode.CreatedCross, data)
            In_Middle_Of_a_Function = False
        End Try

    End Sub
#End Region
#Region "Split/Create X Reference Command"
    Private Async Sub RibBtnSplitCreateXRefNode_Click(sender As Object, e As ExecutedRoutedEventArgs)
        ' This is the same guard and sequence again, using the X reference resources and command.
        If In_Middle_Of_a_Function Then Return
        Last_PatGen_Command = PCommands.CmdXRefNode
        In_Middle_Of_a_Function = True
        Dim data = CreateUndoSnapshot()

        RibBtnSplitCreateNodes.Header = ResourceHeaders.CreateNode.CreateXRef
        RibBtnSplitCreateNodes.Icon = Me.FindResource(ResourceHeaders.CreateNode.CreateXRefIcon)
        RibBtnSplitCreateNodes.MediumIcon = Me.FindResource(ResourceHeaders.CreateNode.CreateXRefIcon)
        RibBtnSplitCreateNodes.LargeIcon = Me.FindResource(ResourceHeaders.CreateNode.CreateXRefIcon)
        RibBtnSplitCreateNodes.KeyTip = ResourceHeaders.CreateNode.XRefKeyTip
        RibBtnSplitCreateNodes.Command = PCommands.CmdXRefNode

        Try
            ' The X reference header and the snapshot go to the same shared split routine as the
            ' other two modes.
            Await SplitMember_CmdUserCtrl_2(ResourceHeaders.CreateNode.CreateXRef, data)
        Catch ex As OperationCanceledException
            'Do nothing
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, MainWindowTitle)
        Finally
            ViewModel.StatusBarText = My.Resources.ShortForms.StatusBarText
            ClearSelection()
            If CADPanel IsNot Nothing Then
                RefreshDrawing()

            End If
            RecordUndoState(ResourceHeaders.CreateNode.CreatedXref, data)
            ' The flag is released only after the redraw and undo recording, matching the other
            ' two handlers.
            In_Middle_Of_a_Function = False
        End Try
    End Sub
#End Region
#End Region
#End Region
#End Region

#End Region

End Class

End Namespace
