' Manages the window's tower combinations. A numeric box sets how many combinations exist, and
' TowCombsList and the menu items of RibBtnTowerComb grow or shrink together, so list index i
' matches menu item i. The combination grid, the ribbon menu, the context menu and the copy, cut,
' paste and insert commands each edit these collections and set IsSaveChanges to False. Each panel
' row in a combination holds a usage count on its slope and on a leg combination or extension
' panel. Removing or clearing a combination decrements those counts, pasting increments them, and
' structural changes end with RebuildTowerGeometry. The paste source is cbTowCombGridRow, and an
' ID of -1 there means nothing can be pasted.
Imports System.Collections.ObjectModel
Imports MahApps.Metro.Controls
Imports MemberTopology
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Shapes

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' Applies a new combination count. Input from a TextBox, or input while a file is opening,
    ''' reads Value and falls back to Tag when Value is empty. Any other source proceeds only if
    ''' NumericUpDownRoute was set; it then reads Tag and clears the flag, and otherwise the handler
    ''' exits.
    ''' </summary>
    Private Sub TxtTowComb_LostFocus(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub
        Dim newValue As Integer

        If IsOpeningFile Or TypeOf e.OriginalSource Is TextBox Then
            If TxtTowComb.Value Is Nothing AndAlso TxtTowComb.Tag IsNot Nothing Then
                newValue = CInt(TxtTowComb.Tag)
            Else
                newValue = CInt(TxtTowComb.Value)
            End If
        Else
            If NumericUpDownRoute Then
                newValue = CInt(TxtTowComb.Tag)
                NumericUpDownRoute = False
            Else
                Exit Sub
            End If
        End If

        ' Only a real change in the count marks the document unsaved; re-entering the same number
        ' leaves the flag as it is.
        If AppGlobals.ViewModel.nTowCombs <> newValue Then AppGlobals.ViewModel.IsSaveChanges = False

        ' Without the grid, the box is reset to 0 and neither the list nor the menu is touched.
        If GridTowerComb Is Nothing Then
            TxtTowComb.Value = 0
            Exit Sub
        End If

        ' Shrinking needs confirmation. On No, the box gets the stored count back (plus one when
        ' the source is the NumericUpDown) and nothing is removed.
        If AppGlobals.ViewModel.nTowCombs > newValue Then
            If ShowYesNoPrompt(My.Resources.MsgBoxText172, AppGlobals.ViewModel.nTowCombs, newValue) = MsgBoxResult.No Then
                If TypeOf e.OriginalSource Is TextBox Then
                    TxtTowComb.Value = CInt(AppGlobals.ViewModel.nTowCombs)
                ElseIf TypeOf e.OriginalSource Is NumericUpDown Then
                    TxtTowComb.Value = CInt(AppGlobals.ViewModel.nTowCombs + 1)
                End If
                Exit Sub
            End If
        End If

        ' Stored before the lists change, because both the grow and the shrink loops use nTowCombs
        ' as their bound.
        AppGlobals.ViewModel.nTowCombs = newValue

        ' Growth appends combinations with one-based IDs and menu items with zero-based tags. For
        ' example, Count 2 and a new value of 4 add IDs 3 and 4, named with the Str008 prefix,
        ' whose menu tags are 2 and 3.
        If AppGlobals.ViewModel.TowCombsList.Count < AppGlobals.ViewModel.nTowCombs Then
            For i = AppGlobals.ViewModel.TowCombsList.Count + 1 To AppGlobals.ViewModel.nTowCombs
                AppGlobals.ViewModel.TowCombsList.Add(New MainViewModel.TowCombGrid(My.Resources.Str008 & CStr(i), i))
                Dim MI As New Fluent.MenuItem With {
                    .Header = AppGlobals.ViewModel.TowCombsList(i - 1).TCName,
                    .Tag = i - 1,
                    .Description = My.Resources.Str004,
                    .ToolTip = My.Resources.Str004,
                    .Icon = My.Resources.TCBWhite}
                AddHandler MI.Click, AddressOf TowCombMenuItem_Click

                RibBtnTowerComb.Items.Add(MI)
            Next
        ElseIf AppGlobals.ViewModel.TowCombsList.Count > AppGlobals.ViewModel.nTowCombs Then
            FlyOutTowCombInputs.IsOpen = False
            ' Keeps NormalTowerID within the remaining range; for example, 5 with a new count of 3
            ' becomes 3.
            If AppGlobals.ViewModel.NormalTowerID > AppGlobals.ViewModel.nTowCombs Then AppGlobals.ViewModel.NormalTowerID = AppGlobals.ViewModel.nTowCombs
            ' Walks backward from the last index down to the new count so that RemoveAt indices
            ' stay valid. For example, Count 5 and a new count of 3 remove index 4 and then index
            ' 3, and the menu item at the same index goes with each.
            For i = AppGlobals.ViewModel.TowCombsList.Count - 1 To AppGlobals.ViewModel.nTowCombs Step -1
                ' Releases the usage counts of the panels being removed. Codes with TowerString are
                ' leg combinations, BlankString an empty slot, and anything else an extension panel.
                For Each PRow In AppGlobals.ViewModel.TowCombsList(i).TowCPanelsList
                    ChangeSlopeUsage(PRow.TowSlope, -1)
                    If InStr(PRow.TowPanel, IGlobal.TowerString) Then
                        Dim LRow = AppGlobals.ViewModel.LegCombsList.
                                   Where(Function(X) X.LegCode = PRow.TowPanel).
                                   FirstOrDefault
                        If LRow IsNot Nothing Then LRow.UsingFlag -= 1
                    ElseIf PRow.TowPanel <> IGlobal.BlankString Then
                        Dim IRow = AppGlobals.ViewModel.ExtnPanelsList.
                                   Where(Function(X) X.ExtnPanelCode = PRow.TowPanel).
                                   FirstOrDefault
                        If IRow IsNot Nothing Then IRow.UsingFlag -= 1
                    End If
                Next
                AppGlobals.ViewModel.TowCombsList.RemoveAt(i)
                RibBtnTowerComb.Items.RemoveAt(i)
            Next
            ' The ribbon header shows the selected combination's name. If no remaining menu item
            ' carries that header, the selection was removed, so it falls back to the first
            ' combination, or to none when the count is 0.
            Dim HeaderFound As Boolean = False
            For Each MI As Fluent.MenuItem In RibBtnTowerComb.Items
                If MI.Header = RibBtnTowerComb.Header Then
                    HeaderFound = True
                    Exit For
                End If
            Next
            If Not HeaderFound Then
                TowCombSelectedID = 0
                If AppGlobals.ViewModel.nTowCombs = 0 Then
                    AppGlobals.ViewModel.TowCombSelected = Nothing
                    RibBtnTowerComb.Header = My.Resources.Str004
                Else
                    AppGlobals.ViewModel.TowCombSelected = AppGlobals.ViewModel.TowCombsList(0)
                    RibBtnTowerComb.Header = AppGlobals.ViewModel.TowCombSelected.TCName
                End If
            End If
        End If

        ' Moving from zero combinations to some re-enables the button and raises Click on the
        ' first menu item, which selects that combination through TowCombMenuItem_Click.
        If AppGlobals.ViewModel.nTowCombs > 0 Then
            If Not RibBtnTowerComb.IsEnabled Then
                RibBtnTowerComb.IsEnabled = True
                CType(RibBtnTowerComb.Items(0), Fluent.MenuItem).RaiseEvent(New RoutedEventArgs(System.Windows.Controls.MenuItem.ClickEvent))
            End If
        Else
            RibBtnTowerComb.IsEnabled = False
        End If

        ' Every path that reaches this point rebuilds the geometry and zooms to extents, whether
        ' the count grew, shrank or stayed the same.
        RebuildTowerGeometry()
        RibbonCommands.ZoomExtents.Execute(Nothing, Me)
    End Sub

    ''' <summary>
    ''' On a committed edit, marks the document unsaved. If the column is bound to the Str006
    ''' resource path, the typed text becomes the description and tooltip of the menu item whose
    ''' header equals that row's TCName. The match is by header, not by index.
    ''' </summary>
    Private Sub GridTowerComb_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub
        If e.EditAction = DataGridEditAction.Commit Then
            AppGlobals.ViewModel.IsSaveChanges = False
            Dim Column As DataGridBoundColumn = TryCast(e.Column, DataGridBoundColumn)
            Dim RIndex As Integer = e.Row.GetIndex
            If Column IsNot Nothing AndAlso
                TryCast(Column.Binding, Binding).Path.Path = My.Resources.Str006 Then
                For Each MI As Fluent.MenuItem In RibBtnTowerComb.Items
                    If MI.Header = AppGlobals.ViewModel.TowCombsList(RIndex).TCName Then
                        MI.Description = CType(e.EditingElement, TextBox).Text
                        MI.ToolTip = MI.Description
                        Exit For
                    End If
                Next
            End If
        End If
    End Sub

    Private Sub FlyOutTowCombInputs_IsOpenChanged(sender As Object, e As RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Opens the panel editor for the clicked row. The row's ID is one-based, so ID - 1 is its
    ''' index in the list. The flyout is offset by the width of MainFlyOutInput so it sits beside
    ''' it, and the extension flyout is closed.
    ''' </summary>
    Private Sub TowComb_Click(sender As Object, e As RoutedEventArgs)
        Dim button = CType(sender, System.Windows.Controls.Button)
        Dim data = TryCast(button.DataContext, MainViewModel.TowCombGrid)

        TowCombSelectedID = data.ID - 1

        AppGlobals.ViewModel.TowCombSelected = AppGlobals.ViewModel.TowCombsList(TowCombSelectedID)
        RibBtnTowerComb.Header = AppGlobals.ViewModel.TowCombSelected.TCName
        FlyOutTowCombInputs.Margin = New Thickness(MainFlyOutInput.ActualWidth, 0, 0, 0)
        FlyOutTowCombInputs.IsOpen = True
        FlyOutExtnAddlInputs.IsOpen = False
        LoadSelectedTowCombPanels()

        ' Redraws only when both slopes and combinations exist.
        If AppGlobals.ViewModel.SlopesList.Any And AppGlobals.ViewModel.TowCombsList.Any Then RefreshDrawing(True, True)
        RibbonCommands.ZoomExtents.Execute(Nothing, Me)
        ' Leaves BlockHandlers set, so the handlers that test it first exit until it is cleared
        ' elsewhere.
        BlockHandlers = True
    End Sub

    ''' <summary>
    ''' The panel grid is bound to the selected combination's own collection, so edits in that grid
    ''' change that combination's panel list directly.
    ''' </summary>
    Private Sub LoadSelectedTowCombPanels()
        GridTowerCombPanels.ItemsSource = AppGlobals.ViewModel.TowCombSelected.TowCPanelsList
        TxtBlkTowID.Text = AppGlobals.ViewModel.TowCombSelected.TCName
        TxtTowCombPanels.Value = AppGlobals.ViewModel.TowCombSelected.Count
    End Sub

    ''' <summary>
    ''' A right-click selects the row under the pointer, so the context-menu commands act on it. A
    ''' click outside any row clears the selection, which makes ContextMenuOpening cancel the menu.
    ''' </summary>
    Private Sub GridTowerComb_PreviewMouseRightButtonDown(sender As Object, e As MouseButtonEventArgs)
        Dim row = TryCast(ItemsControl.ContainerFromElement(GridTowerComb, TryCast(e.OriginalSource, DependencyObject)), DataGridRow)
        If row Is Nothing Then GridTowerComb.UnselectAll() : Exit Sub ' clicked outside rows, not on a row
        row.IsSelected = True
        GridTowerComb.SelectedItem = row.Item
    End Sub

    Private Sub GridTowerComb_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)
        If GridTowerComb Is Nothing Then Exit Sub
        GridTowerComb.Focus()
        If GridTowerComb.SelectedItem Is Nothing Then
            e.Handled = True
            Exit Sub
        End If
        Dim SelTowComb As MainViewModel.TowCombGrid = TryCast(GridTowerComb.SelectedItem, MainViewModel.TowCombGrid)
        ' The check mark mirrors the row's IsDefault flag.
        cmnTowCombMakeDefault.IsChecked = (SelTowComb IsNot Nothing AndAlso SelTowComb.IsDefault)

    End Sub
    ''' <summary>
    ''' Passes the menu item's checked state to SetDefaultTowComb for the selected row; with no row
    ''' or no menu item, nothing happens.
    ''' </summary>
    Private Sub cmnTowCombMakeDefault_Click(sender As Object, e As RoutedEventArgs)
        Dim SelTowComb As MainViewModel.TowCombGrid = TryCast(GridTowerComb.SelectedItem, MainViewModel.TowCombGrid)
        Dim chkofs As System.Windows.Controls.MenuItem = TryCast(sender, System.Windows.Controls.MenuItem)

        If SelTowComb IsNot Nothing AndAlso chkofs IsNot Nothing Then

            AppGlobals.ViewModel.SetDefaultTowComb(SelTowComb, chkofs.IsChecked)
            AppGlobals.ViewModel.IsSaveChanges = False
        End If
    End Sub
    ''' <summary>
    ''' Copying only snapshots the selected row as a new TowCombGrid. Usage counts are untouched
    ''' because no panels are placed anywhere.
    ''' </summary>
    Private Sub cmnTowCombCopy_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        AppGlobals.ViewModel.cbTowCombGridRow = New MainViewModel.TowCombGrid(CType(GridTowerComb.SelectedItem, MainViewModel.TowCombGrid), False)
    End Sub
    ''' <summary>
    ''' Cut snapshots the row and then empties it in place rather than removing it, so the numbering
    ''' of the other combinations and of the menu is unchanged.
    ''' </summary>
    Private Sub cmnTowCombCut_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim selectedIndex As Integer = GridTowerComb.SelectedIndex

        FlyOutTowCombInputs.IsOpen = False

        AppGlobals.ViewModel.cbTowCombGridRow = New MainViewModel.TowCombGrid(CType(GridTowerComb.SelectedItem, MainViewModel.TowCombGrid), False)

        ' Releases usage counts in the same way as the shrink path in TxtTowComb_LostFocus.
        For Each PRow In AppGlobals.ViewModel.TowCombsList(selectedIndex).TowCPanelsList
            ChangeSlopeUsage(PRow.TowSlope, -1)
            If InStr(PRow.TowPanel, IGlobal.TowerString) Then
                Dim LRow = AppGlobals.ViewModel.LegCombsList.
                       Where(Function(X) X.LegCode = PRow.TowPanel).
                       FirstOrDefault
                If LRow IsNot Nothing Then LRow.UsingFlag -= 1
            ElseIf PRow.TowPanel <> IGlobal.BlankString Then
                Dim IRow = AppGlobals.ViewModel.ExtnPanelsList.
                       Where(Function(X) X.ExtnPanelCode = PRow.TowPanel).
                       FirstOrDefault
                If IRow IsNot Nothing Then IRow.UsingFlag -= 1
            End If
        Next

        ' Resets the row to the empty state that paste checks for: description "-" and count 0,
        ' with a fresh panel list and a height of 0.
        AppGlobals.ViewModel.TowCombsList(selectedIndex).Description = "-"
        AppGlobals.ViewModel.TowCombsList(selectedIndex).TowCPanelsList = New ObservableCollection(Of MainViewModel.TowCombPanelsGrid)
        AppGlobals.ViewModel.TowCombsList(selectedIndex).ExtnHeight = 0
        AppGlobals.ViewModel.TowCombsList(selectedIndex).Count = 0
        AppGlobals.ViewModel.IsSaveChanges = False
        CType(RibBtnTowerComb.Items(selectedIndex), Fluent.MenuItem).Description = My.Resources.Str004
        CType(RibBtnTowerComb.Items(selectedIndex), Fluent.MenuItem).ToolTip = My.Resources.Str004
        RebuildTowerGeometry()
    End Sub
    ''' <summary>
    ''' Paste is enabled unless the stored row's ID is -1, which is the value it is reset to when a
    ''' paste is rejected.
    ''' </summary>
    Private Sub cmnTowCombPaste_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = Not AppGlobals.ViewModel.cbTowCombGridRow.ID = -1
    End Sub
    Private Sub cmnTowCombPaste_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' iTow is one-based; with no selection, SelectedIndex is -1, iTow is 0 and the paste
        ' stops.
        Dim iTow As Integer = GridTowerComb.SelectedIndex + 1

        If iTow = 0 Then Exit Sub
        ' A target counts as occupied if its description is not "-" or its count is nonzero, and
        ' the user is asked before it is overwritten.
        If AppGlobals.ViewModel.TowCombsList(iTow - 1).Description <> "-" Or AppGlobals.ViewModel.TowCombsList(iTow - 1).Count <> 0 Then
            If MsgBox(My.Resources.MsgBoxText010, MsgBoxStyle.Question Or MsgBoxStyle.YesNo) = MsgBoxResult.No Then
                Exit Sub
            End If
        End If

        Dim InvalidCombinations As Boolean = False

        FlyOutTowCombInputs.IsOpen = False

        'Check for invalid combinations
        For Each PRow In AppGlobals.ViewModel.cbTowCombGridRow.TowCPanelsList
            ' Every leg-combination code in the stored row must still exist in LegCombsList, and
            ' every other non-blank code in ExtnPanelsList. Either may have been deleted since the
            ' copy. One missing code rejects the whole paste and clears the stored row, which
            ' disables Paste.
            If InStr(PRow.TowPanel, IGlobal.TowerString) Then
                If AppGlobals.ViewModel.LegCombsList.
                            Where(Function(X) X.LegCode = PRow.TowPanel).
                            FirstOrDefault IsNot Nothing Then Continue For
                InvalidCombinations = True
                Exit For
            ElseIf PRow.TowPanel <> IGlobal.BlankString Then
                If AppGlobals.ViewModel.ExtnPanelsList.
                            Where(Function(X) X.ExtnPanelCode = PRow.TowPanel).
                            FirstOrDefault Is Nothing Then
                    InvalidCombinations = True : Exit For
                End If
            End If
        Next

        If InvalidCombinations Then
            MsgBox(My.Resources.MsgBoxText052, MsgBoxStyle.Critical)
            AppGlobals.ViewModel.cbTowCombGridRow = New MainViewModel.TowCombGrid("-", -1)
            Exit Sub
        End If

        Dim sIsDefault As Boolean = AppGlobals.ViewModel.TowCombsList(iTow - 1).IsDefault
        ' The pasted copy takes the target's position identity and keeps the target's IsDefault.
        ' For example, a copy of combination 2 pasted onto row 5 gets ID 5 and the name with the
        ' Str008 prefix and 5.
        AppGlobals.ViewModel.TowCombsList(iTow - 1) = New MainViewModel.TowCombGrid(AppGlobals.ViewModel.cbTowCombGridRow, False) With {.TCName = My.Resources.Str008 & CStr(iTow), .ID = iTow, .IsDefault = sIsDefault}
        AppGlobals.ViewModel.IsSaveChanges = False

        'create ID-dependent assignmments
        For Each PRow In AppGlobals.ViewModel.TowCombsList(iTow - 1).TowCPanelsList
            ' Claims usage counts for each pasted panel, mirroring the release done by cut and by
            ' shrinking.
            ChangeSlopeUsage(PRow.TowSlope, 1)
            If InStr(PRow.TowPanel, IGlobal.TowerString) Then
                Dim compRow = AppGlobals.ViewModel.LegCombsList.
                Where(Function(X) X.LegCode = PRow.TowPanel).
                FirstOrDefault
                If compRow IsNot Nothing Then compRow.UsingFlag += 1
            ElseIf PRow.TowPanel <> IGlobal.BlankString Then
                Dim IRow = AppGlobals.ViewModel.ExtnPanelsList.
                Where(Function(X) X.ExtnPanelCode = PRow.TowPanel).
                FirstOrDefault
                If IRow IsNot Nothing Then IRow.UsingFlag += 1
            End If
        Next

        ' The menu item is found by the header built from iTow and receives the stored row's
        ' description.
        For Each MI As Fluent.MenuItem In RibBtnTowerComb.Items
            If MI.Header = My.Resources.Str008 & CStr(iTow) Then
                MI.Description = AppGlobals.ViewModel.cbTowCombGridRow.Description
                MI.ToolTip = MI.Description
                Exit For
            End If
        Next

        RebuildTowerGeometry()
    End Sub
    ''' <summary>
    ''' Insert and delete are available only when at least one combination exists.
    ''' </summary>
    Private Sub cmnTowCombInsertDelete_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = (AppGlobals.ViewModel.nTowCombs > 0)
    End Sub
    ''' <summary>
    ''' Increments the box and the count, then inserts an empty combination at the selected grid
    ''' index.
    ''' </summary>
    Private Sub cmnTowCombInsert_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        TxtTowComb.Value += 1
        AppGlobals.ViewModel.nTowCombs = CInt(TxtTowComb.Value)
        AppGlobals.ViewModel.TowCombsList.Insert(GridTowerComb.SelectedIndex, New MainViewModel.TowCombGrid(My.Resources.Str008 & CStr(GridTowerComb.SelectedIndex + 1), GridTowerComb.SelectedIndex + 1))
        Dim MI As New Fluent.MenuItem With {.Header = My.Resources.Str008 & CStr(GridTowerComb.SelectedIndex),
            .Tag = GridTowerComb.SelectedIndex - 1,
                    .Description = My.Resources.Str004,
                    .ToolTip = My.Resources.Str004,
                    .Icon = My.Resources.TCBWhite}
        AddHandler MI.Click, AddressOf TowCombMenuItem_Click
        RibBtnTowerComb.Items.Insert(GridTowerComb.SelectedIndex - 1, MI)
        ' Renumbers from the selected index to the end so that IDs and names stay one-based and
        ' consecutive, and sets each menu item's header and zero-based tag to its list position.
        For i = GridTowerComb.SelectedIndex To AppGlobals.ViewModel.TowCombsList.Count - 1
            AppGlobals.ViewModel.TowCombsList(i).ID = i + 1
            AppGlobals.ViewModel.TowCombsList(i).TCName = My.Resources.Str008 & CStr(i + 1)
            CType(RibBtnTowerComb.Items(i), Fluent.MenuItem).Header = My.Resources.Str008 & CStr(i + 1)
            CType(RibBtnTowerComb.Items(i), Fluent.MenuItem).Tag = i
        Next
        AppGlobals.ViewModel.IsSaveChanges = False
        RebuildTowerGeometry()
    End Sub
End Class
End Namespace
