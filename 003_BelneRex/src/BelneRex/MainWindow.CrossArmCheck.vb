' Handles the four cross-arm check boxes (left, right, back, front) of the selected panel by
' turning that arm on or off in the view model and setting up the controls that edit it. Turning
' an arm on creates its arm data if missing and gives it a new cross-arm grid, a default circuit
' and a first clearance entry. It then refreshes the node lists the combo boxes read from and
' fills any empty body or clearance point selections with default node names. Turning an arm off
' clears its flag and drops its grid but keeps the arm data. In both cases BuildCrossArms then
' redraws that position, and the panel button goes back to its default colours once no arm is
' left.
Imports System.Collections.ObjectModel
Imports Ookii.Dialogs.Wpf
Imports HelixToolkit.SharpDX.Core
Imports AlreTor
Imports AlreTor.Pat_Enums
Imports PatGen
Imports Tekla.Structures.Model
Imports BelneRex.FunctionsLocalized
Imports Panel = BelneRex.MainViewModel.PanelGrid
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Controls.Primitives
Imports MemberTopology


Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Arms"
    ''' <summary>
    ''' ChkLCA, ChkRCA, ChkBCA and ChkFCA all use this handler. The branch is chosen by comparing
    ''' the sender's Name with each box's Name, and the four branches repeat the same steps for
    ''' their own arm, grid, node lists and controls. Changes always go to the panel at
    ''' PanelSelected in the slope at SlopeSelected.
    ''' </summary>
    Private Sub CrossArmCheck_CheckedChanged(sender As Object, e As RoutedEventArgs)
        ' Returns at once while BlockHandlers is set. This method sets the same flag around its
        ' own list updates, so changes made by code rather than by the user are ignored.
        If BlockHandlers Then Exit Sub
        ' There is nothing to update until the view model exists.
        If AppGlobals.ViewModel Is Nothing Then Exit Sub

        ' CType throws if sender is not a CheckBox. A Nothing sender gives Nothing, which skips
        ' all updates but still reaches the button colour check at the end.
        Dim arm As CheckBox = CType(sender, CheckBox)
        ' SlopeSelected and PanelSelected must point at an existing slope and panel. This
        ' reference is shared by all branches and by the colour reset below.
        Dim panel = AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
        ' Keeps the enum's default value if the sender matches none of the four boxes, and that
        ' value is still passed to BuildCrossArms.
        Dim panelpos As PanelPositionEnum

        If arm IsNot Nothing Then

            ' IsSaveChanges is cleared on every toggle, whether the box was checked or unchecked.
            AppGlobals.ViewModel.IsSaveChanges = False

            ' Updating back-end variables
            If arm.Name = ChkLCA.Name Then
                panelpos = PanelPositionEnum.LCA
                ' IsChecked is a nullable Boolean. In VB, an indeterminate (Nothing) state counts
                ' as False here and takes the removal path.
                If arm.IsChecked Then
                    panel.WithLeftCrossArm = True

                    ' An existing arm is kept along with its clearance list and settings, so
                    ' checking the box again restores earlier choices. Only a brand-new arm resets
                    ' the conductor count box to 1.
                    If panel.LeftArm Is Nothing Then
                        panel.LeftArm = New Pat_Arm()
                        TxtLCAnC.Value = 1
                    End If

                    ' The grid is replaced on every check, even when the arm already existed, so
                    ' the insulator node lists below come from this new grid and not from any
                    ' earlier one.
                    panel.LeftCrossArmGrid = New Pat_Panel()

                    ' Always resets the arm's circuit to the first entry of UI_CircuitList. First
                    ' throws if that list is empty.
                    panel.LeftArm.ConductorCircuit = AppGlobals.ViewModel.UI_CircuitList.First()
                    ' Seeds one clearance entry with ClrID 1, the first clearance definition and
                    ' all three points at the NONE value. This guarantees an item at index 0 for
                    ' the ClearanceList(CSelectedID - 1) lookups below. An existing list is left
                    ' unchanged, and UI_ClearanceList must not be empty.
                    If Not panel.LeftArm.ClearanceList.Any Then panel.LeftArm.ClearanceList.Add(New Pat_Arm.ClearanceData() With {.ClrID = 1, .ConductorClearance = AppGlobals.ViewModel.UI_ClearanceList(0), .Clearance1P = GetValue("NONE"), .Clearance2P = GetValue("NONE"), .Clearance3P = GetValue("NONE")})

                    ' Rebinds the clearance combo to this arm's list. Refresh makes it show
                    ' entries that were just added.
                    CmbLCAClID.ItemsSource = panel.LeftArm.ClearanceList
                    CmbLCAClID.Items.Refresh()

                    ' CSelectedID is 1-based. Setting it to 1 makes every
                    ' ClearanceList(CSelectedID - 1) lookup below read index 0, the same entry the
                    ' combo now selects.
                    CmbLCAClID.SelectedIndex = 0
                    panel.LeftArm.CSelectedID = 1

                    ' Copies the stored arm flags to their toggle controls so they show this arm's
                    ' state.
                    BtnLAutoEndW.IsChecked = panel.LeftArm.IsEndWidthAuto

                    LCAWindLoad.IsChecked = panel.LeftArm.WindLoadAtTip

                    ' A green background with white text marks a panel with at least one cross
                    ' arm. The check at the end undoes this when none remain.
                    panel.ButtonColor = MainViewModel.GreenColor
                    panel.ButtonForeGroundColor = MainViewModel.WhiteColor


                    ' The flag is held while the four node collections are replaced, so a handler
                    ' that checks it, as this one does, ignores events raised by the swap. It is
                    ' cleared before the defaults below so their SelectedValue writes are handled
                    ' normally.
                    BlockHandlers = True

                    ' Body points come from the panel's own Cartesian nodes. The insulator lists
                    ' are taken from the cross-arm grid and split by node type into plain, V and Y
                    ' insulator nodes.
                    AppGlobals.ViewModel.CmbLeftBodyNodes = New ObservableCollection(Of Pat_Node)(panel.AllNodes.Where(Function(x) x.Type = NodeTypeEnum.Cartesian))
                    AppGlobals.ViewModel.CmbLCAInsulatorNodes = New ObservableCollection(Of Pat_Node)(panel.LeftCrossArmGrid.AllNodes.Where(Function(x) x.Type = NodeTypeEnum.Insulator))
                    AppGlobals.ViewModel.CmbLCAVInsulatorNodes = New ObservableCollection(Of Pat_Node)(panel.LeftCrossArmGrid.AllNodes.Where(Function(x) x.Type = NodeTypeEnum.V_Insulator))
                    AppGlobals.ViewModel.CmbLCAYInsulatorNodes = New ObservableCollection(Of Pat_Node)(panel.LeftCrossArmGrid.AllNodes.Where(Function(x) x.Type = NodeTypeEnum.Y_Insulator))

                    BlockHandlers = False

                    ' A point gets a default only when its combo has no selection. A stored NONE
                    ' is replaced by the first body node; otherwise the stored name is shown. For
                    ' example, body nodes N1, N2, N3 with both points at NONE give BP1 = N1 and
                    ' BP2 = N2.
                    If AppGlobals.ViewModel.CmbLeftBodyNodes.Any And CmbLCABP1.SelectedValue Is Nothing Then
                        If panel.LeftCABody1P = GetValue("NONE") Then panel.LeftCABody1P = AppGlobals.ViewModel.CmbLeftBodyNodes(0).Name
                        CmbLCABP1.SelectedValue = panel.LeftCABody1P
                    End If
                    ' The second body point needs at least two nodes so it can use a different
                    ' node from the first. With only one node it stays unselected.
                    If AppGlobals.ViewModel.CmbLeftBodyNodes.Count > 1 And CmbLCABP2.SelectedValue Is Nothing Then
                        If panel.LeftCABody2P = GetValue("NONE") Then panel.LeftCABody2P = AppGlobals.ViewModel.CmbLeftBodyNodes(1).Name
                        CmbLCABP2.SelectedValue = panel.LeftCABody2P
                    End If
                    ' When the stored value is NONE, the first clearance point takes the first
                    ' plain insulator node. The combo then shows whatever name is stored.
                    If AppGlobals.ViewModel.CmbLCAInsulatorNodes.Any And CmbLCAC1.SelectedValue Is Nothing Then
                        If panel.LeftArm.ClearanceList(panel.LeftArm.CSelectedID - 1).Clearance1P = GetValue("NONE") Then panel.LeftArm.ClearanceList(panel.LeftArm.CSelectedID - 1).Clearance1P = AppGlobals.ViewModel.CmbLCAInsulatorNodes.First.Name
                        CmbLCAC1.SelectedValue = panel.LeftArm.ClearanceList(panel.LeftArm.CSelectedID - 1).Clearance1P
                    End If
                    ' Points 2 and 3 depend on the clearance definition's type: Vstring takes the
                    ' last V insulator node and Ystring takes the last Y insulator node. Any other
                    ' type, or an empty matching list, leaves NONE, and the combo is set to that
                    ' value anyway. VB's And does not short-circuit, so ClearanceType is read even
                    ' when the node list is empty, which means ConductorClearance must be set.
                    If CmbLCAC2.SelectedValue Is Nothing Then
                        If panel.LeftArm.ClearanceList(panel.LeftArm.CSelectedID - 1).Clearance2P = GetValue("NONE") Then
                            If AppGlobals.ViewModel.CmbLCAVInsulatorNodes.Any And panel.LeftArm.ClearanceList(panel.LeftArm.CSelectedID - 1).ConductorClearance.ClearanceType = ClearanceTypeEnum.Vstring Then
                                panel.LeftArm.ClearanceList(panel.LeftArm.CSelectedID - 1).Clearance2P = AppGlobals.ViewModel.CmbLCAVInsulatorNodes.Last.Name
                            ElseIf AppGlobals.ViewModel.CmbLCAYInsulatorNodes.Any And panel.LeftArm.ClearanceList(panel.LeftArm.CSelectedID - 1).ConductorClearance.ClearanceType = ClearanceTypeEnum.Ystring Then
                                panel.LeftArm.ClearanceList(panel.LeftArm.CSelectedID - 1).Clearance2P = AppGlobals.ViewModel.CmbLCAYInsulatorNodes.Last.Name
                            End If
                        End If
                        CmbLCAC2.SelectedValue = panel.LeftArm.ClearanceList(panel.LeftArm.CSelectedID - 1).Clearance2P
                    End If
                    ' Uses the same rule as point 2, so for V and Y strings points 2 and 3 both
                    ' default to the same last node.
                    If CmbLCAC3.SelectedValue Is Nothing Then
                        If panel.LeftArm.ClearanceList(panel.LeftArm.CSelectedID - 1).Clearance3P = GetValue("NONE") Then
                            If AppGlobals.ViewModel.CmbLCAVInsulatorNodes.Any And panel.LeftArm.ClearanceList(panel.LeftArm.CSelectedID - 1).ConductorClearance.ClearanceType = ClearanceTypeEnum.Vstring Then
                                panel.LeftArm.ClearanceList(panel.LeftArm.CSelectedID - 1).Clearance3P = AppGlobals.ViewModel.CmbLCAVInsulatorNodes.Last.Name
                            ElseIf AppGlobals.ViewModel.CmbLCAYInsulatorNodes.Any And panel.LeftArm.ClearanceList(panel.LeftArm.CSelectedID - 1).ConductorClearance.ClearanceType = ClearanceTypeEnum.Ystring Then
                                panel.LeftArm.ClearanceList(panel.LeftArm.CSelectedID - 1).Clearance3P = AppGlobals.ViewModel.CmbLCAYInsulatorNodes.Last.Name
                            End If
                        End If
                        CmbLCAC3.SelectedValue = panel.LeftArm.ClearanceList(panel.LeftArm.CSelectedID - 1).Clearance3P
                    End If
                Else
                    ' Unchecking keeps LeftArm and its clearance data but drops the grid. A later
                    ' check reuses those settings on a new grid without resetting the count box.
                    panel.WithLeftCrossArm = False
                    panel.LeftCrossArmGrid = Nothing
                End If
            ElseIf arm.Name = ChkRCA.Name Then
                ' The right arm goes through the same steps as the left branch, using the
                ' right-side properties, lists and controls.
                panelpos = PanelPositionEnum.RCA
                If arm.IsChecked Then
                    panel.WithRightCrossArm = True

                    If panel.RightArm Is Nothing Then
                        ' The count box is reset only for a newly created arm, as on the left.
                        panel.RightArm = New Pat_Arm()
                        TxtRCAnC.Value = 1
                    End If

                    ' Replaced on every check, so the right insulator lists below always come from
                    ' a new grid.
                    panel.RightCrossArmGrid = New Pat_Panel()

                    panel.RightArm.ConductorCircuit = AppGlobals.ViewModel.UI_CircuitList.First()
                    If Not panel.RightArm.ClearanceList.Any Then panel.RightArm.ClearanceList.Add(New Pat_Arm.ClearanceData() With {.ClrID = 1, .ConductorClearance = AppGlobals.ViewModel.UI_ClearanceList(0), .Clearance1P = GetValue("NONE"), .Clearance2P = GetValue("NONE"), .Clearance3P = GetValue("NONE")})

                    ' Unlike the left branch, the clearance combo is not rebound here. The first
                    ' clearance entry is selected as an item, not by index.
                    CmbRCAClID.SelectedItem = panel.RightArm.ClearanceList(0)
                    ' Keeps the 1-based index in step with the selected item, so lookups below
                    ' read entry 0.
                    panel.RightArm.CSelectedID = 1

                    BtnRAutoEndW.IsChecked = panel.RightArm.IsEndWidthAuto

                    RCAWindLoad.IsChecked = panel.RightArm.WindLoadAtTip

                    panel.ButtonColor = MainViewModel.GreenColor
                    panel.ButtonForeGroundColor = MainViewModel.WhiteColor


                    ' Suppresses handlers while the right-side node collections are swapped, as on
                    ' the left.
                    BlockHandlers = True

                    AppGlobals.ViewModel.CmbRightBodyNodes = New ObservableCollection(Of Pat_Node)(panel.AllNodes.Where(Function(x) x.Type = NodeTypeEnum.Cartesian))
                    AppGlobals.ViewModel.CmbRCAInsulatorNodes = New ObservableCollection(Of Pat_Node)(panel.RightCrossArmGrid.AllNodes.Where(Function(x) x.Type = NodeTypeEnum.Insulator))
                    AppGlobals.ViewModel.CmbRCAVInsulatorNodes = New ObservableCollection(Of Pat_Node)(panel.RightCrossArmGrid.AllNodes.Where(Function(x) x.Type = NodeTypeEnum.V_Insulator))
                    AppGlobals.ViewModel.CmbRCAYInsulatorNodes = New ObservableCollection(Of Pat_Node)(panel.RightCrossArmGrid.AllNodes.Where(Function(x) x.Type = NodeTypeEnum.Y_Insulator))

                    BlockHandlers = False

                    ' Body points 1 and 2 and clearance point 1 follow the left-arm rules: stored
                    ' NONE values take the first or second Cartesian node, or the first plain
                    ' insulator node.
                    If AppGlobals.ViewModel.CmbRightBodyNodes.Any And CmbRCABP1.SelectedValue Is Nothing Then
                        If panel.RightCABody1P = GetValue("NONE") Then panel.RightCABody1P = AppGlobals.ViewModel.CmbRightBodyNodes(0).Name
                        CmbRCABP1.SelectedValue = panel.RightCABody1P
                    End If
                    If AppGlobals.ViewModel.CmbRightBodyNodes.Count > 1 And CmbRCABP2.SelectedValue Is Nothing Then
                        If panel.RightCABody2P = GetValue("NONE") Then panel.RightCABody2P = AppGlobals.ViewModel.CmbRightBodyNodes(1).Name
                        CmbRCABP2.SelectedValue = panel.RightCABody2P
                    End If
                    If AppGlobals.ViewModel.CmbRCAInsulatorNodes.Any And CmbRCAC1.SelectedValue Is Nothing Then
                        If panel.RightArm.ClearanceList(panel.RightArm.CSelectedID - 1).Clearance1P = GetValue("NONE") Then panel.RightArm.ClearanceList(panel.RightArm.CSelectedID - 1).Clearance1P = AppGlobals.ViewModel.CmbRCAInsulatorNodes.First.Name
                        CmbRCAC1.SelectedValue = panel.RightArm.ClearanceList(panel.RightArm.CSelectedID - 1).Clearance1P
                    End If
                    ' Points 2 and 3 take the last V or Y insulator node according to the
                    ' clearance type; other types keep NONE.
                    If CmbRCAC2.SelectedValue Is Nothing Then
                        If panel.RightArm.ClearanceList(panel.RightArm.CSelectedID - 1).Clearance2P = GetValue("NONE") Then
                            If AppGlobals.ViewModel.CmbRCAVInsulatorNodes.Any And panel.RightArm.ClearanceList(panel.RightArm.CSelectedID - 1).ConductorClearance.ClearanceType = ClearanceTypeEnum.Vstring Then
                                panel.RightArm.ClearanceList(panel.RightArm.CSelectedID - 1).Clearance2P = AppGlobals.ViewModel.CmbRCAVInsulatorNodes.Last.Name
                            ElseIf AppGlobals.ViewModel.CmbRCAYInsulatorNodes.Any And panel.RightArm.ClearanceList(panel.RightArm.CSelectedID - 1).ConductorClearance.ClearanceType = ClearanceTypeEnum.Ystring Then
                                panel.RightArm.ClearanceList(panel.RightArm.CSelectedID - 1).Clearance2P = AppGlobals.ViewModel.CmbRCAYInsulatorNodes.Last.Name
                            End If
                        End If
                        CmbRCAC2.SelectedValue = panel.RightArm.ClearanceList(panel.RightArm.CSelectedID - 1).Clearance2P
                    End If
                    If CmbRCAC3.SelectedValue Is Nothing Then
                        If panel.RightArm.ClearanceList(panel.RightArm.CSelectedID - 1).Clearance3P = GetValue("NONE") Then
                            If AppGlobals.ViewModel.CmbRCAVInsulatorNodes.Any And panel.RightArm.ClearanceList(panel.RightArm.CSelectedID - 1).ConductorClearance.ClearanceType = ClearanceTypeEnum.Vstring Then
                                panel.RightArm.ClearanceList(panel.RightArm.CSelectedID - 1).Clearance3P = AppGlobals.ViewModel.CmbRCAVInsulatorNodes.Last.Name
                            ElseIf AppGlobals.ViewModel.CmbRCAYInsulatorNodes.Any And panel.RightArm.ClearanceList(panel.RightArm.CSelectedID - 1).ConductorClearance.ClearanceType = ClearanceTypeEnum.Ystring Then
                                panel.RightArm.ClearanceList(panel.RightArm.CSelectedID - 1).Clearance3P = AppGlobals.ViewModel.CmbRCAYInsulatorNodes.Last.Name
                            End If
                        End If
                        CmbRCAC3.SelectedValue = panel.RightArm.ClearanceList(panel.RightArm.CSelectedID - 1).Clearance3P
                    End If
                Else
                    ' Keeps RightArm and its settings and clears only the flag and the grid.
                    panel.WithRightCrossArm = False
                    panel.RightCrossArmGrid = Nothing
                End If
            ElseIf arm.Name = ChkBCA.Name Then
                ' The back arm repeats the same sequence with the back-side properties, lists and
                ' controls.
                panelpos = PanelPositionEnum.BCA
                If arm.IsChecked Then
                    panel.WithBackCrossArm = True

                    If panel.BackArm Is Nothing Then
                        ' A new back arm starts with a conductor count of 1; an existing one keeps
                        ' its count.
                        panel.BackArm = New Pat_Arm()
                        TxtBCAnC.Value = 1
                    End If

                    ' A new grid on every check, so earlier back-arm grid nodes never reach the
                    ' lists below.
                    panel.BackCrossArmGrid = New Pat_Panel()

                    panel.BackArm.ConductorCircuit = AppGlobals.ViewModel.UI_CircuitList.First()
                    If Not panel.BackArm.ClearanceList.Any Then panel.BackArm.ClearanceList.Add(New Pat_Arm.ClearanceData() With {.ClrID = 1, .ConductorClearance = AppGlobals.ViewModel.UI_ClearanceList(0), .Clearance1P = GetValue("NONE"), .Clearance2P = GetValue("NONE"), .Clearance3P = GetValue("NONE")})

                    ' Selects the first clearance entry as an item, as in the right branch, with
                    ' CSelectedID following at 1.
                    CmbBCAClID.SelectedItem = panel.BackArm.ClearanceList(0)
                    panel.BackArm.CSelectedID = 1

                    BtnBAutoEndW.IsChecked = panel.BackArm.IsEndWidthAuto

                    BCAWindLoad.IsChecked = panel.BackArm.WindLoadAtTip

                    panel.ButtonColor = MainViewModel.GreenColor
                    panel.ButtonForeGroundColor = MainViewModel.WhiteColor


                    ' The flag is held only while the back-side collections are replaced and is
                    ' cleared before the default selections.
                    BlockHandlers = True

                    AppGlobals.ViewModel.CmbBackBodyNodes = New ObservableCollection(Of Pat_Node)(panel.AllNodes.Where(Function(x) x.Type = NodeTypeEnum.Cartesian))
                    AppGlobals.ViewModel.CmbBCAInsulatorNodes = New ObservableCollection(Of Pat_Node)(panel.BackCrossArmGrid.AllNodes.Where(Function(x) x.Type = NodeTypeEnum.Insulator))
                    AppGlobals.ViewModel.CmbBCAVInsulatorNodes = New ObservableCollection(Of Pat_Node)(panel.BackCrossArmGrid.AllNodes.Where(Function(x) x.Type = NodeTypeEnum.V_Insulator))
                    AppGlobals.ViewModel.CmbBCAYInsulatorNodes = New ObservableCollection(Of Pat_Node)(panel.BackCrossArmGrid.AllNodes.Where(Function(x) x.Type = NodeTypeEnum.Y_Insulator))

                    BlockHandlers = False

                    ' Defaults fill only empty combos. Stored names other than NONE are shown
                    ' unchanged.
                    If AppGlobals.ViewModel.CmbBackBodyNodes.Any And CmbBCABP1.SelectedValue Is Nothing Then
                        If panel.BackCABody1P = GetValue("NONE") Then panel.BackCABody1P = AppGlobals.ViewModel.CmbBackBodyNodes(0).Name
                        CmbBCABP1.SelectedValue = panel.BackCABody1P
                    End If
                    If AppGlobals.ViewModel.CmbBackBodyNodes.Count > 1 And CmbBCABP2.SelectedValue Is Nothing Then
                        If panel.BackCABody2P = GetValue("NONE") Then panel.BackCABody2P = AppGlobals.ViewModel.CmbBackBodyNodes(1).Name
                        CmbBCABP2.SelectedValue = panel.BackCABody2P
                    End If
                    If AppGlobals.ViewModel.CmbBCAInsulatorNodes.Any And CmbBCAC1.SelectedValue Is Nothing Then
                        If panel.BackArm.ClearanceList(panel.BackArm.CSelectedID - 1).Clearance1P = GetValue("NONE") Then panel.BackArm.ClearanceList(panel.BackArm.CSelectedID - 1).Clearance1P = AppGlobals.ViewModel.CmbBCAInsulatorNodes.First.Name
                        CmbBCAC1.SelectedValue = panel.BackArm.ClearanceList(panel.BackArm.CSelectedID - 1).Clearance1P
                    End If
                    ' A clearance type other than Vstring or Ystring leaves points 2 and 3 at
                    ' NONE.
                    If CmbBCAC2.SelectedValue Is Nothing Then
                        If panel.BackArm.ClearanceList(panel.BackArm.CSelectedID - 1).Clearance2P = GetValue("NONE") Then
                            If AppGlobals.ViewModel.CmbBCAVInsulatorNodes.Any And panel.BackArm.ClearanceList(panel.BackArm.CSelectedID - 1).ConductorClearance.ClearanceType = ClearanceTypeEnum.Vstring Then
                                panel.BackArm.ClearanceList(panel.BackArm.CSelectedID - 1).Clearance2P = AppGlobals.ViewModel.CmbBCAVInsulatorNodes.Last.Name
                            ElseIf AppGlobals.ViewModel.CmbBCAYInsulatorNodes.Any And panel.BackArm.ClearanceList(panel.BackArm.CSelectedID - 1).ConductorClearance.ClearanceType = ClearanceTypeEnum.Ystring Then
                                panel.BackArm.ClearanceList(panel.BackArm.CSelectedID - 1).Clearance2P = AppGlobals.ViewModel.CmbBCAYInsulatorNodes.Last.Name
                            End If
                        End If
                        CmbBCAC2.SelectedValue = panel.BackArm.ClearanceList(panel.BackArm.CSelectedID - 1).Clearance2P
                    End If
                    If CmbBCAC3.SelectedValue Is Nothing Then
                        If panel.BackArm.ClearanceList(panel.BackArm.CSelectedID - 1).Clearance3P = GetValue("NONE") Then
                            If AppGlobals.ViewModel.CmbBCAVInsulatorNodes.Any And panel.BackArm.ClearanceList(panel.BackArm.CSelectedID - 1).ConductorClearance.ClearanceType = ClearanceTypeEnum.Vstring Then
                                panel.BackArm.ClearanceList(panel.BackArm.CSelectedID - 1).Clearance3P = AppGlobals.ViewModel.CmbBCAVInsulatorNodes.Last.Name
                            ElseIf AppGlobals.ViewModel.CmbBCAYInsulatorNodes.Any And panel.BackArm.ClearanceList(panel.BackArm.CSelectedID - 1).ConductorClearance.ClearanceType = ClearanceTypeEnum.Ystring Then
                                panel.BackArm.ClearanceList(panel.BackArm.CSelectedID - 1).Clearance3P = AppGlobals.ViewModel.CmbBCAYInsulatorNodes.Last.Name
                            End If
                        End If
                        CmbBCAC3.SelectedValue = panel.BackArm.ClearanceList(panel.BackArm.CSelectedID - 1).Clearance3P
                    End If
                Else
                    ' Clears the back flag and grid; BackArm stays for a later re-check.
                    panel.WithBackCrossArm = False
                    panel.BackCrossArmGrid = Nothing
                End If
            ElseIf arm.Name = ChkFCA.Name Then
                ' The front arm repeats the same sequence with the front-side properties, lists
                ' and controls.
                panelpos = PanelPositionEnum.FCA
                If arm.IsChecked Then
                    panel.WithFrontCrossArm = True

                    If panel.FrontArm Is Nothing Then
                        ' A new front arm starts with a conductor count of 1; an existing one
                        ' keeps its count.
                        panel.FrontArm = New Pat_Arm()
                        TxtFCAnC.Value = 1
                    End If

                    ' A new grid on every check, so the front insulator lists come from this grid.
                    panel.FrontCrossArmGrid = New Pat_Panel()

                    panel.FrontArm.ConductorCircuit = AppGlobals.ViewModel.UI_CircuitList.First()
                    If Not panel.FrontArm.ClearanceList.Any Then panel.FrontArm.ClearanceList.Add(New Pat_Arm.ClearanceData() With {.ClrID = 1, .ConductorClearance = AppGlobals.ViewModel.UI_ClearanceList(0), .Clearance1P = GetValue("NONE"), .Clearance2P = GetValue("NONE"), .Clearance3P = GetValue("NONE")})

                    ' Selects the first clearance entry as an item, and CSelectedID = 1 makes
                    ' lookups read index 0.
                    CmbFCAClID.SelectedItem = panel.FrontArm.ClearanceList(0)
                    panel.FrontArm.CSelectedID = 1

                    BtnFAutoEndW.IsChecked = panel.FrontArm.IsEndWidthAuto

                    FCAWindLoad.IsChecked = panel.FrontArm.WindLoadAtTip

                    panel.ButtonColor = MainViewModel.GreenColor
                    panel.ButtonForeGroundColor = MainViewModel.WhiteColor


                    ' Suppresses handlers while the front-side node collections are replaced.
                    BlockHandlers = True

                    AppGlobals.ViewModel.CmbFrontBodyNodes = New ObservableCollection(Of Pat_Node)(panel.AllNodes.Where(Function(x) x.Type = NodeTypeEnum.Cartesian))
                    AppGlobals.ViewModel.CmbFCAInsulatorNodes = New ObservableCollection(Of Pat_Node)(panel.FrontCrossArmGrid.AllNodes.Where(Function(x) x.Type = NodeTypeEnum.Insulator))
                    AppGlobals.ViewModel.CmbFCAVInsulatorNodes = New ObservableCollection(Of Pat_Node)(panel.FrontCrossArmGrid.AllNodes.Where(Function(x) x.Type = NodeTypeEnum.V_Insulator))
                    AppGlobals.ViewModel.CmbFCAYInsulatorNodes = New ObservableCollection(Of Pat_Node)(panel.FrontCrossArmGrid.AllNodes.Where(Function(x) x.Type = NodeTypeEnum.Y_Insulator))

                    BlockHandlers = False

                    ' The second body point below again needs at least two Cartesian nodes.
                    If AppGlobals.ViewModel.CmbFrontBodyNodes.Any And CmbFCABP1.SelectedValue Is Nothing Then
                        If panel.FrontCABody1P = GetValue("NONE") Then panel.FrontCABody1P = AppGlobals.ViewModel.CmbFrontBodyNodes(0).Name
                        CmbFCABP1.SelectedValue = panel.FrontCABody1P
                    End If
                    If AppGlobals.ViewModel.CmbFrontBodyNodes.Count > 1 And CmbFCABP2.SelectedValue Is Nothing Then
                        If panel.FrontCABody2P = GetValue("NONE") Then panel.FrontCABody2P = AppGlobals.ViewModel.CmbFrontBodyNodes(1).Name
                        CmbFCABP2.SelectedValue = panel.FrontCABody2P
                    End If
                    If AppGlobals.ViewModel.CmbFCAInsulatorNodes.Any And CmbFCAC1.SelectedValue Is Nothing Then
                        If panel.FrontArm.ClearanceList(panel.FrontArm.CSelectedID - 1).Clearance1P = GetValue("NONE") Then panel.FrontArm.ClearanceList(panel.FrontArm.CSelectedID - 1).Clearance1P = AppGlobals.ViewModel.CmbFCAInsulatorNodes.First.Name
                        CmbFCAC1.SelectedValue = panel.FrontArm.ClearanceList(panel.FrontArm.CSelectedID - 1).Clearance1P
                    End If
                    ' Points 2 and 3 follow the same V and Y string rules as the other arms.
                    If CmbFCAC2.SelectedValue Is Nothing Then
                        If panel.FrontArm.ClearanceList(panel.FrontArm.CSelectedID - 1).Clearance2P = GetValue("NONE") Then
                            If AppGlobals.ViewModel.CmbFCAVInsulatorNodes.Any And panel.FrontArm.ClearanceList(panel.FrontArm.CSelectedID - 1).ConductorClearance.ClearanceType = ClearanceTypeEnum.Vstring Then
                                panel.FrontArm.ClearanceList(panel.FrontArm.CSelectedID - 1).Clearance2P = AppGlobals.ViewModel.CmbFCAVInsulatorNodes.Last.Name
                            ElseIf AppGlobals.ViewModel.CmbFCAYInsulatorNodes.Any And panel.FrontArm.ClearanceList(panel.FrontArm.CSelectedID - 1).ConductorClearance.ClearanceType = ClearanceTypeEnum.Ystring Then
                                panel.FrontArm.ClearanceList(panel.FrontArm.CSelectedID - 1).Clearance2P = AppGlobals.ViewModel.CmbFCAYInsulatorNodes.Last.Name
                            End If
                        End If
                        CmbFCAC2.SelectedValue = panel.FrontArm.ClearanceList(panel.FrontArm.CSelectedID - 1).Clearance2P
                    End If
                    If CmbFCAC3.SelectedValue Is Nothing Then
                        If panel.FrontArm.ClearanceList(panel.FrontArm.CSelectedID - 1).Clearance3P = GetValue("NONE") Then
                            If AppGlobals.ViewModel.CmbFCAVInsulatorNodes.Any And panel.FrontArm.ClearanceList(panel.FrontArm.CSelectedID - 1).ConductorClearance.ClearanceType = ClearanceTypeEnum.Vstring Then
                                panel.FrontArm.ClearanceList(panel.FrontArm.CSelectedID - 1).Clearance3P = AppGlobals.ViewModel.CmbFCAVInsulatorNodes.Last.Name
                            ElseIf AppGlobals.ViewModel.CmbFCAYInsulatorNodes.Any And panel.FrontArm.ClearanceList(panel.FrontArm.CSelectedID - 1).ConductorClearance.ClearanceType = ClearanceTypeEnum.Ystring Then
                                panel.FrontArm.ClearanceList(panel.FrontArm.CSelectedID - 1).Clearance3P = AppGlobals.ViewModel.CmbFCAYInsulatorNodes.Last.Name
                            End If
                        End If
                        CmbFCAC3.SelectedValue = panel.FrontArm.ClearanceList(panel.FrontArm.CSelectedID - 1).Clearance3P
                    End If
                Else
                    ' Clears the front flag and grid; FrontArm and its clearance data stay.
                    panel.WithFrontCrossArm = False
                    panel.FrontCrossArmGrid = Nothing
                End If
            End If

            ' Updating UI
            BuildCrossArms(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), AppGlobals.ViewModel.SlopesList(SlopeSelected), True, panelpos)
        End If

        ' Button color
        If Not panel.WithLeftCrossArm And
           Not panel.WithRightCrossArm And
           Not panel.WithBackCrossArm And
           Not panel.WithFrontCrossArm Then
            ' Runs after every toggle, even for a Nothing sender. Once all four arm flags are
            ' False, the panel gets the default background and black text, reversing the green
            ' marking.
            panel.ButtonColor = MainViewModel.DefaultBtnColor
            panel.ButtonForeGroundColor = MainViewModel.BlackColor
        End If
        ' Only clears the local reference. The panel stays in the view model's panel list.
        panel = Nothing
    End Sub
#End Region
End Class
End Namespace
