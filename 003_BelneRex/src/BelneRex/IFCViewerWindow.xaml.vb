' Connects the IFC viewer's ribbon commands and keyboard input to its owner MainWindow, and runs
' long apply operations (default arrangement recalculation, close-discard restore) through one
' reused ProgressDialog whose DoWork and RunWorkerCompleted handlers are attached in the
' constructor. Selection is kept as member names in case-insensitive sets, and SelectedMembers
' resolves those names against the view model's highlighted members. Guard flags (BlockHandlers,
' _IsUpdatingContextMenuState, _IsUpdatingIsolationToggleState) stop handlers from reacting while
' the code itself changes UI state. Commands check _IsApplyInProgress and _ApplyProgress.IsBusy so
' nothing starts while an apply is running. Unapplied changes are found by comparing held values
' for a single selection, or checkbox states against the members' common flags for a
' multi-selection.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports HelixToolkit.Wpf.SharpDX
Imports MahApps.Metro.Controls
Imports Ookii.Dialogs.Wpf
Imports AlreTor
Imports MemberTopology
Imports BoltExport

Namespace BelneRex
Partial Public Class IFCViewerWindow
    Inherits Fluent.RibbonWindow

    ' When close restore completed and we want to allow closing without cancel logic


#Region "XRay Mode"
    ''' <summary>
    ''' Materials for the X-ray rendering mode; X-ray mode is on when the window is created.
    ''' </summary>
    Private _XRayMaterial As PhongMaterial
    Private _XRayHighlightMaterial As PhongMaterial
    Private _IsXRayMode As Boolean = True

#Region "Context menu handling"
    ' Tracks whether we've already subscribed to ObservableObject.PropertyChanged for this window.
    Private _IsVmBackmarkModeHandlerAttached As Boolean = False
    ' Guard flag used while we programmatically update the checked state for
    ' context menu / inline controls so handlers do not recursively react.
    Private _IsUpdatingContextMenuState As Boolean = False
    ''' <summary>
    ''' ResetIsolationToggles saves these guard flags and puts them back afterwards, so they may
    ''' already be True when it is called.
    ''' </summary>
    Private _IsSyncingGlobalBackmarkToggle As Boolean = False
    Private _IsUpdatingIsolationToggleState As Boolean = False

    ' Tracks whether ANY isolation is currently active in this view (regardless of member count).
    ' This is used to enable "Unhide all" even when only one member is selected, but nothing is
    ' isolated because all other members are already hidden.
    Private _IsIsolationActive As Boolean = False

#End Region


    ''' <summary>
    ''' Commands check both the flag and IsBusy, because the dialog instance is created once and
    ''' reused for every apply.
    ''' </summary>
    Private _IsApplyInProgress As Boolean = False
    Private ReadOnly _ApplyProgress As New ProgressDialog

#End Region

#Region "Copy vista arrangement"
    ''' <summary>
    ''' Passes the current unapplied-change state to the owner's save. Without an owner MainWindow
    ''' nothing is saved, but the command is still marked handled.
    ''' </summary>
    Private Sub IFCSaveMirilioInputs_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim wnd As MainWindow = TryCast(MyBase.Owner, MainWindow)
        If wnd IsNot Nothing Then
            wnd.SaveMirilioInputs(HasUnappliedChanges(), True)
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Disabled when there is no owner, while an apply runs, or when the owner reports no saveable
    ''' input.
    ''' </summary>
    Private Sub IFCSaveMirilioInputs_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim wnd As MainWindow = TryCast(MyBase.Owner, MainWindow)
        e.CanExecute = wnd IsNot Nothing AndAlso
                       (Not _IsApplyInProgress AndAlso
                        Not _ApplyProgress.IsBusy) AndAlso
                       wnd.HasSaveableInput()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Needs an owner, no running apply and a True result from ApplyAngleProfiles; if any of these
    ''' fails it returns without a prompt.
    ''' </summary>
    Private Sub IFCCalculateDefaultMirilioArrangement_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim wnd As MainWindow = TryCast(MyBase.Owner, MainWindow)
        If wnd Is Nothing OrElse _IsApplyInProgress OrElse _ApplyProgress.IsBusy OrElse Not wnd.ApplyAngleProfiles() Then Return

        ' The scope text is added to the prompt only when the current selection has unapplied
        ' edits; otherwise the empty constant is used.
        Dim selectionScopeText = If(HasUnappliedChanges(),
                                   String.Format(My.Resources.Message_SelectedMembersScopePlural, My.Resources.App_Vistaay, My.Resources.App_Vistaay),
                                   My.Resources.Constant_EmptyString)
        Dim confirmationMessage = String.Format(My.Resources.PromptDetail_RecalculateVistaayArrangement, My.Resources.App_Vistaay, My.Resources.App_Vistaay, selectionScopeText)
        ' The default button is No, and any result other than Yes cancels.
        If MessageBox.Show(Me, confirmationMessage, My.Resources.MainWindow_WindowTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) <> MessageBoxResult.Yes Then
            Return
        End If

        Dim op As ApplyOperation = Nothing
        Try
            op = New ApplyOperation With {.HostWindow = wnd,
                                          .IsDefaultArrangement = True,
                                          .RequiresFullViewerRefresh = True}
            ' The UI is locked and the active operation recorded before validation, so a failed
            ' validation must go through the catch, which calls OnApplyCompleted to undo this.
            LockUiForApply()
            _ActiveApplyOperation = op
            _ApplyProgress.WindowTitle = My.Resources.Message_ProgressTitleRecalculatingVistayArrangement
            ResetIsolationToggles()
            If Not wnd.ValidateAndImportMembers() Then Throw New InvalidOperationException(My.Resources.Message_MirilioInputsUnavailable)
            ' op is passed as the argument that ApplyInBackground receives; completion goes to
            ' FinishApplyOperation.
            _ApplyProgress.ShowDialog(Me, op)
        Catch ex As Exception
            ' op is Nothing only if building the operation itself threw, and in that case there is
            ' nothing to refresh on the host.
            If op IsNot Nothing Then RefreshHostAfterApply(op)
            OnApplyCompleted()
            AppGlobals.LoggerFor(My.Resources.Message_LogCalculateDefaultMirilioArrangement).Error(ex, String.Format(My.Resources.Error_CalculateDefaultMirilioArrangement, My.Resources.App_Vistaay, ex.Message))
            MessageBox.Show(Me, ex.Message, My.Resources.MainWindow_WindowTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            e.Handled = True
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same ApplyAngleProfiles check as the Executed handler, so the command is enabled
    ''' only when it would actually run.
    ''' </summary>
    Private Sub IFCCalculateDefaultMirilioArrangement_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim wnd As MainWindow = TryCast(MyBase.Owner, MainWindow)
        e.CanExecute = wnd IsNot Nothing AndAlso
                        (Not _IsApplyInProgress AndAlso
                         Not _ApplyProgress.IsBusy) AndAlso
                        wnd.ApplyAngleProfiles()
        e.Handled = True
    End Sub

#End Region

    ''' <summary>
    ''' Saves each guard flag first and restores it in Finally instead of setting it False. Example:
    ''' when called while BlockHandlers is already True, it is still True afterwards, so an outer
    ''' caller's guard is kept.
    ''' </summary>
    Private Sub ResetIsolationToggles()
        Dim backmarkHandlerWasBlocked As Boolean = BlockHandlers
        Dim backmarkContextMenuStateUpdateWasBlocked As Boolean = _IsUpdatingContextMenuState
        Dim isolationToggleStateUpdateWasBlocked As Boolean = _IsUpdatingIsolationToggleState

        BlockHandlers = True
        _IsUpdatingContextMenuState = True
        _IsUpdatingIsolationToggleState = True
        Try
            ClearIsolation()

            ' Reset other UI controls directly without triggering their logic
            If SingleIsolateCheckBox IsNot Nothing Then SingleIsolateCheckBox.IsChecked = False
            If MultiIsolateCheckBox IsNot Nothing Then MultiIsolateCheckBox.IsChecked = False
            ClearSelection()
        Finally
            BlockHandlers = backmarkHandlerWasBlocked
            _IsUpdatingContextMenuState = backmarkContextMenuStateUpdateWasBlocked
            _IsUpdatingIsolationToggleState = isolationToggleStateUpdateWasBlocked
        End Try
    End Sub

    ''' <summary>
    ''' For more than one selected member, only the multi checkboxes count. Otherwise exactly one
    ''' member must be selected and the view model must have a selected member; zero selections
    ''' return False.
    ''' </summary>
    Private Function HasUnappliedChanges() As Boolean
        Dim hasChanges As Boolean
        Dim members As List(Of Pat_IFC_Member) = SelectedMembers
        If members.Count > 1 Then
            hasChanges = IsCheckBoxStateChanged(MultiShowBackmarkCheckBox, members, Function(m) m.IsBackmarkEnabled) OrElse
                         IsCheckBoxStateChanged(MultiSwapFlangeCheckBox, members, Function(m) m.IsFlangeABSwapped) OrElse
                         IsCheckBoxStateChanged(MultiHideCheckBox, members, Function(m) m.IsHiddenInViewer)
        Else
            Dim selected As Pat_IFC_Member = AppGlobals.ViewModel?.SelectedIFCMember
            If members.Count <> 1 OrElse selected Is Nothing Then
                hasChanges = False
            Else
                ' Flange direction is compared ordinally, so it is case-sensitive. Offsets are
                ' compared as auto-flag plus value pairs through ValueComparer.
                hasChanges = Not String.Equals(_Hold_FlangeDirection, selected.UI_FlangeDirection, StringComparison.Ordinal) OrElse
                             ValueComparer.IsTextDifferent(_Hold_AngleSection, selected.UI_AngleSection) OrElse
                             ValueComparer.IsDifferent(_Hold_IsAutoStartThicknessOffset, _Hold_StartThicknessOffset, selected.IsAutoStartThicknessOffsetEnabled, selected.UI_StartThicknessOffset) OrElse
                             ValueComparer.IsDifferent(_Hold_IsAutoEndThicknessOffset, _Hold_EndThicknessOffset, selected.IsAutoEndThicknessOffsetEnabled, selected.UI_EndThicknessOffset) OrElse
                             ValueComparer.IsDifferent(_Hold_IsAutoAxisStartOffset, _Hold_AxisStartOffset, selected.IsAutoAxisStartOffsetEnabled, selected.UI_AxisStartOffset) OrElse
                             ValueComparer.IsDifferent(_Hold_IsAutoAxisEndOffset, _Hold_AxisEndOffset, selected.IsAutoAxisEndOffsetEnabled, selected.UI_AxisEndOffset) OrElse
                             _Hold_IsBackmarkEnabled <> selected.IsBackmarkEnabled OrElse
                             _Hold_IsFlangeABSwapped <> selected.IsFlangeABSwapped OrElse
                             _Hold_IsHorizontalFlangeDown <> selected.IsHorizontalFlangeDown
            End If
        End If
        Return hasChanges
    End Function

    ''' <summary>
    ''' A missing checkbox, or one in the indeterminate state (IsChecked with no value), always
    ''' counts as unchanged. A definite value counts as changed when it differs from GetCommonFlag's
    ''' result for the members, including when that result has no value.
    ''' </summary>
    Private Function IsCheckBoxStateChanged(checkBox As CheckBox, members As IEnumerable(Of Pat_IFC_Member), selector As Func(Of Pat_IFC_Member, Boolean)) As Boolean
        Dim isChanged As Boolean
        If checkBox Is Nothing OrElse Not checkBox.IsChecked.HasValue Then
            isChanged = False
        Else
            isChanged = Not Nullable.Equals(checkBox.IsChecked, GetCommonFlag(members, selector))
        End If
        Return isChanged
    End Function

    ''' <summary>
    ''' With no owner MainWindow, the inputs are dropped without any error.
    ''' </summary>
    Private Sub ForwardMemberInputs(members As IEnumerable(Of Pat_IFC_Member), fields As MirilioMemberInputFields)
        Dim wnd As MainWindow = TryCast(MyBase.Owner, MainWindow)
        If wnd IsNot Nothing Then
            wnd.SaveMemberInputs(members, fields)
        End If
    End Sub

    Private Sub RefreshHostWindow()
        Dim wnd As MainWindow = TryCast(MyBase.Owner, MainWindow)
        If wnd IsNot Nothing Then
            wnd.SaveTowerMemberFields()
        End If
    End Sub

    ''' <summary>
    ''' wasHandled is reset before the host is asked. With no owner it returns True (close allowed)
    ''' and wasHandled stays False.
    ''' </summary>
    Private Function ConfirmWithHost(hasPendingChanges As Boolean, ByRef wasHandled As Boolean) As Boolean
        Dim wnd As MainWindow = TryCast(MyBase.Owner, MainWindow)
        wasHandled = False
        Return wnd Is Nothing OrElse wnd.TryCloseMirilioInputsWithFlag(My.Resources.Message_IFCViewerCloseContext, hasPendingChanges, wasHandled)
    End Function

    ''' <summary>
    ''' Does nothing while an apply is running. A missing owner throws into the catch, which calls
    ''' OnApplyCompleted even though the UI was not locked yet.
    ''' </summary>
    Private Sub RunCloseDiscardRestore()
        If Not _IsApplyInProgress AndAlso Not _ApplyProgress.IsBusy Then
            Try
                Dim wnd As MainWindow = TryCast(MyBase.Owner, MainWindow)
                If wnd Is Nothing Then
                    Throw New InvalidOperationException(My.Resources.Message_OwnerWindowUnavailable)
                End If
                Dim op As New ApplyOperation With {.HostWindow = wnd,
                                                   .IsCloseDiscardRestore = True}
                LockUiForApply()
                _ActiveApplyOperation = op
                _ApplyProgress.WindowTitle = My.Resources.Message_ProgressTitleRestoringInputs
                _ApplyProgress.ShowDialog(Me, op)
            Catch ex As Exception
                OnApplyCompleted()
                AppGlobals.LoggerFor(My.Resources.Message_LogCloseDiscardRestore).Error(ex, String.Format(My.Resources.Error_CloseDiscardRestore, My.Resources.App_Vistaay, ex.Message))
                MessageBox.Show(Me, String.Format(My.Resources.ErrorDetail_CloseDiscardRestore, My.Resources.App_Vistaay, My.Resources.App_Vistaay, ex.Message), My.Resources.IFCViewer_ErrorTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns True when there is no owner MainWindow; otherwise closing depends on the owner's
    ''' save result.
    ''' </summary>
    Private Function CanCloseWithHost() As Boolean
        Dim wnd As MainWindow = TryCast(MyBase.Owner, MainWindow)
        Return wnd Is Nothing OrElse wnd.SaveMirilioProject(False)
    End Function

    ''' <summary>
    ''' Name lookups ignore case, so "B1" and "b1" are one entry.
    ''' </summary>
    Private ReadOnly _SelectedMemberNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _IsolatedMemberNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Private _PrimarySelectedMemberName As String = My.Resources.Constant_EmptyString

    ''' <summary>
    ''' Builds a new list on each read. Only highlighted members with a non-blank name found in
    ''' _SelectedMemberNames are included. It is empty when the view model or its member list is
    ''' Nothing.
    ''' </summary>
    Private ReadOnly Property SelectedMembers() As List(Of Pat_IFC_Member)
        Get
            If AppGlobals.ViewModel?.TowerIFCMembers Is Nothing Then Return New List(Of Pat_IFC_Member)
            Return Pat_IFC_Member.HighlightedMembers(AppGlobals.ViewModel.TowerIFCMembers).
                Where(Function(member) member IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(member.Name) AndAlso _SelectedMemberNames.Contains(member.Name)).ToList()
        End Get
    End Property

    ''' <summary>
    ''' Counts stored names, not resolved members, so it can be True while SelectedMembers returns
    ''' fewer than two entries.
    ''' </summary>
    Private ReadOnly Property IsMultiSelectionActive As Boolean
        Get
            Return _SelectedMemberNames.Count > 1
        End Get
    End Property

#Region "Model/View geometry settings"
#End Region

#Region "MIN Max thickness sliders"
#End Region

#Region "Backmark"
    Private ReadOnly BackmarkLineColor As System.Windows.Media.Color = System.Windows.Media.Colors.SteelBlue
#End Region

#Region "Bolt holes"
    ''' <summary>
    ''' 48 segments divide each bolt-hole circle into steps of 360 / 48 = 7.5 degrees.
    ''' </summary>
    Private Const _BoltHoleCircleSegments As Integer = 48
    Private Const _BoltHoleWireThickness As Double = 1
    Private Const _BoltHoleMarkerPlaneOffset As Single = 0.25F
    Private Const _BoltHoleCenterDotDiameter As Single = 2.0F
#End Region

#Region "IFC Viewer Animations"
    ''' <summary>
    ''' Length of the zoom animation to a member, in milliseconds.
    ''' </summary>
    Private Const _MemberZoomDurationMilliseconds As Double = 400.0
#End Region

    ''' <summary>
    ''' True from construction until the end of Window_Loaded, so control handlers fired during
    ''' setup are ignored.
    ''' </summary>
    Private Property BlockHandlers As Boolean = False

#Region "Member Topology Editing"
    Private Const VectorEpsilon As Single = 0.000001F
    ''' <summary>
    ''' The square of VectorEpsilon: (1e-6)^2 = 1e-12. This lets squared lengths be compared without
    ''' taking a square root.
    ''' </summary>
    Private Const VectorEpsilonSquared As Single = 1.0E-12F
    Private _MergeTopologyPlan As OperationPlan
    Private _DivideTopologyPlan As OperationPlan
    Private _MoveConnectionTopologyPlan As OperationPlan
    Private _MoveConnectionSelectionKey As String = My.Resources.Constant_EmptyString
    Private _MemberTopologyCompletionStatus As String = My.Resources.Constant_EmptyString
    Private ReadOnly _ObservedTopologyMembers As New HashSet(Of Pat_IFC_Member)

#End Region

    ''' <summary>
    ''' The progress dialog has no cancel or minimize button, and its handlers are attached only
    ''' here, once per window, because the same dialog is shown again for each apply.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        BlockHandlers = True
        _ApplyProgress.MinimizeBox = False
        _ApplyProgress.ProgressBarStyle = ProgressBarStyle.ProgressBar
        _ApplyProgress.UseCompactPathsForText = False
        _ApplyProgress.WindowTitle = My.Resources.Message_ProgressTitleApplying
        _ApplyProgress.ShowCancelButton = False
        AddHandler _ApplyProgress.DoWork, AddressOf ApplyInBackground
        AddHandler _ApplyProgress.RunWorkerCompleted, AddressOf FinishApplyOperation
    End Sub

    ''' <summary>
    ''' The loading flag and BlockHandlers are cleared in Finally, so a failed load still leaves the
    ''' viewer usable after the error message.
    ''' </summary>
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Try
            BlockHandlers = True
            If AppGlobals.ViewModel IsNot Nothing Then
                AppGlobals.ViewModel.IsIFCViewerLoading = True
            End If
            AppGlobals.ViewModel.SelectedFlangeMesh = Nothing
            AppGlobals.ViewModel.SelectedIFCMember = New Pat_IFC_Member
            AppGlobals.ViewModel.IFCMemberSearchText = My.Resources.Constant_EmptyString
            ' Selection and isolation are reset before materials and models are built, so the
            ' rebuild starts with nothing highlighted.
            _SelectedMemberNames.Clear()
            ClearIsolation()
            _PrimarySelectedMemberName = My.Resources.Constant_EmptyString
            PrepareViewerMaterials()
            ApplyViewSettings()
            UpdateViewerControls()
            ' The flag stops a second PropertyChanged subscription if Loaded fires again.
            If AppGlobals.ViewModel IsNot Nothing AndAlso Not _IsVmBackmarkModeHandlerAttached Then
                AddHandler AppGlobals.ViewModel.PropertyChanged, AddressOf OnViewModelPropertyChanged
                _IsVmBackmarkModeHandlerAttached = True
            End If
            RebuildAllModels()
            RefreshMemberInputs()
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, My.Resources.IFCViewer_LoadErrorTitle)
        Finally
            If AppGlobals.ViewModel IsNot Nothing Then
                AppGlobals.ViewModel.IsIFCViewerLoading = False
            End If
            BlockHandlers = False
        End Try
    End Sub

    ''' <summary>
    ''' Only NumericUpDown senders are handled; any other sender is ignored.
    ''' </summary>
    Private Sub TextBox_SelectAll(sender As Object, e As RoutedEventArgs)
        Dim numericInput As NumericUpDown = TryCast(sender, NumericUpDown)
        If numericInput IsNot Nothing Then
            numericInput.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' While an apply runs, every key is swallowed. Escape restores held values only for a single
    ''' selection, then clears any selection.
    ''' </summary>
    Private Sub Window_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If _IsApplyInProgress Then
            e.Handled = True
            Return
        End If
        If e.Key = Key.Escape Then
            If _SelectedMemberNames.Count = 1 Then
                RestoreHeldValues()
            End If
            If _SelectedMemberNames.Any() Then
                ClearSelection()
            End If
        End If
    End Sub

    Private Sub IFCViewPort_ZoomExtents(sender As Object, e As ExecutedRoutedEventArgs)
        ' Zooms to fit the whole model with a 200 ms animation.
        IFCViewPort.ZoomExtents(200)
    End Sub

    Private Sub IFCValidate_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ValidationsButton_Click(sender, e)
    End Sub

    Private Sub IFCUnhideAll_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        UnhideAllMembers_Click(sender, e)
    End Sub

    Private Sub IFCSearchMember_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ShowSearchedMember()
    End Sub

    Private Sub IFCMirilioSettings_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' The settings dialog is owned by the MainWindow when there is one, otherwise by this
        ' viewer.
        Dim ownerWindow As Window = If(MyBase.Owner IsNot Nothing, MyBase.Owner, Me)
        Dim settingsWindow As New MirilioSettingsWindow With {.DataContext = AppGlobals.ViewModel,
                                                             .Owner = ownerWindow}
        AddHandler settingsWindow.LibrariesSaved, AddressOf OnSettingsApply
        Try
            settingsWindow.ShowDialog()
        Finally
            ' Removing the handler in Finally means the closed dialog keeps no reference to this
            ' window.
            RemoveHandler settingsWindow.LibrariesSaved, AddressOf OnSettingsApply
        End Try
        ' Detailing rules are refreshed only when the rules window is open.
        If _IFCDetailingRulesWindow IsNot Nothing Then
            AppGlobals.ViewModel.RefreshDetailingRules()
        End If
    End Sub

    Private Sub IFCDetailingRules_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ShowDetailingRulesWindow()
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Keeps one rules window per viewer. Rules are prepared on every call, the window is shown
    ''' only when hidden, and Activate brings it to the front.
    ''' </summary>
    Private Sub ShowDetailingRulesWindow()
        If AppGlobals.ViewModel IsNot Nothing Then
            AppGlobals.ViewModel.PrepareDetailingRules()
            If _IFCDetailingRulesWindow Is Nothing Then
                _IFCDetailingRulesWindow = New IFCDetailingRulesWindow With {.Owner = Me,
                                                                             .DataContext = AppGlobals.ViewModel}
                AddHandler _IFCDetailingRulesWindow.Closed, AddressOf OnDetailingRulesWindowClosed
            End If
            If Not _IFCDetailingRulesWindow.IsVisible Then
                _IFCDetailingRulesWindow.Show()
            End If
            _IFCDetailingRulesWindow.Activate()
        End If
    End Sub

    Private Sub OnDetailingRulesWindowClosed(sender As Object, e As EventArgs)
        Dim rulesWindow As IFCDetailingRulesWindow = TryCast(sender, IFCDetailingRulesWindow)
        If rulesWindow IsNot Nothing Then
            RemoveHandler rulesWindow.Closed, AddressOf OnDetailingRulesWindowClosed
        End If
        ' The field is cleared only when it still points to the window that closed, so a late
        ' Closed event from an older instance cannot drop a newer one.
        If ReferenceEquals(_IFCDetailingRulesWindow, rulesWindow) Then
            _IFCDetailingRulesWindow = Nothing
        End If
        If AppGlobals.ViewModel IsNot Nothing Then
            AppGlobals.ViewModel.OnDetailingRulesClosed()
        End If
    End Sub

    Private Sub IFCCloseViewer_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        MyBase.Close()
    End Sub

    Private Sub IFCOpenInputFolder_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim wnd As MainWindow = TryCast(MyBase.Owner, MainWindow)
        ' Passes the owner as the command target, so the ribbon command decides using the main
        ' window's state.
        e.CanExecute = wnd IsNot Nothing AndAlso RibbonCommands.CmdOpenInputFolder.CanExecute(Nothing, wnd)
        e.Handled = True
    End Sub

    Private Sub IFCOpenInputFolder_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim wnd As MainWindow = TryCast(MyBase.Owner, MainWindow)
        If wnd IsNot Nothing Then
            RibbonCommands.CmdOpenInputFolder.Execute(Nothing, wnd)
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Ignored while an apply is running, but still marked handled.
    ''' </summary>
    Private Sub IFCSelectAll_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        If Not _IsApplyInProgress Then
            RefreshSelectedMembers()
        End If
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Every text change updates the view model's search text and then reapplies the filter.
    ''' </summary>
    Private Sub IFCMemberSearchComboBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        Dim searchBox As ComboBox = TryCast(sender, ComboBox)
        If searchBox IsNot Nothing AndAlso AppGlobals.ViewModel IsNot Nothing Then
            AppGlobals.ViewModel.IFCMemberSearchText = searchBox.Text
        End If
        ApplySearchFilter()
    End Sub

    ''' <summary>
    ''' Backspace and Delete are applied by hand and then marked handled, so the editor does not
    ''' also delete a character. Example: "ABC" with the caret at 2 and Backspace gives start 1 and
    ''' "AC" with the caret at 1. A selection is removed whichever key is pressed. If the editor
    ''' does not have keyboard focus, the key passes through.
    ''' </summary>
    Private Sub IFCMemberSearchComboBox_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If e.Key = Key.Back OrElse e.Key = Key.Delete Then
            Dim searchBox As ComboBox = TryCast(sender, ComboBox)
            If searchBox IsNot Nothing Then
                Dim editor As TextBox = FindTextBoxInTemplate(searchBox)
                If editor IsNot Nothing AndAlso editor.IsKeyboardFocusWithin Then
                    Dim searchText As String = If(editor.Text, My.Resources.Constant_EmptyString)
                    Dim selectionStart As Integer = editor.SelectionStart
                    Dim selectionLength As Integer = editor.SelectionLength
                    If selectionLength > 0 Then
                        searchText = searchText.Remove(selectionStart, selectionLength)
                    ElseIf e.Key = Key.Back AndAlso selectionStart > 0 Then
                        selectionStart -= 1
                        searchText = searchText.Remove(selectionStart, 1)
                    ElseIf e.Key = Key.Delete AndAlso selectionStart < searchText.Length Then
                        searchText = searchText.Remove(selectionStart, 1)
                    Else
                        ' Backspace at the start or Delete at the end has nothing to remove; the
                        ' key is swallowed and the filter is not reapplied.
                        e.Handled = True
                        Return
                    End If
                    editor.Text = searchText
                    editor.SelectionStart = selectionStart
                    editor.SelectionLength = 0
                    If AppGlobals.ViewModel IsNot Nothing Then
                        AppGlobals.ViewModel.IFCMemberSearchText = searchText
                    End If
                    ApplySearchFilter()
                    e.Handled = True
                End If
            End If
        End If
    End Sub


End Class
End Namespace
