' Keeps the Mirilio input sidecar of a .tgi file in step with the tower members shown in the view
' model, through the shared _mirilioInputSession. LoadMirilioInputs and ResetMirilioInputs fill
' the session; the member-editing methods write to its working document; and every change ends in
' RefreshMirilioDirtyState so the view model flag and command states follow the session.
' SaveMirilioInputs writes a clone of the working document and commits it only after the write
' returns. Save As runs in stages that share the pending fields: TryPrepareSaveAs records source,
' target and the target's load status, CommitPendingSaveAs writes or copies the sidecar,
' ApplySavedFileTitle updates the title, and ClearPendingSaveAs empties the fields.
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports MemberTopology
Imports PatGen
Imports AlreTor
Imports RuleCatalog

Namespace BelneRex
    Partial Public Class MainWindow
        Inherits Fluent.RibbonWindow

        Private Property TowerPanels As List(Of MainViewModel.PanelGrid)

        ''' <summary>
        ''' The incoming sequence is copied with ToList before Clear, so passing the view model's
        ''' own collection still works instead of enumerating an emptied list. A null sequence
        ''' clears the collection, and null entries are dropped, so the collection ends up holding
        ''' only non-null members.
        ''' </summary>
        Private Sub ReplaceTowerMembers(members As IEnumerable(Of Pat_IFC_Member))
            If AppGlobals.ViewModel?.TowerIFCMembers Is Nothing Then Return

            Dim validMembers As List(Of Pat_IFC_Member) = (If(members, Enumerable.Empty(Of Pat_IFC_Member)())).
                Where(Function(m) m IsNot Nothing).ToList()

            AppGlobals.ViewModel.TowerIFCMembers.Clear()
            For Each member In validMembers
                AppGlobals.ViewModel.TowerIFCMembers.Add(member)
            Next
        End Sub

        ''' <summary>
        ''' Invalidates the current context with the given reason, or with a default text when
        ''' reason is Nothing. It then drops the context and all three signatures together, so none
        ''' of them outlives the context they described.
        ''' </summary>
        Private Sub ResetMirilioContext(reason As String)
            If _MirilioIncrementalModelContext IsNot Nothing Then
                _MirilioIncrementalModelContext.Invalidate(If(reason, "Mirilio input data reloaded"))
            End If

            _MirilioIncrementalModelContext = Nothing
            _MirilioIncrementalSettingsSignature = String.Empty
            _MirilioIncrementalTopologySignature = String.Empty
            _MirilioIncrementalProjectionSignature = String.Empty
        End Sub

        ''' <summary>
        ''' True only for a non-blank path with a .tgi extension, compared without case, to a file
        ''' that exists, and only when the view model holds at least one tower member. For example,
        ''' an existing "C:\a\t.TGI" with zero members gives False.
        ''' </summary>
        Friend Function HasSaveableInput() As Boolean
            If String.IsNullOrWhiteSpace(InputFileNameFull) _
                OrElse Not String.Equals(Path.GetExtension(InputFileNameFull), ".tgi", StringComparison.OrdinalIgnoreCase) _
                OrElse Not File.Exists(InputFileNameFull) Then
                Return False
            End If

            Return AppGlobals.ViewModel?.TowerIFCMembers IsNot Nothing AndAlso AppGlobals.ViewModel.TowerIFCMembers.Any()
        End Function

        Friend Function SaveMirilioInputs(allowSaveAs As Boolean,
                                         Optional showSuccessMessage As Boolean = True) As Boolean
            ' This check fails when no .tgi is open or it has no members; the save then stops here
            ' and nothing is written.
            If Not HasSaveableInput() Then
                MessageBox.Show("Open a .tgi file with tower members before saving Mirilio inputs.",
                    "Save Mirilio Inputs",
                    MessageBoxButton.OK,
                    MessageBoxImage.Information)
                Return False
            End If

            Dim replaceFutureTgi = False
            ' When the session reports it cannot save without replacing the existing content, the
            ' user must confirm. The dialog defaults to No, and only Yes continues, with
            ' replaceFutureTgi passed through to SaveDocument.
            If Not _mirilioInputSession.CanSaveWithoutReplacement Then
                If MessageBox.Show("The existing Mirilio input sidecar was written by an unsupported version. Saving replaces its content. Continue?",
                                   "Replace Mirilio Inputs",
                                   MessageBoxButton.YesNo,
                                   MessageBoxImage.Warning,
                                   MessageBoxResult.No) <> MessageBoxResult.Yes Then
                    Return False
                End If
                replaceFutureTgi = True
            End If

            Try
                ' Writes a clone, so the document handed to storage is separate from the one still
                ' being edited. A non-blank returned path means the previous sidecar was backed up
                ' first.
                Dim backupSidecarPath = MirilioModelInputStorage.SaveDocument(
                    InputFileNameFull,
                    _mirilioInputSession.CloneWorkingDocument(),
                    _mirilioInputSession.LoadStatus,
                    replaceFutureTgi)
                ' Committing only after SaveDocument returns means a failed write skips this line
                ' and leaves the session dirty.
                _mirilioInputSession.CommitWorkingDocument()
                RefreshMirilioDirtyState()

                If Not String.IsNullOrWhiteSpace(backupSidecarPath) Then
                    AppGlobals.LoggerFor("TgiBackup").Warning("Previous Mirilio input sidecar backed up to {BackupPath}", backupSidecarPath)
                End If

                ' With allowSaveAs the inputs are still saved and True is returned; only the
                ' message differs.
                If allowSaveAs Then
                    MessageBox.Show("The Mirilio inputs were saved, but Save As is not available for them.",
                                    "Save Mirilio Inputs",
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Warning)
                ElseIf showSuccessMessage Then
                    MessageBox.Show($"Mirilio inputs saved to:{Environment.NewLine}{MirilioModelInputStorage.GetSidecarPath(InputFileNameFull)}",
                                    "Save Mirilio Inputs",
                                    MessageBoxButton.OK,
                                    MessageBoxImage.Information)
                End If
                Return True
            Catch ex As Exception
                AppGlobals.LoggerFor("TgiBackup").Error(ex, "Failed to save Mirilio inputs to {SidecarPath}", MirilioModelInputStorage.GetSidecarPath(InputFileNameFull))
                RefreshMirilioDirtyState()
                MessageBox.Show($"Saving the Mirilio inputs failed.{Environment.NewLine}{Environment.NewLine}{ex.Message}",
                    "Save Mirilio Inputs Failed",
                    MessageBoxButton.OK,
                    MessageBoxImage.Error)
                Return False
            End Try

        End Function

        Friend Sub SaveTowerMemberFields()
            If AppGlobals.ViewModel?.TowerIFCMembers Is Nothing Then Return
            ' Stores the current members as the working variant of the selected tower, along with
            ' a topology node index built now.
            _mirilioInputSession.WriteWorkingVariant(GetSelectedTowerId(), Pat_IFC_Member.ToMemberList(AppGlobals.ViewModel.TowerIFCMembers), BuildTopologyNodeIndex())
            RefreshMirilioDirtyState()
        End Sub

        Friend Sub SaveMemberInputs(members As IEnumerable(Of Pat_IFC_Member), inputFields As MirilioMemberInputFields)
            ' Applies the input fields to the given members under the selected tower id, then
            ' republishes the dirty flag.
            _mirilioInputSession.UpdateMembersFields(GetSelectedTowerId(), members, inputFields)
            RefreshMirilioDirtyState()
        End Sub

        ''' <summary>
        ''' Despite its name this only validates: with no replay base members it returns False, and
        ''' otherwise it returns the session's validation of those members against the view model's
        ''' angle profiles. The view model is not null-checked on this path.
        ''' </summary>
        Friend Function ApplyAngleProfiles() As Boolean
            Dim members = GetReplayBaseMembers().ToList()
            If Not members.Any() Then Return False

            Return _mirilioInputSession.ValidateDraftMembers(GetSelectedTowerId(), members, AppGlobals.ViewModel.AllAngleProfilesList)
        End Function

        Friend Function ValidateAndImportMembers() As Boolean
            If Not ApplyAngleProfiles() Then Return False

            ' Suppression starts only after validation passed. SaveMirilioProject and
            ' SaveProjectWithProgress resume replay through ResumeMemberTopologyReplay.
            Me.BeginMemberTopologySuppression()
            ' The reconcile report only feeds the log. Warnings do not change the result, so the
            ' method returns True whenever validation passed.
            Dim reload = _mirilioInputSession.ReconcileDraftMembers(
                GetSelectedTowerId(),
                AppGlobals.ViewModel.TowerIFCMembers,
                AppGlobals.ViewModel.AllAngleProfilesList,
                AppGlobals.ViewModel.ShowBackmarkLinesByDefault)
            If reload.HasWarnings Then
                AppGlobals.LoggerFor("MirilioIdentity").Warning(
                    "Mirilio identity reload: {DuplicateIdentityCount} duplicate, {InvalidIdentityCount} invalid, {AmbiguousMemberCount} ambiguous, {UnmatchedMemberCount} unmatched, {InvalidDirectionCount} invalid direction, {InvalidProfileCount} invalid profile, {ConflictingProfileCount} conflicting profile",
                    reload.DuplicateIdentityCount,
                    reload.InvalidIdentityCount,
                    reload.AmbiguousMemberCount,
                    reload.UnmatchedMemberCount,
                    reload.InvalidDirectionCount,
                    reload.InvalidProfileCount,
                    reload.ConflictingProfileCount)
            End If
            Return True
        End Function

        Friend Sub ReconcileTowerMembers()
            If AppGlobals.ViewModel?.TowerIFCMembers Is Nothing Then Return
            ' Replaces the session's working members, then clears the topology variant state so
            ' none of it refers to the old member set.
            _mirilioInputSession.ReplaceWorkingMembers(GetSelectedTowerId(), AppGlobals.ViewModel.TowerIFCMembers)
            Me.ClearMemberTopologyVariantState()
            RefreshMirilioDirtyState()
        End Sub

        Friend Function TryCloseMirilioInputs(sourceTgiPath As String,
                                             allowReplaceExisting As Boolean,
                                             Optional saveWorkingMirilioInputs As Boolean = False) As Boolean
            Dim discardCompleted As Boolean
            ' allowDiscardOnSaveAs is False here, so answering No always goes on to
            ' SaveMirilioProject, and the discard flag is ignored.
            Return PromptSaveMirilioInputs(sourceTgiPath, allowReplaceExisting, saveWorkingMirilioInputs, False, discardCompleted)
        End Function

        Friend Function TryCloseMirilioInputsWithFlag(sourceTgiPath As String,
                                                     saveWorkingMirilioInputs As Boolean,
                                                     ByRef discardCompleted As Boolean) As Boolean
            ' Both allowReplaceExisting and allowDiscardOnSaveAs are True here, so answering No
            ' reverts the edits, sets discardCompleted and returns True without replaying.
            Return PromptSaveMirilioInputs(sourceTgiPath, True, saveWorkingMirilioInputs, True, discardCompleted)
        End Function

        Private Function PromptSaveMirilioInputs(sourceTgiPath As String,
                                                allowReplaceExisting As Boolean,
                                                saveWorkingMirilioInputs As Boolean,
                                                allowDiscardOnSaveAs As Boolean,
                                                ByRef discardCompleted As Boolean) As Boolean
            ' Cleared first, so the clean, Cancel and Yes paths all report that no discard
            ' happened.
            discardCompleted = False

            ' A clean session needs no prompt and lets the close continue.
            If Not _mirilioInputSession.IsDirty Then
                Return True
            End If

            Dim saveAsResult = MessageBox.Show($"Save changes to {sourceTgiPath}{Environment.NewLine}{Environment.NewLine}before Save As?",
                "Mirilio Inputs Changed",
                MessageBoxButton.YesNoCancel,
                MessageBoxImage.Question,
                MessageBoxResult.Yes)
            ' Cancel is the only answer that stops the caller's operation.
            If saveAsResult = MessageBoxResult.Cancel Then
                Return False
            End If

            ' Yes saves to the current sidecar without the success message.
            ' saveWorkingMirilioInputs arrives as allowSaveAs, so True shows the "Save As is not
            ' available" warning instead.
            If saveAsResult = MessageBoxResult.Yes Then
                Return SaveMirilioInputs(saveWorkingMirilioInputs, False)
            End If

            ' No discards the edits. Only a caller with both allowDiscardOnSaveAs and
            ' allowReplaceExisting set stops here, which is always the case for
            ' TryCloseMirilioInputsWithFlag. Every other caller replays and revalidates through
            ' SaveMirilioProject, and rebuilds only when allowReplaceExisting is True.
            _mirilioInputSession.RevertToPersisted()
            RefreshMirilioDirtyState()
            If allowReplaceExisting AndAlso allowDiscardOnSaveAs Then
                discardCompleted = True
                Return True
            End If
            Return SaveMirilioProject(allowReplaceExisting)
        End Function

        Private Function ConfirmSaveAsMirilioInputs() As Boolean
            ' A clean session lets Save As continue without any prompt.
            If Not _mirilioInputSession.IsDirty Then Return True

            ' With a saveable .tgi open, Yes saves straight to its sidecar. Without one, Yes only
            ' sets _saveWorkingMirilioInputsOnSaveAs, and CommitPendingSaveAs later writes the
            ' working document to the chosen target.
            If HasSaveableInput() Then
                Return TryCloseMirilioInputs("the current Mirilio inputs", True, False)
            End If

            Dim result = MessageBox.Show($"Save changes to the Mirilio inputs{Environment.NewLine}{Environment.NewLine}before Save As?",
                "Mirilio Inputs Changed",
                MessageBoxButton.YesNoCancel,
                MessageBoxImage.Question,
                MessageBoxResult.Yes)
            If result = MessageBoxResult.Cancel Then Return False
            If result = MessageBoxResult.Yes Then
                _saveWorkingMirilioInputsOnSaveAs = True
                Return True
            End If

            ' No drops the edits back to the persisted document and then replays and validates,
            ' always rebuilding the model.
            _mirilioInputSession.RevertToPersisted()
            RefreshMirilioDirtyState()
            Return SaveMirilioProject(True)
        End Function

        ''' <summary>
        ''' Runs in a fixed order: replay resumes first, then the members are validated with angle
        ''' profiles resolved now, and only then is the model rebuilt, if asked. Any exception from
        ''' these steps, including the replay, is logged and shown as a load failure, and False is
        ''' returned.
        ''' </summary>
        Friend Function SaveMirilioProject(rebuildModel As Boolean) As Boolean
            Try
                Me.ResumeMemberTopologyReplay()
                Me.ValidateTowerMemberInputs(True)
                If rebuildModel Then
                    Me.RebuildTowerModel(Nothing, Nothing)
                End If
                Return True
            Catch ex As Exception
                AppGlobals.LoggerFor("TgiLoad").Error(ex, "Failed to load the tower input file")
                MessageBox.Show($"Loading the input file failed.{Environment.NewLine}{Environment.NewLine}{ex.Message}",
                                "Load Failed",
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)
                Return False
            End Try
        End Function

        Friend Sub SaveProjectWithProgress(seedCurrentMirilioMemberInputsForTest As Action(Of Integer, String, String))
            ' The callback is checked before replay resumes, so a null argument leaves the
            ' topology suppression in place.
            If seedCurrentMirilioMemberInputsForTest Is Nothing Then
                Throw New ArgumentNullException(NameOf(seedCurrentMirilioMemberInputsForTest))
            End If
            ' Same order as SaveMirilioProject, but the rebuild always runs with progress and
            ' exceptions go to the caller.
            Me.ResumeMemberTopologyReplay()
            Me.ValidateTowerMemberInputs(True)
            Me.RebuildWithProgress(seedCurrentMirilioMemberInputsForTest)
        End Sub

        Private Sub LoadMirilioInputs(tgiPath As String)
            ' The sidecar is read before any session state is reset, so an exception here leaves
            ' the previous session untouched.
            Dim sidecarLoad = MirilioModelInputStorage.LoadDocument(tgiPath)

            ResetIncrementalReplayState()
            _mirilioInputSession.ApplyLoadResult(sidecarLoad)
            ' Resetting the flag before the status check means each load can show its warning
            ' once.
            _mirilioLoadWarningShown = False
            RefreshMirilioDirtyState()
            ' Only Malformed and UnsupportedVersion are warned about; other statuses, such as
            ' Missing, load without a message.
            If sidecarLoad.Status = MirilioModelInputLoadStatus.Malformed _
                    OrElse sidecarLoad.Status = MirilioModelInputLoadStatus.UnsupportedVersion Then
                AppGlobals.LoggerFor("MirilioInputs").Warning("Mirilio input sidecar {SidecarPath} could not be used ({Status}): {ErrorMessage}",
                                                             sidecarLoad.SidecarPath,
                                                             sidecarLoad.Status,
                                                             sidecarLoad.ErrorMessage)
                If Not _mirilioLoadWarningShown Then
                    _mirilioLoadWarningShown = True
                    ' Invoke runs synchronously on the UI thread, so the load waits until the
                    ' warning has been shown.
                    System.Windows.Application.Current.Dispatcher.Invoke(Sub() MirilioMessages.ShowLoadWarning(sidecarLoad))
                End If
            End If
        End Sub

        Private Sub ResetMirilioInputs()
            ResetIncrementalReplayState()
            ' An empty document with Missing status and no sidecar path leaves the session with
            ' nothing persisted to compare against.
            _mirilioInputSession.ApplyLoadResult(New LoadResult With {
                .Status = MirilioModelInputLoadStatus.Missing,
                .Document = New MirilioModelInputDocument(),
                .SidecarPath = String.Empty
            })
            _mirilioLoadWarningShown = False
            ' Also drops any pending Save As, so a later commit cannot write to a target chosen
            ' before the reset.
            ClearPendingSaveAs()
            RefreshMirilioDirtyState()
        End Sub

        Private Sub RefreshMemberBackmarks()
            If AppGlobals.ViewModel?.TowerIFCMembers Is Nothing Then Return

            ' Every non-null member takes the view model's default backmark setting, overwriting
            ' per-member choices, before the whole collection is pushed to the session as drafts.
            For Each member In AppGlobals.ViewModel.TowerIFCMembers
                If member IsNot Nothing Then
                    member.IsBackmarkEnabled = AppGlobals.ViewModel.ShowBackmarkLinesByDefault
                End If
            Next

            _mirilioInputSession.SetDraftMembers(GetSelectedTowerId(), AppGlobals.ViewModel.TowerIFCMembers)
        End Sub

        Private Sub CommitTowerMembers()
            If AppGlobals.ViewModel?.TowerIFCMembers Is Nothing Then Return

            ' Applies the draft angle profiles for the selected tower to the current members.
            _mirilioInputSession.ApplyDraftProfiles(GetSelectedTowerId(), AppGlobals.ViewModel.TowerIFCMembers)
        End Sub

        Private Sub ValidateTowerMemberInputs(resolvedNow As Boolean)
            If AppGlobals.ViewModel?.TowerIFCMembers Is Nothing Then Return

            ' With resolvedNow False no angle list is passed, so the session syncs without the
            ' persisted profiles.
            Dim persistedAngles As ObservableCollectionFast(Of AnglesDB) = If(resolvedNow, AppGlobals.ViewModel.AllAngleProfilesList, Nothing)
            Dim reload = _mirilioInputSession.SyncVariantMembers(
                GetSelectedTowerId(),
                AppGlobals.ViewModel.TowerIFCMembers,
                persistedAngles,
                resolvedNow)
            ' Warnings are only logged, under the TgiSession category, and never stop the load.
            If reload.HasWarnings Then
                AppGlobals.LoggerFor("TgiSession").Warning(
                    "Mirilio input reload: {DuplicateIdentityCount} duplicate, {InvalidIdentityCount} invalid, {AmbiguousMemberCount} ambiguous, {UnmatchedMemberCount} unmatched, {InvalidDirectionCount} invalid direction, {InvalidProfileCount} invalid profile, {ConflictingProfileCount} conflicting profile",
                    reload.DuplicateIdentityCount,
                    reload.InvalidIdentityCount,
                    reload.AmbiguousMemberCount,
                    reload.UnmatchedMemberCount,
                    reload.InvalidDirectionCount,
                    reload.InvalidProfileCount,
                    reload.ConflictingProfileCount)
            End If
        End Sub

        Private Function GetSelectedTowerId() As String
            ' Both the no-selection case and the selected ID go through NormalizeText, so every
            ' tower id the session receives is normalized the same way.
            If AppGlobals.ViewModel?.TowCombSelected Is Nothing Then Return MirilioModelInputStorage.NormalizeText(Nothing)

            Return MirilioModelInputStorage.NormalizeText(AppGlobals.ViewModel.TowCombSelected.ID)
        End Function

        Private Sub RefreshMirilioDirtyState()
            ' Calls from other threads re-enter this method through a synchronous Invoke on the
            ' window's dispatcher, so the view model is only touched on the UI thread.
            If Not Dispatcher.CheckAccess() Then
                Dispatcher.Invoke(New Action(AddressOf RefreshMirilioDirtyState))
                Return
            End If

            If AppGlobals.ViewModel IsNot Nothing Then
                AppGlobals.ViewModel.IsMirilioInputsDirty = _mirilioInputSession.IsDirty
            End If
            ' Makes WPF re-query CanExecute, so save commands enable or disable as the dirty flag
            ' changes.
            CommandManager.InvalidateRequerySuggested()
        End Sub

        Private Function TryPrepareSaveAs(sourceTgiPath As String, targetTgiPath As String) As Boolean
            ' A blank target cancels Save As.
            If String.IsNullOrWhiteSpace(targetTgiPath) Then Return False

            ' Saving over the source itself needs no sidecar handling: full paths are compared
            ' without case, so "C:\P\T.tgi" and "c:\p\t.TGI" match and True is returned with
            ' nothing recorded as pending. A blank or "Untitled" source never matches.
            If Not String.IsNullOrWhiteSpace(sourceTgiPath) _
                AndAlso Not String.Equals(sourceTgiPath, "Untitled", StringComparison.OrdinalIgnoreCase) _
                AndAlso String.Equals(Path.GetFullPath(sourceTgiPath), Path.GetFullPath(targetTgiPath), StringComparison.OrdinalIgnoreCase) Then
                Return True
            End If

            Dim targetSidecarPath = MirilioModelInputStorage.GetSidecarPath(targetTgiPath)
            ' The target is loaded even when it has no sidecar, because its status is stored for
            ' the later write.
            Dim targetLoadResult = MirilioModelInputStorage.LoadDocument(targetTgiPath)
            If File.Exists(targetSidecarPath) Then
                Dim targetWarning = If(targetLoadResult.Status = MirilioModelInputLoadStatus.Malformed _
                                            OrElse targetLoadResult.Status = MirilioModelInputLoadStatus.UnsupportedVersion,
                                        $"{Environment.NewLine}{Environment.NewLine}The existing sidecar is malformed or unsupported and can be overwritten.",
                                        String.Empty)
                ' An existing sidecar at the target must be confirmed, defaulting to No; the
                ' malformed or unsupported note is appended only for those two statuses.
                Dim replaceResult = MessageBox.Show($"A Mirilio input sidecar already exists for:{Environment.NewLine}{targetSidecarPath}{targetWarning}{Environment.NewLine}{Environment.NewLine}Replace the existing sidecar data and pair it with another .tgi?",
                                                    "Replace Mirilio Sidecar",
                                                    MessageBoxButton.YesNo,
                                                    MessageBoxImage.Warning,
                                                    MessageBoxResult.No)
                If replaceResult <> MessageBoxResult.Yes Then Return False
            End If

            ' These three fields are read back by CommitPendingSaveAs and ApplySavedFileTitle;
            ' they stay set until ClearPendingSaveAs runs.
            _pendingMirilioSaveAsSourceTgiPath = sourceTgiPath
            _pendingMirilioSaveAsTargetTgiPath = targetTgiPath
            _pendingMirilioSaveAsTargetStatus = targetLoadResult.Status
            Return True
        End Function

        Private Sub CommitPendingSaveAs()
            ' Without a recorded target there is nothing to commit, for example after a same-file
            ' save.
            If String.IsNullOrWhiteSpace(_pendingMirilioSaveAsTargetTgiPath) Then Return

            ' When the user chose to keep edits, the working document goes to the target and is
            ' committed.
            If _saveWorkingMirilioInputsOnSaveAs Then
                MirilioModelInputStorage.SaveDocument(_pendingMirilioSaveAsTargetTgiPath, _mirilioInputSession.CloneWorkingDocument(), _pendingMirilioSaveAsTargetStatus, True)
                _mirilioInputSession.CommitWorkingDocument()
            ElseIf Not (Not String.IsNullOrWhiteSpace(_pendingMirilioSaveAsSourceTgiPath) _
                    AndAlso String.Equals(Path.GetExtension(_pendingMirilioSaveAsSourceTgiPath), ".tgi", StringComparison.OrdinalIgnoreCase) _
                    AndAlso MirilioModelInputStorage.CopyDocument(_pendingMirilioSaveAsSourceTgiPath, _pendingMirilioSaveAsTargetTgiPath, _pendingMirilioSaveAsTargetStatus, True)) Then
                MirilioModelInputStorage.SaveDocument(_pendingMirilioSaveAsTargetTgiPath, _mirilioInputSession.PersistedDocument, _pendingMirilioSaveAsTargetStatus, True)
                _mirilioInputSession.CommitWorkingDocument()
            End If

            ' In every committed case the session now points at the target's sidecar.
            _mirilioInputSession.SetSidecarPath(_pendingMirilioSaveAsTargetTgiPath)
            RefreshMirilioDirtyState()
        End Sub

        Private Sub ApplySavedFileTitle()
            ' Acts only while a Save As is pending.
            If String.IsNullOrWhiteSpace(_pendingMirilioSaveAsTargetTgiPath) Then Return

            InputFileNameFull = _pendingMirilioSaveAsSourceTgiPath
            ' A blank or "Untitled" file name shows "Untitled"; "D:\Jobs\Mast.tgi" gives "Mast",
            ' and MainTitle becomes "BelneRex - Mast", with " [Dev]" added in a dev configuration.
            AppGlobals.ViewModel.Title = If(String.IsNullOrWhiteSpace(InputFileNameFull) OrElse InputFileNameFull = "Untitled",
                "Untitled",
                Path.GetFileNameWithoutExtension(InputFileNameFull))
            AppGlobals.ViewModel.MainTitle = "BelneRex - " & AppGlobals.ViewModel.Title & If(AppGlobals.ViewModel.IsDevConfig, " [Dev]", String.Empty)
            ' Clearing afterwards means the title is applied once for each pending Save As.
            ClearPendingSaveAs()
        End Sub

        ''' <summary>
        ''' Returns all pending Save As state to its empty defaults, with the status set to Missing
        ''' and the keep-edits flag to False.
        ''' </summary>
        Private Sub ClearPendingSaveAs()
            _pendingMirilioSaveAsSourceTgiPath = String.Empty
            _pendingMirilioSaveAsTargetTgiPath = String.Empty
            _pendingMirilioSaveAsTargetStatus = MirilioModelInputLoadStatus.Missing
            _saveWorkingMirilioInputsOnSaveAs = False
        End Sub

    End Class
End Namespace
