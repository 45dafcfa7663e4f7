' Handles member picking in the 3D viewport and runs this window's apply work: member topology
' operations (merge, divide, move connection) and member input changes. Each entry point builds an
' ApplyOperation, calls LockUiForApply, stores it in _ActiveApplyOperation and passes it to
' _ApplyProgress.ShowDialog. ApplyInBackground then does the work on the dialog's worker, choosing
' a branch from the operation's flags. FinishApplyOperation applies or rolls back the result,
' restores selection and always ends with OnApplyCompleted. The _IsApplyInProgress and
' _ApplyProgress.IsBusy checks keep a second apply from starting while one runs.
Option Explicit On
Option Strict On
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports HelixToolkit.Wpf.SharpDX
Imports Ookii.Dialogs.Wpf
Imports AlreTor
Imports MemberTopology
Imports RuleCatalog

Namespace BelneRex
Partial Public Class IFCViewerWindow
    Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' Cleared by FinishApplyOperation once a close-discard-restore operation finishes without
    ''' error, at the same time as the allow-close flag below is set.
    ''' </summary>
    Private _RequiresCloseDiscardRestore As Boolean
    Private _AllowCloseAfterDiscardRestore As Boolean
    ''' <summary>
    ''' The operation handed to the progress dialog. FinishApplyOperation falls back to it when
    ''' e.Result holds no ApplyOperation, as happens when the worker threw before setting a result.
    ''' </summary>
    Private _ActiveApplyOperation As ApplyOperation
    ''' <summary>
    ''' Disabled by LockUiForApply along with this window's own inputs, so validations cannot be
    ''' used while an apply runs.
    ''' </summary>
    Private _ValidationsWindow As ValidationsWindow
    ''' <summary>
    ''' When this is not Nothing after a settings refresh, FinishApplyOperation reloads the rule
    ''' catalog.
    ''' </summary>
    Private _IFCDetailingRulesWindow As IFCDetailingRulesWindow
    ''' <summary>
    ''' Captured from the selected member after a single-member apply is started. _Hold_AngleSection
    ''' is also the last fallback when a member has no angle section and the combo box has no
    ''' selection.
    ''' </summary>
    Private _Hold_FlangeDirection As String
    Private _Hold_AngleSection As String


    'for holding these properties when mixed selection
    Private _Hold_StartThicknessOffset As Decimal
    ''' <summary>
    ''' Like the other _Hold_ values, these are copied from the selected member only on the
    ''' single-member branch of BtnApply_Click, after its changes have been collected.
    ''' </summary>
    Private _Hold_EndThicknessOffset As Decimal
    Private _Hold_AxisStartOffset As Decimal
    Private _Hold_AxisEndOffset As Decimal
    Private _Hold_IsAutoStartThicknessOffset As Boolean
    Private _Hold_IsAutoEndThicknessOffset As Boolean
    Private _Hold_IsAutoAxisStartOffset As Boolean
    Private _Hold_IsAutoAxisEndOffset As Boolean
    Private _Hold_IsBackmarkEnabled As Boolean
    Private _Hold_IsFlangeABSwapped As Boolean
    Private _Hold_IsHorizontalFlangeDown As Boolean

    ''' <summary>
    ''' Guard flag: while set, offset-input change events are ignored, so filling the topology UI
    ''' from code does not recurse into UpdateMemberTopologyUI.
    ''' </summary>
    Private _IsUpdatingMemberTopologyUI As Boolean


    ''' <summary>
    ''' Returns the editable text box inside a ComboBox's template. ApplyTemplate builds the visual
    ''' tree first, so the lookup works even before the control is rendered. Returns Nothing for a
    ''' null combo box or when the template has no PART_EditableTextBox part.
    ''' </summary>
    Private Function FindTextBoxInTemplate(comboBox As System.Windows.Controls.ComboBox) As System.Windows.Controls.TextBox
        If comboBox Is Nothing Then
            Return Nothing
        End If

        comboBox.ApplyTemplate()
        Return TryCast(comboBox.Template.FindName("PART_EditableTextBox", comboBox), System.Windows.Controls.TextBox)
    End Function


    Private Sub IFCViewPort_MouseDown3D(sender As Object, e As RoutedEventArgs)
        ' Only mouse-button presses with a hit-test result can select. The hit mesh is matched to
        ' a member by comparing the member Name with the mesh Tag over the de-duplicated tower
        ' member list.
        Dim mouseArgs = TryCast(e, MouseDown3DEventArgs)
        Dim buttonArgs = TryCast(mouseArgs?.OriginalInputEventArgs, MouseButtonEventArgs)
        If mouseArgs Is Nothing OrElse buttonArgs Is Nothing Then
            Return
        End If

        ' Ctrl toggles the clicked member in the selection. Shift makes the left-click branch
        ' below skip entirely.
        Dim isMultiSelectMode As Boolean = Keyboard.IsKeyDown(Key.LeftCtrl) _
                                           OrElse Keyboard.IsKeyDown(Key.RightCtrl)
        Dim isRemoveSelectMode As Boolean = Keyboard.IsKeyDown(Key.LeftShift) _
                                            OrElse Keyboard.IsKeyDown(Key.RightShift)
        Dim hitMesh As MeshGeometryModel3D = Nothing
        Dim hitMember As Pat_IFC_Member = Nothing
        If mouseArgs.HitTestResult IsNot Nothing Then
            hitMesh = TryCast(mouseArgs.HitTestResult.ModelHit, MeshGeometryModel3D)
            If hitMesh IsNot Nothing Then
                hitMember = Pat_IFC_Member.FilterOutDuplicates(AppGlobals.ViewModel.TowerIFCMembers) _
                    .FirstOrDefault(Function(candidate) Object.Equals(candidate.Name, hitMesh.Tag))
            End If
        End If

        ' Right-click keeps an existing multi-selection when the clicked member is part of it, so
        ' a context action covers the whole group. Example: with {A, B} selected, right-clicking B
        ' keeps both, while right-clicking C selects only C. A right-click on empty space changes
        ' nothing.
        If buttonArgs.ChangedButton = MouseButton.Right Then
            If hitMember IsNot Nothing AndAlso (_SelectedMemberNames.Count <= 1 OrElse Not _SelectedMemberNames.Contains(hitMember.Name)) Then
                SelectSingleMember(hitMember)
            End If

            Return
        End If

        If buttonArgs.ChangedButton = MouseButton.Left AndAlso Not isRemoveSelectMode Then
            Try
                ' Left-click on empty space points the view model at the current primary member.
                ' Without Ctrl it then clears the selection, first restoring held values when
                ' exactly one member was selected.
                If hitMember Is Nothing Then
                    Dim primarySelection = SelectedMembers.FirstOrDefault()
                    If primarySelection Is Nothing Then
                        primarySelection = AppGlobals.ViewModel?.SelectedIFCMember
                    End If

                    ViewModelSelectMember(primarySelection)
                    If Not isMultiSelectMode Then
                        If _SelectedMemberNames.Count = 1 Then
                            RestoreHeldValues()
                        End If
                        ClearSelection()
                    End If
                Else
                    If isMultiSelectMode Then
                        ToggleMemberSelection(hitMember)
                    Else
                        SelectSingleMember(hitMember)
                    End If
                End If
            Catch ex As Exception
                ' Selection errors are shown to the user and not rethrown, so a bad click cannot
                ' end the event pipeline.
                MsgBox("Error selecting member: " & ex.Message, vbOKOnly Or vbExclamation, "Error")
            End Try
        End If
    End Sub

    Private Sub BtnMergeMembers_Click(sender As Object, e As RoutedEventArgs)
        RunTopologyOperation(IFCMemberTopologyOperationKind.Merge)
        e.Handled = True
    End Sub

    Private Sub BtnDivideMember_Click(sender As Object, e As RoutedEventArgs)
        RunTopologyOperation(IFCMemberTopologyOperationKind.Divide)
        e.Handled = True
    End Sub

    Private Sub BtnMoveConnection_Click(sender As Object, e As RoutedEventArgs)
        RunTopologyOperation(IFCMemberTopologyOperationKind.MoveConnection)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Ignores changes made while the topology UI is being filled from code or while an apply is
    ''' running, so only user edits refresh the panel.
    ''' </summary>
    Private Sub MoveConnectionOffsetInput_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double?))
        If _IsUpdatingMemberTopologyUI _
                OrElse _IsApplyInProgress _
                OrElse _ApplyProgress.IsBusy Then
            Return
        End If

        UpdateMemberTopologyUI()
    End Sub

    ''' <summary>
    ''' Runs in a fixed order: refuse while busy, refuse while member inputs have unapplied changes,
    ''' build and check the plan, lock the UI, then start the dialog. The current selection is
    ''' copied into the operation, so FinishApplyOperation can restore it if the operation fails.
    ''' </summary>
    Private Sub RunTopologyOperation(operationKind As IFCMemberTopologyOperationKind)
        If _IsApplyInProgress OrElse _ApplyProgress.IsBusy Then
            Return
        End If

        Try
            ' Pending input edits stop the topology operation before any plan is built. The user
            ' only sees the information message.
            If HasUnappliedChanges() Then
                ShowInformationMessage()
                Return
            End If

            Dim topologyPlan As OperationPlan = BuildTopologyPlan(operationKind)
            If topologyPlan Is Nothing OrElse Not topologyPlan.IsEligible Then
                ' An ineligible plan's own FailureReason is shown when it has one. A Nothing plan
                ' gets the generic text.
                ShowErrorMessage(If(topologyPlan?.FailureReason, "The selected members are not eligible for this operation."))
                Return
            End If

            Dim hostWindow = TryCast(Me.Owner, MainWindow)
            If hostWindow Is Nothing Then
                Throw New InvalidOperationException("No main window")
            End If

            ' ToList copies the selected names, so later selection changes do not alter the
            ' snapshot used by RestoreSelection. Topology changes always ask for a full viewer
            ' rebuild.
            Dim operation As New ApplyOperation() With {
                .HostWindow = hostWindow,
                .PreviousPrimarySelectedMemberName = _PrimarySelectedMemberName,
                .PreviousSelectedMemberNames = _SelectedMemberNames.ToList(),
                .RequiresFullViewerRefresh = True,
                .TopologyPlan = topologyPlan
            }

            ' The lock comes before the dialog is shown, so _IsApplyInProgress is already set when
            ' the worker starts.
            LockUiForApply()
            _ActiveApplyOperation = operation

            Select Case operationKind
                Case IFCMemberTopologyOperationKind.Merge
                    _ApplyProgress.WindowTitle = "Merging Members..."
                Case IFCMemberTopologyOperationKind.Divide
                    _ApplyProgress.WindowTitle = "Dividing Member..."
                Case IFCMemberTopologyOperationKind.MoveConnection
                    _ApplyProgress.WindowTitle = "Moving Main-Strut Connection..."
            End Select

            _ApplyProgress.ShowDialog(Me, operation)
        Catch ex As Exception
            ' Failures before or while starting the dialog go through the same completion step
            ' FinishApplyOperation always runs, then are logged and shown.
            OnApplyCompleted()
            AppGlobals.LoggerFor("anu").Error(ex, String.Format("{0} failed: {1}", "Member topology apply", ex.Message))
            MessageBox.Show(Me, ex.Message, "Apply", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub


    ''' <summary>
    ''' Gathers the selection, the de-duplicated tower members and the symmetry checkbox state, then
    ''' delegates by kind. A missing checkbox counts as unchecked.
    ''' </summary>
    Private Function BuildTopologyPlan(operationKind As IFCMemberTopologyOperationKind) As OperationPlan
        Dim selectedMemberList As List(Of Pat_IFC_Member) = Me.SelectedMembers
        Dim allMembers As List(Of Pat_IFC_Member) = Pat_IFC_Member.FilterOutDuplicates(AppGlobals.ViewModel?.TowerIFCMembers)
        Dim applyForSymmetricMembers As Boolean? = If(ApplyForSymmetryMembersCheckBox Is Nothing,
            New Boolean?(False),
            ApplyForSymmetryMembersCheckBox.IsChecked)
        Select Case operationKind
            Case IFCMemberTopologyOperationKind.Merge
                Return ConnectionBuilder.MergeMembers(selectedMemberList, allMembers, applyForSymmetricMembers.Value)
            Case IFCMemberTopologyOperationKind.Divide
                Return ConnectionBuilder.DivideMembers(selectedMemberList, allMembers, applyForSymmetricMembers.Value)
            Case IFCMemberTopologyOperationKind.MoveConnection
                ' The moved connection is keyed on the primary member: the selected member whose
                ' name matches _PrimarySelectedMemberName, ignoring case. Example: with primary
                ' "m12" and selection {M10, M12}, M12 is used. With no match, the first selected
                ' member is used.
                Dim primaryMember = selectedMemberList.FirstOrDefault(Function(m) String.Equals(m.Name,
                           _PrimarySelectedMemberName,
                           StringComparison.OrdinalIgnoreCase))
                If primaryMember Is Nothing Then
                    primaryMember = selectedMemberList.FirstOrDefault()
                End If

                Dim hostWindow = TryCast(Me.Owner, MainWindow)
                If hostWindow Is Nothing Then
                    Throw New InvalidOperationException("No main window")
                End If

                Return hostWindow.CreateTopologyOperation(primaryMember, selectedMemberList, allMembers,
                            applyForSymmetricMembers.Value,
                            AppGlobals.ViewModel.IFCConnectionMoveOffsetMillimeters)
            Case Else
                Throw New InvalidOperationException("Unknown member topology operation.")
        End Select
    End Function


    ''' <summary>
    ''' A blank or whitespace-only reason is replaced by a default text; otherwise it is trimmed.
    ''' The same text goes to the status line and the warning box.
    ''' </summary>
    Private Sub ShowErrorMessage(message As String)
        Dim displayMessage = If(String.IsNullOrWhiteSpace(message),
                                "Member topology operation is not available.",
                                message.Trim())
        SetTopologyStatus(displayMessage, True)
        MessageBox.Show(Me, displayMessage, "Apply", MessageBoxButton.OK, MessageBoxImage.Warning)
    End Sub

    Private Sub ShowInformationMessage()
        SetTopologyStatus("Operation has no effect", True)
        MessageBox.Show(Me, "Operation has no effect", "Apply", MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

    ''' <summary>
    ''' Does nothing while an apply runs or when nothing is selected.
    ''' </summary>
    Private Sub BtnApply_Click(sender As Object, e As RoutedEventArgs)
        If _IsApplyInProgress OrElse _ApplyProgress.IsBusy OrElse Not SelectedMembers.Any() Then
            Return
        End If

        Try
            Dim hostWindow = TryCast(Me.Owner, MainWindow)
            If hostWindow Is Nothing Then
                Throw New InvalidOperationException("No main window")
            End If

            ' The calculation mode is read once here and travels with the operation, so later
            ' changes in the view model do not affect this apply.
            Dim requestedCalculationMode As IFCIncrementalCalculationMode = AppGlobals.ViewModel.EffectiveMirilioIncrementalCalculationMode
            Dim operation As New ApplyOperation() With {
                .HostWindow = hostWindow,
                .InputChanges = New RuleCatalog.MemberChangeSet(),
                .RequestedCalculationMode = requestedCalculationMode,
                .WasMultiSelection = IsMultiSelectionActive
            }
            LockUiForApply() 'Marks that apply is running/disables buttons/clears status, etc.
            _ActiveApplyOperation = operation 'Sets the active apply operation.
            ' Multi-selection: the hide checkbox decides whether the selection is cleared
            ' afterwards, with a missing or indeterminate checkbox counting as False. Changes from
            ' all selected members go into one change set. The early return means the
            ' single-member _Hold_ values are not updated.
            If operation.WasMultiSelection Then
                operation.ClearSelectionAfterHide = If(MultiHideCheckBox Is Nothing OrElse Not MultiHideCheckBox.IsChecked.HasValue,
                    False,
                    MultiHideCheckBox.IsChecked.Value)
                ApplyMultiSelectionChanges(operation.InputChanges)
                ToggleIsolateView()
                _ApplyProgress.ShowDialog(Me, operation)
                Return
            End If

            If AppGlobals.ViewModel.SelectedIFCMember IsNot Nothing Then
                ' A member without an angle section takes the combo box's selected section, or
                ' else the last held section. This gives the change collection below a section to
                ' work with.
                If String.IsNullOrWhiteSpace(AppGlobals.ViewModel.SelectedIFCMember.UI_AngleSection) Then
                    Dim selectedSection As String = TryCast(AngleSectionComboBox.SelectedItem, String)
                    If Not String.IsNullOrWhiteSpace(selectedSection) Then
                        AppGlobals.ViewModel.SelectedIFCMember.UI_AngleSection = selectedSection
                    ElseIf Not String.IsNullOrWhiteSpace(_Hold_AngleSection) Then
                        AppGlobals.ViewModel.SelectedIFCMember.UI_AngleSection = _Hold_AngleSection
                    End If
                End If

                ' Order matters: the member's own input changes are collected first, then its
                ' section profile is pushed to its group, then its changes are propagated. All
                ' three add to the same change set that the worker later reads.
                ApplyMemberInputChanges(AppGlobals.ViewModel.SelectedIFCMember, operation.InputChanges)
                ApplySectionProfileToGroup(AppGlobals.ViewModel.SelectedIFCMember, operation.InputChanges)
                PropagateMemberChanges(AppGlobals.ViewModel.SelectedIFCMember, operation.InputChanges)

                ToggleIsolateView()

                ' The held values are taken after the changes are collected, so they reflect what
                ' this apply is sending.
                _Hold_FlangeDirection = AppGlobals.ViewModel.SelectedIFCMember.UI_FlangeDirection
                _Hold_AngleSection = AppGlobals.ViewModel.SelectedIFCMember.UI_AngleSection
                _Hold_IsAutoStartThicknessOffset = AppGlobals.ViewModel.SelectedIFCMember.IsAutoStartThicknessOffsetEnabled
                _Hold_IsAutoEndThicknessOffset = AppGlobals.ViewModel.SelectedIFCMember.IsAutoEndThicknessOffsetEnabled
                _Hold_StartThicknessOffset = AppGlobals.ViewModel.SelectedIFCMember.UI_StartThicknessOffset
                _Hold_EndThicknessOffset = AppGlobals.ViewModel.SelectedIFCMember.UI_EndThicknessOffset
                _Hold_IsAutoAxisStartOffset = AppGlobals.ViewModel.SelectedIFCMember.IsAutoAxisStartOffsetEnabled
                _Hold_IsAutoAxisEndOffset = AppGlobals.ViewModel.SelectedIFCMember.IsAutoAxisEndOffsetEnabled
                _Hold_AxisStartOffset = AppGlobals.ViewModel.SelectedIFCMember.UI_AxisStartOffset
                _Hold_AxisEndOffset = AppGlobals.ViewModel.SelectedIFCMember.UI_AxisEndOffset
                _Hold_IsBackmarkEnabled = AppGlobals.ViewModel.SelectedIFCMember.IsBackmarkEnabled
                _Hold_IsFlangeABSwapped = AppGlobals.ViewModel.SelectedIFCMember.IsFlangeABSwapped
                _Hold_IsHorizontalFlangeDown = AppGlobals.ViewModel.SelectedIFCMember.IsHorizontalFlangeDown
            End If

            ' The dialog is started even when no member is selected in the view model. The worker
            ' then receives an empty change set.
            _ApplyProgress.ShowDialog(Me, operation)
        Catch ex As Exception
            If AppGlobals.ViewModel IsNot Nothing Then
                AppGlobals.ViewModel.ShowDependencyMessage("Apply error: " & ex.Message)
            End If

            ' The UI was already locked, so failures here still go through the completion step
            ' before the message is shown.
            OnApplyCompleted()
            MsgBox(ex.Message, vbOKOnly Or vbExclamation,
                    "Apply")
        End Try
    End Sub


    ''' <summary>
    ''' Clears the previous calculation summary and completion status, sets the in-progress flag,
    ''' and disables each input area that exists. Each control is null-checked before use.
    ''' </summary>
    Private Sub LockUiForApply()
        If AppGlobals.ViewModel IsNot Nothing Then
            AppGlobals.ViewModel.MirilioApplyCalculationSummary = ""
            AppGlobals.ViewModel.ShowDependencyMessage("Processing member changes...")
        End If

        _MemberTopologyCompletionStatus = ""
        _IsApplyInProgress = True
        If BtnApply IsNot Nothing Then
            BtnApply.IsEnabled = False
        End If

        If ApplyForSymmetryMembersCheckBox IsNot Nothing Then
            ApplyForSymmetryMembersCheckBox.IsEnabled = False
        End If

        If MemberTopologyPanel IsNot Nothing Then
            MemberTopologyPanel.IsEnabled = False
        End If

        If SingleMemberInputsGrid IsNot Nothing Then
            SingleMemberInputsGrid.IsEnabled = False
        End If

        If MultiMemberInputsPanel IsNot Nothing Then
            MultiMemberInputsPanel.IsEnabled = False
        End If

        If AdditionalDetailsExpander IsNot Nothing Then
            AdditionalDetailsExpander.IsEnabled = False
        End If

        If IFCViewPort IsNot Nothing Then
            IFCViewPort.IsEnabled = False
        End If

        If _ValidationsWindow IsNot Nothing Then
            _ValidationsWindow.IsEnabled = False
        End If

        ' Makes WPF re-evaluate command CanExecute, so command-bound controls reflect the busy
        ' state at once.
        CommandManager.InvalidateRequerySuggested()
    End Sub


    ''' <summary>
    ''' Worker-side half of an apply; its signature fits the progress dialog's DoWork event.
    ''' Branches are checked in this order: settings refresh, close-discard restore, topology plan,
    ''' default arrangement, then plain input changes. Any exception thrown here reaches
    ''' FinishApplyOperation as e.Error.
    ''' </summary>
    Private Sub ApplyInBackground(sender As Object, e As DoWorkEventArgs)
        Dim progressDialog = CType(sender, ProgressDialog)
        Dim operation = TryCast(e.Argument, ApplyOperation)
        If operation Is Nothing OrElse operation.HostWindow Is Nothing Then
            Throw New InvalidOperationException("Invalid apply operation.")
        End If

        ' Wraps the dialog's ReportProgress as an Action, the form the host window's long-running
        ' methods take for progress reporting.
        Dim reportProgress As Action(Of Integer, String, String) = Sub(percent, text, description) progressDialog.ReportProgress(percent, text, description)
        If operation.IsSettingsRefresh Then
            progressDialog.ReportProgress(1, "Refreshing settings workbook...", "Rereading and rewriting the entire .mirilio.xlsx workbook before refreshing settings-driven member data...")
            operation.HostWindow.RebuildWithProgress(reportProgress)
            operation.RequiresFullViewerRefresh = True
        ElseIf operation.IsCloseDiscardRestore Then
            progressDialog.ReportProgress(1, "Restoring original settings workbook...", "Rewriting the original captured settings and downloading a fresh copy...")
            operation.HostWindow.SaveProjectWithProgress(reportProgress)
            progressDialog.ReportProgress(100, "Close discard restore complete.", "Original settings workbook restored.")
            e.Result = operation
            Return
        ElseIf operation.TopologyPlan IsNot Nothing Then
            Dim text As String
            Select Case operation.TopologyPlan.Kind
                Case IFCMemberTopologyOperationKind.Merge
                    text = "Merging selected members..."
                Case IFCMemberTopologyOperationKind.Divide
                    text = "Dividing selected member..."
                Case Else
                    text = "Moving selected main/strut connection..."
            End Select

            progressDialog.ReportProgress(1, "Applying member topology changes...", text)
            operation.TopologyResult = operation.HostWindow.ReplayMemberTopology(operation.TopologyPlan, reportProgress)
            ' A replay that is missing or unsuccessful is turned into an exception, so the
            ' completion handler treats it as a failure. Rollback there is only attempted for a
            ' successful TopologyResult.
            If operation.TopologyResult Is Nothing OrElse Not operation.TopologyResult.Succeeded Then
                Throw New InvalidOperationException(If(operation.TopologyResult?.FailureReason, "Unable to apply member topology change."))
            End If

            operation.RequiresFullViewerRefresh = True
        ElseIf operation.IsDefaultArrangement Then
            progressDialog.ReportProgress(1, "Resetting detailing to default...", "Rereading original settings and rebuilding all member detailing from the workbook baseline...")
            operation.HostWindow.RebuildWithProgress(reportProgress)
            operation.RequiresFullViewerRefresh = True
        Else
            progressDialog.ReportProgress(1, "Applying member input changes...", "Comparing current member settings against the last saved settings...")
            ' Only geometry changes run an incremental calculation. Its result decides whether the
            ' viewer needs a full rebuild or only per-member updates.
            If operation.InputChanges IsNot Nothing AndAlso operation.InputChanges.HasGeometryChanges Then
                Dim incrementalCalculationRequest As New ChangeSnapshot(
                    operation.InputChanges,
                    operation.RequestedCalculationMode)
                operation.IncrementalResult = operation.HostWindow.ApplyChanges(incrementalCalculationRequest, reportProgress)
                If operation.IncrementalResult Is Nothing OrElse Not operation.IncrementalResult.Succeeded Then
                    Throw New InvalidOperationException(If(operation.IncrementalResult?.FallbackReason, "Unable to complete the Mirilio incremental apply operation."))
                End If

                operation.RequiresFullViewerRefresh = operation.IncrementalResult.RequiresFullViewerRefresh
            Else
                progressDialog.ReportProgress(40, "Preparing flange-section member changes...", "Flange size is changing, but the primary member does not include a flange section yet, so no geometry rebuild is required.")
                progressDialog.ReportProgress(95, "Refreshing flange-section member state...", "Loading the prepared settings into the selected member and any grouped members.")
            End If
        End If

        ' Refresh step. After a topology change, isolation toggles are reset through
        ' Dispatcher.Invoke, because this code runs off the UI thread.
        If operation.RequiresFullViewerRefresh Then
            If operation.TopologyPlan IsNot Nothing Then
                Dispatcher.Invoke(New Action(AddressOf ResetIsolationToggles))
            End If

            BuildAllWithProgress(reportProgress)
        ElseIf operation.IncrementalResult IsNot Nothing Then
            UpdateMembersWithProgress(
                operation.IncrementalResult.GeometryChangedMembers,
                operation.IncrementalResult.DisplayChangedMembers.Concat(operation.InputChanges.DisplayChangedMembers),
                reportProgress)
        ElseIf operation.InputChanges IsNot Nothing AndAlso operation.InputChanges.HasDisplayChanges Then
            UpdateMembersWithProgress(Nothing, operation.InputChanges.DisplayChangedMembers, reportProgress)
        Else
            ' Reached when there is no full refresh, no incremental result and no display changes,
            ' so nothing in the viewer is touched.
            progressDialog.ReportProgress(99, "Changes are already saved.", "No member-input or detailing changes detected. Existing member geometry and section data are unchanged.")
        End If

        progressDialog.ReportProgress(100, "Apply complete.", "Selected members released to auto-arrangement.")
        e.Result = operation
    End Sub

    ''' <summary>
    ''' UI-side completion of every apply. Cancellation and worker errors are turned into
    ''' exceptions, so one catch handles all failures. The Finally block always runs
    ''' OnApplyCompleted, whether the apply succeeded or not.
    ''' </summary>
    Private Sub FinishApplyOperation(sender As Object, e As RunWorkerCompletedEventArgs)
        Dim operation = _ActiveApplyOperation
        Dim closeAfterRestore = False
        Try
            If e.Cancelled Then
                Throw New OperationCanceledException("Apply operation was canceled.")
            End If

            If e.Error IsNot Nothing Then
                ' GetBaseException unwraps nested exceptions, so the innermost message is what
                ' gets logged and shown.
                Throw e.Error.GetBaseException()
            End If

            Dim completedOperation = TryCast(e.Result, ApplyOperation)
            If completedOperation IsNot Nothing Then
                operation = completedOperation
            End If

            If operation IsNot Nothing AndAlso operation.IsSettingsRefresh Then
                operation.SettingsWindow?.SetRefreshState(False, "Detailing settings refreshed.")
                If _IFCDetailingRulesWindow IsNot Nothing Then
                    AppGlobals.ViewModel.LoadRuleCatalog()
                End If
            ElseIf operation IsNot Nothing AndAlso operation.IsCloseDiscardRestore Then
                ' The flags allow the next close to go ahead. The close itself waits until after
                ' the Finally block.
                _RequiresCloseDiscardRestore = False
                _AllowCloseAfterDiscardRestore = True
                closeAfterRestore = True
            ElseIf operation IsNot Nothing AndAlso operation.IsDefaultArrangement Then
                operation.HostWindow.ReconcileTowerMembers()
                ClearSelection()
                _MemberTopologyCompletionStatus = "Detailing reset completed."
            ElseIf operation IsNot Nothing AndAlso operation.TopologyPlan IsNot Nothing Then
                ApplyTopologyResult(operation.TopologyPlan, operation.TopologyResult)
                operation.HostWindow.ClearRollbackState(operation.TopologyResult)
            Else
                ' Plain input apply: refresh the host. Then either clear the selection
                ' (multi-selection with hide) or refresh the multi-selection panel.
                RefreshHostWindow()
                If operation IsNot Nothing AndAlso operation.ClearSelectionAfterHide Then
                    ClearSelection()
                ElseIf operation IsNot Nothing AndAlso operation.WasMultiSelection Then
                    UpdateMultiSelectionPanel()
                End If
            End If

            ' The summary is the verification summary when there is one. Otherwise it is a warning
            ' with the fallback reason, or empty. Example: no verification but fallback reason "X"
            ' gives "Incremental Analysis warning: X".
            If AppGlobals.ViewModel IsNot Nothing Then
                Dim fallbackReason = operation?.IncrementalResult?.FallbackReason
                Dim verificationSummary = operation?.IncrementalResult?.Verification?.Summary
                AppGlobals.ViewModel.MirilioApplyCalculationSummary = If(verificationSummary Is Nothing,
                    If(String.IsNullOrWhiteSpace(fallbackReason),
                       "",
                       "Incremental Analysis warning: " & fallbackReason),
                    verificationSummary)
            End If

            If AppGlobals.ViewModel IsNot Nothing Then
                AppGlobals.ViewModel.UpdateDependencyGraph(operation?.IncrementalResult)
            End If
        Catch ex As Exception
            If AppGlobals.ViewModel IsNot Nothing Then
                AppGlobals.ViewModel.MirilioApplyCalculationSummary = ""
            End If

            If AppGlobals.ViewModel IsNot Nothing Then
                AppGlobals.ViewModel.ShowDependencyMessage("Apply error: " & ex.Message)
            End If

            If operation IsNot Nothing AndAlso operation.IsSettingsRefresh Then
                operation.HostWindow.ResetIfcMembers()
                operation.SettingsWindow?.SetRefreshState(False, "Detailing settings refresh error.")
            ElseIf operation IsNot Nothing AndAlso operation.IsDefaultArrangement Then
                RefreshHostAfterApply(operation)
            ElseIf operation?.TopologyResult IsNot Nothing AndAlso operation.TopologyResult.Succeeded Then
                Try
                    If operation.HostWindow.RollBackMemberTopology(operation.TopologyResult) Then
                        RebuildAllModels()
                    End If
                Catch rollbackEx As Exception
                    AppGlobals.LoggerFor("akt").Error(rollbackEx, String.Format("{0} rollback failed: {1}", "Member topology apply", rollbackEx.Message))
                End Try
            End If

            ' For any topology operation, the selection saved when it started is put back. Errors
            ' here are logged rather than shown.
            If operation?.TopologyPlan IsNot Nothing Then
                Try
                    RestoreSelection(operation)
                Catch resetEx As Exception
                    AppGlobals.LoggerFor("akt").Error(resetEx, String.Format("{0} reset failed: {1}", "Member topology apply", resetEx.Message))
                End Try
            End If

            ' Picks a short description from the operation's flags for the log entry. Plain input
            ' applies are described as "apply".
            Dim operationDescription As String = If(
                operation IsNot Nothing AndAlso operation.IsSettingsRefresh, "apply after settings refresh",
                If(operation IsNot Nothing AndAlso operation.IsCloseDiscardRestore, "apply after close discard restore",
                    If(operation IsNot Nothing AndAlso operation.IsDefaultArrangement, "reset to default detailing", "apply")))

            AppGlobals.LoggerFor("akt").Error(ex, String.Format("IFC {0} failed: {2}", operationDescription, "Member topology apply", ex.Message))
            MsgBox(ex.Message, vbOKOnly Or vbExclamation,
                    "Apply")
        Finally
            OnApplyCompleted()
        End Try

        ' BeginInvoke queues Close to run after this handler and its Finally block have finished.
        If closeAfterRestore Then
            Dispatcher.BeginInvoke(New Action(AddressOf Close))
        End If
    End Sub

End Class
End Namespace
