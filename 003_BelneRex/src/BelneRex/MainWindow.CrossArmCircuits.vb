' Handles edits on the structure layout screen that change the cross arms of the selected panel,
' which is always looked up as SlopesList(SlopeSelected).PanelsList(PanelSelected) on the shared
' view model. Every handler exits at once while BlockHandlers is set or no view model exists, and
' four of the five clear IsSaveChanges. Each handler finds the arm it serves by comparing the
' sender's name with the LCA, RCA, BCA, FCA or Horz names held in AppGlobals, then writes into
' that arm's data. The checked auto end width toggle, the bottom-width checkbox and a real change
' in clearance count then call BuildCrossArms with the panel, its slope, True and the arm
' position. The circuit and clearance-ID selections store or show data without calling it.
Option Explicit On
Option Strict On

Imports System.Windows
Imports System.Windows.Controls
Imports MemberTopology
Imports AlreTor

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Structure Layout Screen"
#Region "Horizontal Beam"
#Region "Combobox View"
    ''' <summary>
    ''' Shared by the four side arms' auto end width toggles; the toggle's Name, compared with the
    ''' Name of each AppGlobals arm entry, picks which arm is edited.
    ''' </summary>
    Private Sub BtnAutoEndW_CheckedChanged(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        ' BlockHandlers lets code that sets controls programmatically stop this handler from
        ' writing back into the model.
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub
        Dim BtnAutoEndW As Primitives.ToggleButton = CType(sender, Primitives.ToggleButton)
        If BtnAutoEndW Is Nothing Then Exit Sub
        ' Other handlers in this file fetch the selected panel the same way, so SlopeSelected and
        ' PanelSelected must already point at a valid slope and panel.
        Dim SelectedPanel As MainViewModel.PanelGrid = AppGlobals.ViewModel.SlopesList(Me.SlopeSelected).PanelsList(Me.PanelSelected)
        AppGlobals.ViewModel.IsSaveChanges = False
        ' Vertical height of the panel bay; the end width is interpolated over this height.
        Dim dBayZ As Decimal = SelectedPanel.TopHeightZ - SelectedPanel.BaseHeightZ
        Dim dTipZDependent As Decimal
        Dim Position As Pat_Enums.PanelPositionEnum
        ' Only the checked state computes a width and rebuilds; unchecking just clears the auto
        ' flag and leaves the last EndWidth in place.
        If BtnAutoEndW.IsChecked Then
            If BtnAutoEndW.Name = AppGlobals.LCA.Name Then
                Position = Pat_Enums.PanelPositionEnum.LCA
                dTipZDependent = SelectedPanel.LeftArm.TipHeight
                ' For an inverted arm the tip height is mirrored within the bay (dBayZ minus the
                ' height), so the interpolation measures from the opposite end.
                If SelectedPanel.LeftArm.IsInverted Then
                    dTipZDependent = dBayZ - dTipZDependent
                End If
                ' Linear interpolation of the panel's Y width: the fraction (dBayZ - tip) / dBayZ
                ' moves from the top width toward the base width, rounded to 5 places. Example:
                ' TopWidthY 2, BaseWidthY 6, bay 10 to 30 so dBayZ 20, tip 5 gives fraction 0.75
                ' and width 2 + 4 × 0.75 = 5; inverted, the tip becomes 15 and the width 3.
                SelectedPanel.LeftArm.EndWidth = Math.Round(CDec(SelectedPanel.TopWidthY + ((SelectedPanel.BaseWidthY - SelectedPanel.TopWidthY) * (dBayZ - dTipZDependent) / dBayZ)), 5)
                AppGlobals.ViewModel.SlopesList(Me.SlopeSelected).PanelsList(Me.PanelSelected).LeftArm.IsEndWidthAuto = True
                LCAEndWidth.Text = CStr(SelectedPanel.LeftArm.EndWidth)
            ElseIf BtnAutoEndW.Name = AppGlobals.RCA.Name Then
                Position = Pat_Enums.PanelPositionEnum.RCA
                dTipZDependent = SelectedPanel.RightArm.TipHeight
                If SelectedPanel.RightArm.IsInverted Then
                    dTipZDependent = dBayZ - dTipZDependent
                End If
                ' Same interpolation as the left arm, also across the Y widths.
                SelectedPanel.RightArm.EndWidth = Math.Round(CDec(SelectedPanel.TopWidthY + ((SelectedPanel.BaseWidthY - SelectedPanel.TopWidthY) * (dBayZ - dTipZDependent) / dBayZ)), 5)
                SelectedPanel.RightArm.IsEndWidthAuto = True
                RCAEndWidth.Text = CStr(SelectedPanel.RightArm.EndWidth)
            ElseIf BtnAutoEndW.Name = AppGlobals.BCA.Name Then
                Position = Pat_Enums.PanelPositionEnum.BCA
                dTipZDependent = SelectedPanel.BackArm.TipHeight
                If SelectedPanel.BackArm.IsInverted Then
                    dTipZDependent = dBayZ - dTipZDependent
                End If
                ' Back and front arms interpolate across the X widths instead of the Y widths.
                SelectedPanel.BackArm.EndWidth = Math.Round(CDec(SelectedPanel.TopWidthX + ((SelectedPanel.BaseWidthX - SelectedPanel.TopWidthX) * (dBayZ - dTipZDependent) / dBayZ)), 5)
                SelectedPanel.BackArm.IsEndWidthAuto = True
                BCAEndWidth.Text = CStr(SelectedPanel.BackArm.EndWidth)
            ElseIf BtnAutoEndW.Name = AppGlobals.FCA.Name Then
                Position = Pat_Enums.PanelPositionEnum.FCA
                dTipZDependent = SelectedPanel.FrontArm.TipHeight
                If SelectedPanel.FrontArm.IsInverted Then
                    dTipZDependent = dBayZ - dTipZDependent
                End If
                SelectedPanel.FrontArm.EndWidth = Math.Round(CDec(SelectedPanel.TopWidthX + ((SelectedPanel.BaseWidthX - SelectedPanel.TopWidthX) * (dBayZ - dTipZDependent) / dBayZ)), 5)
                SelectedPanel.FrontArm.IsEndWidthAuto = True
                FCAEndWidth.Text = CStr(SelectedPanel.FrontArm.EndWidth)
            End If
            ' Position is still at the enum's default value if the toggle's name matched none of
            ' the four arms.
            BuildCrossArms(AppGlobals.ViewModel.SlopesList(Me.SlopeSelected).PanelsList(Me.PanelSelected), AppGlobals.ViewModel.SlopesList(Me.SlopeSelected), True, Position)
        Else
            ' Switching auto off only flips the flag; the width text box and the model keep their
            ' current values.
            If BtnAutoEndW.Name = AppGlobals.LCA.Name Then
                SelectedPanel.LeftArm.IsEndWidthAuto = False
            ElseIf BtnAutoEndW.Name = AppGlobals.RCA.Name Then
                SelectedPanel.RightArm.IsEndWidthAuto = False
            ElseIf BtnAutoEndW.Name = AppGlobals.BCA.Name Then
                SelectedPanel.BackArm.IsEndWidthAuto = False
            ElseIf BtnAutoEndW.Name = AppGlobals.FCA.Name Then
                SelectedPanel.FrontArm.IsEndWidthAuto = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Matches on the oName of each arm entry rather than Name, so these checkboxes are told apart
    ''' from the auto end width toggles.
    ''' </summary>
    Private Sub ChkBWTW_Checked(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub
        Dim ChkBWTW As CheckBox = CType(sender, CheckBox)
        If ChkBWTW Is Nothing Then Exit Sub
        Dim Position As Pat_Enums.PanelPositionEnum
        AppGlobals.ViewModel.IsSaveChanges = False
        If ChkBWTW.Name = AppGlobals.LCA.oName Then
            ' IsChecked is a nullable Boolean; reading Value assumes the checkbox has a definite
            ' checked or unchecked state.
            AppGlobals.ViewModel.SlopesList(Me.SlopeSelected).PanelsList(Me.PanelSelected).LeftArm.OArmSlope.BotWbasedonTopW = ChkBWTW.IsChecked.Value
            Position = Pat_Enums.PanelPositionEnum.LCA
        ElseIf ChkBWTW.Name = AppGlobals.RCA.oName Then
            AppGlobals.ViewModel.SlopesList(Me.SlopeSelected).PanelsList(Me.PanelSelected).RightArm.OArmSlope.BotWbasedonTopW = ChkBWTW.IsChecked.Value
            Position = Pat_Enums.PanelPositionEnum.RCA
        ElseIf ChkBWTW.Name = AppGlobals.BCA.oName Then
            AppGlobals.ViewModel.SlopesList(Me.SlopeSelected).PanelsList(Me.PanelSelected).BackArm.OArmSlope.BotWbasedonTopW = ChkBWTW.IsChecked.Value
            Position = Pat_Enums.PanelPositionEnum.BCA
        ElseIf ChkBWTW.Name = AppGlobals.FCA.oName Then
            AppGlobals.ViewModel.SlopesList(Me.SlopeSelected).PanelsList(Me.PanelSelected).FrontArm.OArmSlope.BotWbasedonTopW = ChkBWTW.IsChecked.Value
            Position = Pat_Enums.PanelPositionEnum.FCA
        End If
        ' Called for every sender, so a name that matches no arm still triggers a rebuild with the
        ' default Position.
        BuildCrossArms(AppGlobals.ViewModel.SlopesList(Me.SlopeSelected).PanelsList(Me.PanelSelected), AppGlobals.ViewModel.SlopesList(Me.SlopeSelected), True, Position)
    End Sub
#End Region
#End Region

#Region "CrossArm"
#Region "Combobox View"
    ''' <summary>
    ''' Stores the chosen circuit on the arm; no rebuild follows and no save flag beyond
    ''' IsSaveChanges is touched.
    ''' </summary>
    Private Sub CrossArmCircuit_SelectionChanged(ByVal sender As Object, ByVal e As Controls.SelectionChangedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub
        Dim CmbCrossArmCircuit As ComboBox = TryCast(sender, ComboBox)
        ' The SlopesList.Any test keeps the indexing below from running before any slope exists.
        If CmbCrossArmCircuit Is Nothing OrElse CmbCrossArmCircuit.SelectedItem Is Nothing Or AppGlobals.ViewModel.SlopesList.Any = False Then Exit Sub
        AppGlobals.ViewModel.IsSaveChanges = False
        Dim PanelSelected As MainViewModel.PanelGrid = AppGlobals.ViewModel.SlopesList(Me.SlopeSelected).PanelsList(Me.PanelSelected)
        ' InStr tests whether the combobox name contains the arm's Conductor text; branches are
        ' checked in order LCA, RCA, BCA, FCA, Horz and the first match wins.
        If InStr(CmbCrossArmCircuit.Name, AppGlobals.LCA.Conductor) <> 0 Then
            PanelSelected.LeftArm.ConductorCircuit = CType(CmbCrossArmCircuit.SelectedItem, Pat_Arm.Circuit)
        ElseIf InStr(CmbCrossArmCircuit.Name, AppGlobals.RCA.Conductor) <> 0 Then
            PanelSelected.RightArm.ConductorCircuit = CType(CmbCrossArmCircuit.SelectedItem, Pat_Arm.Circuit)
        ElseIf InStr(CmbCrossArmCircuit.Name, AppGlobals.BCA.Conductor) <> 0 Then
            PanelSelected.BackArm.ConductorCircuit = CType(CmbCrossArmCircuit.SelectedItem, Pat_Arm.Circuit)
        ElseIf InStr(CmbCrossArmCircuit.Name, AppGlobals.FCA.Conductor) <> 0 Then
            PanelSelected.FrontArm.ConductorCircuit = CType(CmbCrossArmCircuit.SelectedItem, Pat_Arm.Circuit)
        ElseIf InStr(CmbCrossArmCircuit.Name, AppGlobals.Horz.Conductor) <> 0 Then
            PanelSelected.HorzBeamArm.ConductorCircuit = CType(CmbCrossArmCircuit.SelectedItem, Pat_Arm.Circuit)
        End If
    End Sub

    ''' <summary>
    ''' Sets how many clearance entries an arm holds, growing or shrinking its ClearanceList to the
    ''' requested count.
    ''' </summary>
    Private Sub TxtCAnC_LostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub
        Dim TxtCAnC As MahApps.Metro.Controls.NumericUpDown = TryCast(sender, MahApps.Metro.Controls.NumericUpDown)
        Dim iNumVal As Integer
        ' While a file is opening, or when focus left the inner text box, the control's current
        ' Value is used.
        If IsOpeningFile Or TypeOf e.OriginalSource Is Controls.TextBox Then
            iNumVal = CInt(TxtCAnC.Value)
        ElseIf NumericUpDownRoute Then
            iNumVal = CType(TxtCAnC.Tag, Integer)
            NumericUpDownRoute = False
        Else
            Exit Sub
        End If
        Dim SelectedPanel As MainViewModel.PanelGrid = AppGlobals.ViewModel.SlopesList(Me.SlopeSelected).PanelsList(Me.PanelSelected)
        Dim CrossArm As Pat_Arm = Nothing
        Dim CmbConductor As ComboBox = Nothing
        Dim CAInsulatorL1P As ObjectModel.ObservableCollection(Of Pat_Node) = Nothing
        Dim CAInsulatorV1P As ObjectModel.ObservableCollection(Of Pat_Node) = Nothing
        Dim CAInsulatorY1P As ObjectModel.ObservableCollection(Of Pat_Node) = Nothing
        Dim Position As Pat_Enums.PanelPositionEnum
        ' Besides the arm, each branch picks the matching clearance combobox and the view model's
        ' L, V and Y insulator node lists used to prefill new entries.
        If InStr(TxtCAnC.Name, AppGlobals.LCA.Conductor) <> 0 Then
            CrossArm = SelectedPanel.LeftArm
            CmbConductor = CmbLCAClID
            CAInsulatorL1P = AppGlobals.ViewModel.CmbLCAInsulatorNodes
            CAInsulatorV1P = AppGlobals.ViewModel.CmbLCAVInsulatorNodes
            CAInsulatorY1P = AppGlobals.ViewModel.CmbLCAYInsulatorNodes
            Position = Pat_Enums.PanelPositionEnum.LCA
        ElseIf InStr(TxtCAnC.Name, AppGlobals.RCA.Conductor) <> 0 Then
            CrossArm = SelectedPanel.RightArm
            CmbConductor = CmbRCAClID
            CAInsulatorL1P = AppGlobals.ViewModel.CmbRCAInsulatorNodes
            CAInsulatorV1P = AppGlobals.ViewModel.CmbRCAVInsulatorNodes
            CAInsulatorY1P = AppGlobals.ViewModel.CmbRCAYInsulatorNodes
            Position = Pat_Enums.PanelPositionEnum.RCA
        ElseIf InStr(TxtCAnC.Name, AppGlobals.BCA.Conductor) <> 0 Then
            CrossArm = SelectedPanel.BackArm
            CmbConductor = CmbBCAClID
            CAInsulatorL1P = AppGlobals.ViewModel.CmbBCAInsulatorNodes
            CAInsulatorV1P = AppGlobals.ViewModel.CmbBCAVInsulatorNodes
            CAInsulatorY1P = AppGlobals.ViewModel.CmbBCAYInsulatorNodes
            Position = Pat_Enums.PanelPositionEnum.BCA
        ElseIf InStr(TxtCAnC.Name, AppGlobals.FCA.Conductor) <> 0 Then
            CrossArm = SelectedPanel.FrontArm
            CmbConductor = CmbFCAClID
            CAInsulatorL1P = AppGlobals.ViewModel.CmbFCAInsulatorNodes
            CAInsulatorV1P = AppGlobals.ViewModel.CmbFCAVInsulatorNodes
            CAInsulatorY1P = AppGlobals.ViewModel.CmbFCAYInsulatorNodes
            Position = Pat_Enums.PanelPositionEnum.FCA
        ElseIf InStr(TxtCAnC.Name, AppGlobals.Horz.Conductor) <> 0 Then
            CrossArm = SelectedPanel.HorzBeamArm
            CmbConductor = CmbHzClID
            CAInsulatorL1P = AppGlobals.ViewModel.CmbHorzInsulatorNodes
            CAInsulatorV1P = AppGlobals.ViewModel.CmbHorzVInsulatorNodes
            CAInsulatorY1P = AppGlobals.ViewModel.CmbHorzYInsulatorNodes
            Position = Pat_Enums.PanelPositionEnum.Horz
        End If
        ' Shrinking asks the user first, passing the current and requested counts to the prompt;
        ' on No the control is set back and nothing is removed.
        If CrossArm.ClearanceList.Count > iNumVal AndAlso ShowYesNoPrompt(bc.HB.UI_ClearanceRemove, CrossArm.ClearanceList.Count, iNumVal) = MsgBoxResult.No Then
            ' Restoring the count depends on where the edit came from: typed text gets the current
            ' count, the spinner gets the current count plus one.
            If TypeOf e.OriginalSource Is Controls.TextBox Then
                TxtCAnC.Value = CrossArm.ClearanceList.Count
                Exit Sub
            ElseIf TypeOf e.OriginalSource Is MahApps.Metro.Controls.NumericUpDown Then
                TxtCAnC.Value = CrossArm.ClearanceList.Count + 1
                Exit Sub
            End If
        Else
            ' The conductor combobox selection is remembered so it can be restored after the list
            ' changes.
            Dim iCmbIN As Integer = CmbConductor.SelectedIndex
            ' Growing runs once per missing entry, so 2 existing entries and a request for 4 add
            ' entries with ClrID 3 and 4.
            If CrossArm.ClearanceList.Count < iNumVal Then
                For k As Integer = CrossArm.ClearanceList.Count + 1 To iNumVal
                    ' New entries use the first UI clearance; point 1 gets the first L node name,
                    ' and points 2 and 3 both get the last V node name for a V-string or the last
                    ' Y node name for a Y-string, otherwise an empty string.
                    CrossArm.ClearanceList.Add(New Pat_Arm.ClearanceData With {
                        .ClrID = CrossArm.ClearanceList.Count + 1,
                        .ConductorClearance = AppGlobals.ViewModel.UI_ClearanceList(0),
                        .Clearance1P = If(CAInsulatorL1P.Any, CAInsulatorL1P.First.Name, String.Empty),
                        .Clearance2P = If(AppGlobals.ViewModel.UI_ClearanceList(0).ClearanceType = Pat_Enums.ClearanceTypeEnum.Vstring AndAlso CAInsulatorV1P.Any, CAInsulatorV1P.Last.Name, If(AppGlobals.ViewModel.UI_ClearanceList(0).ClearanceType = Pat_Enums.ClearanceTypeEnum.Ystring AndAlso CAInsulatorY1P.Any, CAInsulatorY1P.Last.Name, String.Empty)),
                        .Clearance3P = If(AppGlobals.ViewModel.UI_ClearanceList(0).ClearanceType = Pat_Enums.ClearanceTypeEnum.Vstring AndAlso CAInsulatorV1P.Any, CAInsulatorV1P.Last.Name, If(AppGlobals.ViewModel.UI_ClearanceList(0).ClearanceType = Pat_Enums.ClearanceTypeEnum.Ystring AndAlso CAInsulatorY1P.Any, CAInsulatorY1P.Last.Name, String.Empty))})
                Next
                ' The list is rebound and refreshed so the combobox shows the added entries.
                CmbConductor.ItemsSource = CrossArm.ClearanceList
                CmbConductor.Items.Refresh()
                ' The selection briefly moves to the last entry when the first was selected, but
                ' the next line always ends at the remembered index.
                If iCmbIN = 0 Then
                    CmbConductor.SelectedIndex = CrossArm.ClearanceList.Count - 1
                End If
                CmbConductor.SelectedIndex = iCmbIN
                BuildCrossArms(AppGlobals.ViewModel.SlopesList(Me.SlopeSelected).PanelsList(Me.PanelSelected), AppGlobals.ViewModel.SlopesList(Me.SlopeSelected), True, Position)
            ElseIf CrossArm.ClearanceList.Count > iNumVal Then
                ' Runs Count - iNumVal times, each removing the last entry; 5 entries and a
                ' request for 2 remove entries 5, 4 and 3.
                For k As Integer = CrossArm.ClearanceList.Count - 1 To iNumVal Step -1
                    CrossArm.ClearanceList.Remove(CrossArm.ClearanceList.Last)
                Next
                ' The previous selection is kept if it still exists, otherwise the first entry is
                ' selected.
                CmbConductor.SelectedIndex = If(iCmbIN < CrossArm.ClearanceList.Count, iCmbIN, 0)
                BuildCrossArms(AppGlobals.ViewModel.SlopesList(Me.SlopeSelected).PanelsList(Me.PanelSelected), AppGlobals.ViewModel.SlopesList(Me.SlopeSelected), True, Position)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the chosen clearance entry of an arm into that arm's clearance, node, length, angle,
    ''' pilot and uplift load controls.
    ''' </summary>
    Private Sub CmbCAClearanceID_SelectionChanged(ByVal sender As Object, ByVal e As Controls.SelectionChangedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub
        Dim CmbCAClearanceID As ComboBox = TryCast(sender, ComboBox)
        If CmbCAClearanceID Is Nothing OrElse CmbCAClearanceID.SelectedItem Is Nothing Then Exit Sub
        AppGlobals.ViewModel.IsSaveChanges = False
        ' _RefreshCrossarms is held False while the controls below are filled and set back to True
        ' afterwards.
        _RefreshCrossarms = False
        Dim CAClData As Pat_Arm.ClearanceData
        Dim SelectedPanel As MainViewModel.PanelGrid = AppGlobals.ViewModel.SlopesList(Me.SlopeSelected).PanelsList(Me.PanelSelected)
        Dim PanelSelected As MainViewModel.PanelGrid = SelectedPanel
        If InStr(CmbCAClearanceID.Name, AppGlobals.LCA.Conductor) <> 0 Then
            ' CSelectedID is one-based: it is the combobox index plus one, and the list is read
            ' back at CSelectedID - 1.
            PanelSelected.LeftArm.CSelectedID = CmbCAClearanceID.SelectedIndex + 1
            CAClData = PanelSelected.LeftArm.ClearanceList(PanelSelected.LeftArm.CSelectedID - 1)
            LCAClearance.SelectedItem = CAClData.ConductorClearance
            ' The three node comboboxes are matched by SelectedValue against the stored node
            ' names.
            CmbLCAC1.SelectedValue = CAClData.Clearance1P
            CmbLCAC2.SelectedValue = CAClData.Clearance2P
            CmbLCAC3.SelectedValue = CAClData.Clearance3P
            ' Length and angle are written only for V-string and Y-string clearances; for any
            ' other type the text boxes keep what they showed before.
            If CAClData.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Vstring Then
                TxtLCACLen.Text = CStr(CAClData.VStringLength)
                TxtLCACAng.Text = CStr(CAClData.VStringAngle)
            ElseIf CAClData.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Ystring Then
                TxtLCACLen.Text = CStr(CAClData.YStringLength)
                TxtLCACAng.Text = CStr(CAClData.YStringAngle)
            End If
            ' Pilot and minimum uplift load are loaded for every clearance type.
            LCAPilot.IsChecked = CAClData.UsePilot
            CmbLCAVLoad.SelectedItem = CAClData.MinUpliftLoad
        ElseIf InStr(CmbCAClearanceID.Name, AppGlobals.RCA.Conductor) <> 0 Then
            PanelSelected.RightArm.CSelectedID = CmbCAClearanceID.SelectedIndex + 1
            CAClData = PanelSelected.RightArm.ClearanceList(PanelSelected.RightArm.CSelectedID - 1)
            RCAClearance.SelectedItem = CAClData.ConductorClearance
            CmbRCAC1.SelectedValue = CAClData.Clearance1P
            CmbRCAC2.SelectedValue = CAClData.Clearance2P
            CmbRCAC3.SelectedValue = CAClData.Clearance3P
            If CAClData.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Vstring Then
                TxtRCACLen.Text = CStr(CAClData.VStringLength)
                TxtRCACAng.Text = CStr(CAClData.VStringAngle)
            ElseIf CAClData.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Ystring Then
                TxtRCACLen.Text = CStr(CAClData.YStringLength)
                TxtRCACAng.Text = CStr(CAClData.YStringAngle)
            End If
            RCAPilot.IsChecked = CAClData.UsePilot
            CmbRCAVLoad.SelectedItem = CAClData.MinUpliftLoad
        ElseIf InStr(CmbCAClearanceID.Name, AppGlobals.BCA.Conductor) <> 0 Then
            PanelSelected.BackArm.CSelectedID = CmbCAClearanceID.SelectedIndex + 1
            CAClData = PanelSelected.BackArm.ClearanceList(PanelSelected.BackArm.CSelectedID - 1)
            BCAClearance.SelectedItem = CAClData.ConductorClearance
            CmbBCAC1.SelectedValue = CAClData.Clearance1P
            CmbBCAC2.SelectedValue = CAClData.Clearance2P
            CmbBCAC3.SelectedValue = CAClData.Clearance3P
            If CAClData.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Vstring Then
                TxtBCACLen.Text = CStr(CAClData.VStringLength)
                TxtBCACAng.Text = CStr(CAClData.VStringAngle)
            ElseIf CAClData.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Ystring Then
                TxtBCACLen.Text = CStr(CAClData.YStringLength)
                TxtBCACAng.Text = CStr(CAClData.YStringAngle)
            End If
            BCAPilot.IsChecked = CAClData.UsePilot
            CmbBCAVLoad.SelectedItem = CAClData.MinUpliftLoad
        ElseIf InStr(CmbCAClearanceID.Name, AppGlobals.FCA.Conductor) <> 0 Then
            PanelSelected.FrontArm.CSelectedID = CmbCAClearanceID.SelectedIndex + 1
            CAClData = PanelSelected.FrontArm.ClearanceList(PanelSelected.FrontArm.CSelectedID - 1)
            FCAClearance.SelectedItem = CAClData.ConductorClearance
            CmbFCAC1.SelectedValue = CAClData.Clearance1P
            CmbFCAC2.SelectedValue = CAClData.Clearance2P
            CmbFCAC3.SelectedValue = CAClData.Clearance3P
            If CAClData.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Vstring Then
                TxtFCACLen.Text = CStr(CAClData.VStringLength)
                TxtFCACAng.Text = CStr(CAClData.VStringAngle)
            ElseIf CAClData.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Ystring Then
                TxtFCACLen.Text = CStr(CAClData.YStringLength)
                TxtFCACAng.Text = CStr(CAClData.YStringAngle)
            End If
            FCAPilot.IsChecked = CAClData.UsePilot
            CmbFCAVLoad.SelectedItem = CAClData.MinUpliftLoad
        ElseIf InStr(CmbCAClearanceID.Name, AppGlobals.Horz.Conductor) <> 0 Then
            ' The horizontal beam arm is handled like the side arms, with its own Hz controls.
            PanelSelected.HorzBeamArm.CSelectedID = CmbCAClearanceID.SelectedIndex + 1
            CAClData = PanelSelected.HorzBeamArm.ClearanceList(PanelSelected.HorzBeamArm.CSelectedID - 1)
            HzClearance.SelectedItem = CAClData.ConductorClearance
            CmbHzC1.SelectedValue = CAClData.Clearance1P
            CmbHzC2.SelectedValue = CAClData.Clearance2P
            CmbHzC3.SelectedValue = CAClData.Clearance3P
            If CAClData.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Vstring Then
                TxtHzCLen.Text = CStr(CAClData.VStringLength)
                TxtHzCAng.Text = CStr(CAClData.VStringAngle)
            ElseIf CAClData.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.Ystring Then
                TxtHzCLen.Text = CStr(CAClData.YStringLength)
                TxtHzCAng.Text = CStr(CAClData.YStringAngle)
            End If
            HzPilot.IsChecked = CAClData.UsePilot
            CmbHzVLoad.SelectedItem = CAClData.MinUpliftLoad
        End If
        PanelSelected = Nothing
        ' Set back to True only after every control for the chosen arm has been loaded.
        _RefreshCrossarms = True
    End Sub
#End Region
#End Region

#End Region

End Class
End Namespace
