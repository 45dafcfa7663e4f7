' Keeps a bounded undo and redo history of IDescribable commands and turns that history into menu
' and summary text. UndoStack moves commands between two lists. Push records a new command and
' discards the redo list. UndoSteps calls Run on the newest entries and moves them to the redo
' list, and RedoSteps calls Reset and moves them back. The applying flag makes Push ignore any
' command recorded while a step is running. ValueAction and ValueCommand implement Run by applying
' the old value and Reset by applying the new one, while MenuBuilder and SummaryBuilder format
' description lists into menu entries and a history summary.
Namespace App.UndoBinding
Class UndoStack

    Friend Const DefaultCapacity As Integer = 20

    ''' <summary>
    ''' The oldest command is at index 0 and the newest at the end. The undo and redo lists together
    ''' never hold more than undoStackLimit entries, because Push trims and clears the redo list and
    ''' the step methods only move entries between the two lists.
    ''' </summary>
    Private ReadOnly undoList As List(Of IDescribable)
    ''' <summary>
    ''' The last element is the next command to redo, which is the most recently undone one.
    ''' </summary>
    Private ReadOnly redoStack As List(Of IDescribable)
    Private ReadOnly undoStackLimit As Integer
    ''' <summary>
    ''' True only while UndoSteps or RedoSteps is running commands. Push checks it so that values
    ''' re-applied by a command's callback are not recorded as new history.
    ''' </summary>
    Private applying As Boolean

    ''' <summary>
    ''' Raised after Push, after Clear, and after every UndoSteps or RedoSteps call that had
    ''' something to do. Because it is raised from the Finally block, it fires even when a command
    ''' throws.
    ''' </summary>
    Public Event StateChanged As EventHandler

    Public ReadOnly Property CanUndo As Boolean
        Get
            Return undoList.Count > 0
        End Get
    End Property

    Public ReadOnly Property CanRedo As Boolean
        Get
            Return redoStack.Count > 0
        End Get
    End Property

    Public ReadOnly Property IsApplying As Boolean
        Get
            Return applying
        End Get
    End Property

    Public Sub New(Optional limit As Integer = DefaultCapacity)
        undoList = New List(Of IDescribable)()
        redoStack = New List(Of IDescribable)()
        ' A limit below 1 is raised to 1, so a limit of 0 still keeps one entry.
        undoStackLimit = Math.Max(1, limit)
    End Sub

    ''' <summary>
    ''' Null commands and commands pushed while applying are ignored. With the default limit of 20,
    ''' the 21st push removes the oldest entry at index 0. Any push empties the redo list, so a
    ''' branch of history that was undone cannot be redone.
    ''' </summary>
    Public Sub Push(command As IDescribable)
        If command Is Nothing OrElse applying Then Return

        undoList.Add(command)
        If undoList.Count > undoStackLimit Then undoList.RemoveAt(0)
        redoStack.Clear()
        RaiseStateChanged()
    End Sub

    Public Sub Undo()
        UndoSteps(1)
    End Sub

    ''' <summary>
    ''' The count is clamped between 1 and the number of entries: 0 or a negative count undoes one
    ''' step, and 5 with only 3 entries undoes 3. Each step takes the newest entry, removes it
    ''' before calling Run, then adds it to the redo list, so redo order mirrors undo order.
    ''' </summary>
    Public Sub UndoSteps(count As Integer)
        If Not CanUndo Then Return

        Dim repeating As Integer = Math.Min(Math.Max(1, count), undoList.Count)
        applying = True

        Try
            For i As Integer = 1 To repeating
                Dim command As IDescribable = undoList(undoList.Count - 1)
                undoList.RemoveAt(undoList.Count - 1)

                command.Run()
                redoStack.Add(command)
            Next
        Finally
            ' Cleared in Finally so that a throwing command does not leave Push disabled for good.
            applying = False
            RaiseStateChanged()
        End Try
    End Sub

    Public Sub Redo()
        RedoSteps(1)
    End Sub

    ''' <summary>
    ''' Uses the same clamping as UndoSteps. Reset re-applies the command, which then returns to the
    ''' end of the undo list. No trim is needed because the combined count of both lists is already
    ''' within the limit.
    ''' </summary>
    Public Sub RedoSteps(count As Integer)
        If Not CanRedo Then Return

        Dim repeating As Integer = Math.Min(Math.Max(1, count), redoStack.Count)
        applying = True

        Try
            For i As Integer = 1 To repeating
                Dim command As IDescribable = redoStack(redoStack.Count - 1)
                redoStack.RemoveAt(redoStack.Count - 1)

                command.Reset()
                undoList.Add(command)
            Next
        Finally
            applying = False
            RaiseStateChanged()
        End Try
    End Sub

    ''' <summary>
    ''' Listed newest first, so entry i is undone by UndoSteps(i + 1).
    ''' </summary>
    Public Function UndoDescriptions() As List(Of String)
        Dim texts As New List(Of String)()

        For i As Integer = undoList.Count - 1 To 0 Step -1
            texts.Add(undoList(i).Description)
        Next

        Return texts
    End Function

    ''' <summary>
    ''' Listed with the next redo first, so entry i is redone by RedoSteps(i + 1).
    ''' </summary>
    Public Function RedoDescriptions() As List(Of String)
        Dim texts As New List(Of String)()

        For i As Integer = redoStack.Count - 1 To 0 Step -1
            texts.Add(redoStack(i).Description)
        Next

        Return texts
    End Function

    Public Sub Clear()
        undoList.Clear()
        redoStack.Clear()
        RaiseStateChanged()
    End Sub

    Private Sub RaiseStateChanged()
        RaiseEvent StateChanged(Me, EventArgs.Empty)
    End Sub

End Class

''' <summary>
''' Plain data for one history menu entry; Level 0 marks the disabled placeholder.
''' </summary>
Friend Class MenuItemModel

    Public Property Header As String
    Public Property ToolTip As String
    Public Property Level As Integer
    Public Property IsEnabled As Boolean

End Class

Friend Class MenuBuilder

    ''' <summary>
    ''' A null or empty list yields one disabled placeholder entry with Level 0. Otherwise it
    ''' returns at most limit entries, and at least one even when limit is below 1, numbered from 1.
    ''' Level is the one-based position, so for lists from UndoDescriptions or RedoDescriptions it
    ''' equals the step count for UndoSteps or RedoSteps. Example: 8 items with limit 5 give Levels
    ''' 1 to 5.
    ''' </summary>
    Friend Shared Function BuildMenuItems(items As List(Of String), title As String,
                                      placeholder As String, limit As Integer) As List(Of MenuItemModel)
        Dim ret As New List(Of MenuItemModel)
        If items Is Nothing OrElse items.Count = 0 Then
            ret.Add(New MenuItemModel With {
                .Header = placeholder,
                .ToolTip = placeholder,
                .Level = 0,
                .IsEnabled = False
            })

            Return ret
        End If

        For i As Integer = 0 To Math.Min(items.Count, Math.Max(1, limit)) - 1
            Dim text As String = items(i)
            ret.Add(New MenuItemModel With {
                .Header = String.Format(My.Resources.Str_CommandManager_MenuNumberFormat, i + 1, text),
                .ToolTip = String.Format(My.Resources.Str_CommandManager_MenuToolTipFormat, title, text),
                .Level = i + 1,
                .IsEnabled = True
            })
        Next

        Return ret
    End Function

    ''' <summary>
    ''' Uses only items(0), which for the description lists above is the next step. A null or empty
    ''' list yields the placeholder.
    ''' </summary>
    Friend Shared Function ResolveLatestLabel(items As List(Of String), title As String, placeholder As String) As String
        If items Is Nothing OrElse items.Count = 0 Then Return placeholder

        Return String.Format(My.Resources.Str_CommandManager_SummaryUpcomingFormat, title, items(0))
    End Function

End Class

Friend Class SummaryBuilder
    Friend Const MaxListedItems As Integer = 6

    ''' <summary>
    ''' Sections are added in the order delete, new, custom, and null or empty lists are skipped.
    ''' When all three are empty, the base text is returned as is rather than formatted.
    ''' </summary>
    Friend Shared Function BuildSummary(baseText As String, delList As List(Of String), addList As List(Of String), cusList As List(Of String)) As String
        Dim details As New List(Of String)

        addDetailSection(details, My.Resources.Str_CommandManager_HistoryDelete, delList)
        addDetailSection(details, My.Resources.Str_CommandManager_HistoryNew, addList)
        addDetailSection(details, My.Resources.Str_CommandManager_HistoryCustom, cusList)

        If details.Count = 0 Then Return baseText

        Return String.Format(My.Resources.Str_CommandManager_HistoryDetailFormat, baseText, String.Join(My.Resources.Str_CommandManager_HistoryDetailJoinToken, details))
    End Function

    ''' <summary>
    ''' Shows at most MaxListedItems names and appends a count of the rest. For example, 9 items
    ''' list the first 6 followed by the more-format with 3.
    ''' </summary>
    Private Shared Sub addDetailSection(details As List(Of String), label As String, items As List(Of String))
        If items Is Nothing OrElse items.Count = 0 Then Return

        Dim visibleItems As New List(Of String)
        For i As Integer = 0 To Math.Min(items.Count, MaxListedItems) - 1
            visibleItems.Add(items(i))
        Next

        Dim text As String = String.Format(My.Resources.Str_CommandManager_HistoryCountFormat, label, String.Join(My.Resources.Str_CommandField_Join, visibleItems))
        If items.Count > MaxListedItems Then text += String.Format(My.Resources.Str_CommandManager_HistoryMoreFormat, items.Count - MaxListedItems)

        details.Add(text)
    End Sub

End Class

''' <summary>
''' Run applies the old value and is what UndoSteps calls; Reset applies the new value for
''' RedoSteps. Both run while applying is set, so a Push triggered from applyValue is ignored.
''' </summary>
Friend Class ValueAction(Of T0)
    Implements IDescribable

    Private ReadOnly descriptionText As String
    Private ReadOnly oldValue As T0
    Private ReadOnly newValue As T0
    Private ReadOnly applyValue As Action(Of T0)

    Public ReadOnly Property Description As String Implements IDescribable.Description
        Get
            Return descriptionText
        End Get
    End Property

    Public Sub New(desc As String, oldValue As T0, newValue As T0, applyValue As Action(Of T0))
        descriptionText = desc
        Me.oldValue = oldValue
        Me.newValue = newValue
        Me.applyValue = applyValue
    End Sub

    Public Sub Run() Implements IDescribable.Run
        applyValue.Invoke(oldValue)
    End Sub

    Public Sub Reset() Implements IDescribable.Reset
        applyValue.Invoke(newValue)
    End Sub

End Class

''' <summary>
''' Works the same way as ValueAction: Run applies oldSelection for undo and Reset applies
''' newSelection for redo.
''' </summary>
Friend Class ValueCommand(Of T0)
    Implements IDescribable

    Private ReadOnly descriptionText As String
    Private ReadOnly oldSelection As T0
    Private ReadOnly newSelection As T0
    Private ReadOnly applySelection As Action(Of T0)

    Public ReadOnly Property Description As String Implements IDescribable.Description
        Get
            Return descriptionText
        End Get
    End Property

    Public Sub New(desc As String, oldSelection As T0, newSelection As T0, selectionAction As Action(Of T0))
        descriptionText = desc
        Me.oldSelection = oldSelection
        Me.newSelection = newSelection
        Me.applySelection = selectionAction
    End Sub

    Public Sub Run() Implements IDescribable.Run
        applySelection.Invoke(oldSelection)
    End Sub

    Public Sub Reset() Implements IDescribable.Reset
        applySelection.Invoke(newSelection)
    End Sub

End Class

End Namespace
