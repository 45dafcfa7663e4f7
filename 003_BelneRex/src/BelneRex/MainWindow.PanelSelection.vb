' Responds to a panel type being chosen in the per-slope panel grids of the main window. When a
' panel is set to the fixed type, its height, wind load level and start cells are disabled in the
' on-screen grid, and the matching panel values in the shared view model are reset. Nothing
' happens while BlockHandlers is set or no view model exists. Grids are found by name inside the
' expanders of PanelStackContainer, so their naming must follow the slope numbering used here.
Imports Serilog
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports AlreTor
Imports Fluent
Imports MemberTopology

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Local Variables"
#End Region

#Region "PanelSelected"
#If False Then
    ' Left out of the build with ApplyPanelPositions (MainWindow.CrossArmsUI.vb): nothing wires this handler and
    ' ArmConductorClearance is defined nowhere (see the README).
    Private Sub PanelsGrid_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Return
        AppGlobals.ViewModel.IsSaveChanges = False

        ' The panel is looked up by the SlopeSelected and PanelSelected indices, so both must
        ' already point at an existing slope and panel.
        Dim selectedItem = AppGlobals.ViewModel.SlopesList.Item(SlopeSelected).PanelsList.Item(PanelSelected)
        If selectedItem Is Nothing Then Return
        ApplyPanelPositions(selectedItem)
    End Sub
#End If

    Private Sub Item_Selected(sender As Object, e As Windows.RoutedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Return
        Dim CB As System.Windows.Controls.ComboBox = TryCast(sender, System.Windows.Controls.ComboBox)
        ' The combo box's data context is the row item, and its Location ties the row back to a
        ' slope and a panel.
        Dim PGrid = TryCast(CB.DataContext, MainViewModel.PanelGrid)

        If CB IsNot Nothing And PGrid IsNot Nothing Then
            ' Location holds a 1-based slope number and panel number joined by the separator. If
            ' the parts are "2" and "3", SlopeNo becomes 1 and PanelNo becomes 2, which index the
            ' zero-based lists.
            Dim SlopeNo As Integer = CInt(Split(PGrid.Location, Resources2.ResourceStrings.LocationSeparator())(0) - 1)
            Dim PanelNo As Integer = CInt(Split(PGrid.Location, Resources2.ResourceStrings.LocationSeparator())(1) - 1)

            Dim selectedcombo = AppGlobals.ViewModel.SlopesList.Item(SlopeNo).PanelsList.Item(PanelNo)

            If CType(selectedcombo, PanelsInfo).PanelType = Resources2.ResourceStrings.FixedPanelType() Then

                For Each child As UIElement In Me.PanelStackContainer.Children

                    Dim exp As Controls.Expander = TryCast(child, Controls.Expander)
                    If exp Is Nothing Then Continue For

                    Dim visualgrid = TryCast(exp.Content, DataGrid)

                    If visualgrid IsNot Nothing Then
                        ' Grids are named with the prefix plus the 1-based slope number, which is
                        ' why SlopeNo + 1 is used here.
                        If visualgrid.Name = Resources2.ResourceStrings.SlopeGridPrefix() & (SlopeNo + 1).ToString() Then

                            ' The row is fetched by the panel's index, so this relies on the grid
                            ' rows following the order of PanelsList.
                            Dim row = TryCast(visualgrid.ItemContainerGenerator.ContainerFromIndex(PanelNo), DataGridRow)

                            Dim celladdress = TryCast(visualgrid.Columns(0).GetCellContent(row).Parent, DataGridCell)
                            celladdress.IsEnabled = False

                            selectedcombo.StrPanelHeight = Resources2.ResourceStrings.NoPanelHeightText()
                            selectedcombo.PanelHeight = 0

                            Dim cellwindlevel = TryCast(visualgrid.Columns(2).GetCellContent(row).Parent, DataGridCell)
                            cellwindlevel.IsEnabled = False

                            selectedcombo.WindLoadLevel = Resources2.ResourceStrings.DefaultWindLoadLevel()

                            Dim cellpanelstart = TryCast(visualgrid.Columns(3).GetCellContent(row).Parent, DataGridCell)
                            cellpanelstart.IsEnabled = False

                            ' When the first panel of the first slope is fixed, the next panel
                            ' gets the first-panel wind load level. The count check stops this
                            ' from indexing past a list that holds only one panel.
                            If SlopeNo = 0 And PanelNo = 0 Then
                                If AppGlobals.ViewModel.SlopesList(SlopeNo).PanelsList.Count > 1 Then
                                    AppGlobals.ViewModel.SlopesList(SlopeNo).PanelsList(PanelNo + 1).WindLoadLevel = Resources2.ResourceStrings.FirstPanelWindLoadLevel()
                                End If
                            End If

                            ' Once the slope's grid has been handled, the remaining expanders are
                            ' not searched.
                            Exit For
                        End If

                    End If
                Next

            End If

            selectedcombo = Nothing

        End If

    End Sub

#End Region

End Class

End Namespace
