' Works out which arm, cross-arm peak and inclined-peak positions of one tower panel carry wind
' load, and shows the result in the window's per-position check controls. The one-argument
' SetPanelWithWind walks ten positions in a fixed order and hands each one to the two-argument
' overload. That overload looks up the panel's neighbours in TowerPanels, writes an
' Is...WindEnabled flag on AppGlobals.ViewModel, and then calls the three-argument overload to set
' or clear the check state. The three-argument overload also unchecks sibling positions on the
' same side, so a later position in the loop can undo an earlier one.
Imports MemberTopology
Imports Ookii.Dialogs.Wpf
Imports AlreTor.Pat_Enums
Imports Serilog
Imports System.Runtime.CompilerServices
Imports System.Web.Script.Serialization
Imports System.Windows.Controls
Imports System.Windows.Threading
Imports BelneRex.MainViewModel

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Wind Loading"

    ''' <summary>
    ''' Decides wind loading for each arm, inclined peak and cross-arm peak position of the panel,
    ''' from its wind level and its neighbours' in TowerPanels.
    ''' </summary>
    Private Sub SetPanelWithWind(currentPanel As PanelGrid)
        ' Order matters here. The three-argument overload can uncheck same-side siblings, so on
        ' each side the cross arm is handled before its peaks, and a later entry that ends up
        ' checked can clear an earlier one. Back and front have only cross-arm and cross-arm-peak
        ' entries, which matches the branches handled below.
        For Each position In {PanelPositionEnum.LCA, PanelPositionEnum.LCAIP, PanelPositionEnum.LIP, PanelPositionEnum.RCA, PanelPositionEnum.RCAIP, PanelPositionEnum.RIP, PanelPositionEnum.BCA, PanelPositionEnum.BCAIP, PanelPositionEnum.FCA, PanelPositionEnum.FCAIP}
            SetPanelWithWind(currentPanel, position)
        Next
    End Sub

    ''' <summary>
    ''' Chooses the enabled flag for one position and the check state that follows from it. Only the
    ''' branch whose position matches, and whose panel actually has that member (WithLeftCrossArm,
    ''' WithLeftCAIP and so on), runs. A position the panel lacks changes neither the view model nor
    ''' any control, and a Nothing panel is ignored.
    ''' </summary>
    Private Sub SetPanelWithWind(currentPanel As PanelGrid, currentPosition As PanelPositionEnum)

        If Not currentPanel Is Nothing Then
            ' The lookup compares by reference, so the index is that of this exact instance in
            ' TowerPanels.
            Dim currentIndex As Integer = TowerPanels.FindIndex(Function(x) x Is currentPanel)
            ' At the bottom of the list prevPanel is Nothing, and at the top nxtPanel is Nothing.
            ' The conditions below guard both with AndAlso before reading their levels or heights.
            Dim prevPanel As PanelGrid = If(currentIndex > 0, TowerPanels(currentIndex - 1), Nothing)
            Dim nxtPanel As PanelGrid = If(currentIndex < TowerPanels.Count - 1, TowerPanels(currentIndex + 1), Nothing)

            With currentPanel

                '左面に"風荷重", <----- 前パネルの下が 風
                If currentPosition = PanelPositionEnum.LCA And
                        .WithLeftCrossArm Then

                    ' Plain And/Or evaluate every operand, and And binds tighter than Or, so this
                    ' reads as four alternatives joined by Or. (1) The panel's level is base and
                    ' the arm's third node sits at its BaseHeightZ. (2) The level is top and the
                    ' node sits at TopHeightZ, or this is the last panel and the node is at or
                    ' above its top. (3) The previous panel is at top level and the node sits at
                    ' that panel's top. (4) The next panel is at base level and the node sits at
                    ' that panel's base. With no nodes, arm orientation is used instead: not
                    ' inverted for the base-side cases, inverted for the top-side ones.
                    AppGlobals.ViewModel.IsLeftWindEnabled = (.WindLoadLevel = Resources2.ResourceStrings.BaseWindLoadLevel()) And If(.LeftCrossArmGrid.BasicNodes.Any, .LeftCrossArmGrid.BasicNodes(2).Z = .BaseHeightZ,
                                                                      Not .LeftArm.IsInverted) Or
                                                                         (.WindLoadLevel = Resources2.ResourceStrings.TopWindLoadLevel()) And (If(.LeftCrossArmGrid.BasicNodes.Any, .LeftCrossArmGrid.BasicNodes(2).Z = .TopHeightZ,
                                                                         .LeftArm.IsInverted) Or currentPanel Is (If(TowerPanels.Any, TowerPanels.Last, Nothing)) And (.LeftCrossArmGrid.BasicNodes.Any AndAlso Not .LeftCrossArmGrid.BasicNodes(2).Z < .TopHeightZ)) Or
                                                                        (Not prevPanel Is Nothing AndAlso (prevPanel.WindLoadLevel = Resources2.ResourceStrings.TopWindLoadLevel() And
                                                                            If(.LeftCrossArmGrid.BasicNodes.Any, .LeftCrossArmGrid.BasicNodes(2).Z = prevPanel.TopHeightZ,
                                                                            Not .LeftArm.IsInverted))) Or
                                                                        (Not nxtPanel Is Nothing AndAlso (nxtPanel.WindLoadLevel = Resources2.ResourceStrings.BaseWindLoadLevel() And
                                                                            If(.LeftCrossArmGrid.BasicNodes.Any, .LeftCrossArmGrid.BasicNodes(2).Z = nxtPanel.BaseHeightZ, .LeftArm.IsInverted)))

                    ' Only the left cross arm copies its own arm's WindLoadAtTip when enabled. For
                    ' example, with level base, BaseHeightZ 10 and third node Z 10, the first
                    ' alternative holds and LCA takes LeftArm.WindLoadAtTip. The other cross-arm
                    ' branches have no such step.
                    If AppGlobals.ViewModel.IsLeftWindEnabled = True Then SetPanelWithWind(currentPanel, currentPosition, .LeftArm.WindLoadAtTip)

                    '伝搬
                    If AppGlobals.ViewModel.IsLeftWindEnabled = False Then
                        ' A disabled position is unchecked regardless of the arm's tip value.
                        SetPanelWithWind(currentPanel, currentPosition, False)
                    ' Here both cross arms exist, each has more than two nodes (which guards the
                    ' index 2 read), and their third nodes share a height. The call still targets
                    ' LCA but passes RightArm.WindLoadAtTip, so the left control ends up with the
                    ' right arm's value, replacing the value just written above.
                    ElseIf .WithRightCrossArm AndAlso (.LeftCrossArmGrid.BasicNodes.Count > 2 And .RightCrossArmGrid.BasicNodes.Count > 2) AndAlso
                            .LeftCrossArmGrid.BasicNodes(2).Z = .RightCrossArmGrid.BasicNodes(2).Z Then
                        SetPanelWithWind(currentPanel, currentPosition, .RightArm.WindLoadAtTip) '伝搬
                    End If

                ElseIf currentPosition = PanelPositionEnum.LCAIP And
                    .WithLeftCAIP Then

                    ' A cross-arm peak takes wind only on the last panel in TowerPanels, when that
                    ' panel's level is top and the peak's second node (index 1) is at or above
                    ' TopHeightZ. An empty node list gives False. For example, TopHeightZ 30 with
                    ' node Z 30 gives True on the last panel and False on any lower panel.
                    AppGlobals.ViewModel.IsLeftCAIPWindEnabled = (.WindLoadLevel = Resources2.ResourceStrings.TopWindLoadLevel() AndAlso currentPanel Is (If(TowerPanels.Any, TowerPanels.Last, Nothing))) And (.LeftCAIPGrid.BasicNodes.Any AndAlso Not .LeftCAIPGrid.BasicNodes(1).Z < .TopHeightZ)

                    If AppGlobals.ViewModel.IsLeftCAIPWindEnabled = False Then
                        SetPanelWithWind(currentPanel, currentPosition, False)
                    ' If the position is enabled and a right peak has the same second-node height,
                    ' LCAIP takes RightCAIPGrid.WindLoadAtTip. If it is enabled with no such
                    ' match, the check state is left as it was.
                    ElseIf .WithRightCAIP AndAlso (.LeftCAIPGrid.BasicNodes.Count > 1 And .RightCAIPGrid.BasicNodes.Count > 1) AndAlso
                            .LeftCAIPGrid.BasicNodes(1).Z = .RightCAIPGrid.BasicNodes(1).Z Then
                        SetPanelWithWind(currentPanel, currentPosition, .RightCAIPGrid.WindLoadAtTip)
                    End If

                ElseIf currentPosition = PanelPositionEnum.LIP And
                    .WithLeftIP Then

                    ' Applies the same top-of-tower rule as the cross-arm peak, here to
                    ' LeftIPGrid's second node.
                    AppGlobals.ViewModel.IsLeftIPWindEnabled = (.WindLoadLevel = Resources2.ResourceStrings.TopWindLoadLevel() AndAlso currentPanel Is (If(TowerPanels.Any, TowerPanels.Last, Nothing))) And (.LeftIPGrid.BasicNodes.Any AndAlso Not currentPanel.LeftIPGrid.BasicNodes(1).Z < currentPanel.TopHeightZ)

                    If AppGlobals.ViewModel.IsLeftIPWindEnabled = False Then
                        SetPanelWithWind(currentPanel, currentPosition, False)
                    ' Count > 1 on both grids guards the index 1 reads before their heights are
                    ' compared.
                    ElseIf .WithRightIP AndAlso (.LeftIPGrid.BasicNodes.Count > 1 And .RightIPGrid.BasicNodes.Count > 1) AndAlso
                            .LeftIPGrid.BasicNodes(1).Z = .RightIPGrid.BasicNodes(1).Z Then
                        SetPanelWithWind(currentPanel, currentPosition, .RightIPGrid.WindLoadAtTip)
                    End If


                '右面に"風荷重", -----> 現パネルの下が 風 | 前パネルの下が 風
                ElseIf currentPosition = PanelPositionEnum.RCA And
                        .WithRightCrossArm Then

                    ' Mirrors the left cross-arm rule, using RightCrossArmGrid's third node and
                    ' RightArm.IsInverted for the no-node fallback.
                    AppGlobals.ViewModel.IsRightWindEnabled = (.WindLoadLevel = Resources2.ResourceStrings.BaseWindLoadLevel()) And If(.RightCrossArmGrid.BasicNodes.Any, .RightCrossArmGrid.BasicNodes(2).Z = .BaseHeightZ,
                                             Not .RightArm.IsInverted) Or
                                        (.WindLoadLevel = Resources2.ResourceStrings.TopWindLoadLevel()) And (If(.RightCrossArmGrid.BasicNodes.Any, .RightCrossArmGrid.BasicNodes(2).Z = .TopHeightZ,
                                        .RightArm.IsInverted) Or currentPanel Is (If(TowerPanels.Any, TowerPanels.Last, Nothing)) And (.RightCrossArmGrid.BasicNodes.Any AndAlso Not .RightCrossArmGrid.BasicNodes(2).Z < .TopHeightZ)) Or
                                        (Not prevPanel Is Nothing AndAlso (prevPanel.WindLoadLevel = Resources2.ResourceStrings.TopWindLoadLevel() And
                                            If(.RightCrossArmGrid.BasicNodes.Any, .RightCrossArmGrid.BasicNodes(2).Z = prevPanel.TopHeightZ,
                                            Not .RightArm.IsInverted))) Or
                                        (Not nxtPanel Is Nothing AndAlso (nxtPanel.WindLoadLevel = Resources2.ResourceStrings.BaseWindLoadLevel() And
                                            If(.RightCrossArmGrid.BasicNodes.Any, .RightCrossArmGrid.BasicNodes(2).Z = nxtPanel.BaseHeightZ, .RightArm.IsInverted)))

                    If AppGlobals.ViewModel.IsRightWindEnabled = False Then
                        SetPanelWithWind(currentPanel, currentPosition, False)
                    ' Unlike the left branch, there is no step that uses RightArm's own tip. An
                    ' enabled right arm changes only when the left arm matches its height, and it
                    ' then takes LeftArm.WindLoadAtTip.
                    ElseIf .WithLeftCrossArm AndAlso (.LeftCrossArmGrid.BasicNodes.Count > 2 And .RightCrossArmGrid.BasicNodes.Count > 2) AndAlso
                            .LeftCrossArmGrid.BasicNodes(2).Z = .RightCrossArmGrid.BasicNodes(2).Z Then
                        SetPanelWithWind(currentPanel, currentPosition, .LeftArm.WindLoadAtTip)
                    End If

                ElseIf currentPosition = PanelPositionEnum.RCAIP And
                    .WithRightCAIP Then

                    ' Applies the top-of-tower rule to RightCAIPGrid's second node; a height match
                    ' with the left peak copies LeftCAIPGrid.WindLoadAtTip.
                    AppGlobals.ViewModel.IsRightCAIPWindEnabled = (.WindLoadLevel = Resources2.ResourceStrings.TopWindLoadLevel() AndAlso currentPanel Is (If(TowerPanels.Any, TowerPanels.Last, Nothing))) And (.RightCAIPGrid.BasicNodes.Any AndAlso Not .RightCAIPGrid.BasicNodes(1).Z < .TopHeightZ)

                    If AppGlobals.ViewModel.IsRightCAIPWindEnabled = False Then
                        SetPanelWithWind(currentPanel, currentPosition, False)
                    ElseIf .WithLeftCAIP AndAlso (.LeftCAIPGrid.BasicNodes.Count > 1 And .RightCAIPGrid.BasicNodes.Count > 1) AndAlso
                            .LeftCAIPGrid.BasicNodes(1).Z = .RightCAIPGrid.BasicNodes(1).Z Then
                        SetPanelWithWind(currentPanel, currentPosition, .LeftCAIPGrid.WindLoadAtTip)
                    End If

                ElseIf currentPosition = PanelPositionEnum.RIP And
                    .WithRightIP Then

                    ' Applies the same rule to RightIPGrid, paired with LeftIPGrid for the
                    ' shared-height copy.
                    AppGlobals.ViewModel.IsRightIPWindEnabled = (.WindLoadLevel = Resources2.ResourceStrings.TopWindLoadLevel() AndAlso currentPanel Is (If(TowerPanels.Any, TowerPanels.Last, Nothing))) And (.RightIPGrid.BasicNodes.Any AndAlso Not .RightIPGrid.BasicNodes(1).Z < .TopHeightZ)

                    If AppGlobals.ViewModel.IsRightIPWindEnabled = False Then
                        SetPanelWithWind(currentPanel, currentPosition, False)
                    ElseIf .WithLeftIP AndAlso (.LeftIPGrid.BasicNodes.Count > 1 And .RightIPGrid.BasicNodes.Count > 1) AndAlso
                            .LeftIPGrid.BasicNodes(1).Z = .RightIPGrid.BasicNodes(1).Z Then
                        SetPanelWithWind(currentPanel, currentPosition, .LeftIPGrid.WindLoadAtTip)
                    End If


                '背面に"風荷重"
                ElseIf currentPosition = PanelPositionEnum.BCA And
                        .WithBackCrossArm Then

                    ' The back cross arm uses the four-way boundary rule on BackCrossArmGrid's
                    ' third node, with BackArm.IsInverted as the no-node fallback. Its partner for
                    ' the shared-height copy is the front arm.
                    AppGlobals.ViewModel.IsBackWindEnabled = (.WindLoadLevel = Resources2.ResourceStrings.BaseWindLoadLevel()) And If(.BackCrossArmGrid.BasicNodes.Any, .BackCrossArmGrid.BasicNodes(2).Z = .BaseHeightZ,
                                                                      Not .BackArm.IsInverted) Or
                                                                         (.WindLoadLevel = Resources2.ResourceStrings.TopWindLoadLevel()) And (If(.BackCrossArmGrid.BasicNodes.Any, .BackCrossArmGrid.BasicNodes(2).Z = .TopHeightZ,
                                                                         .BackArm.IsInverted) Or currentPanel Is (If(TowerPanels.Any, TowerPanels.Last, Nothing)) And (.BackCrossArmGrid.BasicNodes.Any AndAlso Not .BackCrossArmGrid.BasicNodes(2).Z < .TopHeightZ)) Or
                                                                        (Not prevPanel Is Nothing AndAlso (prevPanel.WindLoadLevel = Resources2.ResourceStrings.TopWindLoadLevel() And
                                                                         If(.BackCrossArmGrid.BasicNodes.Any, .BackCrossArmGrid.BasicNodes(2).Z = prevPanel.TopHeightZ,
                                                                         Not .BackArm.IsInverted))) Or
                                                                        (Not nxtPanel Is Nothing AndAlso (nxtPanel.WindLoadLevel = Resources2.ResourceStrings.BaseWindLoadLevel() And
                                                                         If(.BackCrossArmGrid.BasicNodes.Any, .BackCrossArmGrid.BasicNodes(2).Z = nxtPanel.BaseHeightZ, .BackArm.IsInverted)))

                    If AppGlobals.ViewModel.IsBackWindEnabled = False Then
                        SetPanelWithWind(currentPanel, currentPosition, False)
                    ElseIf .WithFrontCrossArm AndAlso (.BackCrossArmGrid.BasicNodes.Count > 2 And .FrontCrossArmGrid.BasicNodes.Count > 2) AndAlso
                            .BackCrossArmGrid.BasicNodes(2).Z = .FrontCrossArmGrid.BasicNodes(2).Z Then
                        SetPanelWithWind(currentPanel, currentPosition, .FrontArm.WindLoadAtTip)
                    End If

                ElseIf currentPosition = PanelPositionEnum.BCAIP And
                    .WithBackCAIP Then

                    ' The back peak follows the top-of-tower rule and pairs with FrontCAIPGrid.
                    AppGlobals.ViewModel.IsBackCAIPWindEnabled = (.WindLoadLevel = Resources2.ResourceStrings.TopWindLoadLevel() AndAlso currentPanel Is (If(TowerPanels.Any, TowerPanels.Last, Nothing))) And (.BackCAIPGrid.BasicNodes.Any AndAlso Not .BackCAIPGrid.BasicNodes(1).Z < .TopHeightZ)

                    If AppGlobals.ViewModel.IsBackCAIPWindEnabled = False Then
                        SetPanelWithWind(currentPanel, currentPosition, False)
                    ElseIf .WithFrontCAIP AndAlso (.BackCAIPGrid.BasicNodes.Count > 1 And .FrontCAIPGrid.BasicNodes.Count > 1) AndAlso
                            .BackCAIPGrid.BasicNodes(1).Z = .FrontCAIPGrid.BasicNodes(1).Z Then
                        SetPanelWithWind(currentPanel, currentPosition, .FrontCAIPGrid.WindLoadAtTip)
                    End If


                '前面に"風荷重"
                ElseIf currentPosition = PanelPositionEnum.FCA And
                        .WithFrontCrossArm Then

                    ' The front cross arm mirrors the back one and takes BackArm.WindLoadAtTip
                    ' when the two third-node heights match.
                    AppGlobals.ViewModel.IsFrontWindEnabled = (.WindLoadLevel = Resources2.ResourceStrings.BaseWindLoadLevel()) And If(.FrontCrossArmGrid.BasicNodes.Any, .FrontCrossArmGrid.BasicNodes(2).Z = .BaseHeightZ,
                                                                      Not .FrontArm.IsInverted) Or
                                                                         (.WindLoadLevel = Resources2.ResourceStrings.TopWindLoadLevel()) And (If(.FrontCrossArmGrid.BasicNodes.Any, .FrontCrossArmGrid.BasicNodes(2).Z = .TopHeightZ,
                                                                          .FrontArm.IsInverted) Or currentPanel Is (If(TowerPanels.Any, TowerPanels.Last, Nothing)) And (.FrontCrossArmGrid.BasicNodes.Any AndAlso Not .FrontCrossArmGrid.BasicNodes(2).Z < .TopHeightZ)) Or
                                                                        (Not prevPanel Is Nothing AndAlso (prevPanel.WindLoadLevel = Resources2.ResourceStrings.TopWindLoadLevel() And
                                                                         If(.FrontCrossArmGrid.BasicNodes.Any, .FrontCrossArmGrid.BasicNodes(2).Z = prevPanel.TopHeightZ,
                                                                          Not .FrontArm.IsInverted))) Or
                                                                        (Not nxtPanel Is Nothing AndAlso (nxtPanel.WindLoadLevel = Resources2.ResourceStrings.BaseWindLoadLevel() And
                                                                         If(.FrontCrossArmGrid.BasicNodes.Any, .FrontCrossArmGrid.BasicNodes(2).Z = nxtPanel.BaseHeightZ, .FrontArm.IsInverted)))

                    If AppGlobals.ViewModel.IsFrontWindEnabled = False Then
                        SetPanelWithWind(currentPanel, currentPosition, False)
                    ElseIf .WithBackCrossArm AndAlso (.BackCrossArmGrid.BasicNodes.Count > 2 And .FrontCrossArmGrid.BasicNodes.Count > 2) AndAlso
                            .BackCrossArmGrid.BasicNodes(2).Z = .FrontCrossArmGrid.BasicNodes(2).Z Then
                        SetPanelWithWind(currentPanel, currentPosition, .BackArm.WindLoadAtTip)
                    End If

                ElseIf currentPosition = PanelPositionEnum.FCAIP And
                    .WithFrontCAIP Then

                    ' The front peak mirrors the back peak and pairs with BackCAIPGrid.
                    AppGlobals.ViewModel.IsFrontCAIPWindEnabled = (.WindLoadLevel = Resources2.ResourceStrings.TopWindLoadLevel() AndAlso currentPanel Is (If(TowerPanels.Any, TowerPanels.Last, Nothing))) And (.FrontCAIPGrid.BasicNodes.Any AndAlso Not .FrontCAIPGrid.BasicNodes(1).Z < .TopHeightZ)

                    If AppGlobals.ViewModel.IsFrontCAIPWindEnabled = False Then
                        SetPanelWithWind(currentPanel, currentPosition, False)
                    ElseIf .WithBackCAIP AndAlso (.FrontCAIPGrid.BasicNodes.Count > 1 And .BackCAIPGrid.BasicNodes.Count > 1) AndAlso
                            .FrontCAIPGrid.BasicNodes(1).Z = .BackCAIPGrid.BasicNodes(1).Z Then
                        SetPanelWithWind(currentPanel, currentPosition, .BackCAIPGrid.WindLoadAtTip)
                    End If
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Writes withWind to the control for the position. When checking, it also unchecks same-side
    ''' members that would share the top of the panel. A cross arm counts as being at the top when
    ''' it has no nodes or its third node is at or above TopHeightZ. Peaks are treated as top
    ''' members with no height check. Siblings the panel lacks are skipped.
    ''' </summary>
    Private Sub SetPanelWithWind(currentPanel As PanelGrid, currentPosition As PanelPositionEnum, withWind As Boolean)

        If Not currentPanel Is Nothing Then
            With currentPanel

                If currentPosition = PanelPositionEnum.LCA Then
                    LCAWindLoad.IsChecked = withWind
                    ' A checked LCA at the top clears both left peaks. For example, with
                    ' TopHeightZ 30, a third node at Z 32 passes (32 >= 30), so LCAIP and LIP are
                    ' unchecked; at Z 20 they are left alone. OrElse keeps the index 2 read from
                    ' running on an empty node list.
                    If withWind AndAlso (Not currentPanel.LeftCrossArmGrid.BasicNodes.Any OrElse currentPanel.LeftCrossArmGrid.BasicNodes(2).Z >= currentPanel.TopHeightZ) Then
                        If .WithLeftCAIP Then LCAIPWindLoad.IsChecked = False
                        If .WithLeftIP Then LIPWindLoad.IsChecked = False
                    End If

                ElseIf currentPosition = PanelPositionEnum.LCAIP Then
                    LCAIPWindLoad.IsChecked = withWind
                    ' Checking the left cross-arm peak clears the left cross arm only when that
                    ' arm is at the top, but clears the left inclined peak without any height
                    ' check.
                    If withWind Then
                        If .WithLeftCrossArm Then
                            If Not currentPanel.LeftCrossArmGrid.BasicNodes.Any OrElse currentPanel.LeftCrossArmGrid.BasicNodes(2).Z >= currentPanel.TopHeightZ Then
                                LCAWindLoad.IsChecked = False
                            End If
                        End If
                        If .WithLeftIP Then LIPWindLoad.IsChecked = False
                    End If

                ElseIf currentPosition = PanelPositionEnum.LIP Then
                    ' The left inclined peak applies the same exclusions, with the cross-arm peak
                    ' as its other sibling.
                    LIPWindLoad.IsChecked = withWind
                    If withWind Then
                        If .WithLeftCrossArm Then
                            If Not currentPanel.LeftCrossArmGrid.BasicNodes.Any OrElse currentPanel.LeftCrossArmGrid.BasicNodes(2).Z >= currentPanel.TopHeightZ Then
                                LCAWindLoad.IsChecked = False
                            End If
                        End If
                        If .WithLeftCAIP Then LCAIPWindLoad.IsChecked = False
                    End If

                ElseIf currentPosition = PanelPositionEnum.RCA Then
                    RCAWindLoad.IsChecked = withWind
                    ' The right side repeats the left-side exclusions using the right controls.
                    If withWind AndAlso (Not currentPanel.RightCrossArmGrid.BasicNodes.Any OrElse currentPanel.RightCrossArmGrid.BasicNodes(2).Z >= currentPanel.TopHeightZ) Then
                        If .WithRightCAIP Then RCAIPWindLoad.IsChecked = False
                        If .WithRightIP Then RIPWindLoad.IsChecked = False
                    End If

                ElseIf currentPosition = PanelPositionEnum.RCAIP Then
                    RCAIPWindLoad.IsChecked = withWind
                    If withWind Then
                        If .WithRightCrossArm Then
                            If Not currentPanel.RightCrossArmGrid.BasicNodes.Any OrElse currentPanel.RightCrossArmGrid.BasicNodes(2).Z >= currentPanel.TopHeightZ Then
                                RCAWindLoad.IsChecked = False
                            End If
                        End If
                        If .WithRightIP Then RIPWindLoad.IsChecked = False
                    End If

                ElseIf currentPosition = PanelPositionEnum.RIP Then
                    RIPWindLoad.IsChecked = withWind
                    If withWind Then
                        If .WithRightCrossArm Then
                            If Not currentPanel.RightCrossArmGrid.BasicNodes.Any OrElse currentPanel.RightCrossArmGrid.BasicNodes(2).Z >= currentPanel.TopHeightZ Then
                                RCAWindLoad.IsChecked = False
                            End If
                        End If
                        If .WithRightCAIP Then RCAIPWindLoad.IsChecked = False
                    End If

                ElseIf currentPosition = PanelPositionEnum.BCA Then
                    BCAWindLoad.IsChecked = withWind
                    ' Back and front have no inclined peak, so a checked cross arm at the top
                    ' clears only the cross-arm peak.
                    If withWind AndAlso (Not currentPanel.BackCrossArmGrid.BasicNodes.Any OrElse currentPanel.BackCrossArmGrid.BasicNodes(2).Z >= currentPanel.TopHeightZ) AndAlso .WithBackCAIP Then
                        BCAIPWindLoad.IsChecked = False
                    End If

                ElseIf currentPosition = PanelPositionEnum.BCAIP Then
                    BCAIPWindLoad.IsChecked = withWind
                    ' A checked back peak clears the back cross arm only when that arm exists and
                    ' is at the top.
                    If withWind AndAlso .WithBackCrossArm AndAlso (Not currentPanel.BackCrossArmGrid.BasicNodes.Any OrElse currentPanel.BackCrossArmGrid.BasicNodes(2).Z >= currentPanel.TopHeightZ) Then
                        BCAWindLoad.IsChecked = False
                    End If

                ElseIf currentPosition = PanelPositionEnum.FCA Then
                    FCAWindLoad.IsChecked = withWind
                    ' The front cross arm follows the same exclusion as the back one.
                    If withWind AndAlso (Not currentPanel.FrontCrossArmGrid.BasicNodes.Any OrElse currentPanel.FrontCrossArmGrid.BasicNodes(2).Z >= currentPanel.TopHeightZ) AndAlso .WithFrontCAIP Then
                        FCAIPWindLoad.IsChecked = False
                    End If

                ElseIf currentPosition = PanelPositionEnum.FCAIP Then
                    FCAIPWindLoad.IsChecked = withWind
                    ' The front peak clears the front cross arm under the same existence and
                    ' top-height test as the back side.
                    If withWind AndAlso .WithFrontCrossArm Then
                        If Not currentPanel.FrontCrossArmGrid.BasicNodes.Any OrElse currentPanel.FrontCrossArmGrid.BasicNodes(2).Z >= currentPanel.TopHeightZ Then
                            FCAWindLoad.IsChecked = False
                        End If
                    End If
                End If
            End With
        End If
    End Sub
#End Region


End Class
End Namespace
