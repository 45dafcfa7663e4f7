' Adjusts which clearance-editing controls of the main window are shown for one arm of the
' selected panel, based on that arm's currently selected clearance entry and the view model's
' tower type. UpdateCrossarmsUI receives a direction key and finds the panel through SlopeSelected
' and PanelSelected in AppGlobals.ViewModel. It then runs the one branch whose ClearanceKey entry
' matches. The left, right, back, front and horizontal-beam branches apply identical rules, each
' to its own labels, combo boxes, text boxes and pick buttons. Only Visibility is changed and
' nothing is written back to the model, so the controls reflect the state at the moment of the
' call.
Imports Fluent
Imports System.Windows
Imports System.Windows.Controls
Imports MahApps.Metro.Controls
Imports MahApps.Metro.Controls.Dialogs
Imports System.Web
Imports Ookii.Dialogs.Wpf
Imports System.Text.Json
Imports Tekla.Structures.Drawing
Imports AlreTor
Imports BelneRex.MainViewModel
Imports System.Windows.Input
Imports Tekla.Structures.Model
Imports System.Windows.Controls.Primitives
Imports PatGen
Imports Tekla.Structures.Catalogs
Imports MemberTopology

Namespace BelneRex
Partial Public Class MainWindow
    Inherits RibbonWindow

    ''' <summary>
    ''' Direc is compared against ClearanceKey.key entries 31, 32, 34, 33 and 36 in that order, and
    ''' a value matching none of them leaves every control unchanged. Visibility is only ever set to
    ''' Visible or Collapsed, never Hidden, so collapsed controls give up their layout space.
    ''' </summary>
    Public Sub UpdateCrossarmsUI(ByVal Direc As String)
        ' The panel is looked up on every call from the selected slope and panel indices, so both
        ' must already point at an existing slope and panel. The same SelectedP serves every
        ' branch.
        Dim SelectedP As PanelGrid = AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
        ' SelCL and IsConductor are filled by whichever branch runs. IsConductor stays False when
        ' no branch does.
        Dim SelCL As Pat_Arm.ClearanceData
        Dim IsConductor = False

        If Direc = ClearanceKey.key(31) Then 'left cross arm

            ' When the panel has no left arm, the whole block is skipped and the left-arm controls
            ' keep whatever visibility an earlier call gave them; nothing resets them here.
            If SelectedP.WithLeftCrossArm Then
                ' CSelectedID is used as a one-based position: a CSelectedID of 1 reads
                ' ClearanceList(0), the first entry.
                SelCL = SelectedP.LeftArm.ClearanceList(SelectedP.LeftArm.CSelectedID - 1)

                ' Manual clearances are treated like conductor clearances, so both switch on the
                ' extra node fields below. Any other ClearanceType leaves IsConductor False.
                IsConductor = SelCL.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.isConductor Or SelCL.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.isManual
                ' The pilot control shows only when the tower type is not key(7) and the clearance
                ' has a pilot. With tower type key(7) it is collapsed even if HasPilot is True.
                LCAPilot.Visibility = If(AppGlobals.ViewModel.ClearanceTowerType <> ClearanceKey.key(7) AndAlso SelCL.ConductorClearance.HasPilot, Visibility.Visible, Visibility.Collapsed)

                ' With tower type key(7), a conductor or manual clearance hides the first node
                ' selector. Every other combination shows it, including key(7) with a
                ' non-conductor clearance.
                If AppGlobals.ViewModel.ClearanceTowerType = ClearanceKey.key(7) And IsConductor Then
                    LblLCAC1.Visibility = Visibility.Collapsed
                    CmbLCAC1.Visibility = Visibility.Collapsed
                Else
                    LblLCAC1.Visibility = Visibility.Visible
                    CmbLCAC1.Visibility = Visibility.Visible
                End If

                ' The second and third node selectors and the length and angle boxes are shown or
                ' hidden as one group. Tower type key(7) with a conductor clearance shows them,
                ' and tower type key(8) shows them only when HasPilot and IsConductor are both
                ' True. Key(8) without a pilot, or any other tower type, collapses them. Because
                ' And is used rather than AndAlso, HasPilot is read even when the tower-type test
                ' is already False.
                If (AppGlobals.ViewModel.ClearanceTowerType = ClearanceKey.key(7) And IsConductor) OrElse (AppGlobals.ViewModel.ClearanceTowerType = ClearanceKey.key(8) And SelCL.ConductorClearance.HasPilot And IsConductor) Then
                    LblLCAC2.Visibility = Visibility.Visible
                    CmbLCAC2.Visibility = Visibility.Visible

                    LblLCAC3.Visibility = Visibility.Visible
                    CmbLCAC3.Visibility = Visibility.Visible

                    LblLCACLen.Visibility = Visibility.Visible
                    TxtLCACLen.Visibility = Visibility.Visible

                    LblLCACAng.Visibility = Visibility.Visible
                    TxtLCACAng.Visibility = Visibility.Visible
                Else
                    LblLCAC2.Visibility = Visibility.Collapsed
                    CmbLCAC2.Visibility = Visibility.Collapsed

                    LblLCAC3.Visibility = Visibility.Collapsed
                    CmbLCAC3.Visibility = Visibility.Collapsed

                    LblLCACLen.Visibility = Visibility.Collapsed
                    TxtLCACLen.Visibility = Visibility.Collapsed

                    LblLCACAng.Visibility = Visibility.Collapsed
                    TxtLCACAng.Visibility = Visibility.Collapsed
                End If

                ' The pick buttons copy the visibility just given to their combo boxes, so these
                ' two lines must stay after the If blocks above. Example: tower type key(7) with a
                ' conductor clearance leaves the C1 button Collapsed and the C2/C3 button Visible,
                ' while key(8) with a pilot and a manual clearance makes both Visible.
                BtnPickLCAC1Node.Visibility = CmbLCAC1.Visibility
                BtnPickLCAC23Nodes.Visibility = CmbLCAC2.Visibility
            End If

        ElseIf Direc = ClearanceKey.key(32) Then 'right cross arm

            ' The right-arm branch follows the same rules as the left arm, applied to RightArm and
            ' the RCA controls. It is skipped, leaving those controls untouched, when the panel
            ' has no right arm.
            If SelectedP.WithRightCrossArm Then
                ' The one-based CSelectedID again selects the entry, here from the right arm's
                ' ClearanceList.
                SelCL = SelectedP.RightArm.ClearanceList(SelectedP.RightArm.CSelectedID - 1)

                IsConductor = SelCL.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.isConductor Or SelCL.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.isManual
                ' RCAPilot follows the same test as the left pilot control: it is hidden for tower
                ' type key(7) and shown otherwise only when HasPilot is True.
                RCAPilot.Visibility = If(AppGlobals.ViewModel.ClearanceTowerType <> ClearanceKey.key(7) AndAlso SelCL.ConductorClearance.HasPilot, Visibility.Visible, Visibility.Collapsed)

                If AppGlobals.ViewModel.ClearanceTowerType = ClearanceKey.key(7) And IsConductor Then
                    LblRCAC1.Visibility = Visibility.Collapsed
                    CmbRCAC1.Visibility = Visibility.Collapsed
                Else
                    LblRCAC1.Visibility = Visibility.Visible
                    CmbRCAC1.Visibility = Visibility.Visible
                End If

                If (AppGlobals.ViewModel.ClearanceTowerType = ClearanceKey.key(7) And IsConductor) OrElse (AppGlobals.ViewModel.ClearanceTowerType = ClearanceKey.key(8) And SelCL.ConductorClearance.HasPilot And IsConductor) Then
                    LblRCAC2.Visibility = Visibility.Visible
                    CmbRCAC2.Visibility = Visibility.Visible

                    LblRCAC3.Visibility = Visibility.Visible
                    CmbRCAC3.Visibility = Visibility.Visible

                    LblRCACLen.Visibility = Visibility.Visible
                    TxtRCACLen.Visibility = Visibility.Visible

                    LblRCACAng.Visibility = Visibility.Visible
                    TxtRCACAng.Visibility = Visibility.Visible
                Else
                    LblRCAC2.Visibility = Visibility.Collapsed
                    CmbRCAC2.Visibility = Visibility.Collapsed

                    LblRCAC3.Visibility = Visibility.Collapsed
                    CmbRCAC3.Visibility = Visibility.Collapsed

                    LblRCACLen.Visibility = Visibility.Collapsed
                    TxtRCACLen.Visibility = Visibility.Collapsed

                    LblRCACAng.Visibility = Visibility.Collapsed
                    TxtRCACAng.Visibility = Visibility.Collapsed
                End If

                ' These buttons must follow the RCA combo boxes, so they stay after the visibility
                ' blocks above.
                BtnPickRCAC1Node.Visibility = CmbRCAC1.Visibility
                BtnPickRCAC23Nodes.Visibility = CmbRCAC2.Visibility
            End If

        ElseIf Direc = ClearanceKey.key(34) Then 'back cross arm

            ' The back-arm branch mirrors the left-arm logic for BackArm and the BCA controls,
            ' guarded by WithBackCrossArm.
            If SelectedP.WithBackCrossArm Then
                SelCL = SelectedP.BackArm.ClearanceList(SelectedP.BackArm.CSelectedID - 1)

                IsConductor = SelCL.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.isConductor Or SelCL.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.isManual
                ' BCAPilot depends only on the tower type and HasPilot, not on IsConductor.
                BCAPilot.Visibility = If(AppGlobals.ViewModel.ClearanceTowerType <> ClearanceKey.key(7) AndAlso SelCL.ConductorClearance.HasPilot, Visibility.Visible, Visibility.Collapsed)

                If AppGlobals.ViewModel.ClearanceTowerType = ClearanceKey.key(7) And IsConductor Then
                    LblBCAC1.Visibility = Visibility.Collapsed
                    CmbBCAC1.Visibility = Visibility.Collapsed
                Else
                    LblBCAC1.Visibility = Visibility.Visible
                    CmbBCAC1.Visibility = Visibility.Visible
                End If

                If (AppGlobals.ViewModel.ClearanceTowerType = ClearanceKey.key(7) And IsConductor) OrElse (AppGlobals.ViewModel.ClearanceTowerType = ClearanceKey.key(8) And SelCL.ConductorClearance.HasPilot And IsConductor) Then
                    LblBCAC2.Visibility = Visibility.Visible
                    CmbBCAC2.Visibility = Visibility.Visible

                    LblBCAC3.Visibility = Visibility.Visible
                    CmbBCAC3.Visibility = Visibility.Visible

                    LblBCACLen.Visibility = Visibility.Visible
                    TxtBCACLen.Visibility = Visibility.Visible

                    LblBCACAng.Visibility = Visibility.Visible
                    TxtBCACAng.Visibility = Visibility.Visible
                Else
                    LblBCAC2.Visibility = Visibility.Collapsed
                    CmbBCAC2.Visibility = Visibility.Collapsed

                    LblBCAC3.Visibility = Visibility.Collapsed
                    CmbBCAC3.Visibility = Visibility.Collapsed

                    LblBCACLen.Visibility = Visibility.Collapsed
                    TxtBCACLen.Visibility = Visibility.Collapsed

                    LblBCACAng.Visibility = Visibility.Collapsed
                    TxtBCACAng.Visibility = Visibility.Collapsed
                End If

                ' These buttons copy the BCA combo visibility set just above.
                BtnPickBCAC1Node.Visibility = CmbBCAC1.Visibility
                BtnPickBCAC23Nodes.Visibility = CmbBCAC2.Visibility
            End If

        ElseIf Direc = ClearanceKey.key(33) Then 'front cross arm

            ' The front-arm branch mirrors the same logic for FrontArm and the FCA controls,
            ' guarded by WithFrontCrossArm.
            If SelectedP.WithFrontCrossArm Then
                SelCL = SelectedP.FrontArm.ClearanceList(SelectedP.FrontArm.CSelectedID - 1)

                IsConductor = SelCL.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.isConductor Or SelCL.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.isManual
                ' FCAPilot depends only on the tower type and HasPilot, not on IsConductor.
                FCAPilot.Visibility = If(AppGlobals.ViewModel.ClearanceTowerType <> ClearanceKey.key(7) AndAlso SelCL.ConductorClearance.HasPilot, Visibility.Visible, Visibility.Collapsed)

                If AppGlobals.ViewModel.ClearanceTowerType = ClearanceKey.key(7) And IsConductor Then
                    LblFCAC1.Visibility = Visibility.Collapsed
                    CmbFCAC1.Visibility = Visibility.Collapsed
                Else
                    LblFCAC1.Visibility = Visibility.Visible
                    CmbFCAC1.Visibility = Visibility.Visible
                End If

                If (AppGlobals.ViewModel.ClearanceTowerType = ClearanceKey.key(7) And IsConductor) OrElse (AppGlobals.ViewModel.ClearanceTowerType = ClearanceKey.key(8) And SelCL.ConductorClearance.HasPilot And IsConductor) Then
                    LblFCAC2.Visibility = Visibility.Visible
                    CmbFCAC2.Visibility = Visibility.Visible

                    LblFCAC3.Visibility = Visibility.Visible
                    CmbFCAC3.Visibility = Visibility.Visible

                    LblFCACLen.Visibility = Visibility.Visible
                    TxtFCACLen.Visibility = Visibility.Visible

                    LblFCACAng.Visibility = Visibility.Visible
                    TxtFCACAng.Visibility = Visibility.Visible
                Else
                    LblFCAC2.Visibility = Visibility.Collapsed
                    CmbFCAC2.Visibility = Visibility.Collapsed

                    LblFCAC3.Visibility = Visibility.Collapsed
                    CmbFCAC3.Visibility = Visibility.Collapsed

                    LblFCACLen.Visibility = Visibility.Collapsed
                    TxtFCACLen.Visibility = Visibility.Collapsed

                    LblFCACAng.Visibility = Visibility.Collapsed
                    TxtFCACAng.Visibility = Visibility.Collapsed
                End If

                ' These buttons copy the FCA combo visibility set just above.
                BtnPickFCAC1Node.Visibility = CmbFCAC1.Visibility
                BtnPickFCAC23Nodes.Visibility = CmbFCAC2.Visibility
            End If

        ElseIf Direc = ClearanceKey.key(36) Then
            ' The horizontal beam has no With flag; this branch runs when PanelType contains the
            ' key(39) value. If PanelType is Nothing, the ?. operator yields Nothing, which If
            ' treats as False, so the branch is skipped instead of throwing.
            If SelectedP.PanelType?.Contains(ClearanceKey.key(39)) Then

                ' HorzBeamArm itself is not checked for Nothing. A panel whose PanelType matches
                ' must therefore already carry a HorzBeamArm with a selected clearance, and
                ' CSelectedID is again one-based.
                SelCL = SelectedP.HorzBeamArm.ClearanceList(SelectedP.HorzBeamArm.CSelectedID - 1)

                IsConductor = SelCL.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.isConductor Or SelCL.ConductorClearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.isManual
                ' HzPilot follows the same tower-type and HasPilot test as the cross-arm pilot
                ' controls.
                HzPilot.Visibility = If(AppGlobals.ViewModel.ClearanceTowerType <> ClearanceKey.key(7) AndAlso SelCL.ConductorClearance.HasPilot, Visibility.Visible, Visibility.Collapsed)

                ' As with the cross arms, key(7) with a conductor or manual clearance hides the
                ' first Hz node selector.
                If AppGlobals.ViewModel.ClearanceTowerType = ClearanceKey.key(7) And IsConductor Then
                    LblHzC1.Visibility = Visibility.Collapsed
                    CmbHzC1.Visibility = Visibility.Collapsed
                Else
                    LblHzC1.Visibility = Visibility.Visible
                    CmbHzC1.Visibility = Visibility.Visible
                End If

                ' This uses the same visibility table as the cross arms, with the Hz-prefixed
                ' controls shown or collapsed as one group.
                If (AppGlobals.ViewModel.ClearanceTowerType = ClearanceKey.key(7) And IsConductor) OrElse (AppGlobals.ViewModel.ClearanceTowerType = ClearanceKey.key(8) And SelCL.ConductorClearance.HasPilot And IsConductor) Then
                    LblHzC2.Visibility = Visibility.Visible
                    CmbHzC2.Visibility = Visibility.Visible

                    LblHzC3.Visibility = Visibility.Visible
                    CmbHzC3.Visibility = Visibility.Visible

                    LblHzCLen.Visibility = Visibility.Visible
                    TxtHzCLen.Visibility = Visibility.Visible

                    LblHzCAng.Visibility = Visibility.Visible
                    TxtHzCAng.Visibility = Visibility.Visible
                Else
                    LblHzC2.Visibility = Visibility.Collapsed
                    CmbHzC2.Visibility = Visibility.Collapsed

                    LblHzC3.Visibility = Visibility.Collapsed
                    CmbHzC3.Visibility = Visibility.Collapsed

                    LblHzCLen.Visibility = Visibility.Collapsed
                    TxtHzCLen.Visibility = Visibility.Collapsed

                    LblHzCAng.Visibility = Visibility.Collapsed
                    TxtHzCAng.Visibility = Visibility.Collapsed
                End If
                ' As with the cross arms, the two Hz pick buttons follow the combo boxes set just
                ' above, so they must come after those blocks.
                BtnPickHzC1Node.Visibility = CmbHzC1.Visibility
                BtnPickHzC23Nodes.Visibility = CmbHzC2.Visibility
            End If
        End If
    End Sub

#If False Then
    ' Left out of the build: nothing calls ApplyPanelPositions, and ArmConductorClearance and these
    ' PanelPositionEnum names are defined nowhere (see the README).
    ''' <summary>
    ''' Recalculates the conductor clearance of the panel once for each position listed here. A
    ''' position added to PanelPositionEnum is not recalculated until a call for it is added.
    ''' </summary>
    Private Sub ApplyPanelPositions(Panel As PanelGrid)
        ArmConductorClearance(Panel, Pat_Enums.PanelPositionEnum.ShieldWire)
        ArmConductorClearance(Panel, Pat_Enums.PanelPositionEnum.UpperPhase)
        ArmConductorClearance(Panel, Pat_Enums.PanelPositionEnum.PhaseLevel)
        ArmConductorClearance(Panel, Pat_Enums.PanelPositionEnum.LeftPhase)
        ArmConductorClearance(Panel, Pat_Enums.PanelPositionEnum.RightPhase)
        ArmConductorClearance(Panel, Pat_Enums.PanelPositionEnum.LowerPhase)
        ArmConductorClearance(Panel, Pat_Enums.PanelPositionEnum.Pilot)
        ArmConductorClearance(Panel, Pat_Enums.PanelPositionEnum.UpperPilot)
        ArmConductorClearance(Panel, Pat_Enums.PanelPositionEnum.LowerPilot)
        ArmConductorClearance(Panel, Pat_Enums.PanelPositionEnum.UnderBuild)
    End Sub
#End If

End Class
End Namespace
