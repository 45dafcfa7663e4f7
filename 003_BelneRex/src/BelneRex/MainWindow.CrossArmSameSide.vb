' Copies one cross-arm's setup of the selected panel onto its opposite arm and keeps the
' inclined-peak grids in step with their checkboxes. The two Same buttons copy left onto right and
' back onto front. Each fills the target side's controls from the source arm and raises LostFocus
' on each text box so the box's normal edit handling runs. It copies the clearance list and the
' double-slope flag straight into the target arm's model. The _RefreshCrossarms and _RefreshCAIP
' flags stay false until just before the last field of each group, so only that final LostFocus
' sees them set. The checkbox handler creates or drops the inclined-peak grid for the toggled
' position and rebuilds the peaks via UpdateCaipPanels when _RefreshCAIP allows.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Threading

Imports BelneRex.MainViewModel

Imports AlreTor
Imports System.Collections.ObjectModel
Imports BelneRex.MainWindow
Imports Resources2.ResourceStrings
Imports HelixToolkit.Wpf.SharpDX
Imports Xbim.Ifc4.RepresentationResource
Imports MemberTopology

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' Copies the left arm of the panel at SlopeSelected/PanelSelected onto the right arm's
    ''' controls and model. The right-side controls are filled first, and only then is the drawing
    ''' refreshed.
    ''' </summary>
    Private Sub BtnSameLeft_Click(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Then Return
        If AppGlobals.ViewModel Is Nothing Then Exit Sub

        ' IsChecked is nullable, so only an explicit False stops here. An indeterminate checkbox
        ' compares to Nothing, and the If treats that as not true.
        If ChkLCA.IsChecked = False Then
            MsgBox(msg_Shell_NoCArm, MsgBoxStyle.Information, msg_Shell_Attention)
            Exit Sub
        End If

        With AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)

            If .LeftArm Is Nothing Then Exit Sub
            ' Held false through every LostFocus raised below except the last one (RCAOWidth). The
            ' intermediate field updates therefore run with the cross-arm refresh flag off.
            _RefreshCrossarms = False

            RCAName.SelectedItem = .LeftArm.PanelPattern
            RCAInverted.IsChecked = .LeftArm.IsInverted
            RCAMirrored.IsChecked = .LeftArm.IsMirrored
            RCAWindLoad.IsChecked = .LeftArm.WindLoadAtTip
            ' Body points are not copied verbatim but passed through Get_XSymmetryNode_Name first.
            ' The back-to-front copy uses the Y variant instead.
            CmbRCABP1.SelectedValue = .Get_XSymmetryNode_Name(.LeftCABody1P)
            CmbRCABP2.SelectedValue = .Get_XSymmetryNode_Name(.LeftCABody2P)

            RCAProjection.Text = .LeftArm.Projection
            ' Setting Text alone does not fire LostFocus, so the event is raised by hand to run
            ' the box's usual commit handling for the new value.
            RCAProjection.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))
            RCAEndWidth.Text = .LeftArm.EndWidth
            RCAEndWidth.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))
            ' Taken from the left auto-width toggle button's current state, not from the arm
            ' model.
            BtnRAutoEndW.IsChecked = BtnLAutoEndW.IsChecked

            RCATipHeight.Text = .LeftArm.TipHeight
            RCATipHeight.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))

            ' Written to the model directly, before the slope lengths and heights are pushed
            ' through their text boxes.
            .RightArm.WithDoubleSlope = .LeftArm.WithDoubleSlope

            RCALength.Text = .LeftArm.OArmSlope.SlopeBotLength
            RCALength.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))

            RCAOLength.Text = .LeftArm.OArmSlope.SlopeTopLength
            RCAOLength.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))

            RCAHeight.Text = .LeftArm.OArmSlope.SlopeHeightShift
            RCAHeight.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))

            ' The opposite height and the two widths come from panel-level L-prefixed properties,
            ' not from the arm's OArmSlope.
            RCAOHeight.Text = .LSlopeOHeight
            RCAOHeight.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))

            RCAWidth.Text = .LSlopeWidth
            RCAWidth.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))

            RCAOWidth.Text = .LSlopeOWidth
            ' Turned back on just before the final LostFocus, so this last width update is the one
            ' that runs with the flag set.
            _RefreshCrossarms = True
            RCAOWidth.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))

            ChkRBWTW.IsChecked = .LeftArm.OArmSlope.BotWbasedonTopW

            ' Replaces the right arm's list with fresh ClearanceData objects, so entries are not
            ' shared between the arms. ConductorClearance is re-resolved by ID from
            ' UI_ClearanceList and ends up Nothing when no entry has that ID.
            .RightArm.ClearanceList = New List(Of Pat_Arm.ClearanceData)
            For Each Clrd In .LeftArm.ClearanceList
                .RightArm.ClearanceList.Add(New Pat_Arm.ClearanceData With {.ClrID = Clrd.ClrID, _
                                .ConductorClearance = AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault(Function(t) t.ID = Clrd.ConductorClearance.ID),
                                .Clearance1P = Clrd.Clearance1P, .Clearance2P = Clrd.Clearance2P, _
                                .Clearance3P = Clrd.Clearance3P, .VStringLength = Clrd.VStringLength, _
                                .VStringAngle = Clrd.VStringAngle, .YStringLength = Clrd.YStringLength, _
                                .YStringAngle = Clrd.YStringAngle, .MinUpliftLoad = Clrd.MinUpliftLoad, _
                                .UsePilot = Clrd.UsePilot})
            Next
            ' CSelectedID is treated as 1-based. For example, CSelectedID 2 selects combo index 1,
            ' and 0 gives index -1, which is no selection.
            .RightArm.CSelectedID = .LeftArm.CSelectedID
            TxtRCAnC.Value = .RightArm.ClearanceList.Count

            CmbRCAClID.ItemsSource = .RightArm.ClearanceList
            CmbRCAClID.SelectedIndex = .RightArm.CSelectedID - 1

            ' The circuit ID is likewise mapped to a 0-based index, so ID 3 selects the third
            ' entry.
            RCACircuitID.SelectedIndex = .LeftArm.ConductorCircuit.ID - 1

            ' The arm drawing is refreshed before the inclined-peak part, which is handled only
            ' when the left side has one.
            RefreshDrawing(False, False)

            ' When the value changes, WPF raises the checkbox's Checked or Unchecked event.
            ChkRCAIP.IsChecked = .WithLeftCAIP

            If .WithLeftCAIP Then
                ' Held false while the pattern, nodes and height are copied, then re-enabled
                ' before the width's LostFocus.
                _RefreshCAIP = False

                RCAIPName.SelectedItem = .LeftCAIPGrid.PanelPattern

                ' msg_Shell_CLarge is the placeholder entry and has no type. Any other pattern is
                ' looked up in FullInclinedPeakNamesList by the pattern the combo now shows.
                If .LeftCAIPGrid.PanelPattern <> msg_Shell_CLarge Then .RightCAIPGrid.PanelType = _
                    AppGlobals.ViewModel.FullInclinedPeakNamesList.FirstOrDefault(Function(t) t.PanelPattern = RCAIPName.SelectedItem).PanelType

                RefreshPanelCAIP(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), Pat_Enums.PanelPositionEnum.RCA, True)

                ' The inclined-peak nodes are copied unchanged, unlike the body points above,
                ' which go through the symmetry lookup.
                CmbRCAIPP1.SelectedValue = .LeftCAIP1
                CmbRCAIPP2.SelectedValue = .LeftCAIP2

                RCAIPWindLoad.IsChecked = LCAIPWindLoad.IsChecked

                TxtRCAIPHeight.Text = .LeftCAIPHeight
                TxtRCAIPHeight.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))
                _RefreshCAIP = True

                TxtRCAIPWidth.Text = .LeftCAIPWidth
                TxtRCAIPWidth.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))

            End If

        End With


    End Sub

    ''' <summary>
    ''' Same sequence as the left-to-right copy, mapping back onto front. It uses
    ''' Get_YSymmetryNode_Name and the B/F-prefixed controls and properties.
    ''' </summary>
    Private Sub BtnSameBack_Click(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Then Return
        If AppGlobals.ViewModel Is Nothing Then Exit Sub

        If ChkBCA.IsChecked = False Then
            MsgBox(msg_Shell_NoBCArm, MsgBoxStyle.Information, msg_Shell_Attention)
            Exit Sub
        End If

        With AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)

            If .BackArm Is Nothing Then Exit Sub
            _RefreshCrossarms = False

            FCAName.SelectedItem = .BackArm.PanelPattern
            FCAInverted.IsChecked = .BackArm.IsInverted
            FCAMirrored.IsChecked = .BackArm.IsMirrored
            FCAWindLoad.IsChecked = .BackArm.WindLoadAtTip
            CmbFCABP1.SelectedValue = .Get_YSymmetryNode_Name(.BackCABody1P)
            CmbFCABP2.SelectedValue = .Get_YSymmetryNode_Name(.BackCABody2P)

            FCAProjection.Text = .BackArm.Projection
            FCAProjection.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))
            FCAEndWidth.Text = .BackArm.EndWidth
            FCAEndWidth.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))
            ' Copied from the back side's auto-width toggle, not from the model.
            BtnFAutoEndW.IsChecked = BtnBAutoEndW.IsChecked

            FCATipHeight.Text = .BackArm.TipHeight
            FCATipHeight.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))

            .FrontArm.WithDoubleSlope = .BackArm.WithDoubleSlope

            FCALength.Text = .BackArm.OArmSlope.SlopeBotLength
            FCALength.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))

            FCAOLength.Text = .BackArm.OArmSlope.SlopeTopLength
            FCAOLength.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))

            FCAHeight.Text = .BackArm.OArmSlope.SlopeHeightShift
            FCAHeight.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))

            FCAOHeight.Text = .BSlopeOHeight
            FCAOHeight.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))

            FCAWidth.Text = .BSlopeWidth
            FCAWidth.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))

            FCAOWidth.Text = .BSlopeOWidth
            ' As on the right side, only the last width's LostFocus runs with the cross-arm
            ' refresh flag set.
            _RefreshCrossarms = True
            FCAOWidth.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))

            ChkFBWTW.IsChecked = .BackArm.OArmSlope.BotWbasedonTopW

            ' Fresh copies again, with ConductorClearance re-resolved by ID against
            ' UI_ClearanceList.
            .FrontArm.ClearanceList = New List(Of Pat_Arm.ClearanceData)
            For Each Clrd In .BackArm.ClearanceList
                .FrontArm.ClearanceList.Add(New Pat_Arm.ClearanceData With {.ClrID = Clrd.ClrID, _
                            .ConductorClearance = AppGlobals.ViewModel.UI_ClearanceList.FirstOrDefault(Function(t) t.ID = Clrd.ConductorClearance.ID),
                            .Clearance1P = Clrd.Clearance1P, .Clearance2P = Clrd.Clearance2P, _
                            .Clearance3P = Clrd.Clearance3P, .VStringLength = Clrd.VStringLength, _
                            .VStringAngle = Clrd.VStringAngle, .YStringLength = Clrd.YStringLength, _
                            .YStringAngle = Clrd.YStringAngle, .MinUpliftLoad = Clrd.MinUpliftLoad, _
                            .UsePilot = Clrd.UsePilot})
            Next
            .FrontArm.CSelectedID = .BackArm.CSelectedID
            TxtFCAnC.Value = .FrontArm.ClearanceList.Count

            CmbFCAClID.ItemsSource = .FrontArm.ClearanceList
            ' 1-based ID to 0-based index, as for the right arm.
            CmbFCAClID.SelectedIndex = .FrontArm.CSelectedID - 1

            FCACircuitID.SelectedIndex = .BackArm.ConductorCircuit.ID - 1

            RefreshDrawing(False, False)

            ChkFCAIP.IsChecked = .WithBackCAIP

            If .WithBackCAIP Then
                _RefreshCAIP = False

                FCAIPName.SelectedItem = .BackCAIPGrid.PanelPattern

                ' The placeholder pattern is skipped; otherwise the front grid takes the type that
                ' matches the pattern shown in FCAIPName.
                If .BackCAIPGrid.PanelPattern <> msg_Shell_CLarge Then .FrontCAIPGrid.PanelType = _
                    AppGlobals.ViewModel.FullInclinedPeakNamesList.FirstOrDefault(Function(t) t.PanelPattern = FCAIPName.SelectedItem).PanelType

                RefreshPanelCAIP(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), Pat_Enums.PanelPositionEnum.FCA, True)

                CmbFCAIPP1.SelectedValue = .BackCAIP1
                CmbFCAIPP2.SelectedValue = .BackCAIP2

                FCAIPWindLoad.IsChecked = BCAIPWindLoad.IsChecked

                TxtFCAIPHeight.Text = .BackCAIPHeight
                TxtFCAIPHeight.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))
                _RefreshCAIP = True

                TxtFCAIPWidth.Text = .BackCAIPWidth
                TxtFCAIPWidth.RaiseEvent(New RoutedEventArgs(Control.LostFocusEvent))
            End If
        End With
    End Sub

    ''' <summary>
    ''' Shared by the four inclined-peak checkboxes and told apart by the sender's Name. It creates
    ''' or discards that position's grid, then optionally rebuilds the peaks.
    ''' </summary>
    Private Sub CAInclinedPeak_CheckedChanged(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Then Return
        If AppGlobals.ViewModel Is Nothing Then Exit Sub
        Dim ChkCAIP = CType(sender, CheckBox)
        If ChkCAIP Is Nothing Then Exit Sub

        ' Cleared on every toggle that gets past the guards, whatever branch follows.
        AppGlobals.ViewModel.IsSaveChanges = False

        Dim UPanel = AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
        Dim LPosition As Pat_Enums.PanelPositionEnum

        ' LPosition is assigned only in a matching branch. A sender whose name matches none of the
        ' four keeps the enum's zero value and changes nothing in the model.
        If ChkCAIP.Name = sh_LCAIP Then
            LPosition = Pat_Enums.PanelPositionEnum.LCAIP

            If ChkCAIP.IsChecked Then
                UPanel.WithLeftCAIP = True
                ' An existing grid is reused, so its earlier settings survive unchecking and
                ' rechecking only while it has not been set to Nothing.
                If UPanel.LeftCAIPGrid Is Nothing Then UPanel.LeftCAIPGrid = New Pat_Panel

                ' The placeholder entry carries no pattern, so the grid keeps whatever pattern and
                ' type it already had.
                If LCAIPName.SelectedItem <> msg_Shell_CLarge Then
                    UPanel.LeftCAIPGrid.PanelPattern = LCAIPName.SelectedItem
                    UPanel.LeftCAIPGrid.PanelType = AppGlobals.ViewModel.FullInclinedPeakNamesList.FirstOrDefault(Function(t) t.PanelPattern = UPanel.LeftCAIPGrid.PanelPattern).PanelType
                End If

                ' The node choices are the left cross-arm's nodes lying exactly on local Y = 0
                ' with positive X. For example, (1.2, 0) is included, while (0, 0) and (1.2, 0.01)
                ' are not.
                AppGlobals.ViewModel.CmbLCAIPNodes = New ObservableCollection(Of Pat_Node)(UPanel.LeftCrossArmGrid.AllNodes.Where(Function(t) t.LocalLocation.X > 0 And t.LocalLocation.Y = 0))
                ' Only real selections overwrite the stored nodes; the placeholder leaves the
                ' previous value.
                If CmbLCAIPP1.SelectedValue <> msg_Shell_CLarge Then UPanel.LeftCAIP1 = CmbLCAIPP1.SelectedValue
                If CmbLCAIPP2.SelectedValue <> msg_Shell_CLarge Then UPanel.LeftCAIP2 = CmbLCAIPP2.SelectedValue
                ' The checkbox follows the grid's WindLoadAtTip. For a newly created Pat_Panel,
                ' that is its default value.
                LCAIPWindLoad.IsChecked = UPanel.LeftCAIPGrid.WindLoadAtTip

            Else
                ' Dropping the grid means a later re-check starts from a new Pat_Panel, and the
                ' pattern is reapplied from the combo.
                UPanel.WithLeftCAIP = False
                UPanel.LeftCAIPGrid = Nothing

            End If

        ElseIf ChkCAIP.Name = sh_RCAIP Then
            ' Same steps for the right side, using the right cross-arm's nodes and the R-prefixed
            ' controls.
            LPosition = Pat_Enums.PanelPositionEnum.RCAIP

            If ChkCAIP.IsChecked Then
                UPanel.WithRightCAIP = True
                If UPanel.RightCAIPGrid Is Nothing Then UPanel.RightCAIPGrid = New Pat_Panel

                If RCAIPName.SelectedItem <> msg_Shell_CLarge Then
                    UPanel.RightCAIPGrid.PanelPattern = RCAIPName.SelectedItem
                    UPanel.RightCAIPGrid.PanelType = AppGlobals.ViewModel.FullInclinedPeakNamesList.FirstOrDefault(Function(t) t.PanelPattern = UPanel.RightCAIPGrid.PanelPattern).PanelType
                End If

                AppGlobals.ViewModel.CmbRCAIPNodes = New ObservableCollection(Of Pat_Node)(UPanel.RightCrossArmGrid.AllNodes.Where(Function(t) t.LocalLocation.X > 0 And t.LocalLocation.Y = 0))
                If CmbRCAIPP1.SelectedValue <> msg_Shell_CLarge Then UPanel.RightCAIP1 = CmbRCAIPP1.SelectedValue
                If CmbRCAIPP2.SelectedValue <> msg_Shell_CLarge Then UPanel.RightCAIP2 = CmbRCAIPP2.SelectedValue
                RCAIPWindLoad.IsChecked = UPanel.RightCAIPGrid.WindLoadAtTip

            Else
                UPanel.WithRightCAIP = False
                UPanel.RightCAIPGrid = Nothing

            End If

        ElseIf ChkCAIP.Name = sh_BCAIP Then
            ' Same steps for the back side.
            LPosition = Pat_Enums.PanelPositionEnum.BCAIP

            If ChkCAIP.IsChecked Then
                UPanel.WithBackCAIP = True
                If UPanel.BackCAIPGrid Is Nothing Then UPanel.BackCAIPGrid = New Pat_Panel

                If BCAIPName.SelectedItem <> msg_Shell_CLarge Then
                    UPanel.BackCAIPGrid.PanelPattern = BCAIPName.SelectedItem
                    UPanel.BackCAIPGrid.PanelType = AppGlobals.ViewModel.FullInclinedPeakNamesList.FirstOrDefault(Function(t) t.PanelPattern = UPanel.BackCAIPGrid.PanelPattern).PanelType
                End If

                AppGlobals.ViewModel.CmbBCAIPNodes = New ObservableCollection(Of Pat_Node)(UPanel.BackCrossArmGrid.AllNodes.Where(Function(t) t.LocalLocation.X > 0 And t.LocalLocation.Y = 0))
                If CmbBCAIPP1.SelectedValue <> msg_Shell_CLarge Then UPanel.BackCAIP1 = CmbBCAIPP1.SelectedValue
                If CmbBCAIPP2.SelectedValue <> msg_Shell_CLarge Then UPanel.BackCAIP2 = CmbBCAIPP2.SelectedValue
                BCAIPWindLoad.IsChecked = UPanel.BackCAIPGrid.WindLoadAtTip

            Else
                UPanel.WithBackCAIP = False
                UPanel.BackCAIPGrid = Nothing

            End If

        ElseIf ChkCAIP.Name = sh_FCAIP Then
            ' Same steps for the front side.
            LPosition = Pat_Enums.PanelPositionEnum.FCAIP

            If ChkCAIP.IsChecked Then
                UPanel.WithFrontCAIP = True
                If UPanel.FrontCAIPGrid Is Nothing Then UPanel.FrontCAIPGrid = New Pat_Panel

                If FCAIPName.SelectedItem <> msg_Shell_CLarge Then
                    UPanel.FrontCAIPGrid.PanelPattern = FCAIPName.SelectedItem
                    UPanel.FrontCAIPGrid.PanelType = AppGlobals.ViewModel.FullInclinedPeakNamesList.FirstOrDefault(Function(t) t.PanelPattern = UPanel.FrontCAIPGrid.PanelPattern).PanelType
                End If

                AppGlobals.ViewModel.CmbFCAIPNodes = New ObservableCollection(Of Pat_Node)(UPanel.FrontCrossArmGrid.AllNodes.Where(Function(t) t.LocalLocation.X > 0 And t.LocalLocation.Y = 0))
                If CmbFCAIPP1.SelectedValue <> msg_Shell_CLarge Then UPanel.FrontCAIP1 = CmbFCAIPP1.SelectedValue
                If CmbFCAIPP2.SelectedValue <> msg_Shell_CLarge Then UPanel.FrontCAIP2 = CmbFCAIPP2.SelectedValue
                FCAIPWindLoad.IsChecked = UPanel.FrontCAIPGrid.WindLoadAtTip

            Else
                UPanel.WithFrontCAIP = False
                UPanel.FrontCAIPGrid = Nothing

            End If
        End If


        ' While a Same button holds _RefreshCAIP false, a toggle handled here updates the model
        ' but skips this rebuild. The rebuild passes the toggled position and the current slope.
        If _RefreshCAIP Then
            UpdateCaipPanels(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), AppGlobals.ViewModel.SlopesList(SlopeSelected), True, LPosition)
        End If

    End Sub

End Class

End Namespace
