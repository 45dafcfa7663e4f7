' Handles an apply or refresh request from the settings window: it rejects re-entry, snapshots the
' viewer's held per-member values and multi-select checkbox states, locks the UI, and then either
' finishes at once when there are no tower members or passes the operation to a progress dialog.
' RestoreViewState can reapply a snapshot taken by CaptureViewState. When doing so, it relies on
' MergeHoldValues to choose, field by field, between the snapshot and the currently selected
' member's values. Two shared helpers compute bolt edge distances and build a text summary of
' members grouped by thickness.
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports HelixToolkit.Wpf.SharpDX
Imports Resources2
Imports MemberTopology



Namespace BelneRex
Partial Public Class IFCViewerWindow
    Inherits Global.Fluent.RibbonWindow

    ''' <summary>
    ''' Handles Apply and refresh requests triggered from the mirilio settings window.
    ''' </summary>
    Private Sub OnSettingsApply(ByVal sender As Object, ByVal e As EventArgs)
        ' Only a MirilioSettingsWindow sender is handled; any other sender makes this method do
        ' nothing.
        Dim currentWin As MirilioSettingsWindow = TryCast(sender, MirilioSettingsWindow)

        If currentWin IsNot Nothing Then
            ' Returns early while an apply is already running or the progress dialog is busy, so a
            ' second request cannot start a parallel operation.
            If _IsApplyInProgress OrElse _ApplyProgress.IsBusy Then
                Return
            End If

            Dim parentWin As MainWindow = TryCast(Me.Owner, MainWindow)

            Try
                If parentWin Is Nothing Then
                    ' Throwing here sends a missing owner through the same Catch as every other
                    ' failure: error status, OnApplyCompleted, a log entry and a message box.
                    Throw New InvalidOperationException(ResourceStrings.IFC_Viewer_Mirilio_Window_Owner_Not_Found)
                End If

                currentWin.SetRefreshState(True, ResourceStrings.IFC_Viewer_Mirilio_Window_Status_Settings_Refreshing)

                ' The view state is captured while the operation is built, before the UI is locked
                ' and before bolt parameters are reinitialised, so it holds the values in place
                ' when the request arrived.
                Dim applyTask As New ApplyOperation With {
                    .HostWindow = parentWin,
                    .IsSettingsRefresh = True,
                    .SettingsWindow = currentWin,
                    .SettingsRefreshViewState = CaptureViewState(),
                    .RequiresFullViewerRefresh = True
                }
                ' On the early-return path and in the Catch, this method calls OnApplyCompleted
                ' itself; on the ShowDialog path it does not.
                LockUiForApply()
                _ActiveApplyOperation = applyTask

                parentWin.InitializeBoltParameters()

                ' With an empty sorted member list there is nothing to process, so no progress
                ' dialog is shown and the refresh is reported as finished immediately.
                If Not AlreTor.Pat_IFC_Member.SortByPatName(AppGlobals.ViewModel?.TowerIFCMembers).Any() Then
                    currentWin.SetRefreshState(False, ResourceStrings.IFC_Viewer_Mirilio_Window_Status_Settings_Updated)
                    OnApplyCompleted()
                    If _IFCDetailingRulesWindow IsNot Nothing Then
                        AppGlobals.ViewModel.CloseTowerAndMirilioWindowIfNoMember()
                    End If
                    Return
                End If

                _ApplyProgress.WindowTitle = ResourceStrings.IFC_Viewer_Mirilio_Window_Apply_Progress_Title
                ' The progress dialog is owned by the settings window and receives applyTask as
                ' its operation.
                _ApplyProgress.ShowDialog(currentWin, applyTask)
            Catch ex As Exception
                ' The null-conditional call is needed because parentWin is Nothing when the owner
                ' check above threw.
                parentWin?.ResetIfcMembers()
                currentWin.SetRefreshState(False, ResourceStrings.IFC_Viewer_Mirilio_Window_Status_Settings_Updated_Error)
                OnApplyCompleted()
                AppGlobals.LoggerFor(ResourceStrings.IFC_Viewer_Mirilio_Window_Settings_Apply_Click_Log).Error(ex, ResourceStrings.IFC_Viewer_Mirilio_Window_Settings_Apply_Click_DetailedLog)
                System.Windows.MessageBox.Show(currentWin, ex.Message, ResourceStrings.BelneRex_Title_Error, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Copies the thirteen _Hold_ fields into a new MemberDesignSettings, together with the
    ''' selected member's input data and the three multi-select checkbox states.
    ''' </summary>
    Private Function CaptureViewState() As SettingsRefreshViewState2
        Dim vs As New SettingsRefreshViewState2
        vs.HoldValues = New MemberDesignSettings With {
            .UIFlangeDirection = _Hold_FlangeDirection,
            .UIAngleSection = _Hold_AngleSection,
            .IsAutoStartThicknessOffsetEnabled = _Hold_IsAutoStartThicknessOffset,
            .IsAutoEndThicknessOffsetEnabled = _Hold_IsAutoEndThicknessOffset,
            .UIStartThicknessOffset = _Hold_StartThicknessOffset,
            .UIEndThicknessOffset = _Hold_EndThicknessOffset,
            .IsAutoAxisStartOffsetEnabled = _Hold_IsAutoAxisStartOffset,
            .IsAutoAxisEndOffsetEnabled = _Hold_IsAutoAxisEndOffset,
            .UIAxisStartOffset = _Hold_AxisStartOffset,
            .UIAxisEndOffset = _Hold_AxisEndOffset,
            .IsBackmarkEnabled = _Hold_IsBackmarkEnabled,
            .IsFlangeABSwapped = _Hold_IsFlangeABSwapped,
            .IsHorizontalFlangeDown = _Hold_IsHorizontalFlangeDown
        }

        ' Input values are captured only when exactly one member is selected. With zero or several
        ' selected members, the value is Nothing, and RestoreViewState then leaves the hold fields
        ' unchanged.
        vs.SelectedInputValues = If(SelectedMembers.Count = 1, ConnectionBuilder.CreateMemberData(AppGlobals.ViewModel?.SelectedIFCMember), Nothing)
        ' If a checkbox does not exist, the ?. operator stores Nothing; since IsChecked is
        ' nullable, Nothing can also mean the indeterminate state.
        vs.MultiShowBackmarks = MultiShowBackmarkCheckBox?.IsChecked
        vs.MultiSwapFlanges = MultiSwapFlangeCheckBox?.IsChecked
        vs.MultiHide = MultiHideCheckBox?.IsChecked

        Return vs
    End Function

    Private Sub RestoreViewState(ByVal state As SettingsRefreshViewState2)
        ' A missing state or missing hold values leaves both the hold fields and the checkboxes
        ' untouched.
        If state Is Nothing OrElse state.HoldValues Is Nothing Then
            Return
        End If

        If state.SelectedInputValues IsNot Nothing Then
            ' The snapshot's hold values are merged using its input snapshot and data freshly
            ' built for whichever member is selected now.
            Dim derived = MergeHoldValues(state.HoldValues, state.SelectedInputValues, ConnectionBuilder.CreateMemberData(AppGlobals.ViewModel?.SelectedIFCMember))
            _Hold_FlangeDirection = derived.UIFlangeDirection
            _Hold_AngleSection = derived.UIAngleSection
            _Hold_IsAutoStartThicknessOffset = derived.IsAutoStartThicknessOffsetEnabled
            _Hold_IsAutoEndThicknessOffset = derived.IsAutoEndThicknessOffsetEnabled
            _Hold_StartThicknessOffset = derived.UIStartThicknessOffset
            _Hold_EndThicknessOffset = derived.UIEndThicknessOffset
            _Hold_IsAutoAxisStartOffset = derived.IsAutoAxisStartOffsetEnabled
            _Hold_IsAutoAxisEndOffset = derived.IsAutoAxisEndOffsetEnabled
            _Hold_AxisStartOffset = derived.UIAxisStartOffset
            _Hold_AxisEndOffset = derived.UIAxisEndOffset
            _Hold_IsBackmarkEnabled = derived.IsBackmarkEnabled
            _Hold_IsFlangeABSwapped = derived.IsFlangeABSwapped
            _Hold_IsHorizontalFlangeDown = derived.IsHorizontalFlangeDown
        End If

        ' Setting IsChecked raises the Checked and Unchecked events, so BlockHandlers is raised
        ' while assigning. It is restored in Finally to its previous value, not to False, which
        ' preserves an outer block and survives an exception.
        Dim originalBlockHandlers As Boolean = BlockHandlers
        BlockHandlers = True
        Try
            ' Assigning Nothing puts the checkbox into its indeterminate state.
            If MultiShowBackmarkCheckBox IsNot Nothing Then MultiShowBackmarkCheckBox.IsChecked = state.MultiShowBackmarks
            If MultiSwapFlangeCheckBox IsNot Nothing Then MultiSwapFlangeCheckBox.IsChecked = state.MultiSwapFlanges
            If MultiHideCheckBox IsNot Nothing Then MultiHideCheckBox.IsChecked = state.MultiHide
        Finally
            BlockHandlers = originalBlockHandlers
        End Try
    End Sub

    ''' <summary>
    ''' For each field, the rule is this: if baselineState and selectedInputState agree, the
    ''' selectedHoldState value wins; if they differ, the field is treated as mixed and the baseline
    ''' value is kept. If selectedHoldState is Nothing, baselineState is returned; if either of the
    ''' other two is Nothing, selectedHoldState is returned unchanged.
    ''' </summary>
    Friend Shared Function MergeHoldValues(ByVal baselineState As MemberDesignSettings, ByVal selectedInputState As MemberDesignSettings, selectedHoldState As MemberDesignSettings) As MemberDesignSettings
        If selectedHoldState Is Nothing Then
            Return baselineState
        End If

        If baselineState Is Nothing OrElse selectedInputState Is Nothing Then
            Return selectedHoldState
        End If

        ' Each auto flag and its offset value form a pair that is judged together. For example,
        ' baseline (auto True, offset 0) against input (auto True, offset 5) is mixed, so the
        ' result keeps True/0 even if the hold state says False/7.
        Dim isStartThicknessMixed As Boolean = baselineState.IsAutoStartThicknessOffsetEnabled <> selectedInputState.IsAutoStartThicknessOffsetEnabled OrElse baselineState.UIStartThicknessOffset <> selectedInputState.UIStartThicknessOffset
        Dim isEndThicknessMixed As Boolean = baselineState.IsAutoEndThicknessOffsetEnabled <> selectedInputState.IsAutoEndThicknessOffsetEnabled OrElse baselineState.UIEndThicknessOffset <> selectedInputState.UIEndThicknessOffset
        Dim isStartAxisMixed As Boolean = baselineState.IsAutoAxisStartOffsetEnabled <> selectedInputState.IsAutoAxisStartOffsetEnabled OrElse baselineState.UIAxisStartOffset <> selectedInputState.UIAxisStartOffset
        Dim isEndAxisMixed As Boolean = baselineState.IsAutoAxisEndOffsetEnabled <> selectedInputState.IsAutoAxisEndOffsetEnabled OrElse baselineState.UIAxisEndOffset <> selectedInputState.UIAxisEndOffset

        ' Flange direction and angle section are compared ordinally, so case matters: "Up" against
        ' "up" counts as different, and the baseline value is kept.
        Return New MemberDesignSettings With {
            .UIFlangeDirection = If(String.Equals(baselineState.UIFlangeDirection, selectedInputState.UIFlangeDirection, StringComparison.Ordinal), selectedHoldState.UIFlangeDirection, baselineState.UIFlangeDirection),
            .UIAngleSection = If(String.Equals(baselineState.UIAngleSection, selectedInputState.UIAngleSection, StringComparison.Ordinal), selectedHoldState.UIAngleSection, baselineState.UIAngleSection),
            .IsAutoStartThicknessOffsetEnabled = If(isStartThicknessMixed, baselineState.IsAutoStartThicknessOffsetEnabled, selectedHoldState.IsAutoStartThicknessOffsetEnabled),
            .IsAutoEndThicknessOffsetEnabled = If(isEndThicknessMixed, baselineState.IsAutoEndThicknessOffsetEnabled, selectedHoldState.IsAutoEndThicknessOffsetEnabled),
            .UIStartThicknessOffset = If(isStartThicknessMixed, baselineState.UIStartThicknessOffset, selectedHoldState.UIStartThicknessOffset),
            .UIEndThicknessOffset = If(isEndThicknessMixed, baselineState.UIEndThicknessOffset, selectedHoldState.UIEndThicknessOffset),
            .IsAutoAxisStartOffsetEnabled = If(isStartAxisMixed, baselineState.IsAutoAxisStartOffsetEnabled, selectedHoldState.IsAutoAxisStartOffsetEnabled),
            .IsAutoAxisEndOffsetEnabled = If(isEndAxisMixed, baselineState.IsAutoAxisEndOffsetEnabled, selectedHoldState.IsAutoAxisEndOffsetEnabled),
            .UIAxisStartOffset = If(isStartAxisMixed, baselineState.UIAxisStartOffset, selectedHoldState.UIAxisStartOffset),
            .UIAxisEndOffset = If(isEndAxisMixed, baselineState.UIAxisEndOffset, selectedHoldState.UIAxisEndOffset),
            .IsBackmarkEnabled = If(baselineState.IsBackmarkEnabled <> selectedInputState.IsBackmarkEnabled, baselineState.IsBackmarkEnabled, selectedHoldState.IsBackmarkEnabled),
            .IsFlangeABSwapped = If(baselineState.IsFlangeABSwapped <> selectedInputState.IsFlangeABSwapped, baselineState.IsFlangeABSwapped, selectedHoldState.IsFlangeABSwapped),
            .IsHorizontalFlangeDown = If(baselineState.IsHorizontalFlangeDown <> selectedInputState.IsHorizontalFlangeDown, baselineState.IsHorizontalFlangeDown, selectedHoldState.IsHorizontalFlangeDown)
        }
    End Function

    ''' <summary>
    ''' Returns half the hole diameter, the shear edge distance and the rolled edge distance, in
    ''' that order; a Nothing group yields three zeros. For example, HoleDiameter 22 gives 11 as the
    ''' first item.
    ''' </summary>
    Friend Shared Function GetBoltEdgeDistances(ByVal dg As AlreTor.DesignGroup) As Tuple(Of Decimal, Decimal, Decimal)
        If dg Is Nothing Then
            Return Tuple.Create(0D, 0D, 0D)
        End If

        Dim bp As AlreTor.BoltParameters = dg.BoltParameters
        Return Tuple.Create(bp.HoleDiameter / 2D, bp.ShearEdgeDistance, bp.RolledEdgeDistance)
    End Function

    ''' <summary>
    ''' Produces one line per distinct IFCMemberThickness in ascending order, counting only members
    ''' whose IsDropModeEnabled is False.
    ''' </summary>
    Friend Shared Function BuildMemberSummary(ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member)) As String
        Dim sb As New StringBuilder
        For Each memberGroup In AlreTor.Pat_IFC_Member.SortByPatName(members).
            Where(Function(x) Not x.IsDropModeEnabled).
            GroupBy(Function(x) x.IFCMember.IFCMemberThickness).
            OrderBy(Function(x) x.Key)
            ' Marks are the distinct, non-blank AssemblyPos values in sorted order. At most five
            ' are shown, and an ellipsis is added when there are more, so seven marks show the
            ' first five followed by the ellipsis.
            Dim uniqueMarks = memberGroup.Select(Function(x) x.AssemblyPos).Where(Function(x) Not String.IsNullOrWhiteSpace(x)).Distinct().OrderBy(Function(x) x).ToList()
            ' Distinct coating names are taken as they are, which means a Nothing name counts as
            ' one entry. They are joined with the same five-item limit as the marks.
            Dim firstCoatings = memberGroup.Where(Function(x) Not x.IsDropModeEnabled).Select(Function(x) x.IFCMember.FirstCoatingName).Distinct().ToList()

            If Not firstCoatings.Any() Then
                firstCoatings = memberGroup.Select(Function(x) x.IFCMember.FirstCoatingName).Distinct().ToList()
            End If

            ' When a group has no usable marks, a fixed resource text takes the place of the list.
            Dim uniqueMarksText As String = If(uniqueMarks.Any(), String.Join(ResourceStrings.Text_Comma, uniqueMarks.Take(5)) & If(uniqueMarks.Count > 5, ResourceStrings.Text_Ellipsis, ResourceStrings.Text_Empty), ResourceStrings.Text_KeyMember_Member_AddButton_2)
            Dim firstCoatingsText As String = String.Join(ResourceStrings.Text_Comma, firstCoatings.Take(5)) & If(firstCoatings.Count > 5, ResourceStrings.Text_Ellipsis, ResourceStrings.Text_Empty)
            ' The thickness is formatted with the invariant culture, so the decimal separator does
            ' not depend on the user's locale.
            sb.AppendLine(String.Format(ResourceStrings.KeyMembers_MixedMember_MemberInfo_Group_Text, memberGroup.Key.ToString(ResourceStrings.NumFormat_3F, System.Globalization.CultureInfo.InvariantCulture), uniqueMarksText, firstCoatingsText))
        Next

        ' Trim removes the line break left by the final AppendLine; with no qualifying members,
        ' the result is an empty string.
        Return sb.ToString.Trim()
    End Function
End Class
End Namespace
