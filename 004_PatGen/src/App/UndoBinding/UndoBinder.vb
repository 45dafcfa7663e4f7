' Records user edits on WPF input controls as undo entries and binds Ctrl+Z and Ctrl+Y on a window
' to step through them. RegisterRoot walks a visual tree once and attaches change handlers chosen
' by control type. Each handler captures a baseline value on focus, mouse down or registration,
' and Commit pushes a ValueCommand onto the shared UndoStack when the current value differs from
' that baseline. Undo and redo write values back through WriteValue, which sets _isWriting so the
' control's own change events do not record a new entry. HookWindow must be called on the window
' whose commands should drive the stack.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports App.Text
Imports MahApps.Metro.Controls

Namespace App.UndoBinding
Friend Class UndoBinder
    Private ReadOnly _history As UndoStack

    ''' <summary>
    ''' Per-control baseline: the value last seen at registration, focus, mouse down or a recorded
    ''' change. Commit uses it as the old value of the next entry.
    ''' </summary>
    Private ReadOnly _lastValues As Dictionary(Of DependencyObject, Object)

    ''' <summary>
    ''' Every object already visited by Attach, so registering the same tree twice does not add
    ''' duplicate handlers.
    ''' </summary>
    Private ReadOnly _hooked As HashSet(Of DependencyObject)

    ''' <summary>
    ''' True only while WriteValue is setting a control, so the change events raised by that write
    ''' reach Commit and are ignored.
    ''' </summary>
    Private _isWriting As Boolean

    Public Sub New()
        _history = New UndoStack(20)
        _lastValues = New Dictionary(Of DependencyObject, Object)
        _hooked = New HashSet(Of DependencyObject)()
    End Sub

    Public Sub HookWindow(c As Window)
        ' Each stack change makes WPF query CanExecute again, so anything bound to Undo or Redo
        ' enables and disables as entries come and go.
        AddHandler _history.StateChanged, AddressOf OnStateChanged
        c.CommandBindings.Add(New CommandBinding(ApplicationCommands.Undo, AddressOf OnUndo, AddressOf OnCanUndo))
        c.CommandBindings.Add(New CommandBinding(ApplicationCommands.Redo, AddressOf OnRedo, AddressOf OnCanRedo))
        ' The gestures are bound on the window, so they fire from whichever control inside it has
        ' focus and reach the command bindings above.
        c.InputBindings.Add(New KeyBinding(ApplicationCommands.Undo, New KeyGesture(Key.Z, ModifierKeys.Control)))
        c.InputBindings.Add(New KeyBinding(ApplicationCommands.Redo, New KeyGesture(Key.Y, ModifierKeys.Control)))
    End Sub

    ''' <summary>
    ''' Only objects in the visual tree at this moment are hooked. Controls created later need
    ''' another call, and _hooked skips the parts already attached.
    ''' </summary>
    Public Sub RegisterRoot(c As DependencyObject)
        RegisterTree(c)
    End Sub

    Public Sub ResetHistory()
        _history.Clear()
    End Sub

    Private Sub RegisterTree(c As DependencyObject)
        If c Is Nothing Then Return
        Attach(c)
        ' A spinner or list is recorded as a whole, so the parts inside its template are not hooked.
        If TypeOf c Is NumericUpDown OrElse TypeOf c Is ComboBox Then Return

        Dim num As Integer

        ' VisualTreeHelper throws for objects that are neither Visual nor Visual3D, so such
        ' objects are treated as leaves with no children.
        Try
            num = VisualTreeHelper.GetChildrenCount(c)
        Catch
            num = 0
        End Try

        For i = 0 To num - 1
            RegisterTree(VisualTreeHelper.GetChild(c, i))
        Next
    End Sub

    Private Sub Attach(c As DependencyObject)
        If _hooked.Contains(c) Then Return
        _hooked.Add(c)
        ' A TextBox takes its baseline on focus and commits when focus leaves or when Enter is
        ' pressed.
        If TypeOf c Is TextBox Then
            Dim textBox As TextBox = DirectCast(c, TextBox)
            _lastValues(c) = textBox.Text
            AddHandler textBox.GotKeyboardFocus, AddressOf OnGotFocus
            AddHandler textBox.LostKeyboardFocus, AddressOf OnLostFocus
            AddHandler textBox.KeyDown, AddressOf OnKeyDown
        ElseIf TypeOf c Is NumericUpDown Then
            Dim numericUpDown As NumericUpDown = DirectCast(c, NumericUpDown)
            _lastValues(c) = numericUpDown.Value
            AddHandler numericUpDown.GotKeyboardFocus, AddressOf OnGotFocus
            AddHandler numericUpDown.LostKeyboardFocus, AddressOf OnLostFocus
        ElseIf TypeOf c Is ComboBox Then
            Dim comboBox As ComboBox = DirectCast(c, ComboBox)
            _lastValues(c) = comboBox.SelectedIndex
            AddHandler comboBox.SelectionChanged, AddressOf OnSelectionChanged
        ElseIf TypeOf c Is Primitives.ToggleButton Then
            Dim toggleButton As Primitives.ToggleButton = DirectCast(c, Primitives.ToggleButton)
            _lastValues(c) = toggleButton.IsChecked
            AddHandler toggleButton.Checked, AddressOf OnToggled
            AddHandler toggleButton.Unchecked, AddressOf OnToggled
        ElseIf TypeOf c Is Slider Then
            Dim slider As Slider = DirectCast(c, Slider)
            _lastValues(c) = slider.Value
            AddHandler slider.PreviewMouseLeftButtonDown, AddressOf OnSliderMouseDown
            AddHandler slider.PreviewMouseLeftButtonUp, AddressOf OnSliderMouseUp
            AddHandler slider.LostKeyboardFocus, AddressOf OnLostFocus
        End If
    End Sub

    Private Sub OnGotFocus(c As Object, d As KeyboardFocusChangedEventArgs)
        Dim dependencyObject As DependencyObject = TryCast(c, DependencyObject)
        If dependencyObject Is Nothing Then Return
        _lastValues(dependencyObject) = ReadValue(dependencyObject)
    End Sub

    Private Sub OnLostFocus(c As Object, d As KeyboardFocusChangedEventArgs)
        Commit(TryCast(c, DependencyObject), StringTable.GetEditUndoText())
    End Sub

    Private Sub OnKeyDown(c As Object, d As KeyEventArgs)
        ' Enter commits without leaving the box and resets the baseline, so the later focus loss
        ' finds no difference and adds nothing.
        If d.Key = Key.Return Then Commit(TryCast(c, DependencyObject), StringTable.GetEditUndoText())
    End Sub

    Private Sub OnSelectionChanged(c As Object, d As SelectionChangedEventArgs)
        Commit(TryCast(c, DependencyObject), StringTable.GetSelectionUndoText())
    End Sub

    Private Sub OnToggled(c As Object, d As RoutedEventArgs)
        Commit(TryCast(c, DependencyObject), StringTable.GetToggleUndoText())
    End Sub

    Private Sub OnSliderMouseDown(c As Object, d As MouseButtonEventArgs)
        Dim dependencyObject As DependencyObject = TryCast(c, DependencyObject)
        If dependencyObject Is Nothing Then Return
        _lastValues(dependencyObject) = ReadValue(dependencyObject)
    End Sub

    Private Sub OnSliderMouseUp(c As Object, d As MouseButtonEventArgs)
        Commit(TryCast(c, DependencyObject), StringTable.GetSliderUndoText())
    End Sub

    Private Sub Commit(c As DependencyObject, d As String)
        ' Nothing is recorded for a null sender, while a value is being written back, or while the
        ' stack reports that it is applying a command.
        If c Is Nothing OrElse _isWriting OrElse _history.IsApplying Then Return

        Dim obj = ReadValue(c)
        ' oldValue stays Nothing for a control with no baseline; WriteValue later maps Nothing to
        ' a fallback for that control type.
        Dim oldValue = Nothing

        If _lastValues.ContainsKey(c) Then oldValue = _lastValues(c)

        ' Example: a box focused holding "5" and left holding "5" adds nothing. Left holding "7",
        ' it pushes an entry with old "5" and new "7", and "7" becomes the baseline.
        If Object.Equals(oldValue, obj) Then Return

        ' The lambda captures this control, so the command can write back either its old or its
        ' new value without knowing the control type.
        _history.Push(New ValueCommand(Of Object)(d, oldValue, obj, Sub(e) WriteValue(c, e)))
        _lastValues(c) = obj
    End Sub

    Private Function ReadValue(c As DependencyObject) As Object
        If TypeOf c Is TextBox Then Return DirectCast(c, TextBox).Text
        If TypeOf c Is NumericUpDown Then Return DirectCast(c, NumericUpDown).Value
        If TypeOf c Is ComboBox Then Return DirectCast(c, ComboBox).SelectedIndex
        If TypeOf c Is Primitives.ToggleButton Then Return DirectCast(c, Primitives.ToggleButton).IsChecked
        If TypeOf c Is Slider Then Return DirectCast(c, Slider).Value
        ' Returns Nothing for any other type; Attach hooks no events on those, so no handler
        ' brings them to Commit.
        Return Nothing
    End Function

    Private Sub WriteValue(c As DependencyObject, d As Object)
        ' Setting IsChecked or SelectedIndex below raises Checked, Unchecked or SelectionChanged
        ' at once, and those call Commit; this flag makes such calls return. Finally clears it
        ' even if a conversion throws.
        _isWriting = True

        Try
            If TypeOf c Is TextBox Then
                ' Nothing maps to a fallback for each type: the empty-text string, 0.0, index -1
                ' (no selection) or False. Any other value is converted with CStr, CDbl, CInt or
                ' CBool.
                DirectCast(c, TextBox).Text = If(d Is Nothing, StringTable.GetEmptyText(), CStr(d))
            ElseIf TypeOf c Is NumericUpDown Then
                DirectCast(c, NumericUpDown).Value = If(d Is Nothing, 0.0, CDbl(d))
            ElseIf TypeOf c Is ComboBox Then
                DirectCast(c, ComboBox).SelectedIndex = If(d Is Nothing, -1, CInt(d))
            ElseIf TypeOf c Is Primitives.ToggleButton Then
                DirectCast(c, Primitives.ToggleButton).IsChecked = If(d Is Nothing, False, CBool(d))
            ElseIf TypeOf c Is Slider Then
                DirectCast(c, Slider).Value = If(d Is Nothing, 0.0, CDbl(d))
            End If

            ' Reads the control back instead of storing d, so the baseline holds what the control
            ' actually has after any coercion.
            _lastValues(c) = ReadValue(c)
        Finally
            _isWriting = False
        End Try
    End Sub

    Private Sub OnCanUndo(c As Object, d As CanExecuteRoutedEventArgs)
        d.CanExecute = _history.CanUndo
        ' Marking the event handled stops the query from routing further up the tree.
        d.Handled = True
    End Sub

    Private Sub OnUndo(c As Object, d As ExecutedRoutedEventArgs)
        _history.Undo()
        d.Handled = True
    End Sub

    Private Sub OnCanRedo(c As Object, d As CanExecuteRoutedEventArgs)
        d.CanExecute = _history.CanRedo
        d.Handled = True
    End Sub

    Private Sub OnRedo(c As Object, d As ExecutedRoutedEventArgs)
        _history.Redo()
        d.Handled = True
    End Sub

    Private Sub OnStateChanged(c As Object, d As EventArgs)
        CommandManager.InvalidateRequerySuggested()
    End Sub
End Class
End Namespace
