' Handles the right-click commands and related events for the tower's panel grids: copying, moving
' a panel into a buffer, pasting, inserting and removing panels in a slope's list, showing a
' flyout of 3D panel previews, and resizing the extension-panel list. The command handlers read
' the selected PanelGrid from the event's source DataGrid, find its slope from the first field of
' its Location, and edit AppGlobals.ViewModel directly. AppGlobals.ViewModel.cbPCopyGrid is the
' shared buffer: the copy handlers fill it, the paste handler clones from it, and CanPastePanel
' enables pasting once it holds an ID above zero. After an edit, the handlers mark the model
' unsaved and renumber IDs and Locations; PastePanel, PastePanelWithConfirm and RemovePanel also
' rebuild the tower geometry. BlockHandlers is raised while the extension count changes, so the
' update handler exits early.
Imports System.ComponentModel
Imports System.Linq.Expressions
Imports System.Collections.ObjectModel
Imports Fluent
Imports MahApps.Metro.Controls
Imports System.Windows.Threading
Imports AlreTor
Imports BelneRex.Utilities
Imports System.Web.Script.Serialization
Imports MahApps.Metro.Actions
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Input
Imports TopMenuWIP_C_
Imports System.Windows.Markup
Imports HelixToolkit.Wpf.SharpDX
Imports MemberTopology
Imports BelneRex.MainViewModel

Namespace BelneRex
Partial Public Class MainWindow
    Inherits RibbonWindow

#Region "Context Menus"
    ''' <summary>
    ''' Focusing the grid makes the right-click act on it; with nothing selected, marking the event
    ''' handled stops the menu from opening.
    ''' </summary>
    Private Shared Sub OnGridContextMenuOpening(sender As Object, e As System.Windows.Controls.ContextMenuEventArgs)
        If TypeOf (sender) Is DataGrid Then
            Dim grid = TryCast(sender, DataGrid)
            grid.Focus()
            If grid.SelectedItem Is Nothing Then
                e.Handled = True
            End If
        End If
    End Sub
#End Region
#Region "Panel Slope Grid"
#Region "Panels Grid"
    ''' <summary>
    ''' Any failure here, including a clipboard error, is logged under StrLogSource and shown in a
    ''' critical message box instead of propagating.
    ''' </summary>
    Private Shared Sub CopyPanelPattern(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            Dim data = CType(CType(e.Source, DataGrid).SelectedItem, PanelGrid)
            If data IsNot Nothing Then
                System.Windows.Clipboard.SetText(data.PanelPattern)
            End If
        Catch ex As Exception
            AppGlobals.LoggerFor(My.Resources.StrLogSource).Error(ex, My.Resources.StrCopyError & ex.Message)
            MsgBox(My.Resources.StrCopyError, MsgBoxStyle.Critical, My.Resources.StrErrorTitle)
        End Try
    End Sub
    ''' <summary>
    ''' Copy is enabled only when a PanelGrid is selected and its pattern differs from the Str29
    ''' resource text, the pattern new extension panels are created with in TxtExtnPanels_LostFocus.
    ''' </summary>
    Private Shared Sub CanCopyPanel(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        Dim dataGrid = CType(e.Source, DataGrid)
        Dim data = CType(dataGrid.SelectedItem, PanelGrid)
        e.CanExecute = (data IsNot Nothing) AndAlso (data.PanelPattern <> My.Resources.Str29)
    End Sub
    ''' <summary>
    ''' Cross arms are kept only when the panel has one on either side and the user answers Yes;
    ''' otherwise Clone(False) is stored and both cross-arm flags are cleared, so the buffer carries
    ''' no cross arms.
    ''' </summary>
    Private Shared Sub CopyPanel(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim data = CType(CType(e.Source, DataGrid).SelectedItem, PanelGrid)
        If (data.WithLeftCrossArm Or data.WithRightCrossArm) AndAlso MsgBox(My.Resources.StrCopyCrossArms, MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
            AppGlobals.ViewModel.cbPCopyGrid = CType(data.Clone, PanelGrid)
        Else
            AppGlobals.ViewModel.cbPCopyGrid = data.Clone(False)
            AppGlobals.ViewModel.cbPCopyGrid.WithLeftCrossArm = False
            AppGlobals.ViewModel.cbPCopyGrid.WithRightCrossArm = False
        End If
    End Sub
    ''' <summary>
    ''' Acts as a cut: the selected panel is cloned into the copy buffer and its slot is replaced by
    ''' a blank PanelGrid.
    ''' </summary>
    Private Sub PastePanel(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim dataGrid = CType(e.Source, DataGrid)
        Dim selectedIndex = dataGrid.SelectedIndex
        ' The slope index is the first field of Location split on Coma, minus one; a first field
        ' of 3 gives row 2, the zero-based index into SlopesList.
        Dim row = CInt(Split(CType(dataGrid.SelectedItem, PanelGrid).Location, Coma)(0) - 1)
        AppGlobals.ViewModel.cbPCopyGrid = CType(CType(dataGrid.SelectedItem, PanelGrid).Clone, PanelGrid)
        FlyOutAdditionalInputs.IsOpen = False
        ' The blank panel's location is rebuilt from one-based numbers: row 2 and selectedIndex 4
        ' give slope 3, position 5.
        AppGlobals.ViewModel.SlopesList(row).PanelsList(selectedIndex) = New PanelGrid(CStr(row + 1) & Coma & CStr(selectedIndex + 1))
        AppGlobals.ViewModel.IsSaveChanges = False
        dataGrid.Items.Refresh()
        RebuildTowerGeometry()
    End Sub
    Private Shared Sub CanPastePanel(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = (AppGlobals.ViewModel.cbPCopyGrid.ID > 0)
    End Sub
    Private Sub PastePanelWithConfirm(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim dataGrid = CType(e.Source, DataGrid)
        Dim selectedIndex = dataGrid.SelectedIndex
        If selectedIndex = -1 Then Return
        Dim row = CInt(Split(CType(dataGrid.SelectedItem, PanelGrid).Location, Coma)(0) - 1)
        Dim thisVM = AppGlobals.ViewModel.SlopesList(row).PanelsList(selectedIndex)
        ' The empty first branch means the paste goes ahead silently only when the target has no
        ' height, still has the Str29 pattern, and shares no cross-arm side with the buffer. And
        ' binds tighter than Or, so the cross-arm test is (left and left) or (right and right).
        ' Any other case asks Str4 and stops on No.
        If Not (thisVM.PanelHeight > 0 Or thisVM.PanelPattern <> My.Resources.Str29) AndAlso
           Not (thisVM.WithLeftCrossArm And AppGlobals.ViewModel.cbPCopyGrid.WithLeftCrossArm Or thisVM.WithRightCrossArm And AppGlobals.ViewModel.cbPCopyGrid.WithRightCrossArm) Then
        Else
            If MsgBox(My.Resources.Str4, vbQuestion + vbYesNo) = MsgBoxResult.No Then Exit Sub
        End If
        Cursor = Cursors.Wait
        FlyOutAdditionalInputs.IsOpen = False
        ' A clone goes into the slot, so setting ID and Location below leaves the buffer as it was
        ' for later pastes; selectedIndex 0 on row 1 gives ID 1 and a location built from 2 and 1.
        AppGlobals.ViewModel.SlopesList(row).PanelsList(selectedIndex) = CType(AppGlobals.ViewModel.cbPCopyGrid.Clone, PanelGrid)
        AppGlobals.ViewModel.SlopesList(row).PanelsList(selectedIndex).ID = selectedIndex + 1
        AppGlobals.ViewModel.SlopesList(row).PanelsList(selectedIndex).Location = CStr(row + 1) & Coma & CStr(selectedIndex + 1)
        AppGlobals.ViewModel.IsSaveChanges = False
        dataGrid.Items.Refresh()
        RebuildTowerGeometry()
        UpdatePanelStack(My.Resources.L_UpdateSlopeHeader, row, 0)
        Cursor = Cursors.Arrow
    End Sub
    ''' <summary>
    ''' Selection is not checked here; OnGridContextMenuOpening keeps the menu closed when nothing
    ''' is selected.
    ''' </summary>
    Private Shared Sub CanRemovePanel(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = CType(e.Source, DataGrid).Items.Count > 0
    End Sub
    ''' <summary>
    ''' Inserts a blank panel before the selected one, bumps PanelCount and mirrors it into PCount,
    ''' then renumbers the panels that moved down.
    ''' </summary>
    Private Sub InsertPanel(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim dataGrid = CType(e.Source, DataGrid)
        Dim selectedIndex = dataGrid.SelectedIndex
        Dim row = CInt(Split(CType(dataGrid.SelectedItem, PanelGrid).Location, Coma)(0) - 1)
        AppGlobals.ViewModel.SlopesList(row).PanelsList.Insert(selectedIndex, New PanelGrid(CStr(row + 1) & Coma & CStr(selectedIndex + 1)))
        AppGlobals.ViewModel.SlopesList(row).PanelCount += 1
        AppGlobals.ViewModel.SlopesList(row).PCount = AppGlobals.ViewModel.SlopesList(row).PanelCount
        AppGlobals.ViewModel.IsSaveChanges = False
        Cursor = Cursors.Wait
        ' Inserting at index 2 into five panels makes PanelCount 6 and renumbers indices 3 to 5 as
        ' IDs 4 to 6; the inserted panel keeps the location given to its constructor.
        For index1 = selectedIndex + 1 To AppGlobals.ViewModel.SlopesList(row).PanelCount - 1
            AppGlobals.ViewModel.SlopesList(row).PanelsList(index1).ID = index1 + 1
            AppGlobals.ViewModel.SlopesList(row).PanelsList(index1).Location = CStr(row + 1) & Coma & CStr(index1 + 1)
        Next
        dataGrid.Items.Refresh()
        Cursor = Cursors.Arrow
    End Sub

    ''' <summary>
    ''' Removes the selected panel and closes the gap so IDs and Locations stay consecutive.
    ''' </summary>
    Private Sub RemovePanel(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim dataGrid = CType(e.Source, DataGrid)
        Dim selectedIndex = dataGrid.SelectedIndex
        Dim row = CInt(Split(CType(dataGrid.SelectedItem, PanelGrid).Location, Coma)(0) - 1)
        AppGlobals.ViewModel.SlopesList(row).PanelsList.RemoveAt(selectedIndex)
        AppGlobals.ViewModel.SlopesList(row).PanelCount -= 1
        AppGlobals.ViewModel.SlopesList(row).PCount = AppGlobals.ViewModel.SlopesList(row).PanelCount
        AppGlobals.ViewModel.IsSaveChanges = False
        ' Removing index 1 of four panels leaves three, and indices 1 and 2 become IDs 2 and 3;
        ' removing the last panel leaves the loop empty.
        For i1 = selectedIndex To AppGlobals.ViewModel.SlopesList(row).PanelCount - 1
            AppGlobals.ViewModel.SlopesList(row).PanelsList(i1).ID = i1 + 1
            AppGlobals.ViewModel.SlopesList(row).PanelsList(i1).Location = CStr(row + 1) & Coma & CStr(i1 + 1)
        Next

        RebuildTowerGeometry()
        UpdatePanelStack(My.Resources.L_UpdateSlopeHeader, row, 0)
    End Sub
#End Region
#Region "Panels AI UI"
    ''' <summary>
    ''' Opens the AI panels flyout for the selected panel and builds one preview per entry that
    ''' BuildPanelLines returns into AI_Panels.
    ''' </summary>
    Private Sub ShowAIPanelsFlyout(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        If Not FlyOutAIPanelsInput.IsOpen Then FlyOutAIPanelsInput.IsOpen = True
        Dim thisVM = CType(CType(e.Source, DataGrid).SelectedItem, PanelGrid)
        Dim rowIndex = 1
        Dim vPIx = 0
        TxtAIPanelID.Text = String.Format(My.Resources.Str73, thisVM.PanelID)
        AppGlobals.ViewModel.AI_Panels = BuildPanelLines(thisVM)

        ' This separator sits in column 1 of MainUIGrid from row 1, spanning 100 rows.
        Dim horizontalSeparator As New Separator With {.Margin = New Thickness(5, 10, 5, 5)}
        horizontalSeparator.SetValue(Grid.RowProperty, 1)
        horizontalSeparator.SetValue(Grid.RowSpanProperty, 100)
        horizontalSeparator.SetValue(Grid.ColumnProperty, 1)
        MainUIGrid.Children.Add(horizontalSeparator)
        ' Each entry takes three auto rows in column 2 of AIPanelsGrid: label, viewport,
        ' separator. rowIndex starts at 1, so the first entry uses rows 1 to 3 and the second rows
        ' 4 to 6.
        For Each apd In AppGlobals.ViewModel.AI_Panels
            ' Row Definitions
            AIPanelsGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            AIPanelsGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})
            AIPanelsGrid.RowDefinitions.Add(New RowDefinition With {.Height = GridLength.Auto})

            ' Elements
            Dim lblPanelName As New Label With {.Content = apd.PanelName, .Margin = New Thickness(5), .VerticalAlignment = VerticalAlignment.Center}
            Dim separator As New Separator With {.Margin = New Thickness(5, 10, 5, 5)}

            ' Viewport
            vPIx += 1
            ' Camera, effects manager and view-cube texture come from the entry, which is also the
            ' DataContext; zoom is off and the control ignores hit testing.
            Dim panelView As New Viewport3DX With {.Name = My.Resources.Str74 & vPIx, .Width = 300, .Height = 300, .DataContext = apd,
                .Camera = apd.Camera, .ViewCubeTexture = apd.ViewCubeTexture, .EffectsManager = apd.EffectsManager,
                .RotateAroundMouseDownPoint = True, .EnableMouseButtonHitTest = False, .FixedRotationPointEnabled = True,
                .BackgroundColor = Colors.White, .ModelUpDirection = New Media3D.Vector3D(0, 0, 1),
                .ShowCoordinateSystem = False, .ShowViewCube = True, .CameraRotationMode = CameraRotationMode.Turntable,
                .IsPanEnabled = True, .PanCursor = Cursors.ScrollAll, .IsZoomEnabled = False,
                .IsViewCubeEdgeClicksEnabled = True, .Focusable = True, .IsHitTestVisible = False,
                .EnableCursorPosition = True,
                .Cursor = Cursors.Hand}
            With panelView.Items
                .Add(New AmbientLight3D With {.Color = apd.AmbientLightColor})
                .Add(New LineGeometryModel3D With {.Geometry = apd.AI_PanelLines, .Smoothness = 5, .Thickness = 1, .Color = Colors.Black})
            End With
            ' Fits the camera to the line geometry, animating over 200 milliseconds.
            panelView.ZoomExtents(200)
            ' Inputs
            panelView.InputBindings.Add(New MouseBinding(ViewportCommands.Rotate, New MouseGesture(MouseAction.LeftClick, ModifierKeys.Shift)))
            panelView.InputBindings.Add(New KeyBinding With {.Command = ViewportCommands.BackView, .Key = Key.L})
            panelView.InputBindings.Add(New KeyBinding With {.Command = ViewportCommands.FrontView, .Key = Key.R})
            panelView.InputBindings.Add(New KeyBinding With {.Command = ViewportCommands.TopView, .Key = Key.U})
            panelView.InputBindings.Add(New KeyBinding With {.Command = ViewportCommands.BottomView, .Key = Key.D})
            panelView.InputBindings.Add(New KeyBinding With {.Command = ViewportCommands.LeftView, .Key = Key.F})
            panelView.InputBindings.Add(New KeyBinding With {.Command = ViewportCommands.RightView, .Key = Key.B})

            ' Add to grid
            lblPanelName.SetValue(Grid.RowProperty, rowIndex)
            rowIndex += 1
            lblPanelName.SetValue(Grid.ColumnProperty, 2)
            panelView.SetValue(Grid.RowProperty, rowIndex)
            rowIndex += 1
            panelView.SetValue(Grid.ColumnProperty, 2)
            separator.SetValue(Grid.RowProperty, rowIndex)
            rowIndex += 1
            separator.SetValue(Grid.ColumnProperty, 2)
            AIPanelsGrid.Children.Add(lblPanelName)
            AIPanelsGrid.Children.Add(panelView)
            AIPanelsGrid.Children.Add(separator)
        Next
    End Sub

#End Region
#End Region

#Region "Elements ViewModel"
    ''' <summary>
    ''' Exits while BlockHandlers is set or before the view model exists; otherwise rebuilds only
    ''' when at least one slope and one tower combination exist and no file is loading.
    ''' </summary>
    Private Sub RefreshExtensions_On_Update(sender As Object, e As DataTransferEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub
        If (AppGlobals.ViewModel.SlopesList.Any) And (AppGlobals.ViewModel.TowCombsList.Any) And Not IsOpeningFile Then RebuildGeometry(True)
    End Sub
    ''' <summary>
    ''' Same readiness test without the BlockHandlers check; when not ready it reports unsupported
    ''' leg combinations instead.
    ''' </summary>
    Private Sub RefreshExtensionsIfReady()
        If AppGlobals.ViewModel.SlopesList.Any AndAlso AppGlobals.ViewModel.TowCombsList.Any AndAlso Not IsOpeningFile Then
            RebuildGeometry(True)
        Else
            ReportUnsupportedLegCombs()
        End If
    End Sub
    Private Sub TxtExtnPanels_LostFocus(sender As Object, e As RoutedEventArgs)
        Dim nExtnPnsl As Integer
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub
        ' The count comes from Value while a file loads or when the text box lost focus, or from
        ' Tag when NumericUpDownRoute is set; that flag is cleared so it applies once. Any other
        ' focus change is ignored.
        If IsOpeningFile Or TypeOf e.OriginalSource Is System.Windows.Controls.TextBox Then
            nExtnPnsl = CInt(TxtExtnPanels.Value)
        ElseIf NumericUpDownRoute Then
            nExtnPnsl = CInt(TxtExtnPanels.Tag)
            NumericUpDownRoute = False
        Else
            Exit Sub
        End If
        If CInt(AppGlobals.ViewModel.nEPanels) <> nExtnPnsl Then AppGlobals.ViewModel.IsSaveChanges = False
        If Not ExtnPanelsGrid Is Nothing Then
            ' Other handlers exit early while BlockHandlers is up; each exit below lowers it
            ' again.
            If Not IsOpeningFile Then BlockHandlers = True
            If CInt(AppGlobals.ViewModel.nEPanels) > nExtnPnsl Then
                If ShowYesNoPrompt(My.Resources.Str36, AppGlobals.ViewModel.nEPanels, nExtnPnsl) = MsgBoxResult.Yes Then
                    Dim PanelsInUse As Boolean = False
                    ' Scans from the last panel down to index nExtnPnsl, the first one dropped;
                    ' the first panel with UsingFlag above zero is reported with its code and use
                    ' count and stops the reduction. Cutting 5 panels to 3 checks indices 4 and 3.
                    For i1 = AppGlobals.ViewModel.ExtnPanelsList.Count - 1 To nExtnPnsl Step -1
                        If AppGlobals.ViewModel.ExtnPanelsList(i1).UsingFlag > 0 Then
                            MsgBox(AppGlobals.ViewModel.ExtnPanelsList(i1).PanelPattern & My.Resources.Str37 & AppGlobals.ViewModel.ExtnPanelsList(i1).ExtnPanelCode & My.Resources.Str38 & CStr(AppGlobals.ViewModel.ExtnPanelsList(i1).UsingFlag) & My.Resources.Str39, MsgBoxStyle.Exclamation, My.Resources.Str40)
                            PanelsInUse = True
                            Exit For
                        End If
                    Next
                    If Not PanelsInUse Then
                        ' Only a confirmed reduction with no panel in use reaches ChangeValue; a
                        ' No answer or a panel in use falls through to restore the control.
                        GoTo ChangeValue
                    End If
                End If
                ' Restores the control: nEPanels for the text box, nEPanels + 1 for the up-down
                ' control.
                If TypeOf e.OriginalSource Is System.Windows.Controls.TextBox Then TxtExtnPanels.Value = CDbl(AppGlobals.ViewModel.nEPanels)
                If TypeOf e.OriginalSource Is NumericUpDown Then TxtExtnPanels.Value = CDbl(AppGlobals.ViewModel.nEPanels + 1)
                BlockHandlers = False
                Exit Sub
ChangeValue:
            End If
            AppGlobals.ViewModel.nEPanels = nExtnPnsl
            ' The list grows with new Str29 panels or is trimmed from the end to match nEPanels;
            ' only trimming rebuilds the tower geometry.
            If CInt(AppGlobals.ViewModel.ExtnPanelsList.Count) < CInt(AppGlobals.ViewModel.nEPanels) Then
                For i1 = AppGlobals.ViewModel.ExtnPanelsList.Count + 1 To CInt(AppGlobals.ViewModel.nEPanels)
                    AppGlobals.ViewModel.ExtnPanelsList.Add(New PanelGrid(My.Resources.Str29))
                Next
            ElseIf CInt(AppGlobals.ViewModel.ExtnPanelsList.Count) > CInt(AppGlobals.ViewModel.nEPanels) Then
                ' tmpList only fixes the starting count; removing from the end keeps the remaining
                ' indices valid.
                Dim tmpList = New ObservableCollection(Of PanelGrid)(AppGlobals.ViewModel.ExtnPanelsList)
                For i1 = tmpList.Count - 1 To CInt(AppGlobals.ViewModel.nEPanels) Step -1
                    AppGlobals.ViewModel.ExtnPanelsList.RemoveAt(i1)
                Next
                RebuildTowerGeometry()
            End If
        Else
            ' Without the grid, the control is reset to zero and nEPanels is left unchanged.
            TxtExtnPanels.Value = 0
        End If
        ' Code lists are rebuilt on every path that reaches here, including the zero reset.
        RebuildCodeLists()
        BlockHandlers = False
    End Sub
#End Region
End Class
End Namespace
