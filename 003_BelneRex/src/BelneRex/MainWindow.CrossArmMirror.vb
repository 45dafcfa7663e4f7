' Handles the cross-arm checkboxes and combo boxes for the panel selected on the selected slope.
' Each handler first writes the new value into that panel in the view model, then rebuilds or
' refreshes the arm it affects. Every handler exits while BlockHandlers is set or ViewModel is
' Nothing, and sets IsSaveChanges to False before editing. Which arm is meant is decided only by
' the control's Name, so these strings must match the names given to the controls. The mirror and
' body-point handlers rebuild one arm position with BuildCrossArms, and the wind-load handler
' calls RefreshArmWindLoad.
Imports System.Windows
Imports System.Windows.Controls
Imports BelneRex.MainViewModel
Imports AlreTor.modMain
Imports AlreTor
Imports AlreTor.Pat_Enums
Imports KeyCabinet
Imports System.Windows.Media.Media3D
Imports MemberTopology.AppGlobals

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' Sets the mirrored flag on the left, right, back or front arm chosen by the checkbox name,
    ''' then rebuilds only that arm position. If the name matches none of the four, Position keeps
    ''' the enum's default value when it is passed on.
    ''' </summary>
    Private Sub CrossArmMirrored_CheckedChanged(sender As Object, e As RoutedEventArgs)
        ' Try to change the panel source for Pat data
        If BlockHandlers Or ViewModel Is Nothing Then Exit Sub
        ' CType throws when sender is not a CheckBox, so the next check only stops a sender that
        ' is Nothing.
        Dim chk As CheckBox = CType(sender, CheckBox)
        If chk Is Nothing Then Exit Sub
        ViewModel.IsSaveChanges = False
        Dim Position As PanelPositionEnum
        If chk.Name = "LCAMirrored" Then
            ' IsChecked is a nullable Boolean, and reading Value throws if the checkbox is in its
            ' indeterminate state.
            ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).LeftArm.IsMirrored = chk.IsChecked.Value
            Position = PanelPositionEnum.LCA
        ElseIf chk.Name = "RCAMirrored" Then
            ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).RightArm.IsMirrored = chk.IsChecked.Value
            Position = PanelPositionEnum.RCA
        ElseIf chk.Name = "BCAMirrored" Then
            ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).BackArm.IsMirrored = chk.IsChecked.Value
            Position = PanelPositionEnum.BCA
        ElseIf chk.Name = "FCAMirrored" Then
            ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).FrontArm.IsMirrored = chk.IsChecked.Value
            Position = PanelPositionEnum.FCA
        End If
        BuildCrossArms(ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), ViewModel.SlopesList(SlopeSelected), True, Position)
    End Sub

    ''' <summary>
    ''' Stores the wind-load-at-tip flag on the clicked arm and refreshes it. The paired arm (left
    ''' with right, back with front) may be refreshed with the same value, but its own WindLoadAtTip
    ''' property is never set here.
    ''' </summary>
    Private Sub CrossArmWindLoadNode_CheckedChanged(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Or ViewModel Is Nothing Then Exit Sub
        Dim chk As CheckBox = CType(sender, CheckBox)
        If chk Is Nothing Then Exit Sub
        ViewModel.IsSaveChanges = False
        Dim CurPanel As PanelGrid = ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
        With CurPanel
            ' AndAlso tests that the arm exists before the name is compared, so a checkbox for an
            ' arm the panel lacks changes nothing.
            If .WithLeftCrossArm AndAlso chk.Name = "LCAWindLoad" Then
                .LeftArm.WindLoadAtTip = chk.IsChecked.Value
                RefreshArmWindLoad(CurPanel, PanelPositionEnum.LCA, chk.IsChecked.Value)
                If .WithRightCrossArm Then
                    ' Index 2 is the third basic node, which is why both grids need more than two
                    ' nodes before it is read. If either grid has two or fewer nodes, the other
                    ' arm is refreshed without any height check.
                    If .LeftCrossArmGrid.BasicNodes.Count > 2 And .RightCrossArmGrid.BasicNodes.Count > 2 Then
                        ' Both arms are refreshed together only when their third nodes have
                        ' exactly equal z. For example, 12.5 and 12.5 refreshes both, while 12.5
                        ' and 10 refreshes only the clicked arm.
                        If .LeftCrossArmGrid.BasicNodes(2).z = .RightCrossArmGrid.BasicNodes(2).z Then
                            RefreshArmWindLoad(CurPanel, PanelPositionEnum.RCA, chk.IsChecked.Value)
                        End If
                    Else
                        RefreshArmWindLoad(CurPanel, PanelPositionEnum.RCA, chk.IsChecked.Value)
                    End If
                End If
            ElseIf .WithRightCrossArm AndAlso chk.Name = "RCAWindLoad" Then
                .RightArm.WindLoadAtTip = chk.IsChecked.Value
                RefreshArmWindLoad(CurPanel, PanelPositionEnum.RCA, chk.IsChecked.Value)
                If .WithLeftCrossArm Then
                    If .LeftCrossArmGrid.BasicNodes.Count > 2 And .RightCrossArmGrid.BasicNodes.Count > 2 Then
                        If .LeftCrossArmGrid.BasicNodes(2).z = .RightCrossArmGrid.BasicNodes(2).z Then
                            RefreshArmWindLoad(CurPanel, PanelPositionEnum.LCA, chk.IsChecked.Value)
                        End If
                    Else
                        RefreshArmWindLoad(CurPanel, PanelPositionEnum.LCA, chk.IsChecked.Value)
                    End If
                End If
            ElseIf .WithBackCrossArm AndAlso chk.Name = "BCAWindLoad" Then
                .BackArm.WindLoadAtTip = chk.IsChecked.Value
                RefreshArmWindLoad(CurPanel, PanelPositionEnum.BCA, chk.IsChecked.Value)
                If .WithFrontCrossArm Then
                    If .BackCrossArmGrid.BasicNodes.Count > 2 And .FrontCrossArmGrid.BasicNodes.Count > 2 Then
                        If .BackCrossArmGrid.BasicNodes(2).z = .FrontCrossArmGrid.BasicNodes(2).z Then
                            RefreshArmWindLoad(CurPanel, PanelPositionEnum.FCA, chk.IsChecked.Value)
                        End If
                    Else
                        RefreshArmWindLoad(CurPanel, PanelPositionEnum.FCA, chk.IsChecked.Value)
                    End If
                End If
            ElseIf .WithFrontCrossArm AndAlso chk.Name = "FCAWindLoad" Then
                .FrontArm.WindLoadAtTip = chk.IsChecked.Value
                RefreshArmWindLoad(CurPanel, PanelPositionEnum.FCA, chk.IsChecked.Value)
                If .WithBackCrossArm Then
                    If .BackCrossArmGrid.BasicNodes.Count > 2 And .FrontCrossArmGrid.BasicNodes.Count > 2 Then
                        If .BackCrossArmGrid.BasicNodes(2).z = .FrontCrossArmGrid.BasicNodes(2).z Then
                            RefreshArmWindLoad(CurPanel, PanelPositionEnum.BCA, chk.IsChecked.Value)
                        End If
                    Else
                        RefreshArmWindLoad(CurPanel, PanelPositionEnum.BCA, chk.IsChecked.Value)
                    End If
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Saves the selected value, as a string, into body point 1 or 2 of the arm named by the combo
    ''' box, then rebuilds that arm position.
    ''' </summary>
    Private Sub CmbCABodyPoint_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        ' Try to change the panel source for Pat data
        If BlockHandlers Or ViewModel Is Nothing Then Exit Sub
        ' TryCast on e.Source means a source that is not a ComboBox leaves quietly instead of
        ' throwing.
        Dim cmb As ComboBox = TryCast(e.Source, ComboBox)
        If cmb Is Nothing Then Exit Sub
        ViewModel.IsSaveChanges = False
        Dim Position As PanelPositionEnum
        With ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
            If cmb.Name = "CmbLCABP1" Then
                .LeftCABody1P = CStr(cmb.SelectedValue)
                Position = PanelPositionEnum.LCA
            ElseIf cmb.Name = "CmbLCABP2" Then
                .LeftCABody2P = CStr(cmb.SelectedValue)
                Position = PanelPositionEnum.LCA
            ElseIf cmb.Name = "CmbRCABP1" Then
                .RightCABody1P = CStr(cmb.SelectedValue)
                Position = PanelPositionEnum.RCA
            ElseIf cmb.Name = "CmbRCABP2" Then
                .RightCABody2P = CStr(cmb.SelectedValue)
                Position = PanelPositionEnum.RCA
            ElseIf cmb.Name = "CmbBCABP1" Then
                .BackCABody1P = CStr(cmb.SelectedValue)
                Position = PanelPositionEnum.BCA
            ElseIf cmb.Name = "CmbBCABP2" Then
                .BackCABody2P = CStr(cmb.SelectedValue)
                Position = PanelPositionEnum.BCA
            ElseIf cmb.Name = "CmbFCABP1" Then
                .FrontCABody1P = CStr(cmb.SelectedValue)
                Position = PanelPositionEnum.FCA
            ElseIf cmb.Name = "CmbFCABP2" Then
                .FrontCABody2P = CStr(cmb.SelectedValue)
                Position = PanelPositionEnum.FCA
            End If
        End With

        ' The panel and slope are looked up again from SlopeSelected and PanelSelected. An
        ' unmatched combo name leaves Position at its default value.
        BuildCrossArms(ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), ViewModel.SlopesList(SlopeSelected), True, Position)
    End Sub

End Class
End Namespace
