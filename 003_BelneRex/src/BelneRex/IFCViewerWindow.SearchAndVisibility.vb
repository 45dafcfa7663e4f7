' Drives the IFC viewer's member search, visibility, isolation, selection highlight and topology
' change tracking. Search text held on the view model filters the XAML collection view.
' ShowSearchedMember resolves that text to one member, unhides it, leaves isolation if needed,
' selects it and zooms the camera to its flange model. Visibility combines a member's hidden flag,
' the redundant-member filter and the isolated name set; UpdateAllMembers rebuilds every flange
' and then re-syncs highlight and isolation toggles. The selection name set, primary name,
' isolation set and the _Hold_ snapshot fields are shared state read and written across these
' methods.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media.Media3D
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Shapes
Imports HelixToolkit.Wpf.SharpDX
Imports AlreTor
Imports PatGen
Imports SharpDX
Imports MemberTopology

Namespace BelneRex
Partial Public Class IFCViewerWindow
  Inherits Fluent.RibbonWindow

#Region "Methods - Event Handlers"
  ''' <summary>
  ''' While either the apply flag or the context-menu update flag is raised, the toggle event is
  ''' ignored, so members are not rewritten during those phases.
  ''' </summary>
  Private Sub BackmarkLines_Toggled(sender As Object, e As RoutedEventArgs)
    If (_IsApplyInProgress OrElse _IsUpdatingContextMenuState) Then
      Return
    End If

    ' A null state, such as an indeterminate checkbox, writes nothing to any member.
    Dim checkedState As Boolean? = GetCheckedState(sender)
    If Not checkedState.HasValue Then
      Return
    End If

    Dim targetMembers = GetActiveMembers()
    ' Only a CheckBox sender widens the target set to symmetry partners; any other sender changes
    ' just the active members.
    If TypeOf sender Is CheckBox Then
      targetMembers = GetMembersWithSymmetry(targetMembers)
    End If
    If Not targetMembers.Any() Then
      Return
    End If

    For Each currentMember In targetMembers
      currentMember.IsBackmarkEnabled = checkedState.Value
      UpdateBackmarkModel(currentMember)
    Next

    ' Inputs are forwarded once for the whole batch, after every member's flag and backmark model
    ' have been updated.
    ForwardMemberInputs(targetMembers, MirilioMemberInputFields.BackmarkEnabled)
    ' In single selection the held backmark value is kept equal to the selected member's new
    ' value.
    If Not IsMultiSelectionActive Then
      If AppGlobals.ViewModel?.SelectedIFCMember IsNot Nothing Then _Hold_IsBackmarkEnabled = AppGlobals.ViewModel.SelectedIFCMember.IsBackmarkEnabled
    End If
    If IsMultiSelectionActive Then
      UpdateMultiSelectionPanel()
    End If
    ' Runs last so the global toggle is derived from the already updated members.
    SyncGlobalBackmarkToggle()
  End Sub
  ''' <summary>
  ''' Clears isolation and the hidden flag of every member ReturnVisibles yields, then rebuilds
  ''' once; the redundant-member filter is not touched, so members it hides stay hidden.
  ''' </summary>
  Private Sub UnhideAllMembers_Click(sender As Object, e As RoutedEventArgs)
    If AppGlobals.ViewModel?.TowerIFCMembers Is Nothing Then
      Return
    End If

    Dim targetMembers = Pat_IFC_Member.ReturnVisibles(AppGlobals.ViewModel.TowerIFCMembers)
    ClearIsolation()
    For Each member In targetMembers
      member.IsHiddenInViewer = False
    Next
    ForwardMemberInputs(targetMembers, MirilioMemberInputFields.HiddenInViewer)
    UpdateAllMembers()
  End Sub

#End Region

#Region "Methods - Functions"
  ''' <summary>
  ''' Candidate names come from the same ReturnVisibles set the search resolves against, and the
  ''' current filter is re-applied so existing search text narrows the new list at once.
  ''' </summary>
  Private Sub RebuildSearchNames()
    If AppGlobals.ViewModel Is Nothing Then
      Return
    End If

    Dim searchMembers = Pat_IFC_Member.ReturnVisibles(AppGlobals.ViewModel.TowerIFCMembers)
    Dim searchNames = searchMembers.Select(Function(w) w.Name).ToList()
    ' Populates the view-model-owned combobox candidate list without coupling the model to WPF controls.
    AppGlobals.ViewModel.IFCMemberSearchNames.Reset(searchNames)
    ApplySearchFilter()
  End Sub
  Private Sub ApplySearchFilter()
    ' Re-applies the shared search criteria to the combobox-bound collection view.
    Dim searchText = If(AppGlobals.ViewModel?.IFCMemberSearchText, String.Empty).Trim()
    Dim memberView = GetMemberCollectionView()
    If memberView Is Nothing Then
      Return
    End If

    ' Empty or whitespace-only text removes the filter, so the full candidate list is shown.
    If searchText = String.Empty Then
      memberView.Filter = Nothing
    Else
      memberView.Filter = Function(item As Object) IFCMemberSearchFilterMatches(item, searchText)
    End If
    memberView.Refresh()
    ' The drop-down is only driven while the combobox holds keyboard focus, so a rebuild started
    ' elsewhere does not pop the list open; clearing the text closes it.
    If IFCMemberSearchComboBox IsNot Nothing AndAlso CType(IFCMemberSearchComboBox, UIElement).IsKeyboardFocusWithin Then
      IFCMemberSearchComboBox.IsDropDownOpen = (searchText <> String.Empty)
    End If
  End Sub
  ''' <summary>
  ''' Returns Nothing when the resource is missing or is not a CollectionViewSource, and callers
  ''' then skip filtering.
  ''' </summary>
  Private Function GetMemberCollectionView() As ICollectionView
    ' Resolves the XAML-owned CollectionViewSource used by the viewer search combobox.
    Dim viewSource = TryCast(TryFindResource(SEARCH_ITEMS_SOURCE_KEY), CollectionViewSource)
    Return If(viewSource Is Nothing, Nothing, viewSource.View)
  End Function
#End Region

#Region "Methods - Selection & Visibility"
  Private Sub ShowSearchedMember()
    ' Activates the best name or unique substring match from the current search text in one consistent entry path.
    Dim searchText As String = If(AppGlobals.ViewModel?.IFCMemberSearchText, String.Empty).Trim()
    If (searchText = String.Empty) Then
      MsgBox(CommonUI.ELANG.MIRILIO_UI_Title_IFCMemberSearch_No_SearchText_Dialog, MsgBoxStyle.Information, CommonUI.ELANG.MIRILIO_UI_Global_Information)
      Return
    End If

    Dim visibleMembers = Pat_IFC_Member.ReturnVisibles(AppGlobals.ViewModel?.TowerIFCMembers)
    ' The exact test compares the trimmed name with the trimmed text ignoring case; the partial
    ' test below checks the untrimmed name.
    Dim targetMember = visibleMembers.FirstOrDefault(Function(item As Pat_IFC_Member) String.Equals(item.Name.Trim(), searchText, StringComparison.OrdinalIgnoreCase))
    If targetMember Is Nothing Then
      ' Exact-name dominance prevents similar names like "116B" and "116B-A" from being treated as an ambiguous partial match.
      Dim partialMembers = visibleMembers.Where(Function(item As Pat_IFC_Member) item.Name.IndexOf(searchText, StringComparison.OrdinalIgnoreCase) >= 0).ToList()
      ' Example with members "116B" and "116B-A": text "116b" matches "116B" exactly and never
      ' reaches here; "116" gives two partial matches and the multiple-match dialog; "-A" gives
      ' one partial match and resolves to "116B-A".
      If partialMembers.Count = 1 Then
        targetMember = partialMembers(0)
      ElseIf partialMembers.Count = 0 Then
        MsgBox(String.Format(CommonUI.ELANG.MIRILIO_UI_Title_IFCMemberSearch_No_Match_Dialog, searchText), MsgBoxStyle.Information, CommonUI.ELANG.MIRILIO_UI_Global_Information)
        Return
      Else
        MsgBox(CommonUI.ELANG.MIRILIO_UI_Title_IFCMemberSearch_Multiple_Match_Dialog, MsgBoxStyle.Information, CommonUI.ELANG.MIRILIO_UI_Global_Information)
        Return
      End If
    End If

    ' Writes back the resolved full name, so a partial entry such as "-A" is shown as "116B-A".
    AppGlobals.ViewModel.IFCMemberSearchText = targetMember.Name
    If AppGlobals.ViewModel.HideRedundantsInIFCViewer AndAlso HasMClassText(targetMember) Then
      ' Explicit search is an intentional activation/filter-reset action, so a redundant member must become visible instead of silently showing nothing.
      AppGlobals.ViewModel.HideRedundantsInIFCViewer = False
    End If
    targetMember.IsHiddenInViewer = False
    ForwardMemberInputs(New List(Of Pat_IFC_Member) From {targetMember}, MirilioMemberInputFields.HiddenInViewer)
    ' If isolation is on and the target lies outside the isolated set, isolation is dropped and
    ' every member is rebuilt; otherwise only the target's flange model is rebuilt.
    If (_IsIsolationActive AndAlso Not _IsolatedMemberNames.Contains(targetMember.Name)) Then
      ClearIsolation()
      UpdateAllMembers()
    Else
      UpdateFlangeModels(targetMember, False)
    End If
    ' Selection and toggle sync follow the rebuild, and zooming comes last because ZoomToMember
    ' looks the member up among the flange models now in IFCFlangesGroup.
    SelectSingleMember(targetMember)
    UpdateIsolationToggles()
    ZoomToMember(targetMember)
  End Sub
  Private Sub ZoomToMember(targetMember As Pat_IFC_Member)
    If targetMember Is Nothing OrElse IFCFlangesGroup Is Nothing Then
      Return
    End If

    ' The first flange model whose Tag text equals the member name, ignoring case, is used;
    ' without one the camera is left unchanged.
    Dim flangeModel = IFCFlangesGroup.Children.OfType(Of MeshGeometryModel3D)().FirstOrDefault(Function(w) w.Tag IsNot Nothing AndAlso String.Equals(w.Tag.ToString(), targetMember.Name, StringComparison.OrdinalIgnoreCase))
    If flangeModel Is Nothing Then
      Return
    End If

    Dim bounds = flangeModel.BoundsWithTransform
    Dim minimum = bounds.Minimum
    Dim maximum = bounds.Maximum
    ' Non-finite bounds cannot describe a zoom box, so the camera is left unchanged.
    If Single.IsNaN(minimum.X) OrElse Single.IsNaN(minimum.Y) OrElse Single.IsNaN(minimum.Z) OrElse
       Single.IsNaN(maximum.X) OrElse Single.IsNaN(maximum.Y) OrElse Single.IsNaN(maximum.Z) OrElse
       Single.IsInfinity(minimum.X) OrElse Single.IsInfinity(minimum.Y) OrElse Single.IsInfinity(minimum.Z) OrElse
       Single.IsInfinity(maximum.X) OrElse Single.IsInfinity(maximum.Y) OrElse Single.IsInfinity(maximum.Z) Then
      Return
    End If

    ' Extents are clamped at zero so a reversed minimum and maximum cannot produce a negative box
    ' size.
    Dim sizeX As Double = Math.Max(CDbl(maximum.X - minimum.X), 0.0)
    Dim sizeY As Double = Math.Max(CDbl(maximum.Y - minimum.Y), 0.0)
    Dim sizeZ As Double = Math.Max(CDbl(maximum.Z - minimum.Z), 0.0)
    ' Margin is 15% of the largest extent but at least 1; sizes 2000, 300, 100 give margin 300 and
    ' a box of 2600 by 900 by 700, while sizes 2, 1, 0.5 fall back to margin 1.
    Dim margin As Double = Math.Max(Math.Max(sizeX, Math.Max(sizeY, sizeZ)) * 0.15, 1.0)
    Dim zoomBounds As New Rect3D(minimum.X - margin, minimum.Y - margin, minimum.Z - margin, sizeX + 2.0 * margin, sizeY + 2.0 * margin, sizeZ + 2.0 * margin)
    SetCameraTargetMember(targetMember)
    IFCViewPort.ZoomExtents(zoomBounds, _MemberZoomDurationMilliseconds)
  End Sub
  ''' <summary>
  ''' Sets the single and multi isolate checkboxes from the current selection and isolation set,
  ''' with the guard flag raised while they are written.
  ''' </summary>
  Private Sub UpdateIsolationToggles()
    Dim currentSelected = SelectedMembers
    ' Isolation toggles are synced only while isolation is active. Otherwise they are cleared.
    If Not _IsIsolationActive Then
      _IsUpdatingIsolationToggleState = True
      Try
        If SingleIsolateCheckBox IsNot Nothing Then SingleIsolateCheckBox.IsChecked = False
        If MultiIsolateCheckBox IsNot Nothing Then MultiIsolateCheckBox.IsChecked = False
      Finally
        _IsUpdatingIsolationToggleState = False
      End Try
      Return
    End If

    ' With no selection collection the toggles keep their current values.
    If currentSelected Is Nothing Then
      Return
    End If

    ' Keeping IFC isolation and Tower UI selection tied to the same member set prevents mismatch.
    Dim syncTargets = GetMembersWithSymmetry(currentSelected)
    Dim syncTargetNames = New HashSet(Of String)(syncTargets.Where(Function(w) w IsNot Nothing).Select(Function(w) w.Name), StringComparer.OrdinalIgnoreCase)
    ' True only when the symmetry-expanded selection names equal the isolated set exactly, using
    ' the case-insensitive comparer; selecting A with symmetry partner B matches an isolated set
    ' {A, B} but not {A}, and an empty selection is never synced.
    Dim isSyncedWithCurrentSelected = syncTargetNames.Any() AndAlso syncTargetNames.SetEquals(_IsolatedMemberNames)

    _IsUpdatingIsolationToggleState = True
    Try
      If SingleIsolateCheckBox IsNot Nothing Then
        ' The single toggle can be checked only for exactly one selected member and the multi
        ' toggle only for more than one, so with nothing selected both end up unchecked.
        SingleIsolateCheckBox.IsChecked = If(currentSelected.Count = 1, isSyncedWithCurrentSelected, False)
      End If
      If MultiIsolateCheckBox IsNot Nothing Then
        MultiIsolateCheckBox.IsChecked = If(currentSelected.Count > 1, isSyncedWithCurrentSelected, False)
      End If
    Finally
      _IsUpdatingIsolationToggleState = False
    End Try
  End Sub
  ''' <summary>
  ''' Checks run in order: nameless members, the hidden flag, the redundant filter, and only then
  ''' isolation, so an isolated member that is hidden or redundant still counts as invisible.
  ''' </summary>
  Private Function IsMemberVisible(member As Pat_IFC_Member) As Boolean
    If member Is Nothing OrElse String.IsNullOrWhiteSpace(member.Name) Then
      Return False
    End If

    If member.IsHiddenInViewer Then
      Return False
    End If

    If AppGlobals.ViewModel IsNot Nothing AndAlso AppGlobals.ViewModel.HideRedundantsInIFCViewer AndAlso HasMClassText(member) Then
      Return False
    End If

    If Not _IsIsolationActive Then
      Return True
    End If

    Return _IsolatedMemberNames.Contains(member.Name)
  End Function
  ''' <summary>
  ''' Replaces the isolated set, skipping null and blank names; isolation is active only if at least
  ''' one name was added, so an empty or all-blank input turns isolation off instead of hiding
  ''' everything.
  ''' </summary>
  Private Sub SetIsolatedMembers(members As IEnumerable(Of Pat_IFC_Member))
    _IsolatedMemberNames.Clear()
    If members IsNot Nothing Then
      For Each currentMember In members
        If currentMember Is Nothing OrElse String.IsNullOrWhiteSpace(currentMember.Name) Then
          Continue For
        End If

        _IsolatedMemberNames.Add(currentMember.Name)
      Next
    End If
    _IsIsolationActive = _IsolatedMemberNames.Any()
  End Sub
  ''' <summary>
  ''' Empties the name set and lowers the flag together so IsMemberVisible falls back to showing
  ''' every otherwise visible member.
  ''' </summary>
  Private Sub ClearIsolation()
    _IsolatedMemberNames.Clear()
    _IsIsolationActive = False
  End Sub
  ''' <summary>
  ''' Pruning runs only while redundants are hidden, and before the rebuild, so the highlight and
  ''' inputs do not keep names of members that have just disappeared.
  ''' </summary>
  Private Sub RefreshAllMemberVisuals()
    If AppGlobals.ViewModel IsNot Nothing AndAlso AppGlobals.ViewModel.HideRedundantsInIFCViewer Then
      PruneSelectedMembers()
    End If
    UpdateAllMembers()
  End Sub
  Private Sub PruneSelectedMembers()
    If AppGlobals.ViewModel?.TowerIFCMembers Is Nothing OrElse Not _SelectedMemberNames.Any() Then
      Return
    End If

    Dim enabledMembers = Pat_IFC_Member.ReturnVisibles(AppGlobals.ViewModel.TowerIFCMembers)
    Dim visibleMembers = enabledMembers.Where(Function(w) IsMemberVisible(w)).ToList()
    Dim visibleMemberNames = New HashSet(Of String)(visibleMembers.Select(Function(w) w.Name), StringComparer.OrdinalIgnoreCase)

    ' When the single selected member is about to drop out, the _Hold_ values are written back
    ' onto the view model's selected member before its name is removed.
    If _SelectedMemberNames.Count = 1 Then
      If Not _SelectedMemberNames.All(Function(w) visibleMemberNames.Contains(w)) Then
        RestoreHeldValues()
      End If
    End If

    ' RemoveWhere returns how many names were dropped; zero means the selection is unchanged, so
    ' highlight and inputs are left as they are.
    If _SelectedMemberNames.RemoveWhere(Function(w) Not visibleMemberNames.Contains(w)) = 0 Then
      Return
    End If

    ' A primary that was pruned is replaced by the first remaining selected member in
    ' ReturnVisibles order, or by an empty name if none remains.
    If Not _SelectedMemberNames.Contains(_PrimarySelectedMemberName) Then
      Dim primaryMember = visibleMembers.FirstOrDefault(Function(w) _SelectedMemberNames.Contains(w.Name))
      _PrimarySelectedMemberName = If(primaryMember?.Name, String.Empty)
    End If
    UpdateSelectionHighlight()
    RefreshMemberInputs()
  End Sub
#End Region

#Region "Methods - Selection & Visibility - Highlight & Material"
  ''' <summary>
  ''' Rebuilds every flange model first, then refreshes the multi panel, highlight and isolate
  ''' toggles, which read the rebuilt models and current sets.
  ''' </summary>
  Private Sub UpdateAllMembers()
    If AppGlobals.ViewModel?.TowerIFCMembers IsNot Nothing Then
      Dim enabledMembers = Pat_IFC_Member.ReturnVisibles(AppGlobals.ViewModel.TowerIFCMembers)
      For Each member In enabledMembers
        UpdateFlangeModels(member, False)
      Next

      If IsMultiSelectionActive Then UpdateMultiSelectionPanel()
      UpdateSelectionHighlight()
      UpdateIsolationToggles()
    End If
  End Sub
  ''' <summary>
  ''' Snapshots the member's editable inputs into the _Hold_ fields; RestoreHeldValues later writes
  ''' most of them back to the selected member.
  ''' </summary>
  Private Sub CaptureHeldValues(targetMember As Pat_IFC_Member)
    If targetMember IsNot Nothing Then
      _Hold_FlangeDirection = targetMember.UI_FlangeDirection
      _Hold_AngleSection = targetMember.UI_AngleSection

      _Hold_IsAutoStartThicknessOffset = targetMember.IsAutoStartThicknessOffsetEnabled
      _Hold_IsAutoEndThicknessOffset = targetMember.IsAutoEndThicknessOffsetEnabled
      _Hold_StartThicknessOffset = targetMember.UI_StartThicknessOffset
      _Hold_EndThicknessOffset = targetMember.UI_EndThicknessOffset

      _Hold_IsAutoAxisStartOffset = targetMember.IsAutoAxisStartOffsetEnabled
      _Hold_IsAutoAxisEndOffset = targetMember.IsAutoAxisEndOffsetEnabled
      _Hold_AxisStartOffset = targetMember.UI_AxisStartOffset
      _Hold_AxisEndOffset = targetMember.UI_AxisEndOffset

      _Hold_IsBackmarkEnabled = targetMember.IsBackmarkEnabled

      _Hold_IsFlangeABSwapped = targetMember.IsFlangeABSwapped
      _Hold_IsHorizontalFlangeDown = targetMember.IsHorizontalFlangeDown
    End If
  End Sub
  Private Sub RestoreHeldValues()
    If AppGlobals.ViewModel Is Nothing OrElse AppGlobals.ViewModel.SelectedIFCMember Is Nothing Then
      Return
    End If

    AppGlobals.ViewModel.SelectedIFCMember.UI_FlangeDirection = _Hold_FlangeDirection
    AppGlobals.ViewModel.SelectedIFCMember.UI_AngleSection = _Hold_AngleSection

    AppGlobals.ViewModel.SelectedIFCMember.IsAutoStartThicknessOffsetEnabled = _Hold_IsAutoStartThicknessOffset
    AppGlobals.ViewModel.SelectedIFCMember.IsAutoEndThicknessOffsetEnabled = _Hold_IsAutoEndThicknessOffset
    AppGlobals.ViewModel.SelectedIFCMember.UI_StartThicknessOffset = _Hold_StartThicknessOffset
    AppGlobals.ViewModel.SelectedIFCMember.UI_EndThicknessOffset = _Hold_EndThicknessOffset

    AppGlobals.ViewModel.SelectedIFCMember.IsAutoAxisStartOffsetEnabled = _Hold_IsAutoAxisStartOffset
    AppGlobals.ViewModel.SelectedIFCMember.IsAutoAxisEndOffsetEnabled = _Hold_IsAutoAxisEndOffset
    AppGlobals.ViewModel.SelectedIFCMember.UI_AxisStartOffset = _Hold_AxisStartOffset
    AppGlobals.ViewModel.SelectedIFCMember.UI_AxisEndOffset = _Hold_AxisEndOffset

    AppGlobals.ViewModel.SelectedIFCMember.IsFlangeABSwapped = _Hold_IsFlangeABSwapped
    AppGlobals.ViewModel.SelectedIFCMember.IsHorizontalFlangeDown = _Hold_IsHorizontalFlangeDown
  End Sub
  ''' <summary>
  ''' Every flange gets the selected or unselected material and the current X-ray transparency; the
  ''' reported active mesh is the primary member's flange, else the first selected flange found.
  ''' </summary>
  Private Sub UpdateSelectionHighlight()
    If (IFCFlangesGroup Is Nothing) Then Return

    Dim activeSelectionModel As MeshGeometryModel3D = Nothing
    For Each flange As MeshGeometryModel3D In IFCFlangesGroup.Children.OfType(Of MeshGeometryModel3D)()
      Dim memberName = If(flange.Tag Is Nothing, String.Empty, flange.Tag.ToString())
      Dim isSelected = (Not String.IsNullOrWhiteSpace(memberName)) AndAlso _SelectedMemberNames.Contains(memberName)

      flange.Material = If(isSelected, SelectedMemberMat, UnselectedMemberMat)
      flange.IsTransparent = _IsXRayMode

      If isSelected Then
        ' Example: selection {A, B} with primary B and children ordered A, B takes A first and
        ' then replaces it with B; with no selected flange Nothing is reported.
        If activeSelectionModel Is Nothing OrElse
           String.Equals(memberName, _PrimarySelectedMemberName, StringComparison.OrdinalIgnoreCase) Then
          activeSelectionModel = flange
        End If
      End If
    Next

    AppGlobals.ViewModel.SelectedFlangeMesh = activeSelectionModel
  End Sub
  ''' <summary>
  ''' Tri-state aggregate for the multi-selection checkboxes: True or False when all named members
  ''' agree, Nothing when they differ or no named member is left; flags True, True, False yield
  ''' Nothing.
  ''' </summary>
  Private Function GetCommonFlag(targetMembers As IEnumerable(Of Pat_IFC_Member),
                                 propertyGetter As Func(Of Pat_IFC_Member, Boolean)) As Boolean?
    If targetMembers Is Nothing Then
      Return Nothing
    End If

    Dim memberList = targetMembers.Where(Function(w) w IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(w.Name)).ToList()
    If Not memberList.Any() Then
      Return Nothing
    End If

    Dim commonState = propertyGetter(memberList(0))
    If memberList.All(Function(w) propertyGetter(w) = commonState) Then
      Return commonState
    End If

    Return Nothing
  End Function
  ''' <summary>
  ''' Null-checks each control before writing, so the panel can be refreshed even when some of its
  ''' controls are absent.
  ''' </summary>
  Private Sub UpdateMultiSelectionPanel()
    ' Displays one aggregated checkbox state without coupling the model to WPF controls.
    Dim targetMembers = SelectedMembers
    If MultiSelectionTitleText IsNot Nothing Then
      MultiSelectionTitleText.Text = String.Format(CommonUI.ELANG.MIRILIO_UI_IFCViewerWindow_UI_Multi_Selection_Title, targetMembers.Count)
    End If
    If MultiShowBackmarkCheckBox IsNot Nothing Then
      MultiShowBackmarkCheckBox.IsChecked = GetCommonFlag(targetMembers, Function(w) w.IsBackmarkEnabled)
    End If
    If MultiSwapFlangeCheckBox IsNot Nothing Then
      MultiSwapFlangeCheckBox.IsChecked = GetCommonFlag(targetMembers, Function(w) w.IsFlangeABSwapped)
    End If
    If MultiHideCheckBox IsNot Nothing Then
      MultiHideCheckBox.IsChecked = GetCommonFlag(targetMembers, Function(w) w.IsHiddenInViewer)
    End If
  End Sub
#End Region

#Region "Methods - Observed Member Topology Tracking"
  ''' <summary>
  ''' Both this and the next handler only refresh the topology UI, which reads the checkbox and
  ''' input state itself.
  ''' </summary>
  Private Sub ApplyForSymmetryMembersCheckBox_Changed(sender As Object, e As RoutedEventArgs)
    UpdateMemberTopologyUI()
  End Sub
  Private Sub MultiMemberTopologyInput_Changed(sender As Object, e As RoutedEventArgs)
    UpdateMemberTopologyUI()
  End Sub
  ''' <summary>
  ''' Changes during an apply or while progress is busy are ignored; events raised off the UI thread
  ''' are queued to the dispatcher rather than handled inline.
  ''' </summary>
  Private Sub OnMemberPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
    If _IsApplyInProgress OrElse _ApplyProgress.IsBusy Then Return

    Dim changedMember = TryCast(sender, Pat_IFC_Member)
    If Dispatcher.CheckAccess() Then
      OnSelectedMemberChanged(changedMember)
    Else
      Dispatcher.BeginInvoke(New Action(Sub() OnSelectedMemberChanged(changedMember)))
    End If
  End Sub
  ''' <summary>
  ''' Rule violations are refreshed only while the rules window is visible and only when the changed
  ''' member is, by reference, the view model's selected member.
  ''' </summary>
  Private Sub OnSelectedMemberChanged(changedMember As Pat_IFC_Member)
    UpdateMemberTopologyUI()

    If _IFCDetailingRulesWindow IsNot Nothing AndAlso _IFCDetailingRulesWindow.IsVisible Then
      If ReferenceEquals(AppGlobals.ViewModel?.SelectedIFCMember, changedMember) Then
        AppGlobals.ViewModel.RefreshIFCDetailingRuleViolations()
      End If
    End If
  End Sub
  ''' <summary>
  ''' A Nothing argument counts as an empty set and detaches every observer; HashSet.Add returning
  ''' False keeps an already observed member from being subscribed twice.
  ''' </summary>
  Private Sub UpdateTopologyObservers(targetMembers As IEnumerable(Of Pat_IFC_Member))
    ' Resubscribes only the currently relevant member set.
    Dim currentTargetMembers As New HashSet(Of Pat_IFC_Member)(If(targetMembers, Enumerable.Empty(Of Pat_IFC_Member)()).Where(Function(w) w IsNot Nothing))
    ' The list is materialised before removing from the set, so the set is not modified while it
    ' is being enumerated.
    For Each observedMember In _ObservedTopologyMembers.Where(Function(w) Not currentTargetMembers.Contains(w)).ToList()
      RemoveHandler observedMember.PropertyChanged, AddressOf OnMemberPropertyChanged
      _ObservedTopologyMembers.Remove(observedMember)
    Next

    For Each currentMember In currentTargetMembers
      If _ObservedTopologyMembers.Add(currentMember) Then
        AddHandler currentMember.PropertyChanged, AddressOf OnMemberPropertyChanged
      End If
    Next
  End Sub
  ''' <summary>
  ''' Unsubscribes from a snapshot of the observed set and then empties it, so later
  ''' UpdateTopologyObservers calls start from nothing.
  ''' </summary>
  Private Sub DetachTopologyObservers()
    For Each observedMember In _ObservedTopologyMembers.ToList()
      RemoveHandler observedMember.PropertyChanged, AddressOf OnMemberPropertyChanged
    Next
    _ObservedTopologyMembers.Clear()
  End Sub
#End Region

End Class
End Namespace
