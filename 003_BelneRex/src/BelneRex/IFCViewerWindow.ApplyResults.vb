' Finishes a viewer apply operation and runs the window features tied to it: it turns a topology
' change set into a member selection and status text, restores or sets the selection, re-enables
' controls, feeds the validations window, decides whether the window may close, and handles render
' mode, hiding and isolation of members. The selection lives in _SelectedMemberNames and
' _PrimarySelectedMemberName, and each change to them is followed by UpdateSelectionHighlight and
' then RefreshMemberInputs. ApplyTopologyResult stores its text in
' _MemberTopologyCompletionStatus, which OnApplyCompleted shows once and then clears. The
' _IsUpdatingContextMenuState and _IsApplyInProgress flags stop toggle handlers from acting while
' checks are set by code or while an apply runs.
Imports System.ComponentModel
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports HelixToolkit.Wpf.SharpDX
Imports Ookii.Dialogs.Wpf
Imports AlreTor
Imports MemberTopology
Imports Resources2

Namespace BelneRex
    Partial Public Class IFCViewerWindow
        Inherits Fluent.RibbonWindow

#Region "Apply Settings Backmark WIP Specific Code"

#Region "Private Fields"

#End Region

#Region "Apply Settings Backmark Methods"
        ''' <summary>
        ''' Matches the first lane's node IDs against members of the change set to choose what is
        ''' selected after a topology operation, then builds the status text shown when the apply
        ''' completes. It does nothing when the operation, the change set or the lanes are missing.
        ''' Every key match ignores case.
        ''' </summary>
        Private Sub ApplyTopologyResult(ByVal operation As OperationPlan, ByVal changeSet As MemberTopology.MemberChangeSet)
            Dim outputNodeIDs As IReadOnlyList(Of String)
            Dim addedMembers As IReadOnlyList(Of Pat_IFC_Member)
            Dim resultMembers As List(Of Pat_IFC_Member)
            Dim expectedCount As Integer
            Dim extraLaneCount As Integer
            Dim lanesSuffix As String
            Dim participantNodeIDs As IReadOnlyList(Of String)
            Dim changedMembers As IReadOnlyList(Of Pat_IFC_Member)
            Dim movedMembers As List(Of Pat_IFC_Member)
            Dim movedLaneCount As Integer
            Dim movedLanesSuffix As String
            Dim memberNames As String

            If operation Is Nothing OrElse changeSet Is Nothing OrElse operation.Lanes Is Nothing OrElse operation.Lanes.Count = 0 Then Return

            ' A moved connection adds no members, so each participant of lane 0 is looked up first
            ' among the changed members and then among all tower members. IDs that match neither
            ' are skipped.
            If operation.Kind = IFCMemberTopologyOperationKind.MoveConnection Then
                participantNodeIDs = operation.Lanes(0).ParticipantNodeIDs
                ' A null ChangedMembers is treated as empty, so the lookup below needs no null
                ' check.
                changedMembers = If(changeSet.ChangedMembers, Array.Empty(Of Pat_IFC_Member)())
                movedMembers = New List(Of Pat_IFC_Member)

                For Each nodeID As String In participantNodeIDs
                    Dim topologyNodeId As String = nodeID
                    Dim member As Pat_IFC_Member =
                        changedMembers.FirstOrDefault(Function(m As Pat_IFC_Member) String.Equals(m.Key, topologyNodeId, StringComparison.OrdinalIgnoreCase))

                    If member Is Nothing Then
                        member = AppGlobals.ViewModel?.TowerIFCMembers?.FirstOrDefault(
                            Function(m As Pat_IFC_Member) String.Equals(m.Key, topologyNodeId, StringComparison.OrdinalIgnoreCase))
                    End If

                    If member IsNot Nothing Then
                        movedMembers.Add(member)
                    End If
                Next

                ' Selecting the moved members also refreshes the highlight and the inputs. The
                ' search text is then cleared.
                SetSelectedMembers(movedMembers)

                If AppGlobals.ViewModel IsNot Nothing Then
                    AppGlobals.ViewModel.IFCMemberSearchText = String.Empty
                End If

                ' Only lane 0 drives the selection, and the other lanes appear only as a count.
                ' For example, 3 lanes give a suffix built from 2, while 1 lane gives an empty
                ' suffix.
                movedLaneCount = Math.Max(0, operation.Lanes.Count - 1)
                movedLanesSuffix =
                    If(
                        movedLaneCount > 0,
                        String.Format(ResourceStrings.MoveConnectionLanesFormat(), movedLaneCount),
                        String.Empty)

                ' The status uses the first moved member's name, which is null if none was found,
                ' and the connection offset in millimetres. The Return skips the merge and split
                ' handling below.
                _MemberTopologyCompletionStatus = String.Format(ResourceStrings.MoveConnectionStatusFormat(), movedMembers.FirstOrDefault()?.Name, operation.ConnectionOffsetMillimeters, movedLanesSuffix)
                Return
            End If

            ' For merge and split, lane 0's output node IDs are matched against the added members,
            ' and the output order is kept.
            outputNodeIDs = operation.Lanes(0).OutputNodeIDs
            addedMembers = If(changeSet.AddedMembers, Array.Empty(Of Pat_IFC_Member)())
            resultMembers = New List(Of Pat_IFC_Member)

            If outputNodeIDs IsNot Nothing Then
                For Each nodeID As String In outputNodeIDs
                    Dim topologyId As String = nodeID
                    Dim member As Pat_IFC_Member =
                        addedMembers.FirstOrDefault(Function(m As Pat_IFC_Member) String.Equals(m.Key, topologyId, StringComparison.OrdinalIgnoreCase))

                    If member IsNot Nothing Then
                        resultMembers.Add(member)
                    End If
                Next
            End If

            ' A merge should yield one member and any other kind two. If the lookup found a
            ' different number, the first added members with a non-blank key are used instead. For
            ' example, a split whose outputs matched only one member falls back to the first two
            ' keyed added members.
            expectedCount = If(operation.Kind = IFCMemberTopologyOperationKind.Merge, 1, 2)
            If resultMembers.Count <> expectedCount Then
                resultMembers = addedMembers.Where(
                    Function(m As Pat_IFC_Member) Not String.IsNullOrWhiteSpace(m.Key)).Take(expectedCount).ToList()
            End If

            SetSelectedMembers(resultMembers)
            ' The lane count is worked out as for a moved connection: lanes beyond the first
            ' become the suffix count.
            extraLaneCount = Math.Max(0, operation.Lanes.Count - 1)
            lanesSuffix =
                If(
                    extraLaneCount > 0,
                    String.Format(ResourceStrings.TopologyLanesFormat(), extraLaneCount),
                    String.Empty)

            ' After a merge, the search text becomes the joined member's name, or empty if none
            ' was found. The status then uses a generic unnamed label in place of the missing
            ' name.
            If operation.Kind = IFCMemberTopologyOperationKind.Merge Then
                Dim joinedMember As Pat_IFC_Member = resultMembers.FirstOrDefault()

                If AppGlobals.ViewModel IsNot Nothing Then
                    AppGlobals.ViewModel.IFCMemberSearchText = If(joinedMember?.Name, String.Empty)
                End If

                _MemberTopologyCompletionStatus =
                    String.Format(
                        ResourceStrings.JoinMembersStatusFormat(),
                        If(joinedMember?.Name, ResourceStrings.UnnamedMember()),
                        lanesSuffix)
            Else
                If AppGlobals.ViewModel IsNot Nothing Then
                    AppGlobals.ViewModel.IFCMemberSearchText = String.Empty
                End If

                ' The split status lists every result member name, joined by the resource list
                ' separator.
                memberNames = String.Join(ResourceStrings.ListSeparator(), resultMembers.Select(Function(m As Pat_IFC_Member) m.Name))
                _MemberTopologyCompletionStatus = String.Format(ResourceStrings.SplitMembersStatusFormat(), memberNames, lanesSuffix)
            End If
        End Sub

        ''' <summary>
        ''' Puts back the selection saved in a preview state. Only names that still belong to mapped
        ''' tower members are kept, so names of members that no longer exist are dropped. Null input
        ''' leaves the selection untouched.
        ''' </summary>
        Private Sub RestoreSelection(ByVal previewState As ApplyOperation)
            Dim validMemberNames As HashSet(Of String)

            If previewState Is Nothing Then
                Return
            End If

            ' Blank names are left out, and lookups ignore case, as the member key matching above
            ' does.
            validMemberNames = New HashSet(Of String)(
                Pat_IFC_Member.GetMembersWithMappings(AppGlobals.ViewModel?.TowerIFCMembers).
                Where(Function(m As Pat_IFC_Member) Not String.IsNullOrWhiteSpace(m.Name)).
                Select(Function(m As Pat_IFC_Member) m.Name),
                StringComparer.OrdinalIgnoreCase)

            _SelectedMemberNames.Clear()

            ' A missing saved list is treated as empty, which leaves nothing selected.
            For Each memberName As String In If(previewState.PreviousSelectedMemberNames, New List(Of String))
                If validMemberNames.Contains(memberName) Then
                    _SelectedMemberNames.Add(memberName)
                End If
            Next

            ' A null saved primary is checked as an empty string. Blank names were filtered out,
            ' so the selection never holds that value and the fallback branch runs: the first kept
            ' name becomes primary, or the primary is left empty.
            If _SelectedMemberNames.Contains(If(previewState.PreviousPrimarySelectedMemberName, String.Empty)) Then
                _PrimarySelectedMemberName = previewState.PreviousPrimarySelectedMemberName
            Else
                _PrimarySelectedMemberName = If(_SelectedMemberNames.FirstOrDefault(), String.Empty)
            End If

            UpdateSelectionHighlight()
            RefreshMemberInputs()
        End Sub

        ''' <summary>
        ''' Replaces the whole selection with the given members' names, skips blank names and makes
        ''' the first named member primary. Null or empty input clears the selection and leaves the
        ''' primary empty.
        ''' </summary>
        Private Sub SetSelectedMembers(ByVal selectedMembers As IEnumerable(Of Pat_IFC_Member))
            Dim namedMembers As List(Of Pat_IFC_Member)

            namedMembers = (If(selectedMembers, Enumerable.Empty(Of Pat_IFC_Member)())).Where(Function(m As Pat_IFC_Member) Not String.IsNullOrWhiteSpace(m.Name)).ToList()
            _SelectedMemberNames.Clear()

            For Each member As Pat_IFC_Member In namedMembers
                _SelectedMemberNames.Add(member.Name)
            Next

            _PrimarySelectedMemberName = If(namedMembers.FirstOrDefault()?.Name, String.Empty)
            ' The highlight is updated before the inputs are refreshed, in the same order
            ' RestoreSelection uses.
            UpdateSelectionHighlight()
            RefreshMemberInputs()
        End Sub

        ''' <summary>
        ''' When the operation came from a host window, asks the host to save its project and
        ''' rebuilds all viewer models only if the save reports success. Any exception is logged,
        ''' not raised, so a failed refresh does not stop the caller.
        ''' </summary>
        Private Sub RefreshHostAfterApply(ByVal op As ApplyOperation)
            If op?.HostWindow IsNot Nothing Then
                Try
                    If op.HostWindow.SaveMirilioProject(True) Then
                        RebuildAllModels()
                    End If
                Catch ex As Exception
                    AppGlobals.LoggerFor("Apply Viewer Operation").Error(ex, String.Format(ResourceStrings.HostRefreshErrorFormat(), ResourceStrings.ErrorSource(), ex.Message))
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Resets the window after an apply finishes. The view state and the pending status are
        ''' read before _ActiveApplyOperation is cleared, because the view state comes from that
        ''' operation.
        ''' </summary>
        Private Sub OnApplyCompleted()
            ' A view state is restored only for a settings-refresh operation. In every other case
            ' Nothing is passed to RestoreViewState.
            Dim viewState As SettingsRefreshViewState2 = If(_ActiveApplyOperation IsNot Nothing AndAlso _ActiveApplyOperation.IsSettingsRefresh, _ActiveApplyOperation.SettingsRefreshViewState, Nothing)
            Dim completionStatus As String = _MemberTopologyCompletionStatus

            _ActiveApplyOperation = Nothing
            _IsApplyInProgress = False
            _ApplyProgress.WindowTitle = ResourceStrings.ApplyProgressTitle()

            ' Each control is null-checked before it is re-enabled, so the reset still runs when a
            ' control has not been created.
            If ApplyForSymmetryMembersCheckBox IsNot Nothing Then ApplyForSymmetryMembersCheckBox.IsEnabled = True
            If MemberTopologyPanel IsNot Nothing Then MemberTopologyPanel.IsEnabled = True
            If SingleMemberInputsGrid IsNot Nothing Then SingleMemberInputsGrid.IsEnabled = True
            If MultiMemberInputsPanel IsNot Nothing Then MultiMemberInputsPanel.IsEnabled = True
            If AdditionalDetailsExpander IsNot Nothing Then AdditionalDetailsExpander.IsEnabled = True
            If IFCViewPort IsNot Nothing Then IFCViewPort.IsEnabled = True

            Dim wasUpdatingContextMenuState As Boolean
            ' The validations window is re-enabled, but its results are rebuilt only while it is
            ' visible. A failure there is logged, so the rest of the cleanup still runs.
            If _ValidationsWindow IsNot Nothing Then
                _ValidationsWindow.IsEnabled = True
                If _ValidationsWindow.IsVisible Then
                    Try
                        PushValidationResults()
                    Catch ex As Exception
                        AppGlobals.LoggerFor(ResourceStrings.ValidationsLoggerName()).Error(ex, String.Format(ResourceStrings.ValidationsRefreshErrorFormat(), ResourceStrings.ErrorSource(), ex.Message))
                    End Try
                End If
            End If

            ' While a view state is restored, the context-menu flag is raised so that toggle
            ' handlers fired by restored checks do nothing. Finally puts the previous value back
            ' even if the restore throws.
            wasUpdatingContextMenuState = _IsUpdatingContextMenuState
            If viewState IsNot Nothing Then
                _IsUpdatingContextMenuState = True
            End If

            Try
                RefreshMemberInputs()
                RestoreViewState(viewState)
            Finally
                _IsUpdatingContextMenuState = wasUpdatingContextMenuState
            End Try

            ' The topology status is shown once and then cleared, so a later apply without a
            ' topology result shows nothing stale.
            If Not String.IsNullOrWhiteSpace(completionStatus) Then
                SetTopologyStatus(completionStatus, False)
            End If

            _MemberTopologyCompletionStatus = String.Empty
            ' Makes WPF ask every command again whether it can run, now that the apply flag is
            ' off.
            CommandManager.InvalidateRequerySuggested()
        End Sub

        ''' <summary>
        ''' An error while opening validations goes to a message box and does not escape the click
        ''' handler.
        ''' </summary>
        Private Sub ValidationsButton_Click(sender As Object, e As RoutedEventArgs)
            Try
                ShowValidationsWindow()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, ResourceStrings.MessageBoxTitle())
            End Try
        End Sub

        ''' <summary>
        ''' Creates the validations window on first use, owned by this window, and hooks its refresh
        ''' and close events; later calls reuse it. Results are pushed before the window is shown,
        ''' so it never opens with old contents. Activate brings a window that is already open to
        ''' the front.
        ''' </summary>
        Private Sub ShowValidationsWindow()
            If _ValidationsWindow Is Nothing Then
                _ValidationsWindow = New ValidationsWindow() With {
                    .Owner = Me,
                    .IsRefreshButtonVisible = True
                }
                AddHandler _ValidationsWindow.RefreshRequested, AddressOf OnValidationsRefreshRequested
                AddHandler _ValidationsWindow.Closed, AddressOf OnValidationsClosed
            End If

            PushValidationResults()

            If Not _ValidationsWindow.IsVisible Then
                _ValidationsWindow.Show()
            End If

            _ValidationsWindow.Activate()
        End Sub

        ''' <summary>
        ''' Builds new result and info lists on each call and hands both to the validations window.
        ''' It does nothing when no window exists.
        ''' </summary>
        Private Sub PushValidationResults()
            If _ValidationsWindow IsNot Nothing Then
                Dim validationResults As List(Of KeyValuePair(Of String, String))
                Dim validationInfo As List(Of KeyValuePair(Of String, String))

                validationResults = New List(Of KeyValuePair(Of String, String))()
                validationInfo = New List(Of KeyValuePair(Of String, String))()

                BuildValidationResults(validationResults, validationInfo)
                _ValidationsWindow.SetValidationResults(validationResults, validationInfo)
            End If
        End Sub

        ''' <summary>
        ''' Fills two lists. validationResults gets the angle-group report and the member summary;
        ''' validationInfo gets the thickness-offset, symmetry-length and arm-alignment reports.
        ''' Null lists make it return without adding anything.
        ''' </summary>
        Private Sub BuildValidationResults(ByVal validationResults As List(Of KeyValuePair(Of String, String)), ByVal validationInfo As List(Of KeyValuePair(Of String, String)))
            Dim mappedMembers As List(Of Pat_IFC_Member)
            Dim angleGroupReport As StringBuilder
            Dim thicknessOffsetReport As StringBuilder
            Dim symmetryLengthReport As StringBuilder
            Dim armAlignmentWarnings As StringBuilder

            If validationResults Is Nothing OrElse
               validationInfo Is Nothing Then
                Return
            End If

            ' When there is no member list, or no member has mappings, only a no-members message
            ' goes into the info list and no report is built.
            If AppGlobals.ViewModel?.TowerIFCMembers Is Nothing Then
                AddNonEmptyEntry(validationInfo, ResourceStrings.NoMembersKey(), ResourceStrings.NoMembersMessage())
                Return
            End If

            mappedMembers = Pat_IFC_Member.GetMembersWithMappings(AppGlobals.ViewModel.TowerIFCMembers)

            If Not mappedMembers.Any() Then
                AddNonEmptyEntry(validationInfo, ResourceStrings.NoMembersKey(), ResourceStrings.NoMembersMessage())
                Return
            End If

            angleGroupReport = New StringBuilder()
            thicknessOffsetReport = New StringBuilder()
            symmetryLengthReport = New StringBuilder()
            armAlignmentWarnings = New StringBuilder()

            AppendAngleGroupReport(angleGroupReport)
            AppendThicknessOffsetReport(thicknessOffsetReport)
            AppendSymmetryLengthReport(symmetryLengthReport)
            AppendArmAlignmentWarnings(armAlignmentWarnings)

            AddNonEmptyEntry(validationResults, ResourceStrings.AngleGroupKey(), angleGroupReport.ToString())
            AddNonEmptyEntry(validationResults, ResourceStrings.MemberSummaryKey(), BuildMemberSummary(mappedMembers))

            AddNonEmptyEntry(validationInfo, ResourceStrings.ThicknessOffsetKey(), thicknessOffsetReport.ToString())
            AddNonEmptyEntry(validationInfo, ResourceStrings.SymmetryLengthKey(), symmetryLengthReport.ToString())
            AddNonEmptyEntry(validationInfo, ResourceStrings.ArmAlignmentKey(), armAlignmentWarnings.ToString())
        End Sub

        ''' <summary>
        ''' A refresh that fails reports its error in a message box, so the event does not throw
        ''' into the validations window.
        ''' </summary>
        Private Sub OnValidationsRefreshRequested(ByVal sender As Object, ByVal e As EventArgs)
            Try
                PushValidationResults()
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation, ResourceStrings.MessageBoxTitle())
            End Try
        End Sub

        ''' <summary>
        ''' Detaches the handlers from the window that closed, and forgets it only if it is the
        ''' window currently held, so a close event from an older window cannot clear a newer one.
        ''' </summary>
        Private Sub OnValidationsClosed(ByVal sender As Object, ByVal e As EventArgs)
            Dim closedWindow As ValidationsWindow

            closedWindow = TryCast(sender, ValidationsWindow)

            If closedWindow IsNot Nothing Then
                RemoveHandler closedWindow.RefreshRequested, AddressOf OnValidationsRefreshRequested
                RemoveHandler closedWindow.Closed, AddressOf OnValidationsClosed
            End If
            If ReferenceEquals(_ValidationsWindow, closedWindow) Then
                _ValidationsWindow = Nothing
            End If
        End Sub

        ''' <summary>
        ''' Decides whether the window may close. A close approved after a discard-restore goes
        ''' straight through, and the flag is reset so the next close is checked again. Closing is
        ''' refused while an apply runs or the background worker is busy.
        ''' </summary>
        Private Sub Window_Closing(sender As Object, e As CancelEventArgs)
            If _AllowCloseAfterDiscardRestore Then
                _AllowCloseAfterDiscardRestore = False
                CloseValidationsWindow()
                CloseDetailingRulesWindow()
                Exit Sub
            End If

            If _IsApplyInProgress OrElse _ApplyProgress.IsBusy Then
                e.Cancel = True
                DebugLog.WriteDebug(AppGlobals.LoggerFor(ResourceStrings.ClosingLoggerName()), ResourceStrings.CloseBlockedMessage(), _IsApplyInProgress, _ApplyProgress.IsBusy)
                Exit Sub
            End If

            ' The host confirmation can cancel the close or ask for a discard-restore through the
            ' ByRef flag.
            Dim applyChanges As Boolean = HasUnappliedChanges()
            Dim discardRestore As Boolean

            If Not ConfirmWithHost(applyChanges, discardRestore) Then
                e.Cancel = True
                Exit Sub
            End If

            If discardRestore Then
                _RequiresCloseDiscardRestore = True
            End If

            ' A discard-restore cancels this close and runs RunCloseDiscardRestore instead. The
            ' flag is a field, so a discard-restore requested earlier also diverts this close.
            If _RequiresCloseDiscardRestore Then
                e.Cancel = True
                RunCloseDiscardRestore()
                Exit Sub
            End If

            If applyChanges Then

                ' While CanCloseWithHost runs, _IsApplyInProgress blocks the hide and isolate
                ' handlers. Finally resets the flag even if the host check throws.
                _IsApplyInProgress = True
                Dim closeAllowed As Boolean

                Try
                    DebugLog.WriteDebug(AppGlobals.LoggerFor(ResourceStrings.ClosingLoggerName()), ResourceStrings.ApplyBeforeCloseMessage())
                    closeAllowed = CanCloseWithHost()
                Finally
                    _IsApplyInProgress = False
                End Try

                ' If the host refuses, the close is cancelled and the topology UI is refreshed to
                ' match.
                If Not closeAllowed Then
                    e.Cancel = True
                    UpdateMemberTopologyUI()
                    Exit Sub
                End If
            End If

            ' Child windows are closed only once the close is going ahead.
            CloseValidationsWindow()
            CloseDetailingRulesWindow()
        End Sub

        ''' <summary>
        ''' The handlers are removed and the field is cleared before Close is called, so
        ''' OnValidationsClosed does not run for this window.
        ''' </summary>
        Private Sub CloseValidationsWindow()
            If _ValidationsWindow IsNot Nothing Then
                Dim validations As ValidationsWindow = _ValidationsWindow

                RemoveHandler validations.RefreshRequested, AddressOf OnValidationsRefreshRequested
                RemoveHandler validations.Closed, AddressOf OnValidationsClosed

                _ValidationsWindow = Nothing
                If validations.IsVisible Then
                    validations.Close()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Unsubscribes the view model from catalog refresh even when no rules window is open, then
        ''' detaches and closes the rules window the same way the validations window is closed.
        ''' </summary>
        Private Sub CloseDetailingRulesWindow()
            If AppGlobals.ViewModel IsNot Nothing Then
                AppGlobals.ViewModel.UnsubscribeCatalogRefresh()
            End If

            If _IFCDetailingRulesWindow IsNot Nothing Then
                Dim rulesWindow As IFCDetailingRulesWindow = _IFCDetailingRulesWindow

                RemoveHandler rulesWindow.Closed, AddressOf OnDetailingRulesWindowClosed
                _IFCDetailingRulesWindow = Nothing
                If rulesWindow.IsVisible Then
                    rulesWindow.Close()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Releases what the window attached: the topology observers, the background worker's
        ''' handlers and the worker itself, the view model handler, the isolation and the selection.
        ''' </summary>
        Private Sub Window_Closed(sender As Object, e As EventArgs)
            DetachTopologyObservers()
            RemoveHandler _ApplyProgress.DoWork, AddressOf ApplyInBackground
            CloseDetailingRulesWindow()
            RemoveHandler _ApplyProgress.RunWorkerCompleted, AddressOf FinishApplyOperation
            _ApplyProgress.Dispose()
            ' The attached flag keeps the handler from being removed twice and is cleared once it
            ' has been removed.
            If AppGlobals.ViewModel IsNot Nothing AndAlso _IsVmBackmarkModeHandlerAttached Then
                RemoveHandler AppGlobals.ViewModel.PropertyChanged, AddressOf OnViewModelPropertyChanged
                _IsVmBackmarkModeHandlerAttached = False
            End If
            ClearIsolation()
            _SelectedMemberNames.Clear()
            _PrimarySelectedMemberName = String.Empty
        End Sub
#End Region

#End Region

#Region "X-Ray Mode"
        ''' <summary>
        ''' Index 1 of the render combo means X-ray and any other index means normal. The selected
        ''' flange mesh takes its material from GetFlangeMaterial and its transparency from the new
        ''' mode, and then every model is rebuilt.
        ''' </summary>
        Private Sub FlangeRenderMode_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
            If BlockHandlers Then Exit Sub

            Dim renderModeComboBox As ComboBox = TryCast(sender, ComboBox)
            If renderModeComboBox Is Nothing Then Exit Sub

            _IsXRayMode = renderModeComboBox.SelectedIndex = 1 'XRay is the second

            If AppGlobals.ViewModel.SelectedFlangeMesh IsNot Nothing Then
                AppGlobals.ViewModel.SelectedFlangeMesh.Material = GetFlangeMaterial()
                AppGlobals.ViewModel.SelectedFlangeMesh.IsTransparent = _IsXRayMode
            End If
            RebuildAllModels()
        End Sub
#End Region

#Region "Member Hide/Show"
        ''' <summary>
        ''' Sets the menu checks from the active members. A toggle is checked only when there is at
        ''' least one active member and every one of them has that property set. The flag makes the
        ''' toggled handlers ignore these changes made by code.
        ''' </summary>
        Private Sub IFCContextMenu_Opened(sender As Object, e As RoutedEventArgs)
            Dim activeMembers As List(Of Pat_IFC_Member) = GetActiveMembers()

            _IsUpdatingContextMenuState = True
            Try
                If CtxIsolateMenuItem IsNot Nothing Then
                    CtxIsolateMenuItem.IsEnabled = activeMembers.Any()
                End If

                If CtxShowBackmarkMenuItem IsNot Nothing Then
                    CtxShowBackmarkMenuItem.IsChecked = activeMembers.Any() AndAlso activeMembers.All(Function(m As Pat_IFC_Member) m.IsBackmarkEnabled)
                End If

                If CtxSwapFlangeMenuItem IsNot Nothing Then
                    CtxSwapFlangeMenuItem.IsChecked = activeMembers.Any() AndAlso activeMembers.All(Function(m As Pat_IFC_Member) m.IsFlangeABSwapped)
                End If

                If CtxHideMenuItem IsNot Nothing Then
                    CtxHideMenuItem.IsChecked = activeMembers.Any() AndAlso activeMembers.All(Function(m As Pat_IFC_Member) m.IsHiddenInViewer)
                End If
            Finally
                _IsUpdatingContextMenuState = False
            End Try
        End Sub

        ''' <summary>
        ''' Sets the flange swap of every active member to the menu item's new state. It then
        ''' updates the multi-selection panel or the held single value, pushes properties to the
        ''' owning MainWindow, rebuilds the models and forwards the field.
        ''' </summary>
        Private Sub SwapFlange_ContextMenuToggled(sender As Object, e As RoutedEventArgs)
            Dim isSwapped As Boolean?
            Dim members As List(Of Pat_IFC_Member)

            If _IsUpdatingContextMenuState Then Exit Sub

            isSwapped = GetCheckedState(sender)
            If Not isSwapped.HasValue Then Exit Sub

            members = GetActiveMembers()
            If Not members.Any() Then Exit Sub

            For Each member As Pat_IFC_Member In members
                member.IsFlangeABSwapped = isSwapped.Value
            Next

            If IsMultiSelectionActive Then
                UpdateMultiSelectionPanel()
            ElseIf AppGlobals.ViewModel?.SelectedIFCMember IsNot Nothing Then
                ' With a single selection, the held swap flag takes the selected member's new
                ' value.
                _Hold_IsFlangeABSwapped = AppGlobals.ViewModel.SelectedIFCMember.IsFlangeABSwapped
            End If

            DirectCast(Owner, MainWindow).SetMemberProperties()

            RebuildAllModels()
            ForwardMemberInputs(members, MirilioMemberInputFields.FlangeABSwapped)
        End Sub

        ''' <summary>
        ''' Hides or shows the active members; when the toggle comes from a checkbox, their
        ''' symmetric counterparts are included too. Each member's flange models are updated one by
        ''' one before the change is forwarded.
        ''' </summary>
        Private Sub HideMember_Toggled(sender As Object, e As RoutedEventArgs)
            Dim isHidden As Boolean?
            Dim members As List(Of Pat_IFC_Member)

            If _IsApplyInProgress OrElse _IsUpdatingContextMenuState Then Exit Sub

            isHidden = GetCheckedState(sender)
            If Not isHidden.HasValue Then Exit Sub

            members = GetActiveMembers()
            If TypeOf sender Is CheckBox Then
                members = GetMembersWithSymmetry(members)
            End If

            If Not members.Any() Then Exit Sub

            For Each member As Pat_IFC_Member In members
                member.IsHiddenInViewer = isHidden.Value
                UpdateFlangeModels(member, False)
            Next

            ForwardMemberInputs(members, MirilioMemberInputFields.HiddenInViewer)

            ' Hiding members during a multi-selection clears the whole selection and skips the
            ' highlight and isolation updates. Showing them keeps the selection and refreshes the
            ' panel.
            If IsMultiSelectionActive AndAlso isHidden.Value Then
                ClearSelection()
                Exit Sub
            End If

            If IsMultiSelectionActive Then
                UpdateMultiSelectionPanel()
            End If

            UpdateSelectionHighlight()
            UpdateIsolationToggles()
        End Sub
#End Region

#Region "Member Isolate"
        ''' <summary>
        ''' Checking isolates the active members, plus their symmetric counterparts when the toggle
        ''' is a checkbox; unchecking clears the isolation. If there is nothing to isolate, or
        ''' SetIsolatedMembers does not turn isolation on, the toggles are reset and the members are
        ''' not updated.
        ''' </summary>
        Private Sub IsolateSelection_Toggled(sender As Object, e As RoutedEventArgs)
            Dim isIsolated As Boolean?
            Dim members As List(Of Pat_IFC_Member)

            If _IsApplyInProgress OrElse _IsUpdatingIsolationToggleState Then Exit Sub

            isIsolated = GetCheckedState(sender)
            If Not isIsolated.HasValue Then Exit Sub

            If isIsolated.Value Then
                members = GetActiveMembers()
                If TypeOf sender Is CheckBox Then
                    members = GetMembersWithSymmetry(members)
                End If

                If Not members.Any() Then
                    UpdateIsolationToggles()
                    Exit Sub
                End If

                SetIsolatedMembers(members)

                If Not _IsIsolationActive Then
                    UpdateIsolationToggles()
                    Exit Sub
                End If

            Else
                ClearIsolation()
            End If

            UpdateAllMembers()
        End Sub

        ''' <summary>
        ''' Isolates the active members from a button. It does nothing unless some tower members
        ''' have mappings and some members are active, and it refreshes members only if isolation
        ''' took effect.
        ''' </summary>
        Private Sub IsolateSelectedMembers_Click(sender As Object, e As RoutedEventArgs)
            Dim members As List(Of Pat_IFC_Member)

            If AppGlobals.ViewModel?.TowerIFCMembers Is Nothing OrElse Not Pat_IFC_Member.GetMembersWithMappings(AppGlobals.ViewModel.TowerIFCMembers).Any() Then
                Exit Sub
            End If

            members = GetActiveMembers()
            If Not members.Any() Then Exit Sub

            SetIsolatedMembers(members)
            If Not _IsIsolationActive Then Exit Sub

            UpdateAllMembers()
        End Sub
#End Region

    End Class

End Namespace
