' Handles edits in the main window's slope grids and keeps the view model's slope and panel lists,
' the panel-stack expanders and the tower geometry in step. Most handlers return at once while
' BlockHandlers is set or no view model exists. Otherwise they write the edited value into
' MemberTopology.AppGlobals.ViewModel and end by calling RebuildTowerGeometry. Panels are located
' by their Location text, a one-based "slope,panel" pair. The insert handler rewrites that pair
' after rows shift, and the panel handlers split it to get SlopesList and PanelsList indexes. The
' insert and panel-type handlers set BlockHandlers while they rebind controls, so the events this
' raises do not re-enter the handlers.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports AlreTor
Imports AlreTor.Pat_Enums

Namespace BelneRex
    Partial Public Class MainWindow
        Inherits Fluent.RibbonWindow

        ''' <summary>
        ''' Runs when a GridExtnSlopes cell leaves edit mode. Cancelled edits are ignored. Every
        ''' committed edit, on any column, ends with a geometry rebuild.
        ''' </summary>
        Private Sub GridExtnSlopes_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
            If BlockHandlers Or MemberTopology.AppGlobals.ViewModel Is Nothing Then Exit Sub
            If e.EditAction = DataGridEditAction.Commit Then
                MemberTopology.AppGlobals.ViewModel.IsSaveChanges = False
                Dim dt As DataGridBoundColumn = TryCast(e.Column, DataGridBoundColumn)
                If dt IsNot Nothing Then
                    ' RowInd is the row's position in the grid and is used directly as the
                    ' ExtnSlopesList index, so grid rows must stay in the same order as that list.
                    Dim RowInd As Integer = e.Row.GetIndex, TB As TextBox = TryCast(e.EditingElement, TextBox)
                    ' CellEditEnding fires before the binding pushes the edited value, so
                    ' rewriting TB.Text here changes what gets committed. The DoubleDash
                    ' placeholder is committed as 0.
                    If TB.Text = DoubleDash Then TB.Text = CStr(0)
                    ' Numeric text is normalized through FormatDecimalTrimmed, so the grid and the
                    ' model hold the same string. Non-numeric text passes through unchanged.
                    If IsNumeric(TB.Text) Then TB.Text = FormatDecimalTrimmed(CDec(TB.Text))
                    ' Only for this tower shape are paired fields kept equal. The column's binding
                    ' path decides the pair: editing BwtText also writes BwlText, and editing
                    ' TwtText also writes TwlText. Other columns and shapes rely on the binding
                    ' alone.
                    If MemberTopology.AppGlobals.ViewModel.TowerShape = "STEPPED QUARTER ROUND" Then
                        If CType(dt.Binding, Binding).Path.Path = NameOf(MainViewModel.SlopeGrid.BwtText) Then
                            MemberTopology.AppGlobals.ViewModel.ExtnSlopesList(RowInd).BwtText = TB.Text
                            MemberTopology.AppGlobals.ViewModel.ExtnSlopesList(RowInd).BwlText = TB.Text
                        ElseIf CType(dt.Binding, Binding).Path.Path = NameOf(MainViewModel.SlopeGrid.TwtText) Then
                            MemberTopology.AppGlobals.ViewModel.ExtnSlopesList(RowInd).TwtText = TB.Text
                            MemberTopology.AppGlobals.ViewModel.ExtnSlopesList(RowInd).TwlText = TB.Text
                        End If
                    End If
                End If
                RebuildTowerGeometry()
            End If
        End Sub

        ''' <summary>
        ''' When ChkAutoSlope toggles, only the first ExtnSlopesList row is reset. Its five values
        ''' become Zero2 when checked and "0" when cleared; an indeterminate state counts as
        ''' cleared. An empty list leaves everything untouched and skips the rebuild.
        ''' </summary>
        Private Sub AutoSlope_CheckedChanged(sender As Object, e As RoutedEventArgs)
            If BlockHandlers Or MemberTopology.AppGlobals.ViewModel Is Nothing Then Exit Sub
            If MemberTopology.AppGlobals.ViewModel.ExtnSlopesList.Any() Then
                If ChkAutoSlope.IsChecked Then
                    MemberTopology.AppGlobals.ViewModel.ExtnSlopesList(0).BwtText = Zero2
                    MemberTopology.AppGlobals.ViewModel.ExtnSlopesList(0).BwlText = Zero2
                    MemberTopology.AppGlobals.ViewModel.ExtnSlopesList(0).TwtText = Zero2
                    MemberTopology.AppGlobals.ViewModel.ExtnSlopesList(0).TwlText = Zero2
                    MemberTopology.AppGlobals.ViewModel.ExtnSlopesList(0).seHeight = Zero2
                Else
                    MemberTopology.AppGlobals.ViewModel.ExtnSlopesList(0).BwtText = CStr(0)
                    MemberTopology.AppGlobals.ViewModel.ExtnSlopesList(0).BwlText = CStr(0)
                    MemberTopology.AppGlobals.ViewModel.ExtnSlopesList(0).TwtText = CStr(0)
                    MemberTopology.AppGlobals.ViewModel.ExtnSlopesList(0).TwlText = CStr(0)
                    MemberTopology.AppGlobals.ViewModel.ExtnSlopesList(0).seHeight = CStr(0)
                End If
                RebuildTowerGeometry()
            End If

        End Sub
        Private Sub GridSlopes_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs)

        End Sub
        ''' <summary>
        ''' Inserts a new slope at the selected grid row while keeping the slope count fixed. The
        ''' last slope is dropped, IDs and panel Locations are renumbered, and the panel-stack
        ''' expanders are rebound to the slopes now at their indexes.
        ''' </summary>
        Private Sub CmnSlopesInsert_Click(sender As Object, e As RoutedEventArgs)
            ' The new ID is SlopeIdPrefix plus the one-based position, e.g. selected index 2 gives
            ' the prefix followed by "3". The handler needs a selected row to use as the insert
            ' position.
            MemberTopology.AppGlobals.ViewModel.SlopesList.Insert(GridSlopes.SelectedIndex, New MainViewModel.SlopeGrid(Resources2.ResourceStrings.SlopeIdPrefix() & CStr(GridSlopes.SelectedIndex + 1)))
            ' The lines below treat SelectedIndex as the inserted row. This decrement relies on
            ' the selection having moved down one row with the previously selected slope when the
            ' insert shifted it.
            GridSlopes.SelectedIndex -= 1
            ' Except at the top, the new slope's bottom web values are copied from the top values
            ' of the slope above. Example: inserting at index 2 of four slopes, the new row 2
            ' takes row 1's top thickness and length.
            If GridSlopes.SelectedIndex <> 0 Then
                MemberTopology.AppGlobals.ViewModel.SlopesList(GridSlopes.SelectedIndex).BottomWebThickness = MemberTopology.AppGlobals.ViewModel.SlopesList(GridSlopes.SelectedIndex - 1).TopWebThickness
                MemberTopology.AppGlobals.ViewModel.SlopesList(GridSlopes.SelectedIndex).BottomWebLength = MemberTopology.AppGlobals.ViewModel.SlopesList(GridSlopes.SelectedIndex - 1).TopWebLength
            End If
            ' A row below always exists, because the previously selected slope now sits at
            ' SelectedIndex + 1. Its bottom values become the new slope's top values.
            MemberTopology.AppGlobals.ViewModel.SlopesList(GridSlopes.SelectedIndex).TopWebThickness = MemberTopology.AppGlobals.ViewModel.SlopesList(GridSlopes.SelectedIndex + 1).BottomWebThickness
            MemberTopology.AppGlobals.ViewModel.SlopesList(GridSlopes.SelectedIndex).TopWebLength = MemberTopology.AppGlobals.ViewModel.SlopesList(GridSlopes.SelectedIndex + 1).BottomWebLength
            ' Dropping the last slope keeps the count unchanged. In the four-slope example, the
            ' list grows to five and the old last slope, now at index 4, is removed.
            MemberTopology.AppGlobals.ViewModel.SlopesList.RemoveAt(MemberTopology.AppGlobals.ViewModel.SlopesList.Count - 1)
            ' Only the inserted row and those below it have shifted, so only their IDs are
            ' rewritten to the prefix plus the one-based position.
            For i1 As Integer = GridSlopes.SelectedIndex To MemberTopology.AppGlobals.ViewModel.SlopesList.Count - 1
                MemberTopology.AppGlobals.ViewModel.SlopesList(i1).ID = Resources2.ResourceStrings.SlopeIdPrefix() & CStr(i1 + 1)
            Next
            ' BlockHandlers is saved and restored in Finally, not just set to False. The rebinding
            ' below then triggers no edit handlers, and a caller that had already set the flag
            ' keeps it set, even if an exception occurs.
            Dim BC As Boolean = BlockHandlers
            BlockHandlers = True
            Try
                For i As Integer = 0 To MemberTopology.AppGlobals.ViewModel.SlopesList.Count - 1
                    ' Expander i in PanelStackContainer is taken to belong to slope i, so the
                    ' container needs at least as many children as there are slopes. Children that
                    ' are not Expanders are skipped.
                    Dim slopeExpander As Expander = TryCast(PanelStackContainer.Children(i), Expander)


                    If slopeExpander IsNot Nothing Then
                        ' Rebinding IsExpanded to SlopesList(i) ties each expander's open state to
                        ' the slope now at that position.
                        slopeExpander.SetBinding(Expander.IsExpandedProperty, New Binding(Resources2.ResourceStrings.ExpandedBindingPath()) With {
                        .Source = MemberTopology.AppGlobals.ViewModel.SlopesList(i),
                        .Mode = BindingMode.TwoWay,
                        .UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
                    })
                        ' Update PanelsList location based on the current index
                        Dim panelsGrid As DataGrid
                        For J As Integer = 0 To MemberTopology.AppGlobals.ViewModel.SlopesList(i).PanelsList.Count - 1
                            ' Location is rebuilt with IntegerCommaInteger from one-based slope
                            ' and panel numbers, e.g. slope index 2 and panel index 0 give 3 and
                            ' 1. The panel handlers below split it on a comma to recover the
                            ' indexes.
                            MemberTopology.AppGlobals.ViewModel.SlopesList(i).PanelsList(J).Location = String.Format(IntegerCommaInteger, i + 1, J + 1)
                        Next
                        panelsGrid = TryCast(slopeExpander.Content, DataGrid)
                        ' Rebind the ItemsSource of the DataGrid to reflect the updated PanelsList
                        If panelsGrid IsNot Nothing Then
                            ' Reassigning ItemsSource points each expander's grid at the panels of
                            ' the slope now at its index.
                            panelsGrid.ItemsSource = MemberTopology.AppGlobals.ViewModel.SlopesList(i).PanelsList
                        End If
                    End If

                Next
            Finally
                BlockHandlers = BC
            End Try
            RebuildTowerGeometry()
        End Sub

        ''' <summary>
        ''' Commits a panel-height edit into the model. Non-numeric text other than DoubleDash marks
        ''' the model unsaved but stores nothing. Numeric text is normalized and written as both the
        ''' text and the decimal height of the panel that its Location points to.
        ''' </summary>
        Private Sub OnPanelHeightTextChanged(sender As Object, e As RoutedEventArgs)
            If BlockHandlers = True Or MemberTopology.AppGlobals.ViewModel Is Nothing Then Exit Sub
            ' The TextBox comes from e.Source rather than sender, so the event may be raised by a
            ' TextBox inside the element that holds this handler.
            Dim txt As TextBox = TryCast(e.Source, TextBox)
            If txt IsNot Nothing AndAlso txt.Text <> DoubleDash Then
                MemberTopology.AppGlobals.ViewModel.IsSaveChanges = False
                If IsNumeric(txt.Text) Then
                    If txt.Text = DoubleDash Then txt.Text = CStr(0)
                    ' The text is normalized before it is parsed, so StrPanelHeight and
                    ' PanelHeight match what the box shows.
                    txt.Text = FormatDecimalTrimmed(CDec(txt.Text))
                    Dim pn As MainViewModel.PanelGrid = TryCast(txt.DataContext, MainViewModel.PanelGrid)

                    If txt Is Nothing = False And pn Is Nothing = False Then
                        ' Location counts from one, so "2,3" gives Row 1 and Col 2. The list entry
                        ' at those indexes is written, so Location must match the panel's real
                        ' position; the insert handler keeps it in step.
                        Dim Row As Integer = CInt(Split(pn.Location, ",")(0) - 1), Col As Integer = CInt(Split(pn.Location, ",")(1) - 1)
                        MemberTopology.AppGlobals.ViewModel.SlopesList(Row).PanelsList(Col).StrPanelHeight = txt.Text
                        MemberTopology.AppGlobals.ViewModel.SlopesList(Row).PanelsList(Col).PanelHeight = CDec(txt.Text)
                        RebuildTowerGeometry()
                        UpdatePanelStack(My.Resources.L_UpdateSlopeHeader, Row, 0)
                    End If
                End If
            ElseIf txt IsNot Nothing AndAlso txt.Text = DoubleDash Then
                ' A DoubleDash placeholder in a height box is replaced by 0 without touching the
                ' model or the saved flag.
                txt.Text = CStr(0)
            End If
        End Sub

        'Shortcut Changing Pattern or Selecting the pattern
        Private Sub OnPanelTypeSelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            ' Applies the pattern chosen in a panel's ComboBox. It looks up the panel type, resets
            ' settings tied to the old type when the type changes, and seeds guy-arm defaults for
            ' GGA types. Finally it enables or disables the panel's grid cells depending on
            ' whether the panel is TopOnly.
            If BlockHandlers = True Or MemberTopology.AppGlobals.ViewModel Is Nothing Then Exit Sub
            Dim CmbFB As ComboBox = TryCast(sender, ComboBox), pn As MainViewModel.PanelGrid = TryCast(CmbFB.DataContext, MainViewModel.PanelGrid)

            If CmbFB IsNot Nothing And pn Is Nothing = False Then
                FlyOutAdditionalInputs.IsOpen = False
                MemberTopology.AppGlobals.ViewModel.IsSaveChanges = False
                ' Row and Col come from the one-based Location pair, as in the height handler.
                Dim Row As Integer = CInt(Split(pn.Location, ",")(0) - 1), Col As Integer = CInt(Split(pn.Location, ",")(1) - 1)

                ' Changes are made on the SlopesList entry at those indexes, not on the
                ' DataContext object.
                Dim thisPanel As MainViewModel.PanelGrid = MemberTopology.AppGlobals.ViewModel.SlopesList(Row).PanelsList(Col)
                ' With nothing selected, the pattern becomes DoubleDash, which maps to type
                ' DoubleDash. Any other pattern must appear in FullBodyPanelNamesList, and its
                ' first matching entry supplies the type.
                thisPanel.PanelPattern = CStr(If(CmbFB.SelectedItem, DoubleDash))
                thisPanel.PanelType = If(thisPanel.PanelPattern = DoubleDash, DoubleDash, MemberTopology.AppGlobals.ViewModel.FullBodyPanelNamesList.FirstOrDefault(Function(x) x.PanelPattern = thisPanel.PanelPattern).PanelType)
                ' Every applied selection clears the body-slope node, both in CmbBodySlopePoint
                ' and on the panel.
                CmbBodySlopePoint.SelectedValue = DoubleDash
                thisPanel.BodySlopeNode = DoubleDash

                ' The resets below run only when the type differs from OldPanelType. Picking
                ' another pattern of the same type keeps the panel's existing settings.
                If thisPanel.OldPanelType <> thisPanel.PanelType Then
                    ' For these three types, the body-slope option is turned off and its four
                    ' sizes are zeroed in both the flyout boxes and the panel.
                    If thisPanel.PanelType = GDLT_STRING Or thisPanel.PanelType = GKNCT_STRING Or thisPanel.PanelType = GRQLat_STRING Then
                        'BodySlope
                        ChkAddBodySlope.IsChecked = False
                        thisPanel.IsBodySlopeAdded = False
                        TxtSlopeWidTran.Text = Zero2
                        thisPanel.BodySlopeWidTran = Zero2
                        TxtSlopeHgtTran.Text = Zero2
                        thisPanel.BodySlopeHgtTran = Zero2
                        TxtSlopeWidLong.Text = Zero2
                        thisPanel.BodySlopeWidLong = Zero2
                        TxtSlopeHgtLong.Text = Zero2
                        thisPanel.BodySlopeHgtLong = Zero2
                    End If
                    'Kink
                    If InStr(thisPanel.PanelType, KinkOpenEnd) Then
                        ' InStr returns a non-zero position when the type contains KinkOpenEnd,
                        ' which VB treats as True. Such types get zeroed kink sizes and the
                        ' longitudinal direction.
                        TxtKinkHeight.Text = Zero2
                        thisPanel.KinkHeight = Zero2
                        TxtKinkWidth.Text = Zero2
                        thisPanel.KinkWidth = Zero2
                        TxtPeakDist.Text = Zero2
                        thisPanel.UnequalPeak = Zero2
                        RdoTranDirec.IsChecked = False
                        RdoLongDirec.IsChecked = True
                        thisPanel.IsLongDirection = True
                    End If
                    'Horizontal Kink
                    If InStr(thisPanel.PanelType, GBEAM_STRING) Then
                        ' Types containing GBEAM_STRING reset the horizontal-kink boxes. They
                        ' write the same KinkHeight and KinkWidth fields as the kink block above,
                        ' so a type matching both ends with Zero2 either way.
                        TxtHorzKinkHgt.Text = Zero2
                        thisPanel.KinkHeight = Zero2
                        TxtHorzKinkWid.Text = Zero2
                        thisPanel.KinkWidth = Zero2
                    End If
                    'GuyArm
                    If InStr(thisPanel.PanelType, GGA_STRING) Then
                        ' GGA types get defaults: BWTLength 2, P4Length 4, and P4Height and
                        ' BMHeight at 0.85 of PanelHeight, e.g. a height of 10 gives 8.5.
                        TxtBWTLen.Text = CStr(2)
                        thisPanel.BWTLength = 2
                        TxtBWTHgt.Text = Zero2
                        thisPanel.BWTHeight = Zero2
                        TxtP4Length.Text = CStr(4)
                        thisPanel.P4Length = 4
                        TxtP4Height.Text = CStr(thisPanel.PanelHeight * 0.85)
                        thisPanel.P4Height = thisPanel.PanelHeight * 0.85
                        TxtBHeight.Text = CStr(thisPanel.PanelHeight * 0.85)
                        thisPanel.BMHeight = thisPanel.PanelHeight * 0.85
                        TxtBMHShift.Text = CStr(0)
                        thisPanel.BMHShift = 0
                        TxtBeamPeakDist.Text = Zero2
                        thisPanel.UnequalPeak = Zero2
                        TxtLIPHeight.Text = CStr(0)
                        thisPanel.LeftIPHeight = 0
                        TxtLIPWidth.Text = Zero2
                        thisPanel.LeftIPWidth = Zero2
                        TxtRIPHeight.Text = CStr(0)
                        thisPanel.RightIPHeight = 0
                        TxtRIPWidth.Text = Zero2
                        thisPanel.RightIPWidth = Zero2
                        CopyPanelProperties(DoubleDash, Row, Col)
                        ' In a single-line If, the statement after the colon is also conditional,
                        ' so TxtHznC is set to 1 only when a new arm is created.
                        If thisPanel.HorzBeamArm Is Nothing Then thisPanel.HorzBeamArm = New Pat_Arm : TxtHznC.Value = 1
                        ' The arm takes the first entry of UI_CircuitList, and the next line uses
                        ' the first UI clearance. Both lists must be non-empty.
                        thisPanel.HorzBeamArm.ConductorCircuit = MemberTopology.AppGlobals.ViewModel.UI_CircuitList.First
                        ' The clearance entry is numbered 1, and its three node names start as
                        ' DoubleDash to be filled below. It is appended even when the arm already
                        ' existed.
                        thisPanel.HorzBeamArm.ClearanceList.Add(New Pat_Arm.ClearanceData With {.ClrID = 1, .ConductorClearance = MemberTopology.AppGlobals.ViewModel.UI_ClearanceList(0), .Clearance1P = DoubleDash, .Clearance2P = DoubleDash, .Clearance3P = DoubleDash})
                        CmbHzClID.SelectedItem = thisPanel.HorzBeamArm.ClearanceList(0)
                        ' CSelectedID is one-based, so every ClearanceList(CSelectedID - 1) read
                        ' below uses entry 0.
                        thisPanel.HorzBeamArm.CSelectedID = 1


                        ' Handlers are blocked while the three node lists are replaced, so
                        ' selection events raised by the replacement are ignored. The flag is then
                        ' set to False rather than restored.
                        BlockHandlers = True
                        ' Horizontal nodes can take an insulator hole and are not attached at the
                        ' Center point. The V and Y lists also require the V or Y hole flag.
                        MemberTopology.AppGlobals.ViewModel.CmbHorzInsulatorNodes = New ObservableCollection(Of Pat_Node)(thisPanel.AllNodes.Where(Function(x) x.CanConnectToInsHole = True And x.NodeAttachType <> TriangularPanelAttachPointsEnum.Center))
                        MemberTopology.AppGlobals.ViewModel.CmbHorzVInsulatorNodes = New ObservableCollection(Of Pat_Node)(thisPanel.AllNodes.Where(Function(x) x.CanConnectToInsHoleV = True And x.CanConnectToInsHole = True))
                        MemberTopology.AppGlobals.ViewModel.CmbHorzYInsulatorNodes = New ObservableCollection(Of Pat_Node)(thisPanel.AllNodes.Where(Function(x) x.CanConnectToInsHoleY = True And x.CanConnectToInsHole = True))
                        BlockHandlers = False

                        ' The first clearance node is filled only when candidates exist and the
                        ' combo has no value. A DoubleDash entry takes the first horizontal node's
                        ' name, and the combo then shows the entry's value.
                        If MemberTopology.AppGlobals.ViewModel.CmbHorzInsulatorNodes.Any And CmbHzC1.SelectedValue Is Nothing Then
                            If thisPanel.HorzBeamArm.ClearanceList(thisPanel.HorzBeamArm.CSelectedID - 1).Clearance1P = DoubleDash Then
                                thisPanel.HorzBeamArm.ClearanceList(thisPanel.HorzBeamArm.CSelectedID - 1).Clearance1P = MemberTopology.AppGlobals.ViewModel.CmbHorzInsulatorNodes.First().Name
                            End If
                            CmbHzC1.SelectedValue = thisPanel.HorzBeamArm.ClearanceList(thisPanel.HorzBeamArm.CSelectedID - 1).Clearance1P
                        End If
                        ' The clearance type chooses the second and third nodes: Vstring takes the
                        ' last V-capable node and Ystring the last Y-capable node. Any other type,
                        ' or an empty list, leaves DoubleDash. VB's And evaluates both sides, so
                        ' ConductorClearance is read even when the list is empty.
                        If CmbHzC2.SelectedValue Is Nothing Then
                            If thisPanel.HorzBeamArm.ClearanceList(thisPanel.HorzBeamArm.CSelectedID - 1).Clearance2P = DoubleDash Then
                                If MemberTopology.AppGlobals.ViewModel.CmbHorzVInsulatorNodes.Any And thisPanel.HorzBeamArm.ClearanceList(thisPanel.HorzBeamArm.CSelectedID - 1).ConductorClearance.ClearanceType = ClearanceTypeEnum.Vstring Then
                                    thisPanel.HorzBeamArm.ClearanceList(thisPanel.HorzBeamArm.CSelectedID - 1).Clearance2P = MemberTopology.AppGlobals.ViewModel.CmbHorzVInsulatorNodes.Last().Name
                                ElseIf MemberTopology.AppGlobals.ViewModel.CmbHorzYInsulatorNodes.Any And thisPanel.HorzBeamArm.ClearanceList(thisPanel.HorzBeamArm.CSelectedID - 1).ConductorClearance.ClearanceType = ClearanceTypeEnum.Ystring Then
                                    thisPanel.HorzBeamArm.ClearanceList(thisPanel.HorzBeamArm.CSelectedID - 1).Clearance2P = MemberTopology.AppGlobals.ViewModel.CmbHorzYInsulatorNodes.Last().Name
                                End If
                            End If
                        End If
                        ' Unlike the third combo, the second combo is assigned the stored value
                        ' even when it already had a selection.
                        CmbHzC2.SelectedValue = thisPanel.HorzBeamArm.ClearanceList(thisPanel.HorzBeamArm.CSelectedID - 1).Clearance2P
                        If CmbHzC3.SelectedValue Is Nothing Then
                            If thisPanel.HorzBeamArm.ClearanceList(thisPanel.HorzBeamArm.CSelectedID - 1).Clearance3P = DoubleDash Then
                                If MemberTopology.AppGlobals.ViewModel.CmbHorzVInsulatorNodes.Any And thisPanel.HorzBeamArm.ClearanceList(thisPanel.HorzBeamArm.CSelectedID - 1).ConductorClearance.ClearanceType = ClearanceTypeEnum.Vstring Then
                                    thisPanel.HorzBeamArm.ClearanceList(thisPanel.HorzBeamArm.CSelectedID - 1).Clearance3P = MemberTopology.AppGlobals.ViewModel.CmbHorzVInsulatorNodes.Last().Name
                                ElseIf MemberTopology.AppGlobals.ViewModel.CmbHorzYInsulatorNodes.Any And thisPanel.HorzBeamArm.ClearanceList(thisPanel.HorzBeamArm.CSelectedID - 1).ConductorClearance.ClearanceType = ClearanceTypeEnum.Ystring Then
                                    thisPanel.HorzBeamArm.ClearanceList(thisPanel.HorzBeamArm.CSelectedID - 1).Clearance3P = MemberTopology.AppGlobals.ViewModel.CmbHorzYInsulatorNodes.Last().Name
                                End If
                            End If
                            CmbHzC3.SelectedValue = thisPanel.HorzBeamArm.ClearanceList(thisPanel.HorzBeamArm.CSelectedID - 1).Clearance3P
                        End If
                    Else
                        ' Changing to a type without GGA_STRING clears every guy-arm value, the
                        ' left and right IP names and flags, and the HorzBeamArm itself.
                        TxtBWTLen.Text = CStr(0)
                        thisPanel.BWTLength = 0
                        TxtBWTHgt.Text = Zero2
                        thisPanel.BWTHeight = Zero2
                        TxtP4Length.Text = CStr(0)
                        thisPanel.P4Length = 0
                        TxtP4Height.Text = CStr(0)
                        thisPanel.P4Height = 0
                        TxtBHeight.Text = CStr(0)
                        thisPanel.BMHeight = 0
                        TxtBMHShift.Text = CStr(0)
                        thisPanel.BMHShift = 0
                        TxtBeamPeakDist.Text = Zero2
                        thisPanel.UnequalPeak = Zero2
                        LIPName.SelectedIndex = -1
                        thisPanel.LeftIPName = DoubleDash
                        thisPanel.WithLeftIP = False
                        TxtLIPHeight.Text = CStr(0)
                        thisPanel.LeftIPHeight = 0
                        TxtLIPWidth.Text = Zero2
                        thisPanel.LeftIPWidth = Zero2
                        RIPName.SelectedIndex = -1
                        thisPanel.RightIPName = DoubleDash
                        thisPanel.WithRightIP = False
                        TxtRIPHeight.Text = CStr(0)
                        thisPanel.RightIPHeight = 0
                        TxtRIPWidth.Text = Zero2
                        thisPanel.RightIPWidth = Zero2
                        CopyPanelProperties(DoubleDash, Row, Col)
                        thisPanel.HorzBeamArm = Nothing
                    End If
                End If

                ' Recording the type here makes the next selection compare against it.
                thisPanel.OldPanelType = thisPanel.PanelType
                ' A TopOnly panel gets zero height and no cross-arm or CAIP flags. This happens on
                ' the model before the grid search, so it holds even when the grid row is not
                ' found.
                If thisPanel.PanelType = TopOnly Then
                    thisPanel.StrPanelHeight = Zero3
                    thisPanel.PanelHeight = CDec(0)
                    thisPanel.WithLeftCrossArm = False
                    thisPanel.WithRightCrossArm = False
                    thisPanel.WithBackCrossArm = False
                    thisPanel.WithFrontCrossArm = False
                    thisPanel.WithLeftCAIP = False
                    thisPanel.WithRightCAIP = False
                    thisPanel.WithBackCAIP = False
                    thisPanel.WithFrontCAIP = False
                End If
                ' Finds the expander whose DataGrid is named L_PanelGrid plus the one-based slope
                ' number, then the panel's row container at index Col. ContainerFromIndex returns
                ' Nothing for a row not yet generated, which ends the search with no cell changes.
                For Each element As UIElement In PanelStackContainer.Children

                    Dim slopeExpander As Expander = TryCast(element, Expander)
                    If slopeExpander IsNot Nothing Then

                        ' Find the DataGrid inside the Expander
                        Dim panelsGrid As DataGrid = TryCast(slopeExpander.Content, DataGrid)

                        ' Check if the DataGrid exists and matches the Row
                        If panelsGrid IsNot Nothing AndAlso panelsGrid.Name = My.Resources.L_PanelGrid & CStr(Row + 1) Then
                            ' Locate the cell for the third column

                            ' Check if the DataGridCell exists and set its IsEnabled property
                            Dim Rowdg As DataGridRow = TryCast(panelsGrid.ItemContainerGenerator.ContainerFromIndex(Col), DataGridRow)
                            If Rowdg Is Nothing Then Exit For ' Stop if the row is not found
                            ' Column 2's cell is disabled for TopOnly and enabled otherwise. A
                            ' missing cell also ends the search.
                            Dim cellll As DataGridCell = TryCast(panelsGrid.Columns(2).GetCellContent(Rowdg)?.Parent, DataGridCell)
                            If cellll Is Nothing Then Exit For ' Stop if the cell is not found
                            If thisPanel.PanelType = TopOnly Then
                                thisPanel.StrPanelHeight = Zero3
                                thisPanel.PanelHeight = CDec(0)
                                cellll.IsEnabled = False
                                ' A TopOnly panel's wind load level becomes DoubleDash. If it is
                                ' the first panel of the first slope and another panel follows,
                                ' that next panel's level becomes NoneDash.
                                thisPanel.WindLoadLevel = DoubleDash
                                If Row = 0 And Col = 0 AndAlso MemberTopology.AppGlobals.ViewModel.SlopesList(Row).PanelsList.Count > 1 Then MemberTopology.AppGlobals.ViewModel.SlopesList(Row).PanelsList(Col + 1).WindLoadLevel = NoneDash
                            Else
                                cellll.IsEnabled = True
                            End If

                            ' Set the IsEnabled property for other cells
                            TryCast(panelsGrid.Columns(0).GetCellContent(Rowdg).Parent, DataGridCell).IsEnabled = thisPanel.PanelType <> TopOnly
                            ' Columns 0 and 3 follow the same TopOnly rule. Their cells are taken
                            ' to exist once column 2's cell did.
                            TryCast(panelsGrid.Columns(3).GetCellContent(Rowdg).Parent, DataGridCell).IsEnabled = thisPanel.PanelType <> TopOnly
                            Exit For ' Exit loop once the DataGrid and row are processed
                        End If
                    End If

                Next
                ' The geometry is rebuilt for every applied selection. Only TopOnly panels, whose
                ' height was forced to zero, then refresh their slope's panel stack.
                RebuildTowerGeometry()
                If thisPanel.PanelType = TopOnly Then

                    UpdatePanelStack(My.Resources.L_UpdateSlopeHeader, Row, 0)
                End If
            End If
        End Sub
    End Class
End Namespace
