' Event handlers that write clearance settings from ribbon controls into the crossarms of the
' currently selected slope and panel. Each handler identifies the arm from the sending control's
' name and updates the arm's clearance entry at index CSelectedID - 1. Each handler also sets
' ViewModel.IsSaveChanges to False. The arms covered are left, right, back, front and the
' horizontal beam. The shared BlockHandlers flag makes every handler return at once while it is
' set, so code that rebinds controls can do so without triggering these writes. Except for the
' vertical-load handler, each one redraws the crossarms afterwards when _RefreshCrossarms is set.
Imports System.Windows
Imports System.Windows.Controls
Imports AlreTor
Imports MemberTopology

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Ribbon Events"

    ''' <summary>
    ''' Stores the chosen conductor clearance on one arm, then rebuilds that arm's three
    ''' insulator-node lists and refreshes the arm's panel of controls.
    ''' </summary>
    Private Sub CrossArmClearance_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Or does not short-circuit, but this is harmless because neither side can throw; while
        ' BlockHandlers is set, selection changes caused by rebinding are ignored.
        If BlockHandlers Or ViewModel Is Nothing Then Return

        Dim ClearanceCtrl = TryCast(sender, ComboBox)
        ' A cleared selection (SelectedItem Nothing) is ignored, so no Nothing clearance is ever
        ' written to the model.
        If ClearanceCtrl Is Nothing OrElse ClearanceCtrl.SelectedItem Is Nothing Then Return

        ViewModel.IsSaveChanges = False
        ' CSelectedID is used as a 1-based position, so CSelectedID 1 addresses ClearanceList(0).
        With ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
            ' InStr returns the 1-based match position, or 0 when there is no match, and any
            ' nonzero result counts as True. The branches are tested in order, so a name that
            ' contains more than one arm constant goes to the first matching branch.
            If InStr(ClearanceCtrl.Name, C_LeftCA) Then
                .LeftArm.ClearanceList(.LeftArm.CSelectedID - 1).ConductorClearance = CType(ClearanceCtrl.SelectedItem, Pat_Arm.Clearance)
                ' Raised while the node lists are replaced, because rebinding the insulator combo
                ' boxes can fire their SelectionChanged handlers.
                BlockHandlers = True

                ' Each list is a new collection holding only the nodes with CanModify set. For
                ' example, if a grid has nodes A, B and C and only A and C can be modified, each
                ' combo box offers A and C.
                ViewModel.CmbLCAInsulatorNodes = New ObjectModel.ObservableCollection(Of Pat_Node)(.LeftCrossArmGrid.AllNodes.Where(Function(x) x.CanModify))
                ViewModel.CmbLCAVInsulatorNodes = New ObjectModel.ObservableCollection(Of Pat_Node)(.LeftCrossArmGrid.AllNodes.Where(Function(x) x.CanModify))
                ViewModel.CmbLCAYInsulatorNodes = New ObjectModel.ObservableCollection(Of Pat_Node)(.LeftCrossArmGrid.AllNodes.Where(Function(x) x.CanModify))

                ' Cleared before UpdateCrossarmsUI so that later user edits in the refreshed
                ' controls are handled normally.
                BlockHandlers = False

                UpdateCrossarmsUI(C_LeftCA)

            ElseIf InStr(ClearanceCtrl.Name, C_RightCA) Then
                .RightArm.ClearanceList(.RightArm.CSelectedID - 1).ConductorClearance = CType(ClearanceCtrl.SelectedItem, Pat_Arm.Clearance)
                BlockHandlers = True

                ViewModel.CmbRCAInsulatorNodes = New ObjectModel.ObservableCollection(Of Pat_Node)(.RightCrossArmGrid.AllNodes.Where(Function(x) x.CanModify))
                ViewModel.CmbRCAVInsulatorNodes = New ObjectModel.ObservableCollection(Of Pat_Node)(.RightCrossArmGrid.AllNodes.Where(Function(x) x.CanModify))
                ViewModel.CmbRCAYInsulatorNodes = New ObjectModel.ObservableCollection(Of Pat_Node)(.RightCrossArmGrid.AllNodes.Where(Function(x) x.CanModify))

                BlockHandlers = False

                UpdateCrossarmsUI(C_RightCA)

            ElseIf InStr(ClearanceCtrl.Name, C_BackCA) Then
                .BackArm.ClearanceList(.BackArm.CSelectedID - 1).ConductorClearance = CType(ClearanceCtrl.SelectedItem, Pat_Arm.Clearance)
                BlockHandlers = True

                ViewModel.CmbBCAInsulatorNodes = New ObjectModel.ObservableCollection(Of Pat_Node)(.BackCrossArmGrid.AllNodes.Where(Function(x) x.CanModify))
                ViewModel.CmbBCAVInsulatorNodes = New ObjectModel.ObservableCollection(Of Pat_Node)(.BackCrossArmGrid.AllNodes.Where(Function(x) x.CanModify))
                ViewModel.CmbBCAYInsulatorNodes = New ObjectModel.ObservableCollection(Of Pat_Node)(.BackCrossArmGrid.AllNodes.Where(Function(x) x.CanModify))

                BlockHandlers = False

                UpdateCrossarmsUI(C_BackCA)

            ElseIf InStr(ClearanceCtrl.Name, C_FrontCA) Then
                .FrontArm.ClearanceList(.FrontArm.CSelectedID - 1).ConductorClearance = CType(ClearanceCtrl.SelectedItem, Pat_Arm.Clearance)
                BlockHandlers = True

                ViewModel.CmbFCAInsulatorNodes = New ObjectModel.ObservableCollection(Of Pat_Node)(.FrontCrossArmGrid.AllNodes.Where(Function(x) x.CanModify))
                ViewModel.CmbFCAVInsulatorNodes = New ObjectModel.ObservableCollection(Of Pat_Node)(.FrontCrossArmGrid.AllNodes.Where(Function(x) x.CanModify))
                ViewModel.CmbFCAYInsulatorNodes = New ObjectModel.ObservableCollection(Of Pat_Node)(.FrontCrossArmGrid.AllNodes.Where(Function(x) x.CanModify))

                BlockHandlers = False

                UpdateCrossarmsUI(C_FrontCA)

            ElseIf InStr(ClearanceCtrl.Name, C_HorzBeam) Then
                .HorzBeamArm.ClearanceList(.HorzBeamArm.CSelectedID - 1).ConductorClearance = CType(ClearanceCtrl.SelectedItem, Pat_Arm.Clearance)
                BlockHandlers = True

                ' The horizontal beam has no grid of its own, so its lists are built from the
                ' panel's AllNodes.
                ViewModel.CmbHorzInsulatorNodes = New ObjectModel.ObservableCollection(Of Pat_Node)(.AllNodes.Where(Function(x) x.CanModify))
                ViewModel.CmbHorzVInsulatorNodes = New ObjectModel.ObservableCollection(Of Pat_Node)(.AllNodes.Where(Function(x) x.CanModify))
                ViewModel.CmbHorzYInsulatorNodes = New ObjectModel.ObservableCollection(Of Pat_Node)(.AllNodes.Where(Function(x) x.CanModify))

                BlockHandlers = False

                UpdateCrossarmsUI(C_HorzBeam)
            End If
        End With

        ' This runs even when no branch matched the control name; RefreshDrawing receives False
        ' and True.
        If _RefreshCrossarms Then RefreshDrawing(False, True)

    End Sub

    ''' <summary>
    ''' Stores one of the three insulator-point selections for the current clearance entry. The
    ''' second and third points also update the clearance nodes.
    ''' </summary>
    Private Sub CmbCAInsulatorPoint_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If BlockHandlers Or ViewModel Is Nothing Then Return

        ' Uses e.Source rather than sender; this assumes the event's source is the insulator
        ' ComboBox itself.
        Dim clearanceCtrl = TryCast(e.Source, ComboBox)

        If clearanceCtrl IsNot Nothing Then
            Dim CN1, CN2 As Pat_Node
            ' Both node variables start as Nothing and are passed to UpdateClearanceNodes; they
            ' are not read again afterwards.
            CN1 = Nothing : CN2 = Nothing

            ViewModel.IsSaveChanges = False
            With ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
                ' Names are compared for exact equality here, unlike the InStr substring tests in
                ' the other handlers.
                If clearanceCtrl.Name = LeftCA_1P Then
                    ' SelectedValue is assigned without conversion, so its type must fit
                    ' Clearance1P.
                    .LeftArm.ClearanceList(.LeftArm.CSelectedID - 1).Clearance1P = clearanceCtrl.SelectedValue
                ElseIf clearanceCtrl.Name = LeftCA_2P Then
                    .LeftArm.ClearanceList(.LeftArm.CSelectedID - 1).Clearance2P = clearanceCtrl.SelectedValue

                    ' The second-point branches pass CN1 then CN2; the third-point branches pass
                    ' them in the opposite order.
                    UpdateClearanceNodes(SlopeSelected, PanelSelected, .LeftArm.ClearanceList(.LeftArm.CSelectedID - 1), Pat_Enums.CrossArmTypes.Left.ToString, CN1, CN2)
                ElseIf clearanceCtrl.Name = LeftCA_3P Then
                    .LeftArm.ClearanceList(.LeftArm.CSelectedID - 1).Clearance3P = clearanceCtrl.SelectedValue

                    UpdateClearanceNodes(SlopeSelected, PanelSelected, .LeftArm.ClearanceList(.LeftArm.CSelectedID - 1), Pat_Enums.CrossArmTypes.Left.ToString, CN2, CN1)

                ElseIf clearanceCtrl.Name = RightCA_1P Then
                    .RightArm.ClearanceList(.RightArm.CSelectedID - 1).Clearance1P = clearanceCtrl.SelectedValue
                ElseIf clearanceCtrl.Name = RightCA_2P Then
                    .RightArm.ClearanceList(.RightArm.CSelectedID - 1).Clearance2P = clearanceCtrl.SelectedValue

                    UpdateClearanceNodes(SlopeSelected, PanelSelected, .RightArm.ClearanceList(.RightArm.CSelectedID - 1), Pat_Enums.CrossArmTypes.Right.ToString, CN1, CN2)

                ElseIf clearanceCtrl.Name = RightCA_3P Then
                    .RightArm.ClearanceList(.RightArm.CSelectedID - 1).Clearance3P = clearanceCtrl.SelectedValue

                    UpdateClearanceNodes(SlopeSelected, PanelSelected, .RightArm.ClearanceList(.RightArm.CSelectedID - 1), Pat_Enums.CrossArmTypes.Right.ToString, CN2, CN1)

                ElseIf clearanceCtrl.Name = BackCA_1P Then
                    .BackArm.ClearanceList(.BackArm.CSelectedID - 1).Clearance1P = clearanceCtrl.SelectedValue
                ElseIf clearanceCtrl.Name = BackCA_2P Then
                    .BackArm.ClearanceList(.BackArm.CSelectedID - 1).Clearance2P = clearanceCtrl.SelectedValue

                    UpdateClearanceNodes(SlopeSelected, PanelSelected, .BackArm.ClearanceList(.BackArm.CSelectedID - 1), Pat_Enums.CrossArmTypes.Back.ToString, CN1, CN2)

                ElseIf clearanceCtrl.Name = BackCA_3P Then
                    .BackArm.ClearanceList(.BackArm.CSelectedID - 1).Clearance3P = clearanceCtrl.SelectedValue

                    UpdateClearanceNodes(SlopeSelected, PanelSelected, .BackArm.ClearanceList(.BackArm.CSelectedID - 1), Pat_Enums.CrossArmTypes.Back.ToString, CN2, CN1)

                ElseIf clearanceCtrl.Name = FrontCA_1P Then
                    .FrontArm.ClearanceList(.FrontArm.CSelectedID - 1).Clearance1P = clearanceCtrl.SelectedValue
                ElseIf clearanceCtrl.Name = FrontCA_2P Then
                    .FrontArm.ClearanceList(.FrontArm.CSelectedID - 1).Clearance2P = clearanceCtrl.SelectedValue

                    UpdateClearanceNodes(SlopeSelected, PanelSelected, .FrontArm.ClearanceList(.FrontArm.CSelectedID - 1), Pat_Enums.CrossArmTypes.Front.ToString, CN1, CN2)

                ElseIf clearanceCtrl.Name = FrontCA_3P Then
                    .FrontArm.ClearanceList(.FrontArm.CSelectedID - 1).Clearance3P = clearanceCtrl.SelectedValue

                    UpdateClearanceNodes(SlopeSelected, PanelSelected, .FrontArm.ClearanceList(.FrontArm.CSelectedID - 1), Pat_Enums.CrossArmTypes.Front.ToString, CN2, CN1)

                ElseIf clearanceCtrl.Name = HorzBeamCA_1P Then
                    .HorzBeamArm.ClearanceList(.HorzBeamArm.CSelectedID - 1).Clearance1P = clearanceCtrl.SelectedValue
                ElseIf clearanceCtrl.Name = HorzBeamCA_2P Then
                    .HorzBeamArm.ClearanceList(.HorzBeamArm.CSelectedID - 1).Clearance2P = clearanceCtrl.SelectedValue

                    ' The horizontal beam passes C_HorzBeam as its type string, while the other
                    ' arms pass the name of a CrossArmTypes member.
                    UpdateClearanceNodes(SlopeSelected, PanelSelected, .HorzBeamArm.ClearanceList(.HorzBeamArm.CSelectedID - 1), C_HorzBeam, CN1, CN2)
                ElseIf clearanceCtrl.Name = HorzBeamCA_3P Then
                    .HorzBeamArm.ClearanceList(.HorzBeamArm.CSelectedID - 1).Clearance3P = clearanceCtrl.SelectedValue

                    UpdateClearanceNodes(SlopeSelected, PanelSelected, .HorzBeamArm.ClearanceList(.HorzBeamArm.CSelectedID - 1), C_HorzBeam, CN2, CN1)
                End If
            End With

            ' Redraws only when the event source was a ComboBox; a selection with no matching name
            ' still redraws.
            If _RefreshCrossarms Then RefreshDrawing(False, True)

        End If

    End Sub

    ''' <summary>
    ''' Copies the check box state into UsePilot on the arm's current clearance entry, choosing the
    ''' arm by substring match on the control name.
    ''' </summary>
    Private Sub CAUsePilot_Checked(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Or ViewModel Is Nothing Then Return

        Dim PilotCtrl = TryCast(sender, CheckBox)
        If PilotCtrl IsNot Nothing Then

            ViewModel.IsSaveChanges = False
            With ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
                If InStr(PilotCtrl.Name, C_LeftCA) Then
                    ' IsChecked is a nullable Boolean in WPF, so a three-state check box can
                    ' supply Nothing here.
                    .LeftArm.ClearanceList(.LeftArm.CSelectedID - 1).UsePilot = PilotCtrl.IsChecked

                ElseIf InStr(PilotCtrl.Name, C_RightCA) Then
                    .RightArm.ClearanceList(.RightArm.CSelectedID - 1).UsePilot = PilotCtrl.IsChecked

                ElseIf InStr(PilotCtrl.Name, C_BackCA) Then
                    .BackArm.ClearanceList(.BackArm.CSelectedID - 1).UsePilot = PilotCtrl.IsChecked

                ElseIf InStr(PilotCtrl.Name, C_FrontCA) Then
                    .FrontArm.ClearanceList(.FrontArm.CSelectedID - 1).UsePilot = PilotCtrl.IsChecked

                ElseIf InStr(PilotCtrl.Name, C_HorzBeam) Then
                    .HorzBeamArm.ClearanceList(.HorzBeamArm.CSelectedID - 1).UsePilot = PilotCtrl.IsChecked

                End If
            End With

            ' Redraw follows the same _RefreshCrossarms rule as the other handlers.
            If _RefreshCrossarms Then RefreshDrawing(False, True)

        End If

    End Sub

    ''' <summary>
    ''' Stores the selected minimum uplift load on the current clearance entry of the arm named by
    ''' the combo box.
    ''' </summary>
    Private Sub CmbCAVerticalLoad_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If BlockHandlers Or ViewModel Is Nothing Then Return

        Dim CmbLoad = TryCast(sender, ComboBox)
        ' This handler also requires at least one slope to exist. And evaluates both sides, which
        ' is safe here because ViewModel was already checked for Nothing.
        If (CmbLoad IsNot Nothing AndAlso CmbLoad.SelectedItem IsNot Nothing) And ViewModel.SlopesList.Any Then
            ViewModel.IsSaveChanges = False
            With ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
                If InStr(CmbLoad.Name, C_LeftCA) Then
                    ' SelectedItem is assigned as an Object, so its runtime type must convert to
                    ' MinUpliftLoad.
                    .LeftArm.ClearanceList(.LeftArm.CSelectedID - 1).MinUpliftLoad = CmbLoad.SelectedItem

                ElseIf InStr(CmbLoad.Name, C_RightCA) Then
                    .RightArm.ClearanceList(.RightArm.CSelectedID - 1).MinUpliftLoad = CmbLoad.SelectedItem

                ElseIf InStr(CmbLoad.Name, C_BackCA) Then
                    .BackArm.ClearanceList(.BackArm.CSelectedID - 1).MinUpliftLoad = CmbLoad.SelectedItem

                ElseIf InStr(CmbLoad.Name, C_FrontCA) Then
                    .FrontArm.ClearanceList(.FrontArm.CSelectedID - 1).MinUpliftLoad = CmbLoad.SelectedItem

                ElseIf InStr(CmbLoad.Name, C_HorzBeam) Then
                    ' Unlike the other handlers, this one does not redraw after the value changes.
                    .HorzBeamArm.ClearanceList(.HorzBeamArm.CSelectedID - 1).MinUpliftLoad = CmbLoad.SelectedItem

                End If
            End With

        End If
    End Sub

#End Region

End Class
End Namespace
