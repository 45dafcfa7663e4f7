' Handles the slope inputs of the main window: the tower shape combo, the slope count box, the
' slope data grid and the extension-slope count box. Edits flow from these controls into
' AppGlobals.ViewModel's SlopesList and ExtnSlopesList, and then into RebuildTowerGeometry to
' redraw the tower. Raising the slope count also builds an expander with a panel DataGrid for
' every new slope and adds it to PanelStackContainer, so that container's children stay in the
' same order as SlopesList. The shared BlockHandlers flag lets handlers skip work while another
' handler is mid-update. NumericUpDownRoute, together with a control's Tag, carries a count that
' comes from the spinner rather than from typed text.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Resources
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports ClosedXML.Excel
Imports HelixToolkit.Wpf.SharpDX
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs
Imports KeyCabinet
Imports Microsoft.Win32
Imports Ookii.Dialogs.Wpf
Imports PatGen
Imports AlreTor
Imports MemberTopology
Imports MessageBox = System.Windows.MessageBox
Imports System.Windows.Shapes
Imports System.Windows.Media.Animation
Imports SharpDX.Direct3D11
Imports System.Windows.Threading

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' Keeps square towers symmetric by copying each slope's web thickness into its web length, at
    ''' both bottom and top. For other shapes nothing changes.
    ''' </summary>
    Private Sub CmbShape_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Return
        If (AppGlobals.ViewModel.TowerShape = TowShape.Square) Then
            For Each Slope In AppGlobals.ViewModel.SlopesList
                Slope.BottomWebLength = Slope.BottomWebThickness
                Slope.TopWebLength = Slope.TopWebThickness
            Next
            ' During startup initialisation only the values are synced and the redraw is left out.
            If (_IsStartupInitializing = False) Then
                RebuildTowerGeometry()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Applies a new slope count. It first asks for confirmation when the count goes down, then
    ''' adds or removes slopes (and their panel expanders) to match, and finally redraws the tower.
    ''' </summary>
    Private Sub TxtSlopes_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        AppGlobals.LoggerFor("MainWindow").Debug("TxtSlopes_LostFocus : BlockHandlers: {Value}", BlockHandlers)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Return
        Dim enteredValue As Integer
        ' The new count comes from Value when a file is being opened or focus left the text part.
        ' When the spinner route flag is set, the count was staged in Tag instead. Otherwise the
        ' event is ignored.
        If (IsOpeningFile Or TypeOf e.OriginalSource Is TextBox) Then
            enteredValue = TxtSlopes.Value
        ElseIf (NumericUpDownRoute = True) Then
            enteredValue = TxtSlopes.Tag
            ' The flag is cleared so that a later focus loss does not reuse a stale Tag value.
            NumericUpDownRoute = False
        Else
            AppGlobals.LoggerFor("MainWindow").Debug("TxtSlopes_LostFocus : IsOpeningFile: {Value1} Route: {Value2}", IsOpeningFile, NumericUpDownRoute)
            Return
        End If
        AppGlobals.LoggerFor("MainWindow").Debug("TxtSlopes_LostFocus : enteredValue: {Value}", enteredValue)
        ' Set for the rest of this method so that other handlers in this file that check the flag
        ' do nothing while slopes and grids are rebuilt.
        BlockHandlers = True
        ' The document is only marked unsaved when the count really changes.
        If (AppGlobals.ViewModel.nSlopes <> enteredValue) Then
            AppGlobals.ViewModel.IsSaveChanges = False
        End If
        If Not GridSlopes Is Nothing Then
            AppGlobals.LoggerFor("MainWindow").Debug("TxtSlopes_LostFocus : PanelLIst.Remove : IsOpeningFile: {Value1} Route: {Value2}")
            ' Only a decrease asks for confirmation, showing the old and new counts. An increase
            ' goes straight through.
            If (AppGlobals.ViewModel.nSlopes > enteredValue) Then
                If (ShowYesNoPrompt(GetMsg("QTY_of_SLOPES_DECREASE"), AppGlobals.ViewModel.nSlopes, enteredValue) = MsgBoxResult.No) Then

                    ' When the user says No, the control is put back and nothing else changes. On
                    ' the spinner path the value written back is one above the stored count.
                    If (TypeOf e.OriginalSource Is TextBox) Then
                        TxtSlopes.Value = AppGlobals.ViewModel.nSlopes

                    ElseIf (TypeOf e.OriginalSource Is NumericUpDown) Then
                        TxtSlopes.Value = AppGlobals.ViewModel.nSlopes + 1
                    End If
                    BlockHandlers = False
                    Return
                End If
            End If
            ' The count is stored before the lists are adjusted, because the loops below read it
            ' as their bound.
            AppGlobals.ViewModel.nSlopes = enteredValue
            ' A negative count changes no lists and does not redraw.
            If (AppGlobals.ViewModel.nSlopes >= 0) Then
                If (AppGlobals.ViewModel.SlopesList.Count < AppGlobals.ViewModel.nSlopes) Then
                    ' Example: 2 existing slopes and a new count of 4 adds "Slope 3" and "Slope
                    ' 4", each with its own panel grid and expander.
                    For i As Integer = AppGlobals.ViewModel.SlopesList.Count + 1 To AppGlobals.ViewModel.nSlopes
                        AppGlobals.ViewModel.SlopesList.Add(New MainViewModel.SlopeGrid("Slope " + CStr(i)))
                        ' A new slope after the first starts where the previous one ends: its
                        ' bottom web thickness and length are copied from the previous slope's top
                        ' values.
                        If AppGlobals.ViewModel.SlopesList.Count > 1 Then
                            AppGlobals.ViewModel.SlopesList(AppGlobals.ViewModel.SlopesList.Count - 1).BottomWebThickness = AppGlobals.ViewModel.SlopesList(AppGlobals.ViewModel.SlopesList.Count - 2).TopWebThickness
                            AppGlobals.ViewModel.SlopesList(AppGlobals.ViewModel.SlopesList.Count - 1).BottomWebLength = AppGlobals.ViewModel.SlopesList(AppGlobals.ViewModel.SlopesList.Count - 2).TopWebLength
                        End If

                        ' The grid shows the panels of the slope just added. Index i - 1 is valid
                        ' because that slope was added in this pass of the loop.
                        Dim grid = New DataGrid() With {
                                        .Name = "PGrid" + CStr(i),
                                        .ItemsSource = AppGlobals.ViewModel.SlopesList(i - 1).PanelsList,
                                        .AutoGenerateColumns = False,
                                        .SelectionUnit = DataGridSelectionUnit.CellOrRowHeader,
                                        .RowHeaderWidth = 30,
                                        .GridLinesVisibility = DataGridGridLinesVisibility.Vertical,
                                        .HeadersVisibility = DataGridHeadersVisibility.All,
                                        .ColumnHeaderHeight = 40,
                                        .RowHeaderStyle = FindResource("DataGridRowHeaderStylePanel"),
                                        .SelectionMode = DataGridSelectionMode.Single
                                    }

                        ' Copy-pattern-name and show-AI-panels share the CanCopyPanel check, and
                        ' insert and delete share CanRemovePanel, so each pair is enabled or
                        ' disabled together.
                        grid.CommandBindings.AddRange(New Collection(Of CommandBinding)({
                                                                    New CommandBinding(ContextMenuCommands.CopyPatternName, AddressOf CopyPanelPattern, AddressOf CanCopyPanel),
                                                                    New CommandBinding(ApplicationCommands.Copy, AddressOf CopyPanel),
                                                                    New CommandBinding(ApplicationCommands.Paste, AddressOf PastePanelWithConfirm, AddressOf CanPastePanel),
                                                                    New CommandBinding(ContextMenuCommands.P_Insert, AddressOf InsertPanel, AddressOf CanRemovePanel),
                                                                    New CommandBinding(ContextMenuCommands.P_Delete, AddressOf RemovePanel, AddressOf CanRemovePanel),
                                                                    New CommandBinding(ContextMenuCommands.P_ShowAIPanels, AddressOf ShowAIPanelsFlyout, AddressOf CanCopyPanel)
                                                                }))
                        ' The context menu items only carry commands. What they do, and whether
                        ' they are enabled, comes from the grid's command bindings above.
                        Dim cm = New ContextMenu()
                        cm.Items.Add(New MenuItem() With {
                            .Header = GetMsg("cmnCopyPName_Header"),
                            .Command = ContextMenuCommands.CopyPatternName
                        })
                        cm.Items.Add(New Separator())
                        cm.Items.Add(New MenuItem() With {
                            .Header = GetMsg("cmnCopy_Header"),
                            .Command = ApplicationCommands.Copy,
                            .InputGestureText = GetMsg("KeyCopy_Header")
                        })
                        cm.Items.Add(New MenuItem() With {
                            .Header = GetMsg("cmnPaste_Header"),
                            .Command = ApplicationCommands.Paste,
                            .InputGestureText = GetMsg("KeyPaste_Header")
                        })
                        cm.Items.Add(New MenuItem() With {
                            .Header = GetMsg("cmnInsertRow_Header"),
                            .Command = ContextMenuCommands.P_Insert
                        })
                        cm.Items.Add(New MenuItem() With {
                            .Header = GetMsg("cmnDeleteRow_Header"),
                            .Command = ContextMenuCommands.P_Delete
                        })
                        cm.Items.Add(New Separator())
                        cm.Items.Add(New MenuItem() With {
                            .Header = GetMsg(HeaderShowAIPanels),
                            .Command = ContextMenuCommands.P_ShowAIPanels
                        })

                        grid.ContextMenu = cm

                        ' Registered as a routed handler, so OnGridContextMenuOpening runs
                        ' whenever a context menu opens within the grid.
                        grid.AddHandler(FrameworkElement.ContextMenuOpeningEvent, New RoutedEventHandler(AddressOf OnGridContextMenuOpening))
                        ' AttachRowHandlers runs for every row the grid creates, including rows
                        ' created later.
                        AddHandler grid.LoadingRow, AddressOf AttachRowHandlers
                        Dim text As FrameworkElementFactory = New FrameworkElementFactory(GetType(TextBox))
                        ' PropertyChanged pushes every keystroke into StrPanelHeight. The LostFocus
                        ' handler then reacts once the user leaves the cell.
                        text.SetBinding(TextBox.TextProperty, New Binding("StrPanelHeight") With {.Mode = BindingMode.TwoWay, .NotifyOnSourceUpdated = True, .NotifyOnTargetUpdated = True, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged})
                        text.AddHandler(UIElement.LostFocusEvent, New RoutedEventHandler(AddressOf OnPanelHeightTextChanged))
                        ' Each height cell's TextBox also reports gaining focus to
                        ' PanelTextBoxGotFocus.
                        text.AddHandler(UIElement.GotFocusEvent, New RoutedEventHandler(AddressOf PanelTextBoxGotFocus))
                        Pat_Enums.GetUnit("PH", AppGlobals.ViewModel.UnitSystem, False)
                        Dim hStyle As Style = FindResource("DataGridHeaderStyle")
                        ' Height column: a template column whose cells are the TextBox built
                        ' above. Sorting is turned off here, as it is for the other panel columns.
                        grid.Columns.Add(New DataGridTemplateColumn() With {.Header = "Height", .Width = 70, .HeaderStyle = hStyle, .CanUserSort = False,
                                                                            .CellTemplate = New DataTemplate() With {.VisualTree = text}})

                        ' Panel type column: every grid's combo lists the view model's
                        ' BodyPanelNamesList, and the chosen item is written straight back to the
                        ' panel's PanelType.
                        Dim comboPGridName As FrameworkElementFactory = New FrameworkElementFactory(GetType(ComboBox))
                        comboPGridName.SetValue(ItemsControl.ItemsSourceProperty, AppGlobals.ViewModel.BodyPanelNamesList)
                        comboPGridName.SetBinding(Selector.SelectedItemProperty, New Binding("PanelType") With {.Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged})
                        comboPGridName.AddHandler(Selector.SelectionChangedEvent, New SelectionChangedEventHandler(AddressOf OnPanelTypeSelectionChanged))
                        grid.Columns.Add(New DataGridTemplateColumn() With {.Header = GetMsg(HeaderPanelName), .Width = 160, .CanUserSort = False,
                                                                            .CellTemplate = New DataTemplate() With {.VisualTree = comboPGridName}})

                        ' Wind load column: the combo's items come from CmbWindLoad, and the
                        ' selected item is bound two-way to the panel's WindLoadLevel.
                        Dim comboWL As FrameworkElementFactory = New FrameworkElementFactory(GetType(ComboBox))
                        comboWL.SetValue(ItemsControl.ItemsSourceProperty, AppGlobals.ViewModel.CmbWindLoad)
                        comboWL.SetBinding(Selector.SelectedItemProperty, New Binding("WindLoadLevel") With {.Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged})
                        ' The template also sets SelectedIndex to -1, meaning no item is selected,
                        ' alongside the SelectedItem binding.
                        comboWL.SetValue(Selector.SelectedIndexProperty, -1)
                        comboWL.AddHandler(Selector.SelectionChangedEvent, New SelectionChangedEventHandler(AddressOf cmbWindLoad_SelectionChanged))
                        comboWL.AddHandler(UIElement.GotFocusEvent, New RoutedEventHandler(AddressOf CmbWindLoad_GotFocus))
                        grid.Columns.Add(New DataGridTemplateColumn() With {.Header = GetMsg(HeaderWindLoad), .Width = 120, .CanUserSort = False,
                                                                            .CellTemplate = New DataTemplate() With {.VisualTree = comboWL}})

                        ' A button for each panel row, with background and foreground bound to the
                        ' panel's ButtonColor and ButtonForeGroundColor. Clicks go to
                        ' PanelButtonClick.
                        Dim btn As FrameworkElementFactory = New FrameworkElementFactory(GetType(Button))
                        btn.SetBinding(Control.BackgroundProperty, New Binding("ButtonColor"))
                        btn.SetBinding(Control.ForegroundProperty, New Binding("ButtonForeGroundColor"))

                        Dim tb1 As FrameworkElementFactory = New FrameworkElementFactory(GetType(TextBlock))
                        tb1.SetValue(TextBlock.TextProperty, GetMsg("cmnShowPanels_Header"))
                        btn.AppendChild(tb1)

                        btn.AddHandler(Primitives.ButtonBase.ClickEvent, New RoutedEventHandler(AddressOf PanelButtonClick))

                        ' The column header style is based on the grid's default header style and
                        ' only adds a tooltip. If no default style is found, the new style simply
                        ' has no base.
                        Dim headerStyle2 = TryCast(grid.FindResource(GetType(DataGridColumnHeader)), Style)
                        Dim newStyle As New Style(GetType(DataGridColumnHeader), headerStyle2)
                        newStyle.Setters.Add(New Setter(FrameworkElement.ToolTipProperty, GetMsg(HeaderShowAIPanels)))

                        grid.Columns.Add(New DataGridTemplateColumn() With {.Header = GetMsg(HeaderPColumn), .Width = 50, .CanUserSort = False, .HeaderStyle = newStyle,
                        .CellTemplate = New DataTemplate() With {.VisualTree = btn}})

                        ' The header label joins two resource strings around the slope number, so
                        ' each expander names its slope.
                        Dim lbl = New Label() With {
                            .Content = GetMsg("LblSlope") & CStr(i) & GetMsg("LblPanelList"),
                            .FontWeight = FontWeights.Bold,
                            .Foreground = Brushes.DarkSlateGray,
                            .Margin = New Thickness(5)
                        }

                        ' The expander wraps the grid. Because each one is appended in slope
                        ' order, child i of PanelStackContainer belongs to slope i, which the
                        ' removal loop below relies on.
                        Dim exp = New Expander() With {
                            .Header = lbl,
                            .Content = grid,
                            .HorizontalContentAlignment = HorizontalAlignment.Stretch,
                            .Margin = New Thickness(5, 10, 5, 5)
                        }
                        HeaderedControlHelper.SetHeaderBackground(exp, Brushes.WhiteSmoke)
                        HeaderedControlHelper.SetHeaderForeground(exp, Brushes.DarkSlateGray)
                        ' The expander is bound to the slope object itself, because the expander
                        ' has no DataContext pointing at the slope. Its open/closed state is kept
                        ' in the slope's ArePanelsExpanded property.
                        exp.SetBinding(Expander.IsExpandedProperty, New Binding(Resources2.ResourceStrings.ExpandedBindingPath()) With {.Source = AppGlobals.ViewModel.SlopesList(i - 1), .Mode = BindingMode.TwoWay, .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged})

                        PanelStackContainer.Children.Add(exp)
                    Next
                ElseIf (AppGlobals.ViewModel.SlopesList.Count > AppGlobals.ViewModel.nSlopes) Then
                    ' The count is read from a snapshot taken before any removal, so the loop
                    ' bounds stay fixed while SlopesList shrinks.
                    Dim tempColl As ObservableCollection(Of MainViewModel.SlopeGrid) = New ObservableCollection(Of MainViewModel.SlopeGrid)(AppGlobals.ViewModel.SlopesList)
                    ' Slopes are removed from the end down to the new count. For example, 5 slopes
                    ' reduced to 3 removes indices 4 and 3, together with their expanders at the
                    ' same indices.
                    For i As Integer = tempColl.Count - 1 To AppGlobals.ViewModel.nSlopes Step -1
                        AppGlobals.ViewModel.SlopesList.RemoveAt(i)
                        PanelStackContainer.Children.RemoveAt(i)
                    Next
                    ' After shrinking, the last panel of the new last slope has its WindLoadLevel
                    ' reset to 0 unless its type is "Standard".
                    If (AppGlobals.ViewModel.SlopesList.Any()) Then
                        If AppGlobals.ViewModel.SlopesList.Last.PanelsList.Any() Then
                            If Not AppGlobals.ViewModel.SlopesList.Last.PanelsList.Last.PanelType = "Standard" Then AppGlobals.ViewModel.SlopesList.Last.PanelsList.Last.WindLoadLevel = 0
                        End If
                    End If
                End If

                ' The tower is only redrawn when at least one slope remains.
                If (AppGlobals.ViewModel.nSlopes > 0) Then RebuildTowerGeometry()
            End If
        Else
            AppGlobals.LoggerFor("MainWindow").Debug("TxtSlopes_LostFocus : Empty")
            ' Without the slope grid no lists are touched and the count box is reset to 0.
            TxtSlopes.Value = 0
        End If
        BlockHandlers = False
    End Sub
    ''' <summary>
    ''' Makes Return/Enter move focus to the next element, so data entry goes on across the
    ''' controls.
    ''' </summary>
    Private Sub GridSlopes_PreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Dim currentElement = TryCast(e.OriginalSource, UIElement)
        If (currentElement IsNot Nothing AndAlso e.Key = Key.Return) Or e.Key = Key.Enter Then
            ' Marking the key handled stops the grid's own Enter handling, and focus moves on as
            ' Tab would.
            e.Handled = True
            currentElement.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next))
        End If
    End Sub
    ''' <summary>
    ''' After a committed cell edit, copies values that must match across slopes, updates the panel
    ''' stack for height or panel count changes, and redraws the tower when the row's dimensions are
    ''' all non-negative.
    ''' </summary>
    Private Sub GridSlopes_CellEditEnding(ByVal sender As Object, ByVal e As DataGridCellEditEndingEventArgs)
        ' Cancelled edits are ignored. A committed edit marks the document unsaved before the
        ' column is even inspected.
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Or e.EditAction <> DataGridEditAction.Commit Then Return
        AppGlobals.ViewModel.IsSaveChanges = False
        Dim dataGridBoundColumn = TryCast(e.Column, DataGridBoundColumn)
        ' Template columns are not DataGridBoundColumn, so edits in them stop here.
        If dataGridBoundColumn Is Nothing Then Return
        ' The binding path tells which column was edited. BottomWebThickness, TopWebThickness,
        ' TopWebLength, Height and PanelCount are the paths handled below.
        Dim columnBinding As String = TryCast(dataGridBoundColumn.Binding, Binding).Path.Path
        ' The row index is used directly as the index into SlopesList.
        Dim rowIndex As Integer = e.Row.GetIndex()
        ' On a square tower a thickness edit is mirrored into the matching length.
        If (AppGlobals.ViewModel.TowerShape = TowShape.Square) Then
            If (columnBinding = "BottomWebThickness") Then
                AppGlobals.ViewModel.SlopesList(rowIndex).BottomWebLength = AppGlobals.ViewModel.SlopesList(rowIndex).BottomWebThickness
            ElseIf (columnBinding = "TopWebThickness") Then
                AppGlobals.ViewModel.SlopesList(rowIndex).TopWebLength = AppGlobals.ViewModel.SlopesList(rowIndex).TopWebThickness
            End If
        End If
        If (columnBinding = "TopWebThickness") Then ' Updating the End of slope WT to start of next slope Bottom WT
            ' The last slope has no next slope to update. Example: top web thickness 12 on row 0
            ' sets row 1's bottom web thickness to 12, and also its bottom web length on a square
            ' tower.
            If rowIndex < AppGlobals.ViewModel.SlopesList.Count - 1 Then
                AppGlobals.ViewModel.SlopesList(rowIndex + 1).BottomWebThickness = AppGlobals.ViewModel.SlopesList(rowIndex).TopWebThickness
                If (AppGlobals.ViewModel.TowerShape = TowShape.Square) Then
                    AppGlobals.ViewModel.SlopesList(rowIndex + 1).BottomWebLength = AppGlobals.ViewModel.SlopesList(rowIndex).TopWebThickness
                End If
            End If
        ElseIf (columnBinding = "TopWebLength") Then
            If rowIndex < AppGlobals.ViewModel.SlopesList.Count - 1 Then
                AppGlobals.ViewModel.SlopesList(rowIndex + 1).BottomWebLength = AppGlobals.ViewModel.SlopesList(rowIndex).TopWebLength
            End If
        ElseIf (columnBinding = "Height") Then
            AppGlobals.ViewModel.SlopesList(rowIndex).Height = AppGlobals.ViewModel.SlopesList(rowIndex).Height
            ' For a height edit the panel stack is updated with 0 as the count argument.
            UpdatePanelStack(columnBinding, rowIndex, 0)
        ElseIf (columnBinding = "PanelCount") Then
            ' PCount holds the previously accepted panel count. Lowering PanelCount below it asks
            ' for confirmation with both numbers.
            If AppGlobals.ViewModel.SlopesList(rowIndex).PanelCount < AppGlobals.ViewModel.SlopesList(rowIndex).PCount Then
                If (MsgBox(GetMsg("M_PANELCOUNT_DECREASE1") & AppGlobals.ViewModel.SlopesList(rowIndex).PCount &
                    GetMsg("M_PANELCOUNT_DECREASE2") & AppGlobals.ViewModel.SlopesList(rowIndex).PanelCount &
                    GetMsg("M_PANELCOUNT_DECREASE3"), vbYesNo + vbQuestion, GetMsg("TOOL_NAME")) = vbNo) Then
                    ' Answering No restores the old count and returns before the panel stack or
                    ' the geometry is touched.
                    AppGlobals.ViewModel.SlopesList(rowIndex).PanelCount = AppGlobals.ViewModel.SlopesList(rowIndex).PCount
                    Return
                End If
            End If
            ' The new count becomes the accepted one before the panel stack is resized to it.
            AppGlobals.ViewModel.SlopesList(rowIndex).PCount = AppGlobals.ViewModel.SlopesList(rowIndex).PanelCount
            UpdatePanelStack(columnBinding, rowIndex, AppGlobals.ViewModel.SlopesList(rowIndex).PanelCount)
        End If
        ' The redraw is skipped while any of the row's five dimensions is negative.
        If AppGlobals.ViewModel.SlopesList(rowIndex).BottomWebThickness >= 0 And AppGlobals.ViewModel.SlopesList(rowIndex).BottomWebLength >= 0 And AppGlobals.ViewModel.SlopesList(rowIndex).TopWebThickness >= 0 And AppGlobals.ViewModel.SlopesList(rowIndex).TopWebLength >= 0 And AppGlobals.ViewModel.SlopesList(rowIndex).Height >= 0 Then
            RebuildTowerGeometry()
        End If
    End Sub
    ''' <summary>
    ''' Applies a new extension-slope count. It refuses to remove extension slopes that are still in
    ''' use, keeps the names list in step, applies the auto-slope option to the first extension
    ''' slope and redraws.
    ''' </summary>
    Private Sub TxtExtnSlopes_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Return
        Dim enteredValue As Integer
        ' The count source is chosen as in the slope count handler: Value for file opening or text
        ' input, Tag for the spinner route, otherwise nothing is done.
        If (IsOpeningFile Or TypeOf e.OriginalSource Is TextBox) Then
            enteredValue = TxtExtnSlopes.Value
        ElseIf (NumericUpDownRoute = True) Then
            enteredValue = TxtExtnSlopes.Tag
            NumericUpDownRoute = False
        Else
            Return
        End If
        If AppGlobals.ViewModel.nESlopes <> enteredValue Then AppGlobals.ViewModel.IsSaveChanges = False
        If Not GridExtnSlopes Is Nothing Then

            If (AppGlobals.ViewModel.nESlopes > enteredValue) Then

                ' On Yes, the slopes to be removed are checked from the last one down to the new
                ' count. The first one found with a UsingFlag above 0 stops the removal and is
                ' reported with its ID and that flag value.
                If (ShowYesNoPrompt(GetMsg("QTY_of_ESLOPES_DECREASE"), AppGlobals.ViewModel.nESlopes, enteredValue) = MsgBoxResult.Yes) Then
                    Dim isExtnSlForOthers As Boolean = False
                    For j = AppGlobals.ViewModel.ExtnSlopesList.Count - 1 To enteredValue Step -1
                        If AppGlobals.ViewModel.ExtnSlopesList(j).UsingFlag > 0 Then
                            MsgBox(AppGlobals.ViewModel.ExtnSlopesList(j).ID & GetMsg("bCannotDeleted1") & AppGlobals.ViewModel.ExtnSlopesList(j).UsingFlag &
                                   GetMsg("bCannotDeleted2"), MsgBoxStyle.Exclamation, GetMsg("bErrorName"))
                            isExtnSlForOthers = True
                            Exit For
                        End If
                    Next
                    ' A blocked or declined decrease puts the control back and returns with the
                    ' lists unchanged.
                    If (isExtnSlForOthers) Then
                        If (TypeOf e.OriginalSource Is TextBox) Then
                            TxtExtnSlopes.Value = AppGlobals.ViewModel.nESlopes

                        ElseIf (TypeOf e.OriginalSource Is NumericUpDown) Then
                            TxtExtnSlopes.Value = AppGlobals.ViewModel.nESlopes + 1
                        End If
                        Return
                    End If
                Else
                    If (TypeOf e.OriginalSource Is TextBox) Then
                        TxtExtnSlopes.Value = AppGlobals.ViewModel.nESlopes

                    ElseIf (TypeOf e.OriginalSource Is NumericUpDown) Then
                        TxtExtnSlopes.Value = AppGlobals.ViewModel.nESlopes + 1
                    End If
                    Return
                End If
            End If
            AppGlobals.ViewModel.nESlopes = enteredValue
            If (AppGlobals.ViewModel.ExtnSlopesList.Count < AppGlobals.ViewModel.nESlopes) Then
                ' New extension slopes after the first get 1 in all five inputs, and a matching
                ' name is added so ExtnSlopeNamesList stays index-aligned with ExtnSlopesList.
                For i As Integer = AppGlobals.ViewModel.ExtnSlopesList.Count + 1 To AppGlobals.ViewModel.nESlopes
                    AppGlobals.ViewModel.ExtnSlopesList.Add(New MainViewModel.SlopeGrid("ESlope " + CStr(i)))
                    If (i > 1) Then
                        AppGlobals.ViewModel.ExtnSlopesList(i - 1).BwtText = 1
                        AppGlobals.ViewModel.ExtnSlopesList(i - 1).BwlText = 1
                        AppGlobals.ViewModel.ExtnSlopesList(i - 1).TwtText = 1
                        AppGlobals.ViewModel.ExtnSlopesList(i - 1).TwlText = 1
                        AppGlobals.ViewModel.ExtnSlopesList(i - 1).seHeight = 1
                    End If
                    AppGlobals.ViewModel.ExtnSlopeNamesList.Add("ESlope " + CStr(i))
                Next
            ElseIf (AppGlobals.ViewModel.ExtnSlopesList.Count > AppGlobals.ViewModel.nESlopes) Then
                Dim tempCol As ObservableCollection(Of MainViewModel.SlopeGrid) = New ObservableCollection(Of MainViewModel.SlopeGrid)(AppGlobals.ViewModel.ExtnSlopesList)
                ' Removes from the end down to the new count, taking the same index out of both
                ' lists so they stay aligned.
                For i As Integer = tempCol.Count - 1 To AppGlobals.ViewModel.nESlopes Step -1
                    AppGlobals.ViewModel.ExtnSlopesList.RemoveAt(i)
                    AppGlobals.ViewModel.ExtnSlopeNamesList.RemoveAt(i)
                Next
            End If

            If AppGlobals.ViewModel.ExtnSlopesList.Any Then
                ' With auto-slope checked, all five inputs of the first extension slope are set to
                ' SameAsSlopes. Unchecked, only the inputs that still hold SameAsSlopes are reset
                ' to 0, and typed values are left alone.
                If (ChkAutoSlope.IsChecked) Then

                    AppGlobals.ViewModel.ExtnSlopesList(0).BwtText = SameAsSlopes
                    AppGlobals.ViewModel.ExtnSlopesList(0).BwlText = SameAsSlopes
                    AppGlobals.ViewModel.ExtnSlopesList(0).TwtText = SameAsSlopes
                    AppGlobals.ViewModel.ExtnSlopesList(0).TwlText = SameAsSlopes
                    AppGlobals.ViewModel.ExtnSlopesList(0).seHeight = SameAsSlopes

                Else
                    If AppGlobals.ViewModel.ExtnSlopesList(0).BwtText = SameAsSlopes Then AppGlobals.ViewModel.ExtnSlopesList(0).BwtText = 0
                    If AppGlobals.ViewModel.ExtnSlopesList(0).BwlText = SameAsSlopes Then AppGlobals.ViewModel.ExtnSlopesList(0).BwlText = 0
                    If AppGlobals.ViewModel.ExtnSlopesList(0).TwtText = SameAsSlopes Then AppGlobals.ViewModel.ExtnSlopesList(0).TwtText = 0
                    If AppGlobals.ViewModel.ExtnSlopesList(0).TwlText = SameAsSlopes Then AppGlobals.ViewModel.ExtnSlopesList(0).TwlText = 0
                    If AppGlobals.ViewModel.ExtnSlopesList(0).seHeight = SameAsSlopes Then AppGlobals.ViewModel.ExtnSlopesList(0).seHeight = 0

                End If
            End If
            ' Unlike the slope count handler, the redraw happens here even when the count is 0.
            RebuildTowerGeometry()
        Else
            ' Without the extension grid no lists are touched and the count box is reset to 0.
            TxtExtnSlopes.Value = 0
        End If
    End Sub


End Class
End Namespace
