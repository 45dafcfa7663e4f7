' Manages which tower members are selected in the IFC viewer and keeps the member editors and
' topology actions in step with that selection. Selection lives in _SelectedMemberNames plus a
' primary name. Each way of changing it (single select, toggle, select all visible, clear) updates
' those fields, then calls UpdateSelectionHighlight and RefreshMemberInputs. RefreshMemberInputs
' switches the single/multi panels, sets the view model's SelectedIFCMember and ends in
' UpdateMemberTopologyUI, which rebuilds the merge, divide and move-connection plans. Held values
' are restored before a single selection is replaced and are compared with current UI values when
' edits are recorded into a change set. GetMembersWithSymmetry widens a member set to its symmetry
' and design-group partners for propagation and isolation.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Xml.Serialization
Imports HelixToolkit.Wpf.SharpDX
Imports AlreTor
Imports SharpDX
Imports SharpDX.Direct3D11
Imports MemberTopology
Imports BoltExport
Imports RuleCatalog

Imports Color = System.Windows.Media.Color
Imports KeyChangeEventArgs = System.Windows.Input.KeyEventArgs
Imports PropertyChangedEventArgs = System.ComponentModel.PropertyChangedEventArgs

Namespace BelneRex
Partial Public Class IFCViewerWindow
    Inherits Fluent.RibbonWindow


#Region "Functions - Selection"


    ''' <summary>
    ''' Updates enable state and tooltip text for member topology actions.
    ''' </summary>
    Private Sub UpdateMemberTopologyUI()
        ' Re-entry guard: a call made while a refresh is already running returns at once. The flag
        ' is cleared in Finally, so an exception cannot leave it stuck.
        If _IsUpdatingMemberTopologyUI Then Exit Sub
        ' Exits until every control the method writes to exists, so calls made before those
        ' controls are available do nothing.
        If BtnMergeMembers Is Nothing OrElse BtnDivideMember Is Nothing OrElse BtnMoveConnection Is Nothing Then Exit Sub
        If MoveConnectionOffsetInput Is Nothing OrElse TopologyOperationStatusText Is Nothing Then Exit Sub

        _IsUpdatingMemberTopologyUI = True
        Try
            ' Every plan is cleared first, so only plans built for the current selection size
            ' survive; plans for other sizes stay Nothing.
            _MergeTopologyPlan = Nothing
            _DivideTopologyPlan = Nothing
            _MoveConnectionTopologyPlan = Nothing

            ' Default button state before the selection-specific branches adjust it: merge and
            ' move enabled, divide and offset input disabled.
            BtnMergeMembers.IsEnabled = True
            BtnDivideMember.IsEnabled = False
            BtnMoveConnection.IsEnabled = True
            MoveConnectionOffsetInput.IsEnabled = False
            BtnMergeMembers.ToolTip = My.Resources.Info_MergeMembersTooltip
            BtnDivideMember.ToolTip = My.Resources.Info_DivideMemberTooltip
            BtnMoveConnection.ToolTip = My.Resources.Info_MoveConnectionTooltip

            ' While an apply is running, merge and move are disabled too; divide is already
            ' disabled from the defaults above.
            If _IsApplyInProgress OrElse _ApplyProgress.IsBusy Then
                BtnMergeMembers.IsEnabled = False
                BtnMoveConnection.IsEnabled = False
                SetTopologyStatus(My.Resources.Info_TopologyBusy, False)
                Return
            End If

            ' The selection property is read once, so the count checks and the indexing below all
            ' see the same list.
            Dim SelectedMembersSnapshot = SelectedMembers
            ' Pending edits block planning: no plan is built, and every tooltip and the status
            ' explain the requirement. The enable states set above are left as they are.
            If HasUnappliedChanges() Then
                BtnMergeMembers.ToolTip = My.Resources.Info_TopologyRequiresTowerScope
                BtnDivideMember.ToolTip = My.Resources.Info_TopologyRequiresTowerScope
                BtnMoveConnection.ToolTip = My.Resources.Info_TopologyRequiresTowerScope
                SetTopologyStatus(My.Resources.Info_TopologyRequiresTowerScope, True)
                Return
            End If
            ' One member selected: only divide is planned. The move-connection key is reset, so a
            ' later two-member selection re-seeds the offset from its plan.
            If SelectedMembersSnapshot.Count = 1 Then
                _MoveConnectionSelectionKey = My.Resources.Label_None
                _DivideTopologyPlan = BuildTopologyPlan(IFCMemberTopologyOperationKind.Divide)
                BtnDivideMember.IsEnabled = _DivideTopologyPlan IsNot Nothing AndAlso _DivideTopologyPlan.IsEligible
                If BtnDivideMember.IsEnabled Then
                    SetTopologyStatus(String.Format(My.Resources.Info_DivideMemberReady, SelectedMembersSnapshot(0).Name), False)
                Else
                    ' Falls back to a generic label when no plan was built, so the tooltip and
                    ' status never receive Nothing.
                    Dim DivideFailureReason = If(_DivideTopologyPlan?.FailureReason, My.Resources.Label_Status)
                    BtnDivideMember.ToolTip = DivideFailureReason
                    SetTopologyStatus(DivideFailureReason, True)
                End If
                Return
            End If

            ' Two members selected: merge and move connection are both planned, and the offset
            ' input is enabled.
            If SelectedMembersSnapshot.Count = 2 Then
                MoveConnectionOffsetInput.IsEnabled = True
                _MergeTopologyPlan = BuildTopologyPlan(IFCMemberTopologyOperationKind.Merge)
                Dim MergeEligible = _MergeTopologyPlan IsNot Nothing AndAlso _MergeTopologyPlan.IsEligible
                BtnMergeMembers.ToolTip = If(
                    MergeEligible,
                    My.Resources.Info_MergeMembersPlaceholder,
                    If(_MergeTopologyPlan?.FailureReason, My.Resources.Label_MergeStatus))
                ' The primary member is the one whose name matches _PrimarySelectedMemberName
                ' ignoring case, or the first selected member when none matches.
                Dim PrimarySelection = SelectedMembersSnapshot.FirstOrDefault(
                    Function(MemberItem) String.Equals(MemberItem.Name, _PrimarySelectedMemberName, StringComparison.OrdinalIgnoreCase))
                If PrimarySelection Is Nothing Then PrimarySelection = SelectedMembersSnapshot(0)

                ' The key combines the primary name with the member names sorted
                ' case-insensitively. Selecting B then A with primary A gives the same key as A
                ' then B with primary A, but changing the primary changes the key.
                Dim MoveConnectionSelectionKey = String.Format(
                    My.Resources.Info_MoveConnectionScopePlaceholder,
                    PrimarySelection.Name,
                    String.Join(
                        My.Resources.SymbolComma,
                        SelectedMembersSnapshot.
                            Select(Function(MemberItem) MemberItem.Name).
                            OrderBy(Function(MemberName) MemberName, StringComparer.OrdinalIgnoreCase)))
                _MoveConnectionTopologyPlan = BuildTopologyPlan(IFCMemberTopologyOperationKind.MoveConnection)
                ' Only when the key changes and a plan exists is the view model offset seeded from
                ' the plan's current offset, and the plan is built again after the change. While
                ' the key is unchanged, later refreshes for the same pair leave a user-edited
                ' offset alone.
                If Not String.Equals(_MoveConnectionSelectionKey, MoveConnectionSelectionKey, StringComparison.Ordinal) AndAlso
                   _MoveConnectionTopologyPlan IsNot Nothing Then
                    _MoveConnectionSelectionKey = MoveConnectionSelectionKey
                    If AppGlobals.ViewModel.IFCConnectionMoveOffsetMillimeters <> _MoveConnectionTopologyPlan.CurrentConnectionOffsetMillimeters Then
                        AppGlobals.ViewModel.IFCConnectionMoveOffsetMillimeters = _MoveConnectionTopologyPlan.CurrentConnectionOffsetMillimeters
                        _MoveConnectionTopologyPlan = BuildTopologyPlan(IFCMemberTopologyOperationKind.MoveConnection)
                    End If
                End If
                Dim MoveConnectionEligible = _MoveConnectionTopologyPlan IsNot Nothing AndAlso _MoveConnectionTopologyPlan.IsEligible
                Dim MoveConnectionFailureReason = If(_MoveConnectionTopologyPlan?.FailureReason, My.Resources.Label_MoveConnectionStatus)
                BtnMoveConnection.ToolTip = If(
                    MoveConnectionEligible,
                    String.Format(My.Resources.Info_MoveConnectionPlaceholder, PrimarySelection.Name),
                    MoveConnectionFailureReason)
                ' Status priority: a ready move connection shows the offset and its min/max range.
                ' Otherwise an eligible merge shows a fallback that includes the move failure
                ' reason. Otherwise only the move failure reason is shown, as an error.
                If MoveConnectionEligible Then
                    Dim MinimumConnectionOffsetMillimeters = _MoveConnectionTopologyPlan.MinimumConnectionOffsetMillimeters
                    Dim MaximumConnectionOffsetMillimeters = _MoveConnectionTopologyPlan.MaximumConnectionOffsetMillimeters
                    SetTopologyStatus(
                        String.Format(
                            My.Resources.Info_MoveConnectionReady,
                            PrimarySelection.Name,
                            AppGlobals.ViewModel.IFCConnectionMoveOffsetMillimeters,
                            MinimumConnectionOffsetMillimeters,
                            MaximumConnectionOffsetMillimeters,
                            PrimarySelection.Name),
                        False)
                ElseIf MergeEligible Then
                    SetTopologyStatus(String.Format(My.Resources.Info_MergeSelectionScopeFallback, MoveConnectionFailureReason), True)
                Else
                    SetTopologyStatus(MoveConnectionFailureReason, True)
                End If
                Return
            End If

            ' Zero or three-plus members: the key is reset. An empty selection shows a neutral
            ' prompt; three or more show an unsupported-selection error.
            _MoveConnectionSelectionKey = My.Resources.Label_None
            If SelectedMembersSnapshot.Count = 0 Then
                SetTopologyStatus(My.Resources.Info_SelectMergeTarget, False)
            Else
                SetTopologyStatus(My.Resources.Info_UnsupportedTopologySelection, True)
            End If
        Catch ex As Exception
            ' Any exception restores the default enable states and puts the exception message in
            ' every tooltip and the status before logging it.
            BtnMergeMembers.IsEnabled = True
            BtnDivideMember.IsEnabled = False
            BtnMoveConnection.IsEnabled = True
            MoveConnectionOffsetInput.IsEnabled = False
            BtnMergeMembers.ToolTip = ex.Message
            BtnDivideMember.ToolTip = ex.Message
            BtnMoveConnection.ToolTip = ex.Message
            SetTopologyStatus(String.Format(My.Resources.Info_PlanUnavailable, ex.Message), True)
            AppGlobals.LoggerFor(My.Resources.Logger_UI).Error(ex, String.Format(My.Resources.Error_UpdateMemberTopologyUI, My.Resources.Common_Error, ex.Message))
        Finally
            _IsUpdatingMemberTopologyUI = False
        End Try
    End Sub

    ''' <summary>
    ''' Displays one topology status/failure message in topology panel placeholder.
    ''' </summary>
    Private Sub SetTopologyStatus(message As String, isError As Boolean)
        If TopologyOperationStatusText Is Nothing Then Exit Sub
        ' A Nothing message shows the None label; errors are drawn in Firebrick and other messages
        ' in gray.
        TopologyOperationStatusText.Text = If(message, My.Resources.Label_None)
        TopologyOperationStatusText.Foreground = If(isError, Brushes.Firebrick, Brushes.Gray)
    End Sub

    ''' <summary>
    ''' Updates detail-step eligibility and visibility for both panels
    ''' based on current multi-selection state.
    ''' </summary>
    Private Sub RefreshMemberInputs()
        ' Both panels are toggled below, so nothing happens until both exist.
        If SingleMemberInputsGrid Is Nothing OrElse MultiMemberInputsPanel Is Nothing Then Return

        Dim CurrentSelection = SelectedMembers
        ' Topology observers are refreshed with the top-level tower members on every call,
        ' including when the selection is empty.
        UpdateTopologyObservers(Pat_IFC_Member.FilterTopLevelMembers(AppGlobals.ViewModel?.TowerIFCMembers))

        Dim IsMultiSelection = CurrentSelection.Count > 1
        If BtnApply IsNot Nothing Then
            ' Apply is enabled only when something is selected and no apply is running.
            BtnApply.IsEnabled = CurrentSelection.Any() AndAlso Not _IsApplyInProgress
        End If

        ' Two or more members show the multi panel and hide both the single-member grid and the
        ' additional details expander.
        SingleMemberInputsGrid.Visibility = If(IsMultiSelection, Visibility.Collapsed, Visibility.Visible)
        MultiMemberInputsPanel.Visibility = If(IsMultiSelection, Visibility.Visible, Visibility.Collapsed)
        If AdditionalDetailsExpander IsNot Nothing Then
            AdditionalDetailsExpander.Visibility = If(IsMultiSelection, Visibility.Collapsed, Visibility.Visible)
        End If

        If CurrentSelection.Count = 0 Then
            ' An empty selection assigns a fresh member rather than Nothing, then still refreshes
            ' isolation toggles and topology state.
            AppGlobals.ViewModel.SelectedIFCMember = New Pat_IFC_Member
            UpdateIsolationToggles()
            UpdateMemberTopologyUI()
            Return
        End If

        Dim PrimaryMember = CurrentSelection.FirstOrDefault(
            Function(MemberItem) String.Equals(MemberItem.Name, _PrimarySelectedMemberName, StringComparison.OrdinalIgnoreCase))
        If PrimaryMember Is Nothing Then PrimaryMember = CurrentSelection(0)

        AppGlobals.ViewModel.SelectedIFCMember = PrimaryMember
        ' A multi-selection refreshes the shared panel; a single selection captures the primary
        ' member's held values, which ApplyMemberInputChanges later compares against.
        If IsMultiSelection Then
            UpdateMultiSelectionPanel()
        Else
            CaptureHeldValues(PrimaryMember)
        End If
        UpdateIsolationToggles()
        UpdateMemberTopologyUI()
    End Sub

    ''' <summary>
    ''' Selects all visible top-level tower members.
    ''' Keeps the current selection when it already matches.
    ''' </summary>
    Private Sub RefreshSelectedMembers()
        ' Selects every visible top-level tower member.
        If AppGlobals.ViewModel?.TowerIFCMembers Is Nothing Then Return

        Dim SelectableMembers = Pat_IFC_Member.
            FilterTopLevelMembers(AppGlobals.ViewModel.TowerIFCMembers).
            Where(Function(MemberItem) IsMemberVisible(MemberItem)).
            ToList()

        Dim ValidSelectableMemberNames = New HashSet(Of String)(
            SelectableMembers.
                Select(Function(MemberItem) MemberItem.Name),
            StringComparer.OrdinalIgnoreCase)

        ' The set already equals the visible names (including both being empty): only highlight
        ' and inputs are refreshed and the primary name is kept.
        If _SelectedMemberNames.SetEquals(ValidSelectableMemberNames) Then
            UpdateSelectionHighlight()
            RefreshMemberInputs()
            Return
        End If

        ' Held values of the single member are restored before it stops being the only selection.
        If _SelectedMemberNames.Count = 1 Then
            RestoreHeldValues()
        End If

        Dim PreviousPrimaryName = _PrimarySelectedMemberName

        _SelectedMemberNames.Clear()
        For Each MemberItem In SelectableMembers
            _SelectedMemberNames.Add(MemberItem.Name)
        Next

        ' The previous primary is kept if it is still selectable; otherwise the first selectable
        ' member is used. With none, the name becomes the None label.
        Dim PrimaryMember = SelectableMembers.FirstOrDefault(Function(MemberItem) _
            String.Equals(MemberItem?.Name, PreviousPrimaryName, StringComparison.OrdinalIgnoreCase))
        If PrimaryMember Is Nothing Then PrimaryMember = SelectableMembers.FirstOrDefault()
        _PrimarySelectedMemberName = If(PrimaryMember?.Name, My.Resources.Label_None)

        UpdateSelectionHighlight()
        RefreshMemberInputs()
    End Sub

    ''' <summary>
    ''' Clears selection state, UI editor inputs, and detail-step visibility.
    ''' </summary>
    Private Sub ClearSelection()
        ' Clears the flange mesh selection and assigns an empty member, then refreshes editor
        ' visibility before highlight and inputs.
        _SelectedMemberNames.Clear()
        _PrimarySelectedMemberName = My.Resources.Label_None
        AppGlobals.ViewModel.SelectedFlangeMesh = Nothing
        AppGlobals.ViewModel.SelectedIFCMember = New Pat_IFC_Member

        UpdateEditorVisibility()
        UpdateSelectionHighlight()
        RefreshMemberInputs()
    End Sub

    ''' <summary>
    ''' Replaces the selection with one member and refreshes the editor.
    ''' </summary>
    Private Sub SelectSingleMember(MemberItem As Pat_IFC_Member)
        ' A Nothing member is treated as a request to clear the selection.
        If MemberItem Is Nothing Then
            ClearSelection()
            Return
        End If

        ' Avoid clearing/re-selecting the same single member on repeated clicks.
        If _SelectedMemberNames.Count = 1 AndAlso _SelectedMemberNames.Contains(MemberItem.Name) Then
            ' RestoreHeldValues is not called on this path, unlike the switch to a different
            ' member below; values are captured again and the UI refreshed.
            _PrimarySelectedMemberName = MemberItem.Name
            AppGlobals.ViewModel.SelectedIFCMember = MemberItem
            CaptureHeldValues(MemberItem)
            UpdateSelectionHighlight()
            RefreshMemberInputs()
            Return
        End If

        ' Leaving a previous single selection restores its held values before the set is replaced.
        If _SelectedMemberNames.Count = 1 Then
            RestoreHeldValues()
        End If

        _SelectedMemberNames.Clear()
        _SelectedMemberNames.Add(MemberItem.Name)
        _PrimarySelectedMemberName = MemberItem.Name
        AppGlobals.ViewModel.SelectedIFCMember = MemberItem
        CaptureHeldValues(MemberItem)
        UpdateSelectionHighlight()
        RefreshMemberInputs()
    End Sub

    ''' <summary>
    ''' Toggles one member in/out of the current selection.
    ''' </summary>
    Private Sub ToggleMemberSelection(MemberItem As Pat_IFC_Member)
        If MemberItem Is Nothing Then Return

        ' Removes the member if selected, otherwise adds it.
        If _SelectedMemberNames.Contains(MemberItem.Name) Then
            _SelectedMemberNames.Remove(MemberItem.Name)
        Else
            ' Adding a second member while the single selected member has unapplied changes is
            ' refused with a message, leaving the selection untouched.
            If _SelectedMemberNames.Count = 1 AndAlso HasUnappliedChanges() Then
                ShowInformationMessage()
                Return
            End If
            _SelectedMemberNames.Add(MemberItem.Name)
        End If

        ' Primary rules: an empty set gives None; a member toggled in becomes primary; removing
        ' the primary picks the set's first name. Example: {A,B} with primary A, toggle A off,
        ' giving {B} with primary B.
        If _SelectedMemberNames.Count = 0 Then
            _PrimarySelectedMemberName = My.Resources.Label_None
        ElseIf _SelectedMemberNames.Contains(MemberItem.Name) Then
            ' Keep active just-toggled member visible as the last interaction target.
            _PrimarySelectedMemberName = MemberItem.Name
        ElseIf Not _SelectedMemberNames.Contains(_PrimarySelectedMemberName) Then
            _PrimarySelectedMemberName = _SelectedMemberNames.First()
        End If

        UpdateSelectionHighlight()
        RefreshMemberInputs()
    End Sub

    ''' <summary>
    ''' Returns the selected members, or the view model's SelectedIFCMember when nothing is selected
    ''' and its name is not blank, else an empty list.
    ''' </summary>
    Private Function GetActiveMembers() As List(Of Pat_IFC_Member)
        Dim SelectionSnapshot = SelectedMembers
        If SelectionSnapshot.Any() Then Return SelectionSnapshot

        If AppGlobals.ViewModel?.SelectedIFCMember IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(AppGlobals.ViewModel.SelectedIFCMember.Name) Then
            Return New List(Of Pat_IFC_Member) From {AppGlobals.ViewModel.SelectedIFCMember}
        End If

        Return New List(Of Pat_IFC_Member)
    End Function

    Private Function GetMembersWithSymmetry(members As IEnumerable(Of Pat_IFC_Member)) As List(Of Pat_IFC_Member)
        ' Nothing input is treated as empty, and members that are Nothing or have blank names are
        ' dropped before any expansion.
        Dim SelectedApplyMembers = If(members, Enumerable.Empty(Of Pat_IFC_Member)())
        Dim SelectedTopLevelMembers = SelectedApplyMembers.
            Where(Function(MemberItem) MemberItem IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(MemberItem.Name)).
            ToList()

        If Not SelectedTopLevelMembers.Any() Then
            Return New List(Of Pat_IFC_Member)
        End If

        ' When the symmetry checkbox is missing or unchecked, or there is no tower list, the
        ' filtered input is returned without expansion.
        If ApplyForSymmetryMembersCheckBox Is Nothing OrElse
           Not ApplyForSymmetryMembersCheckBox.IsChecked OrElse
           AppGlobals.ViewModel?.TowerIFCMembers Is Nothing Then
            Return SelectedTopLevelMembers
        End If

        Dim AllTopLevelMembers = Pat_IFC_Member.FilterTopLevelMembers(AppGlobals.ViewModel.TowerIFCMembers)

        Dim ExpandedMembers As New HashSet(Of Pat_IFC_Member)(SelectedTopLevelMembers)
        ' Collects the non-blank symmetry group IDs of the selection, compared ignoring case;
        ' every top-level member sharing one is added.
        Dim SelectedSymmetryGroups = New HashSet(Of String)(
            SelectedTopLevelMembers.
                Where(Function(MemberItem) Not String.IsNullOrWhiteSpace(MemberItem.TopologySymmetryGroupID)).
                Select(Function(MemberItem) MemberItem.TopologySymmetryGroupID),
            StringComparer.OrdinalIgnoreCase)

        For Each MemberItem In AllTopLevelMembers
            If _
            Not String.IsNullOrWhiteSpace(MemberItem.TopologySymmetryGroupID) AndAlso _
            SelectedSymmetryGroups.Contains(MemberItem.TopologySymmetryGroupID) Then
                ExpandedMembers.Add(MemberItem)
            End If
        Next

        ' Selected members with no symmetry group are expanded instead by their whole design
        ' group, as grouped by OffsetSolver.GroupByDesignGroup.
        Dim MembersWithoutSymmetry = SelectedTopLevelMembers.
            Where(Function(MemberItem) String.IsNullOrWhiteSpace(MemberItem.TopologySymmetryGroupID)).
            ToList()

        If MembersWithoutSymmetry.Any() Then
            For Each DesignGroupMembers In OffsetSolver.GroupByDesignGroup(AllTopLevelMembers)
                If DesignGroupMembers.Any(Function(GroupMember) MembersWithoutSymmetry.Contains(GroupMember)) Then
                    For Each DesignGroupMember In DesignGroupMembers
                        ExpandedMembers.Add(DesignGroupMember)
                    Next
                End If
            Next
        End If
        ' Output follows tower order. Example: A in group G1 with partners B and C, plus D with no
        ' group whose design group also holds E, yields A, B, C, D, E in tower order.
        Dim OrderedMembers As List(Of Pat_IFC_Member) = (From MemberItem In AllTopLevelMembers
                                                         Where ExpandedMembers.Contains(MemberItem)).ToList()

        ' Append selected members that are missing from the ordered tower list.
        For Each SelectedMemberItem In SelectedTopLevelMembers
            ' Matched by reference, so a selected member is appended only if that exact object is
            ' absent from the ordered list.
            If Not OrderedMembers.Any(Function(MemberItem) MemberItem Is SelectedMemberItem) Then
                OrderedMembers.Add(SelectedMemberItem)
            End If
        Next

        Return OrderedMembers
    End Function
    ''' <summary>
    ''' Compares held values with the member's current UI values and records one change-set entry
    ''' per differing field; nothing is recorded when either argument is Nothing.
    ''' </summary>
    Private Sub ApplyMemberInputChanges(selectedMember As Pat_IFC_Member, changeSet As RuleCatalog.MemberChangeSet)
        If selectedMember IsNot Nothing AndAlso changeSet IsNot Nothing Then
            Dim FlangeDirection As Pat_IFC_Member.Flange = ConvertToFlangeDirection(selectedMember.UI_FlangeDirection)
            ' The flange direction is recorded if the UI value differs from the held one or the
            ' stored direction differs from the converted UI value. The converted value is always
            ' written back.
            If _Hold_FlangeDirection <> selectedMember.UI_FlangeDirection OrElse selectedMember.FlangeDirection <> FlangeDirection Then
                changeSet.RecordChange(selectedMember, MirilioMemberInputFields.FlangeDirection, Nothing)
            End If
            selectedMember.FlangeDirection = FlangeDirection

            ' Thickness and axis offsets each compare the held auto flag and value with the
            ' current pair; a change to either records that end's offset field.
            If ValueComparer.IsDifferent(_Hold_IsAutoStartThicknessOffset, _Hold_StartThicknessOffset, selectedMember.IsAutoStartThicknessOffsetEnabled, selectedMember.UI_StartThicknessOffset) Then
                changeSet.RecordChange(selectedMember, MirilioMemberInputFields.ThicknessOffsets, IFCMemberOffsetInputFields.ThicknessStart)
            End If

            If ValueComparer.IsDifferent(_Hold_IsAutoEndThicknessOffset, _Hold_EndThicknessOffset, selectedMember.IsAutoEndThicknessOffsetEnabled, selectedMember.UI_EndThicknessOffset) Then
                changeSet.RecordChange(selectedMember, MirilioMemberInputFields.ThicknessOffsets, IFCMemberOffsetInputFields.ThicknessEnd)
            End If

            If ValueComparer.IsDifferent(_Hold_IsAutoAxisStartOffset, _Hold_AxisStartOffset, selectedMember.IsAutoAxisStartOffsetEnabled, selectedMember.UI_AxisStartOffset) Then
                changeSet.RecordChange(selectedMember, MirilioMemberInputFields.AxisOffsets, IFCMemberOffsetInputFields.AxisStart)
            End If

            If ValueComparer.IsDifferent(_Hold_IsAutoAxisEndOffset, _Hold_AxisEndOffset, selectedMember.IsAutoAxisEndOffsetEnabled, selectedMember.UI_AxisEndOffset) Then
                changeSet.RecordChange(selectedMember, MirilioMemberInputFields.AxisOffsets, IFCMemberOffsetInputFields.AxisEnd)
            End If

            If _Hold_IsBackmarkEnabled <> selectedMember.IsBackmarkEnabled Then
                changeSet.RecordChange(selectedMember, MirilioMemberInputFields.BackmarkEnabled, Nothing)
            End If

            If _Hold_IsFlangeABSwapped <> selectedMember.IsFlangeABSwapped Then
                changeSet.RecordChange(selectedMember, MirilioMemberInputFields.FlangeABSwapped, Nothing)
            End If

            If _Hold_IsHorizontalFlangeDown <> selectedMember.IsHorizontalFlangeDown Then
                ' A changed horizontal-flange-down setting is also marked user-defined before it
                ' is recorded.
                selectedMember.IsHorizontalFlangeDownUserDefined = True
                changeSet.RecordChange(selectedMember, MirilioMemberInputFields.HorizontalFlangeDown, Nothing)
            End If
        End If
    End Sub
    Private Sub ApplySectionProfileToGroup(selectedMember As Pat_IFC_Member, changeSet As RuleCatalog.MemberChangeSet)

        ' Runs only for a member with a design group when the profile list and change set exist
        ' and the UI angle section text differs from the held one.
        If selectedMember?.DesignGroupData IsNot Nothing Then
            If AppGlobals.ViewModel?.AllAngleProfilesList IsNot Nothing AndAlso
               changeSet IsNot Nothing AndAlso
               ValueComparer.IsTextDifferent(_Hold_AngleSection, selectedMember.UI_AngleSection) Then

                Dim souceMembers = Pat_IFC_Member.FilterTopLevelMembers(AppGlobals.ViewModel.TowerIFCMembers)
                ' Design group members are matched by reference to the same group data, and the
                ' list is taken before the section is applied.
                Dim DesignGroupMembers As List(Of Pat_IFC_Member) = (From IFCMember In souceMembers
                                                                     Where IFCMember.DesignGroupData Is selectedMember.DesignGroupData).ToList()
                Dim sourceOriginalProfile = selectedMember.DesignGroupData.TGProfile
                Dim sourceOriginalProfileName = selectedMember.DesignGroupData.TGProfile?.AngleType

                AngleMatcher.ApplyAngleSection(selectedMember, souceMembers, AppGlobals.ViewModel.AllAngleProfilesList, sourceOriginalProfileName)

                ' A section-profile change is recorded for every group member only when
                ' ApplyAngleSection replaced the group's profile object; an unchanged reference
                ' records nothing.
                If Not ReferenceEquals(sourceOriginalProfile, selectedMember.DesignGroupData.TGProfile) Then
                    For Each IFCMemberItem In DesignGroupMembers
                        changeSet.RecordChange(IFCMemberItem, MirilioMemberInputFields.SectionProfile, Nothing)
                    Next
                End If

            End If
        End If
    End Sub
    Private Sub PropagateMemberChanges(selectedMember As Pat_IFC_Member, changeSet As RuleCatalog.MemberChangeSet)
        If selectedMember Is Nothing OrElse changeSet Is Nothing Then Exit Sub

        ' Propagation happens only when the change set holds fields recorded for this member.
        Dim movedField = changeSet.GetFields(selectedMember)
        If movedField <> MirilioMemberInputFields.None Then
            ' Partners come from GetMembersWithSymmetry, so with the symmetry checkbox unchecked
            ' the list holds only the member itself and nothing is copied.
            Dim CutAndKeepMembers = GetMembersWithSymmetry(
                New List(Of Pat_IFC_Member) From {selectedMember})
            For Each CutAndKeepMemberItem In CutAndKeepMembers.Where(Function(MemberItem) MemberItem IsNot selectedMember)
                ' Each partner other than the source receives the moved fields through
                ' MemberOffsetCopier, which is given the same change set.
                MemberOffsetCopier.CopyOffsets(selectedMember, CutAndKeepMemberItem, movedField, changeSet)
            Next
        End If
    End Sub

#End Region

#Region "Functions -Apply"

    Private Sub ToggleIsolateView()
        ' Reads the isolate checkbox of whichever panel is active and does nothing unless it is
        ' checked.
        Dim HideAllCheckbox As CheckBox = If(IsMultiSelectionActive, MultiIsolateCheckBox, SingleIsolateCheckBox)
        If HideAllCheckbox Is Nothing OrElse Not HideAllCheckbox.IsChecked Then Exit Sub

        ' Isolates the active members widened by symmetry and design group; an empty result leaves
        ' the current isolation unchanged.
        Dim IsolatedMembers = GetMembersWithSymmetry(
            GetActiveMembers())

        If IsolatedMembers.Any() Then
            SetIsolatedMembers(IsolatedMembers)
        End If
    End Sub

#End Region

End Class
End Namespace
