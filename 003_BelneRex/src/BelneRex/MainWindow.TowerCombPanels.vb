' Handlers for deleting a whole tower combination, resizing the panel rows of the selected
' combination, and editing a row's slope, panel and wind-load combo boxes. Each row refers to an
' extension slope by ID and to either a leg combination or an extension panel by code. Every path
' keeps the UsingFlag counters of those entries equal to the number of rows that refer to them: a
' counter drops when a reference goes away and rises when one is added. TowCombsList, the ribbon
' drop-down items and TowCombSelectedID are matched by position, so a deletion renumbers IDs,
' names and tags from the removed index onward. Most handlers exit while BlockHandlers is set or
' before the view model exists, and most edits clear IsSaveChanges.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports MemberTopology

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow


#Region "TowerCombinations Datagrid Delete Related - Special to here"

    '!!+++++++++++++++++++++++++++++++++++++++++++++++++

    ' Adds delta to the usage count of the extension slope with this ID. A blank or unknown ID
    ' changes nothing.
    Private Sub ChangeSlopeUsage(slopeID As String, delta As Integer)
        If slopeID = IGlobal.BlankString Then Exit Sub
        ' FirstOrDefault takes the first slope whose ID matches, so if IDs repeat, only that first
        ' entry's counter moves.
        Dim founds = (From s As MainViewModel.SlopeGrid In AppGlobals.ViewModel.ExtnSlopesList
                      Where s.ID = slopeID).FirstOrDefault
        If Not IsNothing(founds) Then founds.UsingFlag += delta
    End Sub

    Private Sub cmnTowCombDelete_Executed(sender As Object, e As Windows.Input.ExecutedRoutedEventArgs)

        ' Deletes the combination at the grid's selected index, which also indexes TowCombsList
        ' and the ribbon items. The row references are released first because they are read from
        ' the combination that is about to be removed.
        FlyOutTowCombInputs.IsOpen = False
        Dim idx As Integer = GridTowerComb.SelectedIndex
        For Each _tcp As MainViewModel.TowCombPanelsGrid In AppGlobals.ViewModel.TowCombsList(idx).TowCPanelsList
            ChangeSlopeUsage(_tcp.TowSlope, -1)
            ' InStr returns a position, and any nonzero position counts as True. A panel code that
            ' contains TowerString names a leg combination by LegCode. Any other non-blank code
            ' names an extension panel.
            If InStr(_tcp.TowPanel, IGlobal.TowerString, CompareMethod.Binary) Then
                Dim foundlc = (From lc As MainViewModel.LegCombGrid In AppGlobals.ViewModel.LegCombsList
                               Where lc.LegCode = _tcp.TowPanel).FirstOrDefault
                If Not IsNothing(foundlc) Then foundlc.UsingFlag -= 1
            ElseIf _tcp.TowPanel <> IGlobal.BlankString Then
                Dim foundp As MainViewModel.PanelGrid = (From p As MainViewModel.PanelGrid In AppGlobals.ViewModel.ExtnPanelsList
                                                         Where p.ExtnPanelCode = _tcp.TowPanel).FirstOrDefault
                If Not IsNothing(foundp) Then foundp.UsingFlag -= 1
            End If
        Next


        ' The view-model list and the ribbon items are removed at the same index so that their
        ' positions stay matched.
        AppGlobals.ViewModel.TowCombsList.RemoveAt(idx)

        ' We have to remove Panel Combination item and make sure that have stayed in the same selection level
        RibBtnTowerComb.Items.RemoveAt(idx)

        ' The stored count and the numeric box both drop by one to follow the removal.
        AppGlobals.ViewModel.nTowCombs -= 1
        TxtTowComb.Value -= 1

        AppGlobals.ViewModel.IsSaveChanges = False

        'If RibBtnTowerComb has not the same Item proceed
        Dim headerFound As Boolean = False
        ' Names are not yet renumbered here, so the old header still matches an item unless the
        ' deleted combination was the one shown.
        For Each itm As Fluent.MenuItem In RibBtnTowerComb.Items
            If itm.Header = RibBtnTowerComb.Header Then
                headerFound = True
                Exit For
            End If
        Next

        ' Example: items TC1, TC2, TC3 with TC2 shown. Deleting index 1 leaves no item headed TC2,
        ' so the first remaining combination is selected. Deleting index 0 instead keeps the
        ' match, and the selected index moves from 1 to 0.
        If Not headerFound Then
            'But if still still TowerComb-s are existing
            'In DropDown Button take first TowerComb
            TowCombSelectedID = 0
            If AppGlobals.ViewModel.nTowCombs = 0 Then
                AppGlobals.ViewModel.TowCombSelected = Nothing
                RibBtnTowerComb.Header = IGlobal.CreateNewString
            Else
                AppGlobals.ViewModel.TowCombSelected = AppGlobals.ViewModel.TowCombsList(0)
                RibBtnTowerComb.Header = AppGlobals.ViewModel.TowCombSelected.TCName
            End If
        ElseIf idx < TowCombSelectedID Then
            ' Deleting a combination before the selected one moves the selected one up a place.
            TowCombSelectedID -= 1
        End If
        ' With no combinations left, the drop-down is disabled and its header stays as the
        ' create-new text.
        If AppGlobals.ViewModel.nTowCombs = 0 Then RibBtnTowerComb.IsEnabled = False

        'Take care of all TowerCombs Name and ID Indexes and their representation in the Ribbon Common Panel Selector
        For i As Integer = idx To AppGlobals.ViewModel.TowCombsList.Count - 1

            ' ID is 1-based while the menu Tag is the 0-based position. Example: deleting index 1
            ' of four gives the items at positions 1 and 2 IDs 2 and 3 and names ending in 2 and
            ' 3.
            AppGlobals.ViewModel.TowCombsList(i).ID = i + 1
            AppGlobals.ViewModel.TowCombsList(i).TCName = IGlobal.TowerCombString & CStr(i + 1)

            CType(RibBtnTowerComb.Items(i), Fluent.MenuItem).Header = IGlobal.TowerCombString & CStr(i + 1)

            CType(RibBtnTowerComb.Items(i), Fluent.MenuItem).Tag = i

            ' The ribbon header follows the selected combination's new name.
            If i = TowCombSelectedID Then RibBtnTowerComb.Header = IGlobal.TowerCombString & CStr(i + 1)

        Next

        ' The geometry is rebuilt from the reduced list before zooming to fit it.
        RebuildTowerGeometry()

        RibbonCommands.ZoomExtents.Execute(Nothing, Me)


    End Sub
#End Region


#Region "TowerCombinations Panels Datagrid Related"

    '!!+++++++++++++++++++++++++++++++++++++++++++++++++

    Private Sub TxtTowCombPanels_LostFocus(sender As Object, e As RoutedEventArgs)

        'Do nothing if Blocked or Initializing window
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub

        ' Reads the requested panel count. A typed entry or file opening reads Value directly.
        ' Spinner clicks read the value stashed in Tag and clear NumericUpDownRoute so that each
        ' click is handled once. Any other focus loss is ignored.
        Dim NewValue As Integer

        'If we fire with direct enter to TextBox (MahApps.Metro.Controls.NumericUpDown - child) OR by FileOpening
        If IsOpeningFile Or TypeOf e.OriginalSource Is TextBox Then
            NewValue = CInt(TxtTowCombPanels.Value)
            'If we fire with clicks and so firing parent NumericUpDown
        ElseIf NumericUpDownRoute Then
            NewValue = CInt(TxtTowCombPanels.Tag)
            NumericUpDownRoute = False
        Else
            Exit Sub
        End If

        ' _Changed records whether the count really differs, so the geometry is rebuilt only on a
        ' real change. TowCombSelectedID must be a valid index whenever the list is non-empty.
        Dim _Changed As Boolean = False

        'Only different values are taken
        If AppGlobals.ViewModel.TowCombsList.Any AndAlso AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).Count <> NewValue Then
            AppGlobals.ViewModel.IsSaveChanges = False
            _Changed = True
        End If

        'on initializing data grid is empty
        'Was on Grid already loaded some data
        If Not GridTowerCombPanels Is Nothing AndAlso AppGlobals.ViewModel.TowCombsList.Any Then

            'Ask for decreasing the Grid
            Dim answer As MsgBoxResult = MsgBoxResult.Yes
            ' Only shrinking asks for confirmation, because it deletes rows. Growing or an equal
            ' count proceeds as Yes.
            If AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).Count > NewValue Then
                answer = ShowYesNoPrompt(IGlobal.DeleteRowMessage1, AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).Count, NewValue)
            End If

            ' On No, the box is reset from the stored Count, or to Count + 1 when the source is
            ' the spinner, and the rows are left untouched.
            If answer = MsgBoxResult.No Then
                'Take Value from Grid
                If TypeOf e.OriginalSource Is TextBox Then
                    TxtTowCombPanels.Value = AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).Count
                ElseIf TypeOf e.OriginalSource Is MahApps.Metro.Controls.NumericUpDown Then
                    TxtTowCombPanels.Value = AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).Count + 1
                End If
                Exit Sub
            Else
                'Continue
                AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).Count = NewValue

                'Increase Panels Combination List
                If AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).TowCPanelsList.Count < AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).Count Then

                    ' New rows get 1-based numbers that continue after the existing rows. Each new
                    ' row defaults to the first slope name, and the counter raised is that of
                    ' ExtnSlopesList(0), so both lists are expected in the same order.
                    For i As Integer = AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).TowCPanelsList.Count + 1 To AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).Count
                        AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).TowCPanelsList.Add(New MainViewModel.TowCombPanelsGrid(i))

                        If AppGlobals.ViewModel.ExtnSlopeNamesList.Any Then
                            AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).TowCPanelsList(i - 1).TowSlope = AppGlobals.ViewModel.ExtnSlopeNamesList(0)
                            AppGlobals.ViewModel.ExtnSlopesList(0).UsingFlag += 1
                        End If

                        ' Only the final row gets the full wind-load value. Example: growing from
                        ' 3 to 5 adds rows 4 and 5, and only row 5 receives it.
                        If i = AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).Count Then
                            AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).TowCPanelsList(i - 1).TowWindLoad = IGlobal.LuWindFullLingoLookup
                        End If
                    Next
                    'Decrease Panels Combination List
                Else
                    ' If Executed from here or from FileOpening
                    If AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).TowCPanelsList.Count > AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).Count Then

                        ' The copy only fixes the starting count. Rows are removed from the end,
                        ' so index i is always the current last row. Example: 5 rows cut to 3 runs
                        ' i = 4 then 3, and each pass releases that last row's references before
                        ' removing it.
                        Dim obc As New ObservableCollection(Of MainViewModel.TowCombPanelsGrid)(AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).TowCPanelsList)
                        For i As Integer = obc.Count - 1 To AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).Count Step -1
                            If AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).TowCPanelsList.Last.TowSlope <> IGlobal.BlankString Then
                                Dim foundp = (From s As MainViewModel.SlopeGrid In AppGlobals.ViewModel.ExtnSlopesList
                                              Where s.ID = AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).TowCPanelsList.Last.TowSlope).FirstOrDefault
                                foundp.UsingFlag -= 1
                            End If
                            If AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).TowCPanelsList.Last.TowPanel <> IGlobal.BlankString Then
                                ' The same leg-combination or extension-panel split as on deletion
                                ' decides which counter the removed row releases.
                                If InStr(AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).TowCPanelsList.Last.TowPanel, IGlobal.TowerString, CompareMethod.Binary) Then
                                    Dim foundlc = (From lc As MainViewModel.LegCombGrid In AppGlobals.ViewModel.LegCombsList
                                                   Where lc.LegCode = AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).TowCPanelsList.Last.TowPanel).FirstOrDefault
                                    If Not IsNothing(foundlc) Then foundlc.UsingFlag -= 1
                                ElseIf AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).TowCPanelsList.Last.TowPanel <> IGlobal.BlankString Then
                                    Dim foundp As MainViewModel.PanelGrid = (From p As MainViewModel.PanelGrid In AppGlobals.ViewModel.ExtnPanelsList
                                                                             Where p.ExtnPanelCode = AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).TowCPanelsList.Last.TowPanel).FirstOrDefault
                                    If Not IsNothing(foundp) Then foundp.UsingFlag -= 1
                                End If
                            End If
                            AppGlobals.ViewModel.TowCombsList(TowCombSelectedID).TowCPanelsList.RemoveAt(i)
                        Next

                    End If
                End If

                ' The geometry is rebuilt only when the count actually changed.
                If _Changed Then
                    Me.RebuildTowerGeometry()
                End If

            End If

            'IO tower Grid is empty
        Else
            ' With no grid or no combinations, the count box falls back to 0.
            TxtTowCombPanels.Value = 0
        End If
    End Sub

#End Region

#Region "TowerCombinations Panels Datagrid Related - Cutomized ComboBoxes"
    '!!+++++++++++++++++++++++++++++++++++++++++++++++++

    Private Sub CmbTowSlope_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub

        Dim CmbTowSlope = TryCast(sender, ComboBox)
        If CmbTowSlope Is Nothing Then Return

        ' The old slope comes from the row's bound TowSlope, or from the combo text when there is
        ' no row. A cleared selection counts as blank.
        Dim Data = TryCast(CmbTowSlope.DataContext, MainViewModel.TowCombPanelsGrid)
        Dim OldTowSlope As String = If(Data IsNot Nothing, Data.TowSlope, CmbTowSlope.Text)
        Dim NewTowSlope As String = If(CmbTowSlope.SelectedItem IsNot Nothing, CStr(CmbTowSlope.SelectedItem), IGlobal.BlankString)

        'Added to be used on comboboxes cell changing, tow method to Apply
        AppGlobals.ViewModel.IsSaveChanges = False

        ' The old slope is released and the new one acquired only when they differ, so reselecting
        ' the same slope leaves the counts alone. Example: A to B gives A -1 and B +1, and A to
        ' blank gives A -1 only.
        If OldTowSlope <> IGlobal.BlankString AndAlso OldTowSlope <> NewTowSlope Then
            'Remove old Combination
            Dim foundp = (From s As MainViewModel.SlopeGrid In AppGlobals.ViewModel.ExtnSlopesList
                          Where s.ID = OldTowSlope).FirstOrDefault
            If Not IsNothing(foundp) Then foundp.UsingFlag -= 1
        End If

        If NewTowSlope <> IGlobal.BlankString AndAlso NewTowSlope <> OldTowSlope Then
            'Add new Slope
            Dim foundp = (From s As MainViewModel.SlopeGrid In AppGlobals.ViewModel.ExtnSlopesList
                          Where s.ID = NewTowSlope).FirstOrDefault
            If Not IsNothing(foundp) Then foundp.UsingFlag += 1
        End If

        ' The row is written after the counting, because the old value was read from this same
        ' property.
        If Data IsNot Nothing Then Data.TowSlope = NewTowSlope

        RefreshExtensionsIfReady()

    End Sub
    '!!+++++++++++++++++++++++++++++++++++++++++++++++++

    Private Sub CmbTowPanel_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub

        Dim CmbTowPanel = TryCast(sender, ComboBox)
        ' The row behind this combo box determines both the old panel code and which grid row's
        ' wind-load cell is adjusted.
        Dim Data = TryCast(CmbTowPanel.DataContext, MainViewModel.TowCombPanelsGrid)

        If CmbTowPanel Is Nothing OrElse Data Is Nothing Then Return

        AppGlobals.ViewModel.IsSaveChanges = False

        Dim OldTowPanel As String = Data.TowPanel
        Dim NewTowPanel As String = If(CmbTowPanel.SelectedItem IsNot Nothing, CStr(CmbTowPanel.SelectedItem), IGlobal.BlankString)

        ' TowPanelID is 1-based, so the row container sits at TowPanelID - 1, and column 3 holds
        ' the wind-load cell. ContainerFromIndex returns Nothing for rows that have not been
        ' generated, in which case the enabling below is skipped.
        Dim row = TryCast(GridTowerCombPanels.ItemContainerGenerator.ContainerFromIndex(Data.TowPanelID - 1), DataGridRow)
        Dim c As FrameworkElement = If(row IsNot Nothing, GridTowerCombPanels.Columns(3).GetCellContent(row), Nothing)
        Dim cell As DataGridCell = TryCast(c?.Parent, DataGridCell)

        ' The previous reference is released in the leg-combination list or the extension-panel
        ' list, depending on whether its code contains TowerString.
        If OldTowPanel <> IGlobal.BlankString AndAlso OldTowPanel <> NewTowPanel Then

            'Remove old Combination
            If InStr(OldTowPanel, IGlobal.TowerString, CompareMethod.Binary) Then
                Dim foundlc = (From lc As MainViewModel.LegCombGrid In AppGlobals.ViewModel.LegCombsList
                               Where lc.LegCode = OldTowPanel).FirstOrDefault
                If Not IsNothing(foundlc) Then foundlc.UsingFlag -= 1
            Else
                Dim foundp As MainViewModel.PanelGrid = (From p As MainViewModel.PanelGrid In AppGlobals.ViewModel.ExtnPanelsList
                                                         Where p.ExtnPanelCode = OldTowPanel).FirstOrDefault
                If Not IsNothing(foundp) Then foundp.UsingFlag -= 1
            End If

        End If

        ' A counter rises only when the code actually changes. The panel type and the wind-load
        ' cell state are still refreshed even when it does not.
        If NewTowPanel <> IGlobal.BlankString Then
            If InStr(NewTowPanel, IGlobal.TowerString, CompareMethod.Binary) Then
                'If Leg Combination
                Dim foundlc = (From lc As MainViewModel.LegCombGrid In AppGlobals.ViewModel.LegCombsList
                               Where lc.LegCode = NewTowPanel).FirstOrDefault
                If NewTowPanel <> OldTowPanel AndAlso Not IsNothing(foundlc) Then
                    foundlc.UsingFlag += 1
                End If

                'Add type
                Data.TowPanelType = IGlobal.LegTypeString

                'Enable cell for Wind Loading selection
                If cell IsNot Nothing Then
                    cell.IsEnabled = True
                End If

                '!!! If Panel Combination is single extension - Close automated Extensions assignment and Enable Wind Loading
            Else
                Dim foundp As MainViewModel.PanelGrid = (From p As MainViewModel.PanelGrid In AppGlobals.ViewModel.ExtnPanelsList
                                                         Where p.ExtnPanelCode = NewTowPanel).FirstOrDefault
                If NewTowPanel <> OldTowPanel AndAlso Not IsNothing(foundp) Then
                    foundp.UsingFlag += 1
                End If

                If Not IsNothing(foundp) Then
                    ' The panel type comes from the extension name whose PanelPattern equals the
                    ' code, or blank when none matches.
                    Dim fotp = (From p In AppGlobals.ViewModel.FullExtensionsNamesList
                                Where p.PanelPattern = NewTowPanel).FirstOrDefault

                    Data.TowPanelType = If(fotp IsNot Nothing, fotp.PanelType, IGlobal.BlankString)

                    ' An extension-type row takes no wind load of its own. When it is the last row
                    ' and not the first, the row above it receives the full wind-load value, or
                    ' blank if that row is an extension too. Example: in 4 rows, setting row 4
                    ' gives row 3 the value. The list used is the selected combination's.
                    If Data.TowPanelType = ExtnTypeString Then
                        If cell IsNot Nothing Then cell.IsEnabled = False
                        Data.TowWindLoad = IGlobal.BlankString

                        If Data.TowPanelID - 1 = AppGlobals.ViewModel.TowCombSelected.TowCPanelsList.Count - 1 And Data.TowPanelID - 1 <> 0 Then
                            AppGlobals.ViewModel.TowCombSelected.TowCPanelsList(Data.TowPanelID - 2).TowWindLoad = If(AppGlobals.ViewModel.TowCombSelected.TowCPanelsList(Data.TowPanelID - 2).TowPanelType <> ExtnTypeString, IGlobal.LuWindFullLingoLookup, IGlobal.BlankString)
                        End If
                    Else
                        If cell IsNot Nothing Then cell.IsEnabled = True
                    End If

                End If
            End If

        Else
            ' A cleared panel leaves no type, and the wind-load cell is enabled again.
            Data.TowPanelType = IGlobal.BlankString

            'Enable cell for Wind Loading selection
            If cell IsNot Nothing Then
                cell.IsEnabled = True
            End If

        End If

        ' The code is written last because OldTowPanel was read from this property for the counter
        ' changes above.
        Data.TowPanel = NewTowPanel

        RefreshExtensionsIfReady()

    End Sub
    '!!+++++++++++++++++++++++++++++++++++++++++++++++++

    Private Sub CmbTowWindLoad_GotFocus(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub


        ' Reapplies the panel handler's wind-load rule when the wind-load combo gains focus, so an
        ' extension row's cell is disabled and cleared even if its panel was set elsewhere.
        Dim cWL = TryCast(sender, ComboBox)
        Dim Data = TryCast(cWL.DataContext, MainViewModel.TowCombPanelsGrid)

        If cWL IsNot Nothing And Data IsNot Nothing Then

            Dim row = TryCast(GridTowerCombPanels.ItemContainerGenerator.ContainerFromIndex(Data.TowPanelID - 1), DataGridRow)
            Dim cell As DataGridCell = TryCast(GridTowerCombPanels.Columns(3).GetCellContent(row).Parent, DataGridCell)

            If Data.TowPanelType = ExtnTypeString Then
                cell.IsEnabled = False
                Data.TowWindLoad = IGlobal.BlankString

                ' Closed Extension automated Wind Loading assignment? Don't check Previous Record
                If Data.TowPanelID - 1 = AppGlobals.ViewModel.TowCombSelected.TowCPanelsList.Count - 1 And Data.TowPanelID - 1 <> 0 Then
                    AppGlobals.ViewModel.TowCombSelected.TowCPanelsList(Data.TowPanelID - 2).TowWindLoad = If(AppGlobals.ViewModel.TowCombSelected.TowCPanelsList(Data.TowPanelID - 2).TowPanelType <> ExtnTypeString, IGlobal.LuWindFullLingoLookup, IGlobal.BlankString)
                End If
            Else
                cell.IsEnabled = True
            End If

        End If

    End Sub

    ''' <summary>
    ''' Changing the wind load only marks the data unsaved. The value itself reaches the row through
    ''' binding.
    ''' </summary>
    Private Sub CmbTowWindLoad_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub

        AppGlobals.ViewModel.IsSaveChanges = False

    End Sub

#End Region

#Region "Additional Inputs FlyOuts Changed"


    Private Sub FlyOutAdditionalInputs_IsOpenChanged(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub

        ' Closing the flyout ends any body-node picking and then clears the highlighted cell
        ' borders. Opening it does neither.
        If Not FlyOutAdditionalInputs.IsOpen Then

            EndBodyNodePick()

            ClearCellBorders()
        End If

    End Sub

#End Region

End Class
End Namespace
