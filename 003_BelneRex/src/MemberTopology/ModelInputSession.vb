' Keeps three in-memory copies of per-variant member input data: a persisted copy that mirrors
' what was loaded or last committed, a working copy that edits go into, and a separate draft copy
' built from live members. ApplyLoadResult seeds the persisted and working copies. Edit methods
' rebuild or patch a working variant and then call UpdateDirtyState, which compares it with the
' persisted variant to keep a per-variant dirty set. Sync and reconcile methods run the other way:
' they push stored records onto live AlreTor.Pat_IFC_Member objects and count the outcomes in an
' ImportSummary. Members are matched on a key built from the trimmed panel ID and member number,
' and node inputs are matched on node ID, both compared ordinally without case.
Namespace MemberTopology
Friend NotInheritable Class ModelInputSession
    ''' <summary>
    ''' The stored baseline. ApplyLoadResult and CommitWorkingDocument replace it with a clone, and
    ''' ReconcileMembers and BackfillRecord also write into its variants directly.
    ''' </summary>
    Private _persistedDocument As BelneRex.MirilioModelInputDocument = New BelneRex.MirilioModelInputDocument()
    ''' <summary>
    ''' All edit methods change this copy. UpdateDirtyState compares its variants with the persisted
    ''' ones.
    ''' </summary>
    Private _workingDocument As BelneRex.MirilioModelInputDocument = New BelneRex.MirilioModelInputDocument()
    ''' <summary>
    ''' Holds the variants built by SetDraftMembers. It plays no part in dirty tracking, commit or
    ''' revert, and only ApplyLoadResult resets it.
    ''' </summary>
    Private _draftDocument As BelneRex.MirilioModelInputDocument = New BelneRex.MirilioModelInputDocument()
    ''' <summary>
    ''' Holds the variant keys whose working and persisted variants differ. After UpdateDirtyState,
    ''' _isDirty is true exactly when this set is non-empty. Commit, revert and a new load clear it.
    ''' </summary>
    Private ReadOnly _dirtyVariantKeys As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private _isDirty As Boolean
    ''' <summary>
    ''' Starts as Missing. It changes only in ApplyLoadResult, CommitWorkingDocument and
    ''' SetSidecarPath.
    ''' </summary>
    Private _loadStatus As BelneRex.MirilioModelInputLoadStatus = BelneRex.MirilioModelInputLoadStatus.Missing
    Private _sidecarPath As String
    Private _loadErrorMessage As String

    ''' <summary>
    ''' Returns the field itself, not a clone, so a caller that changes the returned document
    ''' changes the session's baseline.
    ''' </summary>
    Public ReadOnly Property PersistedDocument() As BelneRex.MirilioModelInputDocument
        Get
            Return _persistedDocument
        End Get
    End Property

    ''' <summary>
    ''' Returns the live working document. CloneWorkingDocument is the copying alternative.
    ''' </summary>
    Public ReadOnly Property WorkingDocument() As BelneRex.MirilioModelInputDocument
        Get
            Return _workingDocument
        End Get
    End Property

    Public ReadOnly Property IsDirty() As Boolean
        Get
            Return _isDirty
        End Get
    End Property

    Public ReadOnly Property LoadStatus() As BelneRex.MirilioModelInputLoadStatus
        Get
            Return _loadStatus
        End Get
    End Property

    Public ReadOnly Property SidecarPath() As String
        Get
            Return _sidecarPath
        End Get
    End Property

    Public ReadOnly Property LoadErrorMessage() As String
        Get
            Return _loadErrorMessage
        End Get
    End Property

    ''' <summary>
    ''' False only for the Malformed and UnsupportedVersion statuses. Every other status, Missing
    ''' included, allows saving.
    ''' </summary>
    Public ReadOnly Property CanSaveWithoutReplacement() As Boolean
        Get
            Return _loadStatus <> BelneRex.MirilioModelInputLoadStatus.Malformed AndAlso _loadStatus <> BelneRex.MirilioModelInputLoadStatus.UnsupportedVersion
        End Get
    End Property

    ''' <summary>
    ''' Resets the session to a freshly loaded state. Persisted and working both come from the load
    ''' result's document, and dirty tracking starts empty.
    ''' </summary>
    Public Sub ApplyLoadResult(ByVal loadResult As LoadResult)
        If loadResult Is Nothing Then Throw New ArgumentNullException(Resources2.ResourceStrings.aDB())
        ' Persisted and working each receive their own clone, made by separate calls, rather than
        ' one shared document object.
        _persistedDocument = MirilioModelInputStorage.CloneDocument(loadResult.Document)
        _workingDocument = MirilioModelInputStorage.CloneDocument(loadResult.Document)
        ' Any draft from an earlier load is discarded. The new draft starts with no variants and
        ' with FormatVersion 3.
        _draftDocument = New BelneRex.MirilioModelInputDocument() With {
            .FormatVersion = 3
        }
        _loadStatus = loadResult.Status
        _sidecarPath = loadResult.SidecarPath
        _loadErrorMessage = loadResult.ErrorMessage
        ' Right after a load the working copy equals the persisted one, so no variant is dirty.
        _dirtyVariantKeys.Clear()
        _isDirty = False
    End Sub

    ''' <summary>
    ''' Returns an empty ImportBatch rather than Nothing when the variant is absent or stored as
    ''' Nothing, so callers get a usable batch either way.
    ''' </summary>
    Public Function GetWorkingTopology(ByVal variantName As String) As ImportBatch
        Dim [variant] As BelneRex.MirilioModelInputVariant = Nothing
        If Not _workingDocument.Variants.TryGetValue(NormalizeVariantKey(variantName), [variant]) OrElse [variant] Is Nothing Then Return New ImportBatch()
        Return MirilioModelInputStorage.ToTopologyModel([variant])
    End Function

    ''' <summary>
    ''' Same lookup as GetWorkingTopology, but reads the persisted baseline. Callers can compare the
    ''' two to see unsaved topology changes.
    ''' </summary>
    Public Function GetPersistedTopology(ByVal variantName As String) As ImportBatch
        Dim [variant] As BelneRex.MirilioModelInputVariant = Nothing
        If Not _persistedDocument.Variants.TryGetValue(NormalizeVariantKey(variantName), [variant]) OrElse [variant] Is Nothing Then Return New ImportBatch()
        Return MirilioModelInputStorage.ToTopologyModel([variant])
    End Function

    ''' <summary>
    ''' Builds a node input whose Inputs record is a snapshot of the member's current values. The
    ''' node ID is trimmed, and a blank ID or a missing member throws before anything is built.
    ''' </summary>
    Public Shared Function CreateNodeInput(ByVal nodeID As String, ByVal member As AlreTor.Pat_IFC_Member) As NodeInput
        If String.IsNullOrWhiteSpace(nodeID) Then Throw New ArgumentException(Resources2.ResourceStrings.aDb(), Resources2.ResourceStrings.aDC())
        If member Is Nothing Then Throw New ArgumentNullException(Resources2.ResourceStrings.aDc())
        Return New NodeInput() With {.NodeID = nodeID.Trim(), .Inputs = CreateMemberRecord(member)}
    End Function

    ''' <summary>
    ''' Appends one topology operation to a working variant. It merges the supplied node inputs,
    ''' rebuilds the member records from members, refreshes node inputs that depend on those
    ''' records, validates, and only then stores the result.
    ''' </summary>
    Public Sub AddTopologyOperation(ByVal variantName As String, ByVal operation As TopologyOperation, ByVal nodeInputs As IEnumerable(Of NodeInput), ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member))
        If operation Is Nothing Then Throw New ArgumentNullException(Resources2.ResourceStrings.aDD())
        Dim variantKey As String = NormalizeVariantKey(variantName)

        ' All changes go into the variant returned by CloneVariant and are written back only after
        ' ValidateVariant returns, so a throw from validation leaves the stored working variant
        ' unchanged. GetOrCreateVariant may still have added an empty variant when none existed.
        Dim [variant] As BelneRex.MirilioModelInputVariant = MirilioModelInputStorage.CloneVariant(GetOrCreateVariant(_workingDocument, variantKey))
        ' The operation passes through CloneOperation and goes after any operations the variant
        ' already has.
        [variant].TopologyOperations.Add(MirilioModelInputStorage.CloneOperation(operation))
        MergeNodeInputs([variant], nodeInputs)
        ' The member list is replaced outright, not merged. Members left out of the argument lose
        ' their plain records.
        [variant].Members = CreateMemberRecords(members)
        ' This runs after the member list is rebuilt, so node inputs for result and participant
        ' nodes copy the new member records, not the old ones.
        SyncTopologyNodeInputs([variant])
        MirilioModelInputStorage.ValidateVariant([variant])
        _workingDocument.Variants(variantKey) = [variant]
        UpdateDirtyState(variantKey)
    End Sub

    ''' <summary>
    ''' Replaces a working variant entirely with the given topology and a fresh set of member
    ''' records. Nothing from the previous variant under this key survives.
    ''' </summary>
    Public Sub SetVariantTopology(ByVal variantName As String, ByVal topology As ImportBatch, ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member))
        If topology Is Nothing Then Throw New ArgumentNullException(Resources2.ResourceStrings.aDd())
        Dim variantKey As String = NormalizeVariantKey(variantName)

        Dim [variant] As BelneRex.MirilioModelInputVariant = New BelneRex.MirilioModelInputVariant() With {.Members = CreateMemberRecords(members)}
        ' The variant takes its operation and node-input lists from the batch returned by
        ' CloneTopologyModel, not from the caller's topology object.
        Dim model As ImportBatch = MirilioModelInputStorage.CloneTopologyModel(topology)
        [variant].TopologyOperations = model.Operations
        [variant].TopologyNodeInputs = model.NodeInputs
        SyncTopologyNodeInputs([variant])
        ' If ValidateVariant throws, the previous working variant is still in place, because the
        ' assignment below has not run yet.
        MirilioModelInputStorage.ValidateVariant([variant])
        _workingDocument.Variants(variantKey) = [variant]
        UpdateDirtyState(variantKey)
    End Sub

    ''' <summary>
    ''' Adds plain member records for live members the variant does not yet know, in both the
    ''' working and the persisted documents. It does not call UpdateDirtyState.
    ''' </summary>
    Public Sub ReconcileMembers(ByVal variantName As String, ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member))
        Dim variantKey As String = NormalizeVariantKey(variantName)

        ' GetOrCreateVariant runs on both documents, so afterwards the key exists on both sides,
        ' each with non-null lists.
        Dim [variant] As BelneRex.MirilioModelInputVariant = GetOrCreateVariant(_workingDocument, variantKey)
        Dim persistedVariant As BelneRex.MirilioModelInputVariant = GetOrCreateVariant(_persistedDocument, variantKey)
        Dim workingMemberKeys As HashSet(Of String) = GetMemberKeys([variant].Members)
        Dim persistedMemberKeys As HashSet(Of String) = GetMemberKeys(persistedVariant.Members)
        ' These are member keys of transform sources. A live member with such a key gets no plain
        ' record, because the topology already names it.
        Dim workingTopologyMembers As HashSet(Of String) = GetTopologySourceKeys([variant])
        Dim persistedTopologyMembers As HashSet(Of String) = GetTopologySourceKeys(persistedVariant)

        ' A Nothing list is treated as empty, so the call still creates the variants above.
        If members Is Nothing Then
            members = Enumerable.Empty(Of AlreTor.Pat_IFC_Member)()
        End If

        For Each member As AlreTor.Pat_IFC_Member In members
            If member Is Nothing Then
                Continue For
            End If
            If Not HasMemberIdentity(member.PanelID, member.MemberNum) Then
                Continue For
            End If

            Dim memberKey As String = FormatMemberKey(member.PanelID, member.MemberNum)

            Dim workingMember As BelneRex.MirilioMemberInputRecord = Nothing
            ' The member is added to working only when it is missing from both the member records
            ' and the topology sources. The key set is updated, so a live member listed twice is
            ' added once.
            If Not workingTopologyMembers.Contains(memberKey) AndAlso Not workingMemberKeys.Contains(memberKey) Then
                workingMember = CreateMemberRecord(member)
                [variant].Members.Add(workingMember)
                workingMemberKeys.Add(memberKey)
            End If

            ' The persisted side is checked on its own. When the member is new to both sides, the
            ' same snapshot goes to working and a CloneMemberRecord copy goes to persisted, so the
            ' addition alone does not make the variant differ between them. If working already had
            ' the member, a new snapshot is made from the live member.
            If Not persistedTopologyMembers.Contains(memberKey) AndAlso Not persistedMemberKeys.Contains(memberKey) Then
                If workingMember Is Nothing Then
                    workingMember = CreateMemberRecord(member)
                End If
                persistedVariant.Members.Add(MirilioModelInputStorage.CloneMemberRecord(workingMember))
                persistedMemberKeys.Add(memberKey)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Pushes a working variant's member records onto the matching live members. It optionally
    ''' picks one section profile per design group, reconciles new live members into the documents
    ''' and backfills blank fields. The returned summary counts each outcome.
    ''' </summary>
    Public Function SyncVariantMembers(ByVal variantName As String, ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member), ByVal angles As IEnumerable(Of AlreTor.AnglesDB), ByVal applyProfiles As Boolean) As ImportSummary
        Dim memberList As List(Of AlreTor.Pat_IFC_Member) = If(members, Enumerable.Empty(Of AlreTor.Pat_IFC_Member)()).
            Where(Function(member) member IsNot Nothing).
            ToList()
        Dim variantKey As String = NormalizeVariantKey(variantName)
        Dim result As ImportSummary = New ImportSummary()
        Dim [variant] As BelneRex.MirilioModelInputVariant = Nothing
        ' With no working variant there are no records to apply. The live members are only
        ' reconciled into both documents, and the summary is returned with no counts set.
        If Not _workingDocument.Variants.TryGetValue(variantKey, [variant]) OrElse [variant] Is Nothing Then
            ReconcileMembers(variantKey, memberList)
            Return result
        End If

        ' Indexes live members by key. When a key turns up a second time it is removed and marked
        ' ambiguous, and later copies are skipped, so only keys held by exactly one live member
        ' remain.
        Dim workingMembersByExactKey As Dictionary(Of String, AlreTor.Pat_IFC_Member) = New Dictionary(Of String, AlreTor.Pat_IFC_Member)(StringComparer.OrdinalIgnoreCase)
        Dim ambiguousMemberKeys As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each member As AlreTor.Pat_IFC_Member In memberList
            If Not HasMemberIdentity(member.PanelID, member.MemberNum) Then
                Continue For
            End If

            Dim memberKey As String = FormatMemberKey(member.PanelID, member.MemberNum)
            If ambiguousMemberKeys.Contains(memberKey) Then
                Continue For
            End If

            If workingMembersByExactKey.ContainsKey(memberKey) Then
                workingMembersByExactKey.Remove(memberKey)
                ambiguousMemberKeys.Add(memberKey)
            Else
                workingMembersByExactKey.Add(memberKey, member)
            End If
        Next

        ' Indexes the variant's records by key while counting bad ones. The second record with a
        ' key adds 2 to DuplicateIdentityCount, covering itself and the first record, which is
        ' removed. Each later record with that key adds 1. Example: three records sharing a key
        ' give a count of 3, and none of them is applied.
        Dim variantMembersByKey As Dictionary(Of String, BelneRex.MirilioMemberInputRecord) = New Dictionary(Of String, BelneRex.MirilioMemberInputRecord)(StringComparer.OrdinalIgnoreCase)
        Dim duplicateVariantMemberKeys As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each memberInput As BelneRex.MirilioMemberInputRecord In If([variant].Members, New List(Of BelneRex.MirilioMemberInputRecord)())
            If memberInput Is Nothing OrElse Not HasMemberIdentity(memberInput.PanelID, memberInput.MemberNum) Then
                result.InvalidIdentityCount += 1
                Continue For
            End If

            Dim memberKey As String = FormatMemberKey(memberInput.PanelID, memberInput.MemberNum)
            If duplicateVariantMemberKeys.Contains(memberKey) Then
                result.DuplicateIdentityCount += 1
                Continue For
            End If

            If variantMembersByKey.ContainsKey(memberKey) Then
                variantMembersByKey.Remove(memberKey)
                duplicateVariantMemberKeys.Add(memberKey)
                result.DuplicateIdentityCount += 2
                Continue For
            End If

            variantMembersByKey.Add(memberKey, memberInput)
        Next

        ' lookup stays Nothing when profiles are off. Every use of it below comes after an
        ' applyProfiles check.
        Dim lookup As AngleLookup
        If applyProfiles Then
            lookup = AngleMatcher.CreateLookup(angles)
        Else
            lookup = Nothing
        End If
        ' Records the profile chosen for each design group in this pass. The first member to reach
        ' a group decides it. A later member of that group whose profile differs, according to
        ' AngleMatcher.SameAngle, is counted as a conflict and changes nothing.
        Dim appliedProfiles As Dictionary(Of AlreTor.DesignGroup, AlreTor.AnglesDB) = New Dictionary(Of AlreTor.DesignGroup, AlreTor.AnglesDB)()
        ' Keys of members that appear only as topology results. A record with such a key is not
        ' counted as unmatched when no live member carries it.
        Dim exactVariantMemberKeys As HashSet(Of String) = GetTopologyResultKeys([variant])

        For Each exactKeyEntry As KeyValuePair(Of String, BelneRex.MirilioMemberInputRecord) In variantMembersByKey
            ' The record has a unique key, but two or more live members share that key, so the
            ' method can't tell which one to update.
            If ambiguousMemberKeys.Contains(exactKeyEntry.Key) Then
                result.AmbiguousMemberCount += 1
                Continue For
            End If

            Dim workingMember As AlreTor.Pat_IFC_Member = Nothing
            If Not workingMembersByExactKey.TryGetValue(exactKeyEntry.Key, workingMember) Then
                If Not exactVariantMemberKeys.Contains(exactKeyEntry.Key) Then
                    result.UnmatchedMemberCount += 1
                End If
                Continue For
            End If

            ' Record values are written onto the live member before any profile step, so the
            ' member counts as applied even if its profile is rejected afterwards.
            ApplyRecordToMember(exactKeyEntry.Value, workingMember, result, False)
            result.AppliedMemberCount += 1

            ' A blank section size skips profile handling without being counted as invalid.
            If Not applyProfiles OrElse String.IsNullOrWhiteSpace(exactKeyEntry.Value.SectionSize) Then
                Continue For
            End If

            If workingMember.DesignGroupData Is Nothing Then
                result.InvalidProfileCount += 1
                Continue For
            End If

            ' The profile is looked up from the record's section size and angle type. A miss
            ' counts as an invalid profile and leaves the design group without a chosen profile.
            Dim parsedProfile As AlreTor.AnglesDB = lookup.Find(exactKeyEntry.Value.SectionSize, exactKeyEntry.Value.AngleType)
            If parsedProfile Is Nothing Then
                result.InvalidProfileCount += 1
                Continue For
            End If

            Dim existingProfile As AlreTor.AnglesDB = Nothing
            If appliedProfiles.TryGetValue(workingMember.DesignGroupData, existingProfile) AndAlso Not AngleMatcher.SameAngle(existingProfile, parsedProfile) Then
                result.ConflictingProfileCount += 1
                Continue For
            End If

            appliedProfiles(workingMember.DesignGroupData) = parsedProfile
            result.AppliedProfileCount += 1
        Next

        ' The group-to-profile map is passed to AngleMatcher with all live members, but only after
        ' the loop has finished, so every conflict is settled first.
        If applyProfiles Then
            AngleMatcher.ApplyDesignGroupProfiles(appliedProfiles, memberList)
        End If

        ' Reconciling adds plain records for live members the variant lacks. When profiles are
        ' applied, BackfillMissingFields then fills fields left blank in records present in both
        ' documents, using values from the live members.
        ReconcileMembers(variantKey, memberList)
        If applyProfiles Then
            BackfillMissingFields(variantKey, memberList)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Applies stored node-input records onto live members given by node ID. An entry is used only
    ''' when its member's panel ID and member number match the node's record. Profiles are handled
    ''' as in SyncVariantMembers, but only for the members actually updated.
    ''' </summary>
    Public Function ApplyMemberUpdates(ByVal variantName As String, ByVal membersByNodeID As IDictionary(Of String, AlreTor.Pat_IFC_Member), ByVal angles As IEnumerable(Of AlreTor.AnglesDB), ByVal applyProfiles As Boolean, Optional ByVal useAppliedAutoOffsets As Boolean = False) As ImportSummary
        Dim result As ImportSummary = New ImportSummary()
        ' Returns at once, before the variant lookup. An empty or missing map gives a summary with
        ' no counts set.
        If membersByNodeID Is Nothing OrElse membersByNodeID.Count = 0 Then
            Return result
        End If

        Dim [variant] As BelneRex.MirilioModelInputVariant = Nothing
        ' With no working variant, every entry counts as unmatched, valid or not.
        If Not _workingDocument.Variants.TryGetValue(NormalizeVariantKey(variantName), [variant]) OrElse [variant] Is Nothing Then
            result.UnmatchedMemberCount = membersByNodeID.Count
            Return result
        End If

        Dim inputsByNodeID As Dictionary(Of String, NodeInput) = New Dictionary(Of String, NodeInput)(StringComparer.OrdinalIgnoreCase)
        ' Skips node inputs without an ID or an Inputs record. For a repeated node ID the first
        ' entry is used, and each extra entry adds 1 to DuplicateIdentityCount, not the +2 scheme
        ' used in the member-record loops.
        For Each nodeInput As NodeInput In If([variant].TopologyNodeInputs, New List(Of NodeInput)())
            If nodeInput Is Nothing OrElse String.IsNullOrWhiteSpace(nodeInput.NodeID) OrElse nodeInput.Inputs Is Nothing Then
                Continue For
            End If

            If inputsByNodeID.ContainsKey(nodeInput.NodeID) Then
                result.DuplicateIdentityCount += 1
            Else
                inputsByNodeID.Add(nodeInput.NodeID, nodeInput)
            End If
        Next

        Dim lookup As AngleLookup
        If applyProfiles Then
            lookup = AngleMatcher.CreateLookup(angles)
        Else
            lookup = Nothing
        End If

        Dim appliedProfiles As Dictionary(Of AlreTor.DesignGroup, AlreTor.AnglesDB) = New Dictionary(Of AlreTor.DesignGroup, AlreTor.AnglesDB)()
        Dim appliedMembers As List(Of AlreTor.Pat_IFC_Member) = New List(Of AlreTor.Pat_IFC_Member)()

        For Each pair As KeyValuePair(Of String, AlreTor.Pat_IFC_Member) In membersByNodeID
            ' A blank node ID or a Nothing member counts as an invalid identity, not as unmatched.
            If String.IsNullOrWhiteSpace(pair.Key) OrElse pair.Value Is Nothing Then
                result.InvalidIdentityCount += 1
                Continue For
            End If

            Dim nodeInput As NodeInput = Nothing
            If Not inputsByNodeID.TryGetValue(pair.Key, nodeInput) Then
                result.UnmatchedMemberCount += 1
                Continue For
            End If

            ' The member given for a node must carry the same member key as the node's stored
            ' record. Otherwise it counts as an invalid identity, and that node's inputs are not
            ' written onto a different member.
            If Not HasMemberIdentity(pair.Value.PanelID, pair.Value.MemberNum) OrElse Not String.Equals(FormatMemberKey(pair.Value.PanelID, pair.Value.MemberNum), FormatMemberKey(nodeInput.Inputs.PanelID, nodeInput.Inputs.MemberNum), StringComparison.OrdinalIgnoreCase) Then
                result.InvalidIdentityCount += 1
                Continue For
            End If

            ' useAppliedAutoOffsets is passed through here and nowhere else. See
            ' ApplyRecordToMember for how it changes thickness offsets.
            ApplyRecordToMember(nodeInput.Inputs, pair.Value, result, useAppliedAutoOffsets)
            ' Only members that were actually written are collected for ApplyDesignGroupProfiles
            ' below. SyncVariantMembers passes the whole live list instead.
            appliedMembers.Add(pair.Value)
            result.AppliedMemberCount += 1

            If Not applyProfiles OrElse String.IsNullOrWhiteSpace(nodeInput.Inputs.SectionSize) Then
                Continue For
            End If

            If pair.Value.DesignGroupData Is Nothing Then
                result.InvalidProfileCount += 1
                Continue For
            End If

            Dim parsedProfile As AlreTor.AnglesDB = lookup.Find(nodeInput.Inputs.SectionSize, nodeInput.Inputs.AngleType)
            If parsedProfile Is Nothing Then
                result.InvalidProfileCount += 1
                Continue For
            End If

            Dim existingProfile As AlreTor.AnglesDB = Nothing
            If appliedProfiles.TryGetValue(pair.Value.DesignGroupData, existingProfile) AndAlso Not AngleMatcher.SameAngle(existingProfile, parsedProfile) Then
                result.ConflictingProfileCount += 1
                Continue For
            End If

            appliedProfiles(pair.Value.DesignGroupData) = parsedProfile
            result.AppliedProfileCount += 1
        Next

        If applyProfiles Then
            AngleMatcher.ApplyDesignGroupProfiles(appliedProfiles, appliedMembers)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Replaces the draft variant under this key with snapshot records of the live members. The
    ''' first member with a given key wins. Draft records have no section size or angle type until
    ''' ApplyDraftProfiles fills them.
    ''' </summary>
    Public Sub SetDraftMembers(ByVal variantName As String, ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member))
        Dim variantKey As String = NormalizeVariantKey(variantName)

        Dim [variant] As New BelneRex.MirilioModelInputVariant()
        Dim exactKeys As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each member As AlreTor.Pat_IFC_Member In If(members, Enumerable.Empty(Of AlreTor.Pat_IFC_Member)())
            If member Is Nothing OrElse Not HasMemberIdentity(member.PanelID, member.MemberNum) Then
                Continue For
            End If

            Dim memberKey As String = FormatMemberKey(member.PanelID, member.MemberNum)
            If Not exactKeys.Add(memberKey) Then
                Continue For
            End If

            [variant].Members.Add(CreateDraftRecord(member))
        Next

        _draftDocument.Variants(variantKey) = [variant]
    End Sub

    ''' <summary>
    ''' Fills blank section size and angle type in existing draft records from each live member's
    ''' design group profile. Members without a draft record are skipped, and no record is created.
    ''' </summary>
    Public Sub ApplyDraftProfiles(ByVal variantName As String, ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member))
        Dim variantKey As String = NormalizeVariantKey(variantName)

        Dim [variant] As BelneRex.MirilioModelInputVariant = Nothing
        ' The ?. makes a variant stored as Nothing count as missing, the same as a variant with no
        ' member list.
        If Not _draftDocument.Variants.TryGetValue(variantKey, [variant]) OrElse [variant]?.Members Is Nothing Then
            Return
        End If

        ' IndexRecordsByKey keeps the first record per key, so when a key repeats only that first
        ' record receives a profile.
        Dim existingMembers As Dictionary(Of String, BelneRex.MirilioMemberInputRecord) = IndexRecordsByKey([variant].Members)
        For Each member As AlreTor.Pat_IFC_Member In If(members, Enumerable.Empty(Of AlreTor.Pat_IFC_Member)())
            If member Is Nothing OrElse Not HasMemberIdentity(member.PanelID, member.MemberNum) Then
                Continue For
            End If

            Dim memberInput As BelneRex.MirilioMemberInputRecord = Nothing
            If Not existingMembers.TryGetValue(FormatMemberKey(member.PanelID, member.MemberNum), memberInput) Then
                Continue For
            End If

            ' A member without design group data passes Nothing, and ApplyProfileToRecord then
            ' leaves the record unchanged.
            ApplyProfileToRecord(memberInput, member.DesignGroupData?.TGProfile)
        Next
    End Sub

    ''' <summary>
    ''' Returns True only when every identifiable live member has a unique, complete draft record
    ''' whose profile resolves in the angle lookup and the member has design group data. Any single
    ''' failure returns False at once.
    ''' </summary>
    Public Function ValidateDraftMembers(ByVal variantName As String, ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member), ByVal angles As IEnumerable(Of AlreTor.AnglesDB)) As Boolean
        Dim variantKey As String = NormalizeVariantKey(variantName)
        Dim [variant] As BelneRex.MirilioModelInputVariant = Nothing
        If Not _draftDocument.Variants.TryGetValue(variantKey, [variant]) OrElse [variant]?.Members Is Nothing Then
            Return False
        End If

        Dim existingMembers As Dictionary(Of String, BelneRex.MirilioMemberInputRecord) = Nothing
        ' Indexing is strict here: a draft record that is Nothing, has no identity or repeats a
        ' key fails the whole check.
        If Not TryIndexRecords([variant].Members, existingMembers) Then
            Return False
        End If

        Dim exactKeys As HashSet(Of String) = Nothing
        ' exactKeys receives the ambiguous keys from IndexMembersByKey. Validation fails when no
        ' live member has an identity, or when any live key is shared by two or more members.
        Dim workingMembers As Dictionary(Of String, AlreTor.Pat_IFC_Member) = IndexMembersByKey(members, exactKeys)
        If workingMembers.Count = 0 OrElse exactKeys.Count > 0 Then
            Return False
        End If

        Dim lookup As AngleLookup = AngleMatcher.CreateLookup(angles)
        For Each workingMember As KeyValuePair(Of String, AlreTor.Pat_IFC_Member) In workingMembers
            Dim memberInput As BelneRex.MirilioMemberInputRecord = Nothing
            ' Each live member needs a complete draft record. Draft records with no matching live
            ' member are never checked.
            If Not existingMembers.TryGetValue(workingMember.Key, memberInput) OrElse Not IsCompleteRecord(memberInput) Then
                Return False
            End If

            ' The profile is only checked for existence here. Nothing is applied.
            If workingMember.Value.DesignGroupData Is Nothing OrElse lookup.Find(memberInput.SectionSize, memberInput.AngleType) Is Nothing Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Applies draft records onto live members, always resolving profiles, and forces backmark and
    ''' visibility state. Unlike SyncVariantMembers it writes nothing into the working or persisted
    ''' documents.
    ''' </summary>
    Public Function ReconcileDraftMembers(ByVal variantName As String, ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member), ByVal angles As IEnumerable(Of AlreTor.AnglesDB), ByVal isBackmarkEnabled As Boolean) As ImportSummary
        Dim memberList As List(Of AlreTor.Pat_IFC_Member) = If(members, Enumerable.Empty(Of AlreTor.Pat_IFC_Member)()).
            Where(Function(member) member IsNot Nothing).
            ToList()
        Dim result As ImportSummary = New ImportSummary()
        Dim variantKey As String = NormalizeVariantKey(variantName)
        Dim [variant] As BelneRex.MirilioModelInputVariant = Nothing
        If Not _draftDocument.Variants.TryGetValue(variantKey, [variant]) OrElse [variant]?.Members Is Nothing Then
            ' With no draft, every live member that has an identity counts as unmatched. Members
            ' without one are not counted at all.
            result.UnmatchedMemberCount = memberList.Where(Function(member) HasMemberIdentity(member.PanelID, member.MemberNum)).Count()
            Return result
        End If

        Dim workingExactKeys As HashSet(Of String) = Nothing
        ' workingExactKeys receives the ambiguous live keys. Those keys are absent from
        ' workingMembersByExactKey.
        Dim workingMembersByExactKey As Dictionary(Of String, AlreTor.Pat_IFC_Member) = IndexMembersByKey(memberList, workingExactKeys)
        Dim existingMembersByKey As Dictionary(Of String, BelneRex.MirilioMemberInputRecord) = New Dictionary(Of String, BelneRex.MirilioMemberInputRecord)(StringComparer.OrdinalIgnoreCase)
        Dim duplicateKeys As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        ' Duplicate draft keys are counted with the same +2 then +1 scheme as SyncVariantMembers,
        ' and none of those records is applied.
        For Each memberInput As BelneRex.MirilioMemberInputRecord In [variant].Members
            If memberInput Is Nothing OrElse Not HasMemberIdentity(memberInput.PanelID, memberInput.MemberNum) Then
                result.InvalidIdentityCount += 1
                Continue For
            End If

            Dim exactKey As String = FormatMemberKey(memberInput.PanelID, memberInput.MemberNum)
            If duplicateKeys.Contains(exactKey) Then
                result.DuplicateIdentityCount += 1
                Continue For
            End If

            If existingMembersByKey.ContainsKey(exactKey) Then
                existingMembersByKey.Remove(exactKey)
                duplicateKeys.Add(exactKey)
                result.DuplicateIdentityCount += 2
                Continue For
            End If

            existingMembersByKey.Add(exactKey, memberInput)
        Next

        Dim lookup As AngleLookup = AngleMatcher.CreateLookup(angles)
        Dim appliedProfiles As Dictionary(Of AlreTor.DesignGroup, AlreTor.AnglesDB) = New Dictionary(Of AlreTor.DesignGroup, AlreTor.AnglesDB)()
        Dim matchedExactKeys As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        For Each exactKeyEntry As KeyValuePair(Of String, BelneRex.MirilioMemberInputRecord) In existingMembersByKey
            If workingExactKeys.Contains(exactKeyEntry.Key) Then
                result.AmbiguousMemberCount += 1
                Continue For
            End If

            Dim workingMember As AlreTor.Pat_IFC_Member = Nothing
            If Not workingMembersByExactKey.TryGetValue(exactKeyEntry.Key, workingMember) Then
                ' A draft record with no live member is counted as unmatched. Here no
                ' topology-result exception applies.
                result.UnmatchedMemberCount += 1
                Continue For
            End If

            ' Record values, then the forced draft fields, are written before the profile checks.
            ' The member stays applied even if its profile fails.
            ApplyDraftRecord(exactKeyEntry.Value, workingMember, isBackmarkEnabled, result)
            matchedExactKeys.Add(exactKeyEntry.Key)
            result.AppliedMemberCount += 1

            ' Profiles are required here. A blank section size or a member without a design group
            ' counts as an invalid profile, whereas SyncVariantMembers skips blank sizes without
            ' counting them.
            If String.IsNullOrWhiteSpace(exactKeyEntry.Value.SectionSize) OrElse workingMember.DesignGroupData Is Nothing Then
                result.InvalidProfileCount += 1
                Continue For
            End If

            Dim parsedProfile As AlreTor.AnglesDB = lookup.Find(exactKeyEntry.Value.SectionSize, exactKeyEntry.Value.AngleType)
            If parsedProfile Is Nothing Then
                result.InvalidProfileCount += 1
                Continue For
            End If

            Dim existingProfile As AlreTor.AnglesDB = Nothing
            If appliedProfiles.TryGetValue(workingMember.DesignGroupData, existingProfile) AndAlso Not AngleMatcher.SameAngle(existingProfile, parsedProfile) Then
                result.ConflictingProfileCount += 1
                Continue For
            End If

            appliedProfiles(workingMember.DesignGroupData) = parsedProfile
            result.AppliedProfileCount += 1
        Next

        ' Live members that no draft record reached also count, so UnmatchedMemberCount adds up
        ' both directions. Example: three unique live members and a draft holding two of them plus
        ' one other key give 1 + 1 = 2. Ambiguous live keys were dropped from the index and are
        ' not counted here.
        For Each workingKey As String In workingMembersByExactKey.Keys
            If Not matchedExactKeys.Contains(workingKey) Then
                result.UnmatchedMemberCount += 1
            End If
        Next

        ' Unlike the other two sync paths this call has no condition, so draft profiles are always
        ' handed on, even when the map is empty.
        AngleMatcher.ApplyDesignGroupProfiles(appliedProfiles, memberList)

        Return result
    End Function

    ''' <summary>
    ''' Replaces the working variant with plain member records only. Any topology operations and
    ''' node inputs stored for this key are dropped.
    ''' </summary>
    Public Sub ReplaceWorkingMembers(ByVal variantName As String, ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member))
        Dim variantKey As String = NormalizeVariantKey(variantName)

        Dim [variant] As BelneRex.MirilioModelInputVariant = New BelneRex.MirilioModelInputVariant() With {.Members = CreateMemberRecords(members)}
        _workingDocument.Variants(variantKey) = [variant]
        UpdateDirtyState(variantKey)
    End Sub

    ''' <summary>
    ''' Rebuilds a working variant from the live members while keeping its stored topology. It
    ''' optionally refreshes node inputs from membersByNodeID. It stores the result and updates the
    ''' dirty state only when the content changed.
    ''' </summary>
    Public Sub WriteWorkingVariant(ByVal variantName As String, ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member), Optional ByVal membersByNodeID As IDictionary(Of String, AlreTor.Pat_IFC_Member) = Nothing)
        Dim variantKey As String = NormalizeVariantKey(variantName)

        Dim [variant] As BelneRex.MirilioModelInputVariant = New BelneRex.MirilioModelInputVariant()
        Dim exactKeys As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each member As AlreTor.Pat_IFC_Member In If(members, Enumerable.Empty(Of AlreTor.Pat_IFC_Member)())
            If member Is Nothing OrElse Not HasMemberIdentity(member.PanelID, member.MemberNum) Then
                Continue For
            End If

            Dim exactKey As String = FormatMemberKey(member.PanelID, member.MemberNum)
            If Not exactKeys.Add(exactKey) Then
                Continue For
            End If

            [variant].Members.Add(CreateMemberRecord(member))
        Next

        Dim existingVariant As BelneRex.MirilioModelInputVariant = Nothing
        ' A stored variant whose Members is Nothing is treated as absent, so its topology is not
        ' carried over.
        If _workingDocument.Variants.TryGetValue(variantKey, existingVariant) AndAlso existingVariant?.Members IsNot Nothing Then
            Dim topologyModel As ImportBatch = MirilioModelInputStorage.ToTopologyModel(existingVariant)
            [variant].TopologyOperations = topologyModel.Operations
            [variant].TopologyNodeInputs = topologyModel.NodeInputs

            ' Without topology, stored records whose keys are missing from the live list are
            ' cloned in after the new ones, so writing from a partial member list does not delete
            ' other members' records. Example: live A and B with stored A and C give A and B as
            ' fresh snapshots, then C as the stored copy.
            If Not [variant].TopologyOperations.Any() Then
                For Each existingMember As BelneRex.MirilioMemberInputRecord In existingVariant.Members
                    If existingMember Is Nothing OrElse Not HasMemberIdentity(existingMember.PanelID, existingMember.MemberNum) Then
                        Continue For
                    End If

                    Dim exactKey As String = FormatMemberKey(existingMember.PanelID, existingMember.MemberNum)
                    If exactKeys.Add(exactKey) Then
                        [variant].Members.Add(MirilioModelInputStorage.CloneMemberRecord(existingMember))
                    End If
                Next
            End If
        End If

        ' Node inputs are first set from membersByNodeID. Sync then overwrites result-only and
        ' participant nodes with the variant's member records, so for those nodes the member
        ' records win.
        ApplyNodeMemberInputs([variant], membersByNodeID)
        SyncTopologyNodeInputs([variant])
        ' Validation runs only when topology exists. A variant with plain members alone is stored
        ' without it.
        If [variant].TopologyOperations.Any() Then
            MirilioModelInputStorage.ValidateVariant([variant])
        End If

        Dim existingStoredVariant As BelneRex.MirilioModelInputVariant = Nothing
        ' If the rebuilt variant equals the stored one, the stored object is kept and dirty state
        ' is left as it was, so an unchanged write costs nothing further.
        If _workingDocument.Variants.TryGetValue(variantKey, existingStoredVariant) AndAlso VariantsEqual(existingStoredVariant, [variant]) Then
            Return
        End If

        _workingDocument.Variants(variantKey) = [variant]
        UpdateDirtyState(variantKey)
    End Sub

    ''' <summary>
    ''' Wraps a single member in an array. A Nothing member is filtered out by UpdateMembersFields
    ''' and makes the call a no-op.
    ''' </summary>
    Public Sub UpdateMemberFields(ByVal variantName As String, ByVal member As AlreTor.Pat_IFC_Member, ByVal fields As BelneRex.MirilioMemberInputFields)
        Me.UpdateMembersFields(variantName, New AlreTor.Pat_IFC_Member() {member}, fields)
    End Sub

    ''' <summary>
    ''' Copies only the field groups selected in fields from live members into their working
    ''' records, creating bare records for members that have none. Afterwards node inputs and dirty
    ''' state are refreshed.
    ''' </summary>
    Public Sub UpdateMembersFields(ByVal variantName As String, ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member), ByVal fields As BelneRex.MirilioMemberInputFields)
        ' With no fields selected the method returns before touching the document, so no variant
        ' is created.
        If fields = BelneRex.MirilioMemberInputFields.None Then
            Return
        End If

        Dim memberList As List(Of AlreTor.Pat_IFC_Member) = If(members, Enumerable.Empty(Of AlreTor.Pat_IFC_Member)()).
            Where(Function(member) member IsNot Nothing AndAlso HasMemberIdentity(member.PanelID, member.MemberNum)).
            ToList()
        If Not memberList.Any() Then
            Return
        End If

        ' GetOrCreateVariant can add an empty variant to the working document, and
        ' UpdateDirtyState below then marks that key dirty.
        Dim variantKey As String = NormalizeVariantKey(variantName)
        Dim [variant] As BelneRex.MirilioModelInputVariant = GetOrCreateVariant(_workingDocument, variantKey)
        Dim membersByKey As Dictionary(Of String, BelneRex.MirilioMemberInputRecord) = IndexRecordsByKey([variant].Members)
        For Each member As AlreTor.Pat_IFC_Member In memberList
            Dim memberKey As String = FormatMemberKey(member.PanelID, member.MemberNum)
            Dim memberInput As BelneRex.MirilioMemberInputRecord = Nothing
            If Not membersByKey.TryGetValue(memberKey, memberInput) Then
                ' A live member without a record gets a new one holding only its identity.
                ' CopyFields then sets just the selected groups and leaves the rest unset.
                memberInput = New BelneRex.MirilioMemberInputRecord() With {
                    .PanelID = member.PanelID,
                    .MemberNum = member.MemberNum
                }
                [variant].Members.Add(memberInput)
                membersByKey.Add(memberKey, memberInput)
            End If

            CopyFields(member, memberInput, fields)
        Next

        ' Sync after copying, so result and participant node inputs see the updated member
        ' records. Validation runs only when the variant has topology operations.
        SyncTopologyNodeInputs([variant])
        If [variant].TopologyOperations.Any() Then
            MirilioModelInputStorage.ValidateVariant([variant])
        End If
        UpdateDirtyState(variantKey)
    End Sub

    ''' <summary>
    ''' Throws away all working edits by cloning the baseline again. The draft document, load
    ''' status, error message and sidecar path are left as they are.
    ''' </summary>
    Public Sub RevertToPersisted()
        _workingDocument = MirilioModelInputStorage.CloneDocument(_persistedDocument)
        _dirtyVariantKeys.Clear()
        _isDirty = False
    End Sub

    ''' <summary>
    ''' Makes the working copy the new baseline. The status becomes Loaded, which lets
    ''' CanSaveWithoutReplacement return True again after a Malformed or UnsupportedVersion load.
    ''' This method does no file I/O.
    ''' </summary>
    Public Sub CommitWorkingDocument()
        _persistedDocument = MirilioModelInputStorage.CloneDocument(_workingDocument)
        _loadStatus = BelneRex.MirilioModelInputLoadStatus.Loaded
        _loadErrorMessage = Nothing
        _dirtyVariantKeys.Clear()
        _isDirty = False
    End Sub

    ''' <summary>
    ''' Status rules: with no file at the path the status becomes Missing. With a file and status
    ''' Missing it becomes Loaded. With a file and status Malformed or UnsupportedVersion that
    ''' status stays, and so does the error message. In every other case the message is cleared.
    ''' </summary>
    Public Sub SetSidecarPath(ByVal modelPath As String)
        _sidecarPath = MirilioModelInputStorage.GetSidecarPath(modelPath)
        If System.IO.File.Exists(_sidecarPath) AndAlso _loadStatus = BelneRex.MirilioModelInputLoadStatus.Missing Then
            _loadStatus = BelneRex.MirilioModelInputLoadStatus.Loaded
        End If
        If Not System.IO.File.Exists(_sidecarPath) Then
            _loadStatus = BelneRex.MirilioModelInputLoadStatus.Missing
        End If
        If CanSaveWithoutReplacement Then
            _loadErrorMessage = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Unlike WorkingDocument, this returns a clone, so the caller can change it without affecting
    ''' the session.
    ''' </summary>
    Public Function CloneWorkingDocument() As BelneRex.MirilioModelInputDocument
        Return MirilioModelInputStorage.CloneDocument(_workingDocument)
    End Function

    ''' <summary>
    ''' Trims names, so " A " and "A" address the same variant. Every blank or Nothing name maps to
    ''' a single default key taken from the resources.
    ''' </summary>
    Private Shared Function NormalizeVariantKey(ByVal variantName As String) As String
        If Not String.IsNullOrWhiteSpace(variantName) Then
            Return variantName.Trim()
        End If

        Return Resources2.ResourceStrings.aCz()
    End Function

    ''' <summary>
    ''' Guarantees a stored variant with non-null Members, TopologyOperations and
    ''' TopologyNodeInputs, and creates and stores it when it is absent or Nothing. The returned
    ''' object is the stored one, so callers edit the document in place.
    ''' </summary>
    Private Shared Function GetOrCreateVariant(ByVal document As BelneRex.MirilioModelInputDocument, ByVal variantKey As String) As BelneRex.MirilioModelInputVariant
        ' A missing Variants dictionary is created with an ordinal, case-insensitive comparer.
        ' Other methods read document.Variants directly without this check.
        If document.Variants Is Nothing Then
            document.Variants = New Dictionary(Of String, BelneRex.MirilioModelInputVariant)(StringComparer.OrdinalIgnoreCase)
        End If

        Dim [variant] As BelneRex.MirilioModelInputVariant = Nothing
        If Not document.Variants.TryGetValue(variantKey, [variant]) OrElse [variant] Is Nothing Then
            [variant] = New BelneRex.MirilioModelInputVariant()
            document.Variants(variantKey) = [variant]
        End If

        If [variant].Members Is Nothing Then
            [variant].Members = New List(Of BelneRex.MirilioMemberInputRecord)()
        End If
        If [variant].TopologyOperations Is Nothing Then
            [variant].TopologyOperations = New List(Of TopologyOperation)()
        End If
        If [variant].TopologyNodeInputs Is Nothing Then
            [variant].TopologyNodeInputs = New List(Of NodeInput)()
        End If

        Return [variant]
    End Function

    ''' <summary>
    ''' Snapshots each identifiable live member into a record. When two members share a key only the
    ''' first is kept, so the result never holds duplicate keys.
    ''' </summary>
    Private Shared Function CreateMemberRecords(ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member)) As List(Of BelneRex.MirilioMemberInputRecord)
        Dim result As List(Of BelneRex.MirilioMemberInputRecord) = New List(Of BelneRex.MirilioMemberInputRecord)()
        Dim exactKeys As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each member As AlreTor.Pat_IFC_Member In AlreTor.Pat_IFC_Member.ToMemberList(members)
            If member Is Nothing OrElse Not HasMemberIdentity(member.PanelID, member.MemberNum) Then
                Continue For
            End If

            Dim exactKey As String = FormatMemberKey(member.PanelID, member.MemberNum)
            If Not exactKeys.Add(exactKey) Then
                Continue For
            End If

            result.Add(CreateMemberRecord(member))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Merges incoming node inputs into target by node ID. A match replaces the existing entry at
    ''' the same position, and anything else is appended. Each incoming input passes through
    ''' CloneNodeInput before it is stored.
    ''' </summary>
    Private Shared Sub MergeNodeInputs(ByVal target As BelneRex.MirilioModelInputVariant, ByVal inputs As IEnumerable(Of NodeInput))
        If target.TopologyNodeInputs Is Nothing Then
            target.TopologyNodeInputs = New List(Of NodeInput)()
        End If

        Dim indexByNodeID As Dictionary(Of String, Integer) = New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        ' Only the first existing entry for each ID is indexed. Later existing duplicates are
        ' never replaced.
        For i As Integer = 0 To target.TopologyNodeInputs.Count - 1
            Dim existingInput As NodeInput = target.TopologyNodeInputs(i)
            If existingInput Is Nothing OrElse String.IsNullOrWhiteSpace(existingInput.NodeID) OrElse indexByNodeID.ContainsKey(existingInput.NodeID) Then
                Continue For
            End If

            indexByNodeID.Add(existingInput.NodeID, i)
        Next

        For Each input As NodeInput In If(inputs, Enumerable.Empty(Of NodeInput)())
            If input Is Nothing Then
                Continue For
            End If

            Dim normalizedInput As NodeInput = MirilioModelInputStorage.CloneNodeInput(input)
            Dim existingIndex As Integer
            If Not String.IsNullOrWhiteSpace(normalizedInput.NodeID) AndAlso indexByNodeID.TryGetValue(normalizedInput.NodeID, existingIndex) Then
                target.TopologyNodeInputs(existingIndex) = normalizedInput
                Continue For
            End If

            target.TopologyNodeInputs.Add(normalizedInput)
            ' The index is updated after each append, so a second incoming input with the same ID
            ' replaces the first incoming one instead of being appended again. Example: incoming
            ' X, X leaves one X, the second. Inputs without an ID are always appended.
            If Not String.IsNullOrWhiteSpace(normalizedInput.NodeID) Then
                indexByNodeID(normalizedInput.NodeID) = target.TopologyNodeInputs.Count - 1
            End If
        Next
    End Sub

    ''' <summary>
    ''' Replaces each matching node input's Inputs with a fresh snapshot of the given member. Blank
    ''' or unknown node IDs and Nothing members are skipped, and when a node ID repeats only its
    ''' first node input is updated.
    ''' </summary>
    Private Shared Sub ApplyNodeMemberInputs(ByVal target As BelneRex.MirilioModelInputVariant, ByVal membersByNodeID As IDictionary(Of String, AlreTor.Pat_IFC_Member))
        If target Is Nothing OrElse membersByNodeID Is Nothing OrElse membersByNodeID.Count = 0 Then
            Return
        End If

        Dim topologyNodeInputs As List(Of NodeInput) = If(target.TopologyNodeInputs, New List(Of NodeInput)())
        Dim inputsByNodeID As Dictionary(Of String, NodeInput) = topologyNodeInputs.
            Where(Function(input) input IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(input.NodeID)).
            GroupBy(Function(input) input.NodeID, StringComparer.OrdinalIgnoreCase).
            ToDictionary(Function(group) group.Key, Function(group) group.First(), StringComparer.OrdinalIgnoreCase)

        For Each pair As KeyValuePair(Of String, AlreTor.Pat_IFC_Member) In membersByNodeID
            Dim nodeInput As NodeInput = Nothing
            If String.IsNullOrWhiteSpace(pair.Key) OrElse pair.Value Is Nothing OrElse Not inputsByNodeID.TryGetValue(pair.Key, nodeInput) Then
                Continue For
            End If

            nodeInput.Inputs = CreateMemberRecord(pair.Value)
        Next
    End Sub

    ''' <summary>
    ''' Sets the Inputs of node inputs for nodes that appear only as transform results or
    ''' participants to a clone of the variant's record for that node's member. Nodes listed as a
    ''' source in any transform are left alone. Nothing happens when the variant has no operations.
    ''' </summary>
    Private Shared Sub SyncTopologyNodeInputs(ByVal target As BelneRex.MirilioModelInputVariant)
        If target Is Nothing OrElse target.TopologyOperations Is Nothing OrElse Not target.TopologyOperations.Any() Then
            Return
        End If

        Dim exactMembersWithTopology As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim missingTopologyMembers As Dictionary(Of String, MemberNode) = New Dictionary(Of String, MemberNode)(StringComparer.OrdinalIgnoreCase)

        For Each topologyOperation As TopologyOperation In target.TopologyOperations
            If topologyOperation Is Nothing OrElse topologyOperation.Transforms Is Nothing Then
                Continue For
            End If

            For Each transform As SymmetryTransform In topologyOperation.Transforms
                If transform Is Nothing Then
                    Continue For
                End If

                ' Source IDs go into both collections, so the first node object seen per ID is
                ' kept even if it was a source. The skip below then drops every ID that was a
                ' source anywhere.
                For Each source As MemberNode In If(transform.Sources, New List(Of MemberNode)())
                    If source IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(source.NodeID) Then
                        exactMembersWithTopology.Add(source.NodeID)
                    End If
                    If source IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(source.NodeID) AndAlso Not missingTopologyMembers.ContainsKey(source.NodeID) Then
                        missingTopologyMembers.Add(source.NodeID, source)
                    End If
                Next

                For Each result As MemberNode In If(transform.Results, New List(Of MemberNode)())
                    If result IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(result.NodeID) AndAlso Not missingTopologyMembers.ContainsKey(result.NodeID) Then
                        missingTopologyMembers.Add(result.NodeID, result)
                    End If
                Next

                For Each participant As MemberNode In If(transform.Participants, New List(Of MemberNode)())
                    If participant IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(participant.NodeID) AndAlso Not missingTopologyMembers.ContainsKey(participant.NodeID) Then
                        missingTopologyMembers.Add(participant.NodeID, participant)
                    End If
                Next
            Next
        Next

        Dim variantMembersByKey As Dictionary(Of String, BelneRex.MirilioMemberInputRecord) = IndexRecordsByKey(target.Members)
        Dim nodeInputsByNodeID As Dictionary(Of String, NodeInput) = If(target.TopologyNodeInputs, New List(Of NodeInput)()).
            Where(Function(input) input IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(input.NodeID)).
            GroupBy(Function(input) input.NodeID, StringComparer.OrdinalIgnoreCase).
            ToDictionary(Function(group) group.Key, Function(group) group.First(), StringComparer.OrdinalIgnoreCase)

        ' Example: node N1 is a source in one transform and a result in another, and N2 is only a
        ' result. Only N2's node input changes, and only if the variant has a record for N2's
        ' panel ID and member number and a node input with ID N2.
        For Each pair As KeyValuePair(Of String, MemberNode) In missingTopologyMembers
            If exactMembersWithTopology.Contains(pair.Key) Then
                Continue For
            End If

            Dim memberInput As BelneRex.MirilioMemberInputRecord = Nothing
            Dim nodeInput As NodeInput = Nothing
            If variantMembersByKey.TryGetValue(FormatMemberKey(pair.Value.PanelID, pair.Value.MemberNum), memberInput) AndAlso nodeInputsByNodeID.TryGetValue(pair.Key, nodeInput) Then
                nodeInput.Inputs = MirilioModelInputStorage.CloneMemberRecord(memberInput)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds a plain set of member keys. Records without identity are skipped and duplicates
    ''' collapse.
    ''' </summary>
    Private Shared Function GetMemberKeys(ByVal records As IEnumerable(Of BelneRex.MirilioMemberInputRecord)) As HashSet(Of String)
        Dim result As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each memberInput As BelneRex.MirilioMemberInputRecord In If(records, Enumerable.Empty(Of BelneRex.MirilioMemberInputRecord)())
            If memberInput Is Nothing OrElse Not HasMemberIdentity(memberInput.PanelID, memberInput.MemberNum) Then
                Continue For
            End If

            result.Add(FormatMemberKey(memberInput.PanelID, memberInput.MemberNum))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns member keys of transform sources, not node IDs. Source nodes without a panel ID or
    ''' member number are left out.
    ''' </summary>
    Private Shared Function GetTopologySourceKeys(ByVal source As BelneRex.MirilioModelInputVariant) As HashSet(Of String)
        Dim result As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each operation As TopologyOperation In If(source?.TopologyOperations, Enumerable.Empty(Of TopologyOperation)())
            For Each transform As SymmetryTransform In If(operation?.Transforms, Enumerable.Empty(Of SymmetryTransform)())
                For Each sourceNode As MemberNode In If(transform?.Sources, Enumerable.Empty(Of MemberNode)())
                    If sourceNode IsNot Nothing AndAlso HasMemberIdentity(sourceNode.PanelID, sourceNode.MemberNum) Then
                        result.Add(FormatMemberKey(sourceNode.PanelID, sourceNode.MemberNum))
                    End If
                Next
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Returns member keys for result nodes whose node ID is never a source. The first node object
    ''' seen for each ID supplies the panel ID and member number.
    ''' </summary>
    Private Shared Function GetTopologyResultKeys(ByVal source As BelneRex.MirilioModelInputVariant) As HashSet(Of String)
        Dim sources As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim results As Dictionary(Of String, MemberNode) = New Dictionary(Of String, MemberNode)(StringComparer.OrdinalIgnoreCase)

        For Each operation As TopologyOperation In If(source?.TopologyOperations, Enumerable.Empty(Of TopologyOperation)())
            For Each transform As SymmetryTransform In If(operation?.Transforms, Enumerable.Empty(Of SymmetryTransform)())
                For Each sourceNode As MemberNode In If(transform?.Sources, Enumerable.Empty(Of MemberNode)())
                    If sourceNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(sourceNode.NodeID) Then
                        sources.Add(sourceNode.NodeID)
                    End If
                Next

                For Each result As MemberNode In If(transform?.Results, Enumerable.Empty(Of MemberNode)())
                    If result IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(result.NodeID) AndAlso Not results.ContainsKey(result.NodeID) Then
                        results.Add(result.NodeID, result)
                    End If
                Next
            Next
        Next

        Dim exactKeys As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each result As KeyValuePair(Of String, MemberNode) In results
            If Not sources.Contains(result.Key) AndAlso HasMemberIdentity(result.Value.PanelID, result.Value.MemberNum) Then
                exactKeys.Add(FormatMemberKey(result.Value.PanelID, result.Value.MemberNum))
            End If
        Next

        Return exactKeys
    End Function

    ''' <summary>
    ''' Nothing counts the same as c(), and both parts are trimmed, so " P1 " and "P1" give the same
    ''' key. The trimmed panel ID's length is passed to the format as well as both parts.
    ''' </summary>
    Private Shared Function FormatMemberKey(ByVal panelID As String, ByVal memberNum As String) As String
        Dim panelKey As String = If(panelID, Resources2.ResourceStrings.c()).Trim()
        Dim memberKey As String = If(memberNum, Resources2.ResourceStrings.c()).Trim()
        Return String.Format(Resources2.ResourceStrings.acZ(), panelKey.Length, panelKey, memberKey)
    End Function

    ''' <summary>
    ''' Both parts need a non-whitespace character. Callers skip, or count as invalid, anything that
    ''' fails this test.
    ''' </summary>
    Private Shared Function HasMemberIdentity(ByVal panelID As String, ByVal memberNum As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(panelID) AndAlso Not String.IsNullOrWhiteSpace(memberNum)
    End Function

    ''' <summary>
    ''' Like CreateMemberRecord, but it leaves section size and angle type unset and always records
    ''' the member as not hidden, whatever its current state.
    ''' </summary>
    Private Shared Function CreateDraftRecord(ByVal member As AlreTor.Pat_IFC_Member) As BelneRex.MirilioMemberInputRecord
        Return New BelneRex.MirilioMemberInputRecord() With {
            .PanelID = member.PanelID,
            .MemberNum = member.MemberNum,
            .FlangeDirection = member.FlangeDirection.ToString(),
            .IsAutoStartThicknessOffsetEnabled = member.IsAutoStartThicknessOffsetEnabled,
            .StartThicknessOffset = member.UI_StartThicknessOffset,
            .IsAutoEndThicknessOffsetEnabled = member.IsAutoEndThicknessOffsetEnabled,
            .EndThicknessOffset = member.UI_EndThicknessOffset,
            .IsAutoAxisStartOffsetEnabled = member.IsAutoAxisStartOffsetEnabled,
            .AxisStartOffset = member.UI_AxisStartOffset,
            .IsAutoAxisEndOffsetEnabled = member.IsAutoAxisEndOffsetEnabled,
            .AxisEndOffset = member.UI_AxisEndOffset,
            .IsBackmarkEnabled = member.IsBackmarkEnabled,
            .IsFlangeABSwapped = member.IsFlangeABSwapped,
            .IsHorizontalFlangeDown = member.IsHorizontalFlangeDown,
            .IsHorizontalFlangeDownUserDefined = member.IsHorizontalFlangeDownUserDefined,
            .IsHiddenInViewer = False
        }
    End Function

    ''' <summary>
    ''' Fills a record's profile fields without overwriting them. A blank section size takes both
    ''' size and type from the profile. An existing size gains only a missing angle type, and only
    ''' when the size equals the profile's size, ignoring case.
    ''' </summary>
    Private Shared Sub ApplyProfileToRecord(ByVal record As BelneRex.MirilioMemberInputRecord, ByVal profile As AlreTor.AnglesDB)
        If record Is Nothing OrElse profile Is Nothing OrElse String.IsNullOrWhiteSpace(profile.AngleSize) Then
            Return
        End If

        If String.IsNullOrWhiteSpace(record.SectionSize) Then
            record.SectionSize = profile.AngleSize
            record.AngleType = profile.AngleType
            Return
        End If

        If String.IsNullOrWhiteSpace(record.AngleType) AndAlso String.Equals(record.SectionSize, profile.AngleSize, StringComparison.OrdinalIgnoreCase) Then
            record.AngleType = profile.AngleType
        End If
    End Sub

    ''' <summary>
    ''' Indexes members by key. Keys held by two or more members are removed and reported in
    ''' ambiguousKeys. Example: members A, B, A, A give {B} with ambiguous {A}.
    ''' </summary>
    Private Shared Function IndexMembersByKey(ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member), ByRef ambiguousKeys As HashSet(Of String)) As Dictionary(Of String, AlreTor.Pat_IFC_Member)
        Dim result As Dictionary(Of String, AlreTor.Pat_IFC_Member) = New Dictionary(Of String, AlreTor.Pat_IFC_Member)(StringComparer.OrdinalIgnoreCase)
        ambiguousKeys = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        For Each member As AlreTor.Pat_IFC_Member In If(members, Enumerable.Empty(Of AlreTor.Pat_IFC_Member)())
            If member Is Nothing OrElse Not HasMemberIdentity(member.PanelID, member.MemberNum) Then
                Continue For
            End If

            Dim exactKey As String = FormatMemberKey(member.PanelID, member.MemberNum)
            If ambiguousKeys.Contains(exactKey) Then
                Continue For
            End If

            If result.ContainsKey(exactKey) Then
                result.Remove(exactKey)
                ambiguousKeys.Add(exactKey)
            Else
                result.Add(exactKey, member)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Used only by ValidateDraftMembers. IsBackmarkEnabled and IsHiddenInViewer are not required
    ''' for a record to count as complete.
    ''' </summary>
    Private Shared Function IsCompleteRecord(ByVal record As BelneRex.MirilioMemberInputRecord) As Boolean
        If record Is Nothing OrElse String.IsNullOrWhiteSpace(record.SectionSize) OrElse String.IsNullOrWhiteSpace(record.AngleType) Then
            Return False
        End If

        Dim flangeDirection As AlreTor.Pat_IFC_Member.Flange
        ' Enum.TryParse also accepts numeric strings and can yield a value with no named member,
        ' so IsDefined rejects those.
        If Not [Enum].TryParse(record.FlangeDirection, True, flangeDirection) OrElse Not [Enum].IsDefined(GetType(AlreTor.Pat_IFC_Member.Flange), flangeDirection) Then
            Return False
        End If

        Return (record.IsAutoStartThicknessOffsetEnabled.HasValue AndAlso
            record.StartThicknessOffset.HasValue AndAlso
            record.IsAutoEndThicknessOffsetEnabled.HasValue AndAlso
            record.EndThicknessOffset.HasValue AndAlso
            record.IsAutoAxisStartOffsetEnabled.HasValue AndAlso
            record.AxisStartOffset.HasValue AndAlso
            record.IsAutoAxisEndOffsetEnabled.HasValue AndAlso
            record.AxisEndOffset.HasValue AndAlso
            record.IsFlangeABSwapped.HasValue AndAlso
            record.IsHorizontalFlangeDown.HasValue AndAlso
            record.IsHorizontalFlangeDownUserDefined.HasValue)
    End Function

    ''' <summary>
    ''' Applies a draft record, then forces the draft-only state: a parseable flange direction also
    ''' becomes the default, backmark comes from the caller, and the member is shown.
    ''' </summary>
    Private Shared Sub ApplyDraftRecord(ByVal record As BelneRex.MirilioMemberInputRecord, ByVal member As AlreTor.Pat_IFC_Member, ByVal isBackmarkEnabled As Boolean, ByVal summary As ImportSummary)
        ApplyRecordToMember(record, member, summary, False)

        Dim flangeDirection As AlreTor.Pat_IFC_Member.Flange
        If [Enum].TryParse(record.FlangeDirection, True, flangeDirection) AndAlso [Enum].IsDefined(GetType(AlreTor.Pat_IFC_Member.Flange), flangeDirection) Then
            member.DefaultFlangeDirection = flangeDirection
        End If
        ' A missing value becomes False instead of keeping the member's current flag.
        member.IsHorizontalFlangeDownUserDefined = If(record.IsHorizontalFlangeDownUserDefined.HasValue, record.IsHorizontalFlangeDownUserDefined.Value, False)
        ' The caller's flag overrides whatever backmark value the record had just applied.
        member.IsBackmarkEnabled = isBackmarkEnabled
        member.IsHiddenInViewer = False
    End Sub

    ''' <summary>
    ''' Section size prefers the design group profile's size and falls back to UI_AngleSection.
    ''' AngleType comes only from the profile, so a member without one gets a size but no angle
    ''' type.
    ''' </summary>
    Private Shared Function CreateMemberRecord(ByVal member As AlreTor.Pat_IFC_Member) As BelneRex.MirilioMemberInputRecord
        Dim profile As AlreTor.AnglesDB = member.DesignGroupData?.TGProfile

        Return New BelneRex.MirilioMemberInputRecord() With {
            .PanelID = member.PanelID,
            .MemberNum = member.MemberNum,
            .FlangeDirection = member.FlangeDirection.ToString(),
            .SectionSize = If(profile?.AngleSize, member.UI_AngleSection),
            .AngleType = profile?.AngleType,
            .IsAutoStartThicknessOffsetEnabled = member.IsAutoStartThicknessOffsetEnabled,
            .StartThicknessOffset = member.UI_StartThicknessOffset,
            .IsAutoEndThicknessOffsetEnabled = member.IsAutoEndThicknessOffsetEnabled,
            .EndThicknessOffset = member.UI_EndThicknessOffset,
            .IsAutoAxisStartOffsetEnabled = member.IsAutoAxisStartOffsetEnabled,
            .AxisStartOffset = member.UI_AxisStartOffset,
            .IsAutoAxisEndOffsetEnabled = member.IsAutoAxisEndOffsetEnabled,
            .AxisEndOffset = member.UI_AxisEndOffset,
            .IsBackmarkEnabled = member.IsBackmarkEnabled,
            .IsFlangeABSwapped = member.IsFlangeABSwapped,
            .IsHorizontalFlangeDown = member.IsHorizontalFlangeDown,
            .IsHorizontalFlangeDownUserDefined = member.IsHorizontalFlangeDownUserDefined,
            .IsHiddenInViewer = member.IsHiddenInViewer
        }
    End Function

    ''' <summary>
    ''' Each flag in fields selects a group of record properties, and flags can be combined.
    ''' SectionProfile uses the same fallback as CreateMemberRecord, so it clears AngleType when the
    ''' member has no profile.
    ''' </summary>
    Private Shared Sub CopyFields(ByVal member As AlreTor.Pat_IFC_Member, ByVal record As BelneRex.MirilioMemberInputRecord, ByVal fields As BelneRex.MirilioMemberInputFields)
        If (fields And BelneRex.MirilioMemberInputFields.FlangeDirection) <> BelneRex.MirilioMemberInputFields.None Then
            record.FlangeDirection = member.FlangeDirection.ToString()
        End If

        If (fields And BelneRex.MirilioMemberInputFields.SectionProfile) <> BelneRex.MirilioMemberInputFields.None Then
            Dim profile As AlreTor.AnglesDB = member.DesignGroupData?.TGProfile
            record.SectionSize = If(profile?.AngleSize, member.UI_AngleSection)
            record.AngleType = profile?.AngleType
        End If

        If (fields And BelneRex.MirilioMemberInputFields.ThicknessOffsets) <> BelneRex.MirilioMemberInputFields.None Then
            record.IsAutoStartThicknessOffsetEnabled = member.IsAutoStartThicknessOffsetEnabled
            record.StartThicknessOffset = member.UI_StartThicknessOffset
            record.IsAutoEndThicknessOffsetEnabled = member.IsAutoEndThicknessOffsetEnabled
            record.EndThicknessOffset = member.UI_EndThicknessOffset
        End If

        If (fields And BelneRex.MirilioMemberInputFields.AxisOffsets) <> BelneRex.MirilioMemberInputFields.None Then
            record.IsAutoAxisStartOffsetEnabled = member.IsAutoAxisStartOffsetEnabled
            record.AxisStartOffset = member.UI_AxisStartOffset
            record.IsAutoAxisEndOffsetEnabled = member.IsAutoAxisEndOffsetEnabled
            record.AxisEndOffset = member.UI_AxisEndOffset
        End If

        If (fields And BelneRex.MirilioMemberInputFields.BackmarkEnabled) <> BelneRex.MirilioMemberInputFields.None Then
            record.IsBackmarkEnabled = member.IsBackmarkEnabled
        End If

        If (fields And BelneRex.MirilioMemberInputFields.FlangeABSwapped) <> BelneRex.MirilioMemberInputFields.None Then
            record.IsFlangeABSwapped = member.IsFlangeABSwapped
        End If

        If (fields And BelneRex.MirilioMemberInputFields.HorizontalFlangeDown) <> BelneRex.MirilioMemberInputFields.None Then
            record.IsHorizontalFlangeDown = member.IsHorizontalFlangeDown
            record.IsHorizontalFlangeDownUserDefined = member.IsHorizontalFlangeDownUserDefined
        End If

        If (fields And BelneRex.MirilioMemberInputFields.HiddenInViewer) <> BelneRex.MirilioMemberInputFields.None Then
            record.IsHiddenInViewer = member.IsHiddenInViewer
        End If
    End Sub

    ''' <summary>
    ''' Fills fields that are blank in both the working and persisted record of a live member.
    ''' Members with a record on only one side are skipped. The variant's dirty state is not
    ''' recomputed.
    ''' </summary>
    Private Sub BackfillMissingFields(ByVal variantKey As String, ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member))
        Dim workingVariant As BelneRex.MirilioModelInputVariant = Nothing
        Dim persistedVariant As BelneRex.MirilioModelInputVariant = Nothing
        ' Both variants must exist. Otherwise nothing is filled.
        If Not _workingDocument.Variants.TryGetValue(variantKey, workingVariant) OrElse workingVariant Is Nothing OrElse
            Not _persistedDocument.Variants.TryGetValue(variantKey, persistedVariant) OrElse persistedVariant Is Nothing Then
            Return
        End If

        Dim workingMembersByKey As Dictionary(Of String, BelneRex.MirilioMemberInputRecord) = IndexRecordsByKey(workingVariant.Members)
        Dim persistedMembersByKey As Dictionary(Of String, BelneRex.MirilioMemberInputRecord) = IndexRecordsByKey(persistedVariant.Members)
        For Each member As AlreTor.Pat_IFC_Member In If(members, Enumerable.Empty(Of AlreTor.Pat_IFC_Member)())
            If member Is Nothing OrElse Not HasMemberIdentity(member.PanelID, member.MemberNum) Then
                Continue For
            End If

            Dim memberKey As String = FormatMemberKey(member.PanelID, member.MemberNum)
            Dim workingMember As BelneRex.MirilioMemberInputRecord = Nothing
            Dim persistedMember As BelneRex.MirilioMemberInputRecord = Nothing
            If workingMembersByKey.TryGetValue(memberKey, workingMember) AndAlso persistedMembersByKey.TryGetValue(memberKey, persistedMember) Then
                BackfillRecord(workingMember, persistedMember, member)
            End If
        Next
    End Sub

    ''' <summary>
    ''' For each field that is unset on both sides, working and persisted receive the same value
    ''' from the live member, so the backfill alone adds no difference between them. A field set on
    ''' either side is left alone on both.
    ''' </summary>
    Private Shared Sub BackfillRecord(ByVal working As BelneRex.MirilioMemberInputRecord, ByVal persisted As BelneRex.MirilioMemberInputRecord, ByVal member As AlreTor.Pat_IFC_Member)
        If String.IsNullOrWhiteSpace(working.FlangeDirection) AndAlso String.IsNullOrWhiteSpace(persisted.FlangeDirection) Then
            working.FlangeDirection = member.FlangeDirection.ToString()
            persisted.FlangeDirection = working.FlangeDirection
        End If

        Dim profile As AlreTor.AnglesDB = member.DesignGroupData?.TGProfile
        If String.IsNullOrWhiteSpace(working.SectionSize) AndAlso String.IsNullOrWhiteSpace(persisted.SectionSize) Then
            working.SectionSize = If(profile?.AngleSize, member.UI_AngleSection)
            persisted.SectionSize = working.SectionSize
        End If
        ' AngleType is filled only when the section size, possibly just backfilled, equals the
        ' profile's size. This keeps a type from being paired with a size taken from
        ' UI_AngleSection.
        If String.IsNullOrWhiteSpace(working.AngleType) AndAlso String.IsNullOrWhiteSpace(persisted.AngleType) AndAlso profile IsNot Nothing Then
            If String.Equals(If(working.SectionSize, Resources2.ResourceStrings.c()), If(profile.AngleSize, Resources2.ResourceStrings.c()), StringComparison.OrdinalIgnoreCase) Then
                working.AngleType = profile.AngleType
                persisted.AngleType = working.AngleType
            End If
        End If

        If Not working.IsAutoStartThicknessOffsetEnabled.HasValue AndAlso Not persisted.IsAutoStartThicknessOffsetEnabled.HasValue Then
            working.IsAutoStartThicknessOffsetEnabled = member.IsAutoStartThicknessOffsetEnabled
            persisted.IsAutoStartThicknessOffsetEnabled = working.IsAutoStartThicknessOffsetEnabled
        End If
        If Not working.StartThicknessOffset.HasValue AndAlso Not persisted.StartThicknessOffset.HasValue Then
            working.StartThicknessOffset = member.UI_StartThicknessOffset
            persisted.StartThicknessOffset = working.StartThicknessOffset
        End If
        If Not working.IsAutoEndThicknessOffsetEnabled.HasValue AndAlso Not persisted.IsAutoEndThicknessOffsetEnabled.HasValue Then
            working.IsAutoEndThicknessOffsetEnabled = member.IsAutoEndThicknessOffsetEnabled
            persisted.IsAutoEndThicknessOffsetEnabled = working.IsAutoEndThicknessOffsetEnabled
        End If
        If Not working.EndThicknessOffset.HasValue AndAlso Not persisted.EndThicknessOffset.HasValue Then
            working.EndThicknessOffset = member.UI_EndThicknessOffset
            persisted.EndThicknessOffset = working.EndThicknessOffset
        End If
        If Not working.IsAutoAxisStartOffsetEnabled.HasValue AndAlso Not persisted.IsAutoAxisStartOffsetEnabled.HasValue Then
            working.IsAutoAxisStartOffsetEnabled = member.IsAutoAxisStartOffsetEnabled
            persisted.IsAutoAxisStartOffsetEnabled = working.IsAutoAxisStartOffsetEnabled
        End If
        If Not working.AxisStartOffset.HasValue AndAlso Not persisted.AxisStartOffset.HasValue Then
            working.AxisStartOffset = member.UI_AxisStartOffset
            persisted.AxisStartOffset = working.AxisStartOffset
        End If
        If Not working.IsAutoAxisEndOffsetEnabled.HasValue AndAlso Not persisted.IsAutoAxisEndOffsetEnabled.HasValue Then
            working.IsAutoAxisEndOffsetEnabled = member.IsAutoAxisEndOffsetEnabled
            persisted.IsAutoAxisEndOffsetEnabled = working.IsAutoAxisEndOffsetEnabled
        End If
        If Not working.AxisEndOffset.HasValue AndAlso Not persisted.AxisEndOffset.HasValue Then
            working.AxisEndOffset = member.UI_AxisEndOffset
            persisted.AxisEndOffset = working.AxisEndOffset
        End If
        If Not working.IsBackmarkEnabled.HasValue AndAlso Not persisted.IsBackmarkEnabled.HasValue Then
            working.IsBackmarkEnabled = member.IsBackmarkEnabled
            persisted.IsBackmarkEnabled = working.IsBackmarkEnabled
        End If
        If Not working.IsFlangeABSwapped.HasValue AndAlso Not persisted.IsFlangeABSwapped.HasValue Then
            working.IsFlangeABSwapped = member.IsFlangeABSwapped
            persisted.IsFlangeABSwapped = working.IsFlangeABSwapped
        End If
        If Not working.IsHorizontalFlangeDown.HasValue AndAlso Not persisted.IsHorizontalFlangeDown.HasValue Then
            working.IsHorizontalFlangeDown = member.IsHorizontalFlangeDown
            persisted.IsHorizontalFlangeDown = working.IsHorizontalFlangeDown
        End If
        If Not working.IsHorizontalFlangeDownUserDefined.HasValue AndAlso Not persisted.IsHorizontalFlangeDownUserDefined.HasValue Then
            working.IsHorizontalFlangeDownUserDefined = member.IsHorizontalFlangeDownUserDefined
            persisted.IsHorizontalFlangeDownUserDefined = working.IsHorizontalFlangeDownUserDefined
        End If
        If Not working.IsHiddenInViewer.HasValue AndAlso Not persisted.IsHiddenInViewer.HasValue Then
            working.IsHiddenInViewer = member.IsHiddenInViewer
            persisted.IsHiddenInViewer = working.IsHiddenInViewer
        End If
    End Sub

    ''' <summary>
    ''' Recomputes one variant's dirty mark and then the overall flag. Other variants' marks stay as
    ''' they were.
    ''' </summary>
    Private Sub UpdateDirtyState(ByVal variantKey As String)
        Dim workingVariant As BelneRex.MirilioModelInputVariant = Nothing
        Dim persistedVariant As BelneRex.MirilioModelInputVariant = Nothing
        Dim hasWorkingVariant As Boolean = _workingDocument.Variants.TryGetValue(variantKey, workingVariant)
        Dim hasPersistedVariant As Boolean = _persistedDocument.Variants.TryGetValue(variantKey, persistedVariant)
        ' A variant on one side only is dirty. A variant on both sides is dirty unless
        ' VariantsEqual holds. A variant on neither side loses any earlier mark.
        If hasWorkingVariant <> hasPersistedVariant OrElse (hasWorkingVariant AndAlso Not VariantsEqual(workingVariant, persistedVariant)) Then
            _dirtyVariantKeys.Add(variantKey)
        Else
            _dirtyVariantKeys.Remove(variantKey)
        End If

        _isDirty = _dirtyVariantKeys.Count > 0
    End Sub

    ''' <summary>
    ''' Writes only the record fields that have a value onto the member, so unset fields keep the
    ''' member's current state. An unparseable flange direction is counted in the summary and leaves
    ''' the member's direction unchanged.
    ''' </summary>
    Private Shared Sub ApplyRecordToMember(ByVal record As BelneRex.MirilioMemberInputRecord, ByVal member As AlreTor.Pat_IFC_Member, ByVal summary As ImportSummary, Optional ByVal useAppliedAutoOffsets As Boolean = False)
        If Not String.IsNullOrWhiteSpace(record.FlangeDirection) Then
            Dim flangeDirection As AlreTor.Pat_IFC_Member.Flange
            If [Enum].TryParse(record.FlangeDirection, True, flangeDirection) AndAlso [Enum].IsDefined(GetType(AlreTor.Pat_IFC_Member.Flange), flangeDirection) Then
                member.FlangeDirection = flangeDirection
            Else
                summary.InvalidDirectionCount += 1
            End If
        End If

        If record.IsAutoStartThicknessOffsetEnabled.HasValue Then
            member.IsAutoStartThicknessOffsetEnabled = record.IsAutoStartThicknessOffsetEnabled.Value
        End If
        ' The record's auto flag is applied first, so this check sees the updated flag. With
        ' useAppliedAutoOffsets and auto on, the UI offset comes from AppliedStartThicknessOffset
        ' and the stored offset is ignored.
        If useAppliedAutoOffsets AndAlso member.IsAutoStartThicknessOffsetEnabled Then
            member.UI_StartThicknessOffset = member.AppliedStartThicknessOffset
        ElseIf record.StartThicknessOffset.HasValue Then
            member.UI_StartThicknessOffset = record.StartThicknessOffset.Value
        End If

        If record.IsAutoEndThicknessOffsetEnabled.HasValue Then
            member.IsAutoEndThicknessOffsetEnabled = record.IsAutoEndThicknessOffsetEnabled.Value
        End If
        If useAppliedAutoOffsets AndAlso member.IsAutoEndThicknessOffsetEnabled Then
            member.UI_EndThicknessOffset = member.AppliedEndThicknessOffset
        ElseIf record.EndThicknessOffset.HasValue Then
            member.UI_EndThicknessOffset = record.EndThicknessOffset.Value
        End If

        If record.IsAutoAxisStartOffsetEnabled.HasValue Then
            member.IsAutoAxisStartOffsetEnabled = record.IsAutoAxisStartOffsetEnabled.Value
        End If
        ' Axis offsets have no applied-offset option and always come from the record when it has
        ' them.
        If record.AxisStartOffset.HasValue Then
            member.UI_AxisStartOffset = record.AxisStartOffset.Value
        End If
        If record.IsAutoAxisEndOffsetEnabled.HasValue Then
            member.IsAutoAxisEndOffsetEnabled = record.IsAutoAxisEndOffsetEnabled.Value
        End If
        If record.AxisEndOffset.HasValue Then
            member.UI_AxisEndOffset = record.AxisEndOffset.Value
        End If
        If record.IsBackmarkEnabled.HasValue Then
            member.IsBackmarkEnabled = record.IsBackmarkEnabled.Value
        End If
        If record.IsFlangeABSwapped.HasValue Then
            member.IsFlangeABSwapped = record.IsFlangeABSwapped.Value
        End If
        If record.IsHorizontalFlangeDown.HasValue Then
            member.IsHorizontalFlangeDown = record.IsHorizontalFlangeDown.Value
        End If
        If record.IsHorizontalFlangeDownUserDefined.HasValue Then
            member.IsHorizontalFlangeDownUserDefined = record.IsHorizontalFlangeDownUserDefined.Value
        End If
        If record.IsHiddenInViewer.HasValue Then
            member.IsHiddenInViewer = record.IsHiddenInViewer.Value
        End If
    End Sub

    ''' <summary>
    ''' Compares operations in order, node inputs by node ID, and member records by key.
    ''' MembersEquivalent decides record content, and the order of node inputs and records is
    ''' ignored.
    ''' </summary>
    Private Shared Function VariantsEqual(ByVal working As BelneRex.MirilioModelInputVariant, ByVal persisted As BelneRex.MirilioModelInputVariant) As Boolean
        If Not OperationsEqual(working?.TopologyOperations, persisted?.TopologyOperations) Then
            Return False
        End If

        If Not NodeInputsEqual(working?.TopologyNodeInputs, persisted?.TopologyNodeInputs) Then
            Return False
        End If

        Dim workingMembersByKey As Dictionary(Of String, BelneRex.MirilioMemberInputRecord) = Nothing
        Dim persistedMembersByKey As Dictionary(Of String, BelneRex.MirilioMemberInputRecord) = Nothing
        ' Strict indexing means a variant holding a Nothing record, a record without identity or a
        ' repeated key never equals anything, so UpdateDirtyState keeps it dirty.
        If Not TryIndexRecords(working?.Members, workingMembersByKey) OrElse Not TryIndexRecords(persisted?.Members, persistedMembersByKey) OrElse workingMembersByKey.Count <> persistedMembersByKey.Count Then
            Return False
        End If

        For Each memberPair As KeyValuePair(Of String, BelneRex.MirilioMemberInputRecord) In workingMembersByKey
            Dim persistedMember As BelneRex.MirilioMemberInputRecord = Nothing
            If Not persistedMembersByKey.TryGetValue(memberPair.Key, persistedMember) OrElse Not MirilioModelInputStorage.MembersEquivalent(memberPair.Value, persistedMember) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Compares by position, so the same operations in a different order are unequal. A Nothing
    ''' list equals an empty one, and text fields compare without case with Nothing treated as c().
    ''' </summary>
    Private Shared Function OperationsEqual(ByVal workingOperations As IEnumerable(Of TopologyOperation), ByVal persistedOperations As IEnumerable(Of TopologyOperation)) As Boolean
        Dim working As List(Of TopologyOperation) = If(workingOperations, Enumerable.Empty(Of TopologyOperation)()).ToList()
        Dim persisted As List(Of TopologyOperation) = If(persistedOperations, Enumerable.Empty(Of TopologyOperation)()).ToList()
        If working.Count <> persisted.Count Then
            Return False
        End If

        For i As Integer = 0 To working.Count - 1
            Dim workingOperation As TopologyOperation = working(i)
            Dim persistedOperation As TopologyOperation = persisted(i)
            If workingOperation Is Nothing OrElse persistedOperation Is Nothing Then
                ' A Nothing element equals only a Nothing element at the same position.
                If Not ReferenceEquals(workingOperation, persistedOperation) Then
                    Return False
                End If
                Continue For
            End If

            If Not String.Equals(If(workingOperation.Kind, Resources2.ResourceStrings.c()), If(persistedOperation.Kind, Resources2.ResourceStrings.c()), StringComparison.OrdinalIgnoreCase) OrElse
                Not String.Equals(If(workingOperation.OperationGroupID, Resources2.ResourceStrings.c()), If(persistedOperation.OperationGroupID, Resources2.ResourceStrings.c()), StringComparison.OrdinalIgnoreCase) OrElse
                Not TransformsEqual(workingOperation.Transforms, persistedOperation.Transforms) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Compares transforms by position, including their three node lists. MoveConnection must be
    ''' present on both or absent on both, and when present its offsets must be equal.
    ''' </summary>
    Private Shared Function TransformsEqual(ByVal workingTransforms As IEnumerable(Of SymmetryTransform), ByVal persistedTransforms As IEnumerable(Of SymmetryTransform)) As Boolean
        Dim working As List(Of SymmetryTransform) = If(workingTransforms, Enumerable.Empty(Of SymmetryTransform)()).ToList()
        Dim persisted As List(Of SymmetryTransform) = If(persistedTransforms, Enumerable.Empty(Of SymmetryTransform)()).ToList()
        If working.Count <> persisted.Count Then
            Return False
        End If

        For i As Integer = 0 To working.Count - 1
            Dim workingTransform As SymmetryTransform = working(i)
            Dim persistedTransform As SymmetryTransform = persisted(i)
            If workingTransform Is Nothing OrElse persistedTransform Is Nothing Then
                If Not ReferenceEquals(workingTransform, persistedTransform) Then
                    Return False
                End If
                Continue For
            End If

            If Not String.Equals(If(workingTransform.SymmetryLane, Resources2.ResourceStrings.c()), If(persistedTransform.SymmetryLane, Resources2.ResourceStrings.c()), StringComparison.OrdinalIgnoreCase) OrElse
                Not String.Equals(If(workingTransform.SymmetryGroupID, Resources2.ResourceStrings.c()), If(persistedTransform.SymmetryGroupID, Resources2.ResourceStrings.c()), StringComparison.OrdinalIgnoreCase) OrElse
                Not NodeRefsEqual(workingTransform.Sources, persistedTransform.Sources) OrElse
                Not NodeRefsEqual(workingTransform.Results, persistedTransform.Results) OrElse
                Not NodeRefsEqual(workingTransform.Participants, persistedTransform.Participants) OrElse
                (workingTransform.MoveConnection Is Nothing) <> (persistedTransform.MoveConnection Is Nothing) OrElse
                (workingTransform.MoveConnection IsNot Nothing AndAlso workingTransform.MoveConnection.AbsoluteOffsetFromOriginalMillimeters <> persistedTransform.MoveConnection.AbsoluteOffsetFromOriginalMillimeters) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Compares node references by position over five text fields, without case, treating Nothing
    ''' as c().
    ''' </summary>
    Private Shared Function NodeRefsEqual(ByVal workingNodes As IEnumerable(Of MemberNode), ByVal persistedNodes As IEnumerable(Of MemberNode)) As Boolean
        Dim working As List(Of MemberNode) = If(workingNodes, Enumerable.Empty(Of MemberNode)()).ToList()
        Dim persisted As List(Of MemberNode) = If(persistedNodes, Enumerable.Empty(Of MemberNode)()).ToList()
        If working.Count <> persisted.Count Then
            Return False
        End If

        For i As Integer = 0 To working.Count - 1
            Dim workingReference As MemberNode = working(i)
            Dim persistedReference As MemberNode = persisted(i)
            If workingReference Is Nothing OrElse persistedReference Is Nothing Then
                If Not ReferenceEquals(workingReference, persistedReference) Then
                    Return False
                End If
                Continue For
            End If

            If Not String.Equals(If(workingReference.NodeID, Resources2.ResourceStrings.c()), If(persistedReference.NodeID, Resources2.ResourceStrings.c()), StringComparison.OrdinalIgnoreCase) OrElse
                Not String.Equals(If(workingReference.PanelID, Resources2.ResourceStrings.c()), If(persistedReference.PanelID, Resources2.ResourceStrings.c()), StringComparison.OrdinalIgnoreCase) OrElse
                Not String.Equals(If(workingReference.MemberNum, Resources2.ResourceStrings.c()), If(persistedReference.MemberNum, Resources2.ResourceStrings.c()), StringComparison.OrdinalIgnoreCase) OrElse
                Not String.Equals(If(workingReference.Name, Resources2.ResourceStrings.c()), If(persistedReference.Name, Resources2.ResourceStrings.c()), StringComparison.OrdinalIgnoreCase) OrElse
                Not String.Equals(If(workingReference.EndpointPort, Resources2.ResourceStrings.c()), If(persistedReference.EndpointPort, Resources2.ResourceStrings.c()), StringComparison.OrdinalIgnoreCase) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Matches node inputs by ID and compares their Inputs with MembersEquivalent. Order is
    ''' ignored, and two Nothing or empty lists count as equal.
    ''' </summary>
    Private Shared Function NodeInputsEqual(ByVal workingInputs As IEnumerable(Of NodeInput), ByVal persistedInputs As IEnumerable(Of NodeInput)) As Boolean
        Dim workingInputsByNodeID As Dictionary(Of String, NodeInput) = Nothing
        Dim persistedInputsByNodeID As Dictionary(Of String, NodeInput) = Nothing
        If Not TryIndexNodeInputs(workingInputs, workingInputsByNodeID) OrElse Not TryIndexNodeInputs(persistedInputs, persistedInputsByNodeID) OrElse workingInputsByNodeID.Count <> persistedInputsByNodeID.Count Then
            Return False
        End If

        For Each inputPair As KeyValuePair(Of String, NodeInput) In workingInputsByNodeID
            Dim persistedInput As NodeInput = Nothing
            If Not persistedInputsByNodeID.TryGetValue(inputPair.Key, persistedInput) OrElse Not MirilioModelInputStorage.MembersEquivalent(inputPair.Value.Inputs, persistedInput.Inputs) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Fails on the first entry that is Nothing, lacks an ID or Inputs, or repeats an ID.
    ''' NodeInputsEqual then reports inequality.
    ''' </summary>
    Private Shared Function TryIndexNodeInputs(ByVal inputs As IEnumerable(Of NodeInput), ByRef inputsByNodeID As Dictionary(Of String, NodeInput)) As Boolean
        inputsByNodeID = New Dictionary(Of String, NodeInput)(StringComparer.OrdinalIgnoreCase)
        For Each nodeInput As NodeInput In If(inputs, Enumerable.Empty(Of NodeInput)())
            If nodeInput Is Nothing OrElse String.IsNullOrWhiteSpace(nodeInput.NodeID) OrElse nodeInput.Inputs Is Nothing OrElse inputsByNodeID.ContainsKey(nodeInput.NodeID) Then
                Return False
            End If

            inputsByNodeID.Add(nodeInput.NodeID, nodeInput)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Lenient index: bad records are skipped and the first record per key wins. TryIndexRecords is
    ''' the strict version, which fails instead.
    ''' </summary>
    Private Shared Function IndexRecordsByKey(ByVal records As IEnumerable(Of BelneRex.MirilioMemberInputRecord)) As Dictionary(Of String, BelneRex.MirilioMemberInputRecord)
        Dim result As Dictionary(Of String, BelneRex.MirilioMemberInputRecord) = New Dictionary(Of String, BelneRex.MirilioMemberInputRecord)(StringComparer.OrdinalIgnoreCase)
        For Each member As BelneRex.MirilioMemberInputRecord In If(records, Enumerable.Empty(Of BelneRex.MirilioMemberInputRecord)())
            If member Is Nothing OrElse Not HasMemberIdentity(member.PanelID, member.MemberNum) Then
                Continue For
            End If

            Dim exactKey As String = FormatMemberKey(member.PanelID, member.MemberNum)
            If Not result.ContainsKey(exactKey) Then
                result.Add(exactKey, member)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Strict index: a Nothing record, a missing identity or a duplicate key returns False at once,
    ''' leaving recordsByKey only partly filled.
    ''' </summary>
    Private Shared Function TryIndexRecords(ByVal records As IEnumerable(Of BelneRex.MirilioMemberInputRecord), ByRef recordsByKey As Dictionary(Of String, BelneRex.MirilioMemberInputRecord)) As Boolean
        recordsByKey = New Dictionary(Of String, BelneRex.MirilioMemberInputRecord)(StringComparer.OrdinalIgnoreCase)
        For Each member As BelneRex.MirilioMemberInputRecord In If(records, Enumerable.Empty(Of BelneRex.MirilioMemberInputRecord)())
            If member Is Nothing OrElse Not HasMemberIdentity(member.PanelID, member.MemberNum) Then
                Return False
            End If

            Dim exactKey As String = FormatMemberKey(member.PanelID, member.MemberNum)
            If recordsByKey.ContainsKey(exactKey) Then
                Return False
            End If

            recordsByKey.Add(exactKey, member)
        Next

        Return True
    End Function

End Class
End Namespace
