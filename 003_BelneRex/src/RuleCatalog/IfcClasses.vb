' Tracks which members were edited and which input fields changed on each, then carries those
' changes through a request snapshot, a calculation plan and a recalculation result. Edits arrive
' as MemberInput records or direct RecordChange calls, and MemberChangeSet OR-merges their flags
' per member while keeping first-seen order. ChangeSnapshot and CalculationPlan each take a clone
' of the set, so later recording does not alter a captured request or plan. RecalculationResult
' pairs a plan with the outcome and an optional VerificationResult that renders a summary. Every
' member collection here is keyed by object identity through IdentityComparer, and the member
' lists it produces drop nulls and repeats.
Imports AlreTor
Imports BelneRex
Imports My.Resources

Namespace RuleCatalog
 ''' <summary>
 ''' Compares by object identity, so two distinct member instances stay separate keys even if their
 ''' type overrides Equals or GetHashCode.
 ''' </summary>
 Friend NotInheritable Class IdentityComparer(Of A As Class)
  Implements System.Collections.Generic.IEqualityComparer(Of A)

#Region "Fields"
  ''' <summary>
  ''' Single shared instance; the private constructor means every dictionary and hash set here
  ''' reuses this one.
  ''' </summary>
  Friend Shared ReadOnly Instance As New IdentityComparer(Of A)()
#End Region

#Region "Init"
  Private Sub New()
  End Sub
#End Region

#Region "Equality"
  ''' <summary>
  ''' True only when both arguments are the same instance, or both are Nothing.
  ''' </summary>
  Public Overloads Function Equals(_First As A, _Second As A) As Boolean Implements System.Collections.Generic.IEqualityComparer(Of A).Equals
   Return Object.ReferenceEquals(_First, _Second)
  End Function

  Public Overloads Function GetHashCode(_Value As A) As Integer Implements System.Collections.Generic.IEqualityComparer(Of A).GetHashCode
   ' RuntimeHelpers.GetHashCode ignores any GetHashCode override, which keeps hashing consistent
   ' with the reference test in Equals; Nothing hashes to 0.
   Return If(_Value Is Nothing, 0, System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(_Value))
  End Function
#End Region
 End Class

 ''' <summary>
 ''' One member's edit: the member plus its changed input flags and the offset flags those inputs
 ''' allow.
 ''' </summary>
 Friend NotInheritable Class MemberInput
#Region "Fields"
 Private _fields As MirilioMemberInputFields
 Private _member As Pat_IFC_Member
 Private _offsetFields As IFCMemberOffsetInputFields
#End Region

#Region "Properties"
 ''' <summary>Gets the member input fields.</summary>
 Friend ReadOnly Property Fields As MirilioMemberInputFields
  Get
   Return _fields
  End Get
 End Property

 ''' <summary>Gets the member.</summary>
 Friend ReadOnly Property Member As Pat_IFC_Member
  Get
   Return _member
  End Get
 End Property

 ''' <summary>Gets the member offset input fields.</summary>
 Friend ReadOnly Property OffsetFields As IFCMemberOffsetInputFields
  Get
   Return _offsetFields
  End Get
 End Property
#End Region

#Region "Construction"
  ''' <summary>Creates a member edit record.</summary>
  ''' <param name="mMember">Member being edited.</param>
  ''' <param name="mFields">Changed member input fields.</param>
  ''' <param name="mOffsetFields">Changed member offset input fields.</param>
  Friend Sub New(mMember As Pat_IFC_Member,
            mFields As MirilioMemberInputFields,
            Optional mOffsetFields As IFCMemberOffsetInputFields? = Nothing)
   If mMember Is Nothing Then Throw New ArgumentNullException(ID.AY295)
   _member = mMember
   ' Masking with All discards any bits outside the defined set before they are stored.
   _fields = mFields And MirilioMemberInputFields.All
   ' Reads the Fields property, so _fields must already be assigned on the line above or the
   ' offsets would resolve against None.
   _offsetFields = ResolveOffsetFields(Fields, mOffsetFields)
  End Sub

  ''' <summary>
  ''' Builds the offsets permitted by the input flags, then narrows them to the requested offsets if
  ''' any. Example: flags with ThicknessOffsets only give ThicknessStart|ThicknessEnd; a request of
  ''' ThicknessStart|AxisStart then yields ThicknessStart, while no request yields both thickness
  ''' offsets.
  ''' </summary>
  Friend Shared Function ResolveOffsetFields(mFields As MirilioMemberInputFields,
            mOffsetFields As IFCMemberOffsetInputFields?) As IFCMemberOffsetInputFields
   Dim lResolved = IFCMemberOffsetInputFields.None

   ' The group flag ThicknessOffsets enables both thickness ends; any overlapping bit is enough.
   If (mFields And MirilioMemberInputFields.ThicknessOffsets) <> MirilioMemberInputFields.None Then
    lResolved = lResolved Or
     IFCMemberOffsetInputFields.ThicknessStart Or
     IFCMemberOffsetInputFields.ThicknessEnd
   End If

   If (mFields And MirilioMemberInputFields.AxisOffsets) <> MirilioMemberInputFields.None Then
    lResolved = lResolved Or
     IFCMemberOffsetInputFields.AxisStart Or
     IFCMemberOffsetInputFields.AxisEnd
   End If

   ' With no explicit request, every offset enabled by the groups is taken as changed.
   If Not mOffsetFields.HasValue Then Return lResolved
   ' Intersecting means a requested offset whose group flag is absent is dropped, so stored
   ' offsets are always a subset of what the input flags allow.
   Return mOffsetFields.Value And lResolved
  End Function
#End Region
 End Class

 ''' <summary>
 ''' Accumulates edits per member. The rule kept throughout: _members, the keys of _fields and the
 ''' keys of _offsetFields are the same instances, each listed once, and every stored field value is
 ''' non-None.
 ''' </summary>
 Friend NotInheritable Class MemberChangeSet
  Private Shared ReadOnly DisplayFields As MirilioMemberInputFields =
   MirilioMemberInputFields.BackmarkEnabled Or
   MirilioMemberInputFields.HiddenInViewer
  ''' <summary>
  ''' Every bit among the low eight that is not a display flag counts as a geometry change, so a
  ''' member can fall into both the display and the geometry groups.
  ''' </summary>
  Private Shared ReadOnly GeometryFields As MirilioMemberInputFields =
   CType((255 And Not CInt(DisplayFields)), MirilioMemberInputFields)

#Region "Fields"
  ''' <summary>
  ''' Preserves first-recorded order; the dictionaries carry the merged flags for the same members.
  ''' </summary>
  Private ReadOnly _members As List(Of Pat_IFC_Member)
  Private ReadOnly _fields As Dictionary(Of Pat_IFC_Member, MirilioMemberInputFields)
  Private ReadOnly _offsetFields As Dictionary(Of Pat_IFC_Member, IFCMemberOffsetInputFields)
#End Region

#Region "Properties"
  ''' <summary>Gets aggregated changed fields.</summary>
  Friend ReadOnly Property AggregateFields As MirilioMemberInputFields
   Get
    ' OR of every member's flags; an empty set yields None.
    Dim lResult = MirilioMemberInputFields.None

    For Each lMember In _members
     lResult = lResult Or _fields(lMember)
    Next

    Return lResult
   End Get
  End Property

  ''' <summary>Gets the changed members in insertion order.</summary>
  Friend ReadOnly Property ChangedMembers As System.Collections.Generic.IReadOnlyList(Of Pat_IFC_Member)
   Get
    ' A read-only wrapper over the live list, so members recorded later also appear through it.
    Return _members.AsReadOnly()
   End Get
  End Property

  ''' <summary>Gets the number of changed members.</summary>
  Friend ReadOnly Property Count As Integer
   Get
    Return _members.Count
   End Get
  End Property

  ''' <summary>Gets the changed members whose display changed.</summary>
  Friend ReadOnly Property DisplayChangedMembers As System.Collections.Generic.IReadOnlyList(Of Pat_IFC_Member)
   Get
    Return GetMembersWithFields(DisplayFields)
   End Get
  End Property

  ''' <summary>Gets a snapshot of fields by member.</summary>
  Friend ReadOnly Property FieldsByMember As System.Collections.Generic.IReadOnlyDictionary(Of Pat_IFC_Member, MirilioMemberInputFields)
   Get
    ' Copies into a new identity-keyed dictionary, so the result does not change when more edits
    ' are recorded afterwards.
    Return New System.Collections.ObjectModel.ReadOnlyDictionary(Of Pat_IFC_Member, MirilioMemberInputFields)(
     New System.Collections.Generic.Dictionary(Of Pat_IFC_Member, MirilioMemberInputFields)(_fields,
      IdentityComparer(Of Pat_IFC_Member).Instance)
    )
   End Get
  End Property

  ''' <summary>Gets the changed members whose geometry changed.</summary>
  Friend ReadOnly Property GeometryChangedMembers As System.Collections.Generic.IReadOnlyList(Of Pat_IFC_Member)
   Get
    Return GetMembersWithFields(GeometryFields)
   End Get
  End Property

  ''' <summary>Gets whether the set contains a display-affecting change.</summary>
  Friend ReadOnly Property HasDisplayChanges As Boolean
   Get
    ' Scans members in order and stops at the first one carrying any display bit.
    Return Enumerable.Any(_members,
                          Function(mMember) (GetFields(mMember) And DisplayFields) <> MirilioMemberInputFields.None)
   End Get
  End Property

  ''' <summary>Gets whether the set contains a geometry-affecting change.</summary>
  Friend ReadOnly Property HasGeometryChanges As Boolean
   Get
    Return Enumerable.Any(_members,
                          Function(mMember) (GetFields(mMember) And GeometryFields) <> MirilioMemberInputFields.None)
   End Get
  End Property

  ''' <summary>Gets whether the set contains no changes.</summary>
  Friend ReadOnly Property IsEmpty As Boolean
   Get
    Return _members.Count = 0
   End Get
  End Property
#End Region

#Region "Construction"
  Public Sub New()
   _members = New List(Of Pat_IFC_Member)()
   _fields = New Dictionary(Of Pat_IFC_Member, MirilioMemberInputFields)(IdentityComparer(Of Pat_IFC_Member).Instance)
   _offsetFields = New Dictionary(Of Pat_IFC_Member, IFCMemberOffsetInputFields)(IdentityComparer(Of Pat_IFC_Member).Instance)
  End Sub

  ''' <summary>Adds a changed member.</summary>
  ''' <param name="mMember">Member being changed.</param>
  ''' <param name="mFields">Changed fields.</param>
  ''' <param name="mOffsetFields">Optional changed offset fields. When omitted, the associated group fields provide the defaults.</param>
  Friend Sub RecordChange(mMember As Pat_IFC_Member,
            mFields As MirilioMemberInputFields,
            Optional mOffsetFields As IFCMemberOffsetInputFields? = Nothing)
   If mMember Is Nothing Then Throw New ArgumentNullException(ID.AY295)

   Dim lFields As MirilioMemberInputFields =
    mFields And MirilioMemberInputFields.All
   ' Edits whose flags mask to None are ignored entirely, so the member is not added and any
   ' offset argument is discarded.
   If lFields = MirilioMemberInputFields.None Then Return

   Dim lExistingFields As MirilioMemberInputFields =
    MirilioMemberInputFields.None
   ' Offsets are resolved against only this call's flags, before merging with what the member
   ' already holds.
   Dim lResolvedOffsetFields As IFCMemberOffsetInputFields =
    MemberInput.ResolveOffsetFields(lFields, mOffsetFields)
   ' A first edit adds the member to all three collections together, which keeps the indexer
   ' lookups elsewhere from failing.
   If Not _fields.TryGetValue(mMember, lExistingFields) Then
    _fields.Add(mMember, lFields)
    _offsetFields.Add(mMember, lResolvedOffsetFields)
    _members.Add(mMember)
    Return
   End If

   ' Repeat edits widen the recorded flags with OR and never clear a bit; order in _members stays
   ' at the first recording.
   _fields(mMember) = lExistingFields Or lFields
   ' Offsets merge the same way, so they stay within the offsets allowed by the combined flags.
   _offsetFields(mMember) = _offsetFields(mMember) Or lResolvedOffsetFields
  End Sub

  ''' <summary>Adds edit records.</summary>
  ''' <param name="mEdits">Member edits to add.</param>
  Friend Sub RecordChanges(mEdits As System.Collections.Generic.IEnumerable(Of MemberInput))
   ' A null sequence or null entries are skipped rather than rejected, whereas a record itself
   ' cannot hold a null member.
   If mEdits Is Nothing Then Return

   For Each lEdit In mEdits
    If lEdit Is Nothing Then Continue For
    RecordChange(lEdit.Member, lEdit.Fields, lEdit.OffsetFields)
   Next
  End Sub

  ''' <summary>Creates a copy of the change set.</summary>
  ''' <returns>Copied change set.</returns>
  Friend Function Clone() As MemberChangeSet
   ' Replays each member through RecordChange in list order; stored flags are non-None and offsets
   ' are already resolved, so the copy matches entry for entry.
   Dim lResult As New MemberChangeSet()

   For Each lMember In _members
    lResult.RecordChange(lMember,
                _fields(lMember),
                _offsetFields(lMember))
   Next

   Return lResult
  End Function

  ''' <summary>Gets changed fields for a member.</summary>
  ''' <param name="mMember">Member to check.</param>
  ''' <returns>Changed fields for the member.</returns>
  Friend Function GetFields(mMember As Pat_IFC_Member) As MirilioMemberInputFields
   ' Unknown or null members give None instead of throwing.
   If mMember Is Nothing Then Return MirilioMemberInputFields.None

   Dim lResult As MirilioMemberInputFields = MirilioMemberInputFields.None
   ' TryGetValue leaves lResult at its default when the member is absent, which is None.
   _fields.TryGetValue(mMember, lResult)
   Return lResult
  End Function

  ''' <summary>Gets changed offset fields for a member.</summary>
  ''' <param name="mMember">Member to check.</param>
  ''' <returns>Changed offset fields for the member.</returns>
  Friend Function GetOffsetFields(mMember As Pat_IFC_Member) As IFCMemberOffsetInputFields
   If mMember Is Nothing Then Return IFCMemberOffsetInputFields.None

   Dim lResult As IFCMemberOffsetInputFields = IFCMemberOffsetInputFields.None
   _offsetFields.TryGetValue(mMember, lResult)
   Return lResult
  End Function

  ''' <summary>Merges another change set into this one.</summary>
  ''' <param name="mChanges">Change set to merge.</param>
  Friend Sub MergeFrom(mChanges As MemberChangeSet)
   ' Merging OR-combines into existing members and appends new ones after the current ones,
   ' keeping the other set's order.
   If mChanges Is Nothing Then Return

   For Each lMember In mChanges.ChangedMembers
    RecordChange(lMember,
        mChanges.GetFields(lMember),
        mChanges.GetOffsetFields(lMember))
   Next
  End Sub
#End Region

#Region "Methods"
  Private Function GetMembersWithFields(mFields As MirilioMemberInputFields) As System.Collections.Generic.IReadOnlyList(Of Pat_IFC_Member)
   ' Materialises a separate list, so the result is fixed at call time unlike ChangedMembers; the
   ' indexer is safe because every listed member has an entry.
   Return _members.Where(Function(mMember) (_fields(mMember) And mFields) <> MirilioMemberInputFields.None).ToList().AsReadOnly()
  End Function
#End Region
 End Class

 ''' <summary>
 ''' Captures a request: a private copy of the changes plus the calculation mode asked for.
 ''' </summary>
 Friend NotInheritable Class ChangeSnapshot
#Region "Properties"
 ''' <summary>Gets the requested calculation mode.</summary>
 Friend ReadOnly Property CalculationMode As IFCIncrementalCalculationMode

 ''' <summary>Gets the aggregated changes.</summary>
 Friend ReadOnly Property Changes As MemberChangeSet
#End Region

#Region "Construction"
  ''' <summary>Creates a request snapshot.</summary>
  ''' <param name="mChanges">Changes at request time.</param>
  ''' <param name="mCalculationMode">Requested calculation mode.</param>
  Friend Sub New(mChanges As MemberChangeSet,
            mCalculationMode As IFCIncrementalCalculationMode)
   If mChanges Is Nothing Then Throw New ArgumentNullException(ID.AY296)
   ' Cloning detaches the snapshot from the caller's set, which may keep recording edits.
   Changes = mChanges.Clone()
   CalculationMode = mCalculationMode
  End Sub
#End Region
 End Class

 ''' <summary>
 ''' Immutable description of a calculation pass: requested and effective mode, copied changes,
 ''' de-duplicated member lists, revisions and an identity-keyed root-parent map.
 ''' </summary>
 Friend NotInheritable Class CalculationPlan
#Region "Properties"
 ''' <summary>Gets the directly changed members affected by the plan.</summary>
 Friend ReadOnly Property AffectedMembers As System.Collections.Generic.IReadOnlyList(Of Pat_IFC_Member)

 ''' <summary>Gets the aggregated changes.</summary>
 Friend ReadOnly Property Changes As MemberChangeSet

 ''' <summary>Gets the context revision.</summary>
 Friend ReadOnly Property ContextRevision As Long

 ''' <summary>Gets the effective calculation roots.</summary>
 Friend ReadOnly Property CalculationRoots As System.Collections.Generic.IReadOnlyList(Of Pat_IFC_Member)

 ''' <summary>Gets the design-group root mapping.</summary>
 Friend ReadOnly Property DesignGroupRootParents As System.Collections.Generic.IReadOnlyDictionary(Of Pat_IFC_Member, Pat_IFC_Member)

 ''' <summary>Gets the cached dependency expansion snapshot, if available.</summary>
 Friend ReadOnly Property DependencyExpansion As IFCDependencyExpansionSnapshot

 ''' <summary>Gets the members whose display changed.</summary>
 Friend ReadOnly Property DisplayChangedMembers As System.Collections.Generic.IReadOnlyList(Of Pat_IFC_Member)

 ''' <summary>Gets the fallback reason.</summary>
 Friend ReadOnly Property FallbackReason As String

 ''' <summary>Gets the graph revision.</summary>
 Friend ReadOnly Property GraphRevision As Long

 ''' <summary>Gets the effective calculation mode.</summary>
 Friend ReadOnly Property Mode As IFCIncrementalCalculationMode

 ''' <summary>Gets the requested calculation mode.</summary>
 Friend ReadOnly Property RequestedMode As IFCIncrementalCalculationMode
#End Region

#Region "Derived Properties"
 ''' <summary>Gets whether the plan represents a no-op.</summary>
 Friend ReadOnly Property IsNoOp As Boolean
  Get
   ' A plan counts as a no-op only when both affected and display lists are empty; calculation
   ' roots and changes are not consulted.
   Return AffectedMembers.Count = 0 AndAlso
          DisplayChangedMembers.Count = 0
  End Get
 End Property

 ''' <summary>Gets whether full calculation is required.</summary>
 Friend ReadOnly Property RequiresFullCalculation As Boolean
  Get
   Return Mode = IFCIncrementalCalculationMode.Full
  End Get
 End Property
#End Region

#Region "Construction"
  Friend Sub New(mRequestedMode As IFCIncrementalCalculationMode,
            mMode As IFCIncrementalCalculationMode,
            mChanges As MemberChangeSet,
            mAffectedMembers As System.Collections.Generic.IEnumerable(Of Pat_IFC_Member),
            mDisplayChangedMembers As System.Collections.Generic.IEnumerable(Of Pat_IFC_Member),
            mContextRevision As Long,
            mGraphRevision As Long,
            Optional mFallbackReason As String = "",
            Optional mDependencyExpansion As IFCDependencyExpansionSnapshot = Nothing,
            Optional mCalculationRoots As System.Collections.Generic.IEnumerable(Of Pat_IFC_Member) = Nothing,
            Optional mDesignGroupRootParents As System.Collections.Generic.IReadOnlyDictionary(Of Pat_IFC_Member, Pat_IFC_Member) = Nothing)
   RequestedMode = mRequestedMode
   Me.Mode = mMode
   ' A null change set becomes an empty one, and a clone is stored in both cases so the plan
   ' cannot be changed through the caller's set.
   Changes = If(mChanges, New MemberChangeSet()).Clone()
   AffectedMembers = ToUniqueReadOnlyList(mAffectedMembers)
   DisplayChangedMembers = ToUniqueReadOnlyList(mDisplayChangedMembers)
   ContextRevision = mContextRevision
   GraphRevision = mGraphRevision
   ' Only Nothing is replaced; an empty or whitespace reason is kept as given.
   FallbackReason = If(mFallbackReason, ID.AY138)
   DependencyExpansion = mDependencyExpansion
   ' Changes is assigned before this line, so when no roots are given they default to the copied
   ' set's geometry-changed members, e.g. members with only display flags are not roots.
   CalculationRoots = ToUniqueReadOnlyList(If(mCalculationRoots,
                                              Changes.GeometryChangedMembers))
   ' Rebuilt with the identity comparer so lookups match the other member collections here,
   ' whatever comparer the caller's dictionary used.
   Dim lDesignGroupRootParents As New Dictionary(Of Pat_IFC_Member, Pat_IFC_Member)(
     IdentityComparer(Of Pat_IFC_Member).Instance
    )

   ' A null map yields an empty one; entries are copied, so later changes to the caller's
   ' dictionary are not seen.
   For Each lEntry In If(mDesignGroupRootParents, New Dictionary(Of Pat_IFC_Member, Pat_IFC_Member)())
    lDesignGroupRootParents.Add(lEntry.Key, lEntry.Value)
   Next

   Me.DesignGroupRootParents = New System.Collections.ObjectModel.ReadOnlyDictionary(Of Pat_IFC_Member, Pat_IFC_Member)(
     lDesignGroupRootParents
    )
  End Sub

  ''' <summary>
  ''' Keeps the first occurrence of each instance in input order and drops nulls; for example a,
  ''' Nothing, b, a becomes a, b, and a null input gives an empty list.
  ''' </summary>
  Private Shared Function ToUniqueReadOnlyList(mMembers As System.Collections.Generic.IEnumerable(Of Pat_IFC_Member)) As System.Collections.Generic.IReadOnlyList(Of Pat_IFC_Member)
   Dim lResult As New List(Of Pat_IFC_Member)()
   Dim lSeen As New HashSet(Of Pat_IFC_Member)(IdentityComparer(Of Pat_IFC_Member).Instance)

   For Each lMember In If(mMembers, Enumerable.Empty(Of Pat_IFC_Member)())
    If lMember Is Nothing OrElse Not lSeen.Add(lMember) Then Continue For
    lResult.Add(lMember)
   Next

   Return lResult.AsReadOnly()
  End Function
#End Region
 End Class

 Friend NotInheritable Class VerificationResult
#Region "Properties"
 ''' <summary>Gets the verification status.</summary>
 Friend ReadOnly Property Status As IFCApplyVerificationStatus

 ''' <summary>Gets the candidate run time in milliseconds.</summary>
 Friend ReadOnly Property CandidateMilliseconds As Long?

 ''' <summary>Gets the full rebuild time in milliseconds.</summary>
 Friend ReadOnly Property FullMilliseconds As Long?

 ''' <summary>Gets the affected member count.</summary>
 Friend ReadOnly Property AffectedMemberCount As Integer

 ''' <summary>Gets the total member count.</summary>
 Friend ReadOnly Property TotalMemberCount As Integer

 ''' <summary>Gets the detail text.</summary>
 Friend ReadOnly Property Detail As String
#End Region

#Region "Derived Properties"
 ''' <summary>Gets the user-facing summary.</summary>
 Friend ReadOnly Property Summary As String
  Get
   ' Parts are collected only for the three known statuses and joined at the end.
   Dim lParts As New List(Of String)

   Select Case Status
    Case IFCApplyVerificationStatus.Verified
     lParts.Add(ID.AY297)
    Case IFCApplyVerificationStatus.Mismatch
     lParts.Add(ID.AY298)
    Case IFCApplyVerificationStatus.NotCompared
     lParts.Add(ID.AY299)
    Case Else
     ' Any other status returns this text alone, without timings, counts or detail.
     Return ID.AY138
   End Select

   ' Milliseconds are divided as Decimal to get seconds, for example 1500 becomes 1.5, then
   ' formatted with the invariant culture so output does not vary by locale.
   If CandidateMilliseconds.HasValue Then lParts.Add(String.Format(ID.AY300, (CDec(CandidateMilliseconds.Value) / 1000D).ToString(ID.AY301, System.Globalization.CultureInfo.InvariantCulture)))
   If FullMilliseconds.HasValue Then lParts.Add(String.Format(ID.AY302, (CDec(FullMilliseconds.Value) / 1000D).ToString(ID.AY301, System.Globalization.CultureInfo.InvariantCulture)))
   ' The affected-of-total part is shown only when a positive total is known.
   If TotalMemberCount > 0 Then lParts.Add(String.Format(ID.AY303, AffectedMemberCount, TotalMemberCount))
   ' Detail has been trimmed by the constructor, so this compares the trimmed text.
   If Detail <> ID.AY138 Then lParts.Add(Detail)

   Return String.Join(ID.AY304, lParts)
  End Get
 End Property
#End Region

#Region "Construction"
  Friend Sub New(mStatus As IFCApplyVerificationStatus,
            mCandidateMilliseconds As Long?,
            mFullMilliseconds As Long?,
            mAffectedMemberCount As Integer,
            mTotalMemberCount As Integer,
            Optional mDetail As String = "")
   Status = mStatus
   CandidateMilliseconds = mCandidateMilliseconds
   FullMilliseconds = mFullMilliseconds
   AffectedMemberCount = mAffectedMemberCount
   TotalMemberCount = mTotalMemberCount
   ' Nothing is replaced before Trim so Trim is never called on a null reference.
   Detail = If(mDetail, ID.AY138).Trim()
  End Sub
#End Region
 End Class

 ''' <summary>
 ''' Outcome of an apply pass tied to the plan that produced it.
 ''' </summary>
 Friend NotInheritable Class RecalculationResult
#Region "Properties"
 ''' <summary>Gets the affected members.</summary>
 Friend ReadOnly Property AffectedMembers As System.Collections.Generic.IReadOnlyList(Of Pat_IFC_Member)
  Get
   ' Alias of GeometryChangedMembers, so both return the same list.
   Return GeometryChangedMembers
  End Get
 End Property

 ''' <summary>Gets the display changed members.</summary>
 Friend ReadOnly Property DisplayChangedMembers As System.Collections.Generic.IReadOnlyList(Of Pat_IFC_Member)

 ''' <summary>Gets the fallback reason.</summary>
 Friend ReadOnly Property FallbackReason As String

 ''' <summary>Gets the geometry changed members.</summary>
 Friend ReadOnly Property GeometryChangedMembers As System.Collections.Generic.IReadOnlyList(Of Pat_IFC_Member)

 ''' <summary>Gets the calculation plan.</summary>
 Friend ReadOnly Property Plan As CalculationPlan

 ''' <summary>Gets whether the viewer refresh must be treated as full.</summary>
 Friend ReadOnly Property RequiresFullViewerRefresh As Boolean

 ''' <summary>Gets whether the apply pass succeeded.</summary>
 Friend ReadOnly Property Succeeded As Boolean

 ''' <summary>Gets the verification snapshot when available.</summary>
 Friend ReadOnly Property Verification As VerificationResult
#End Region

#Region "Derived Properties"
 ''' <summary>Gets the effective calculation mode.</summary>
 Friend ReadOnly Property EffectiveMode As IFCIncrementalCalculationMode
  Get
   ' Reports the plan's effective mode, or Full when there is no plan.
   Return If(Plan Is Nothing,
             IFCIncrementalCalculationMode.Full,
             Plan.Mode)
  End Get
 End Property

 ''' <summary>Gets the compatibility strategy accessor.</summary>
 Friend ReadOnly Property Strategy As IFCIncrementalCalculationMode
  Get
   Return EffectiveMode
  End Get
 End Property
#End Region

#Region "Construction"
  Friend Sub New(mPlan As CalculationPlan,
            mSucceeded As Boolean,
            mGeometryChangedMembers As System.Collections.Generic.IEnumerable(Of Pat_IFC_Member),
            mDisplayChangedMembers As System.Collections.Generic.IEnumerable(Of Pat_IFC_Member),
            mRequiresFullViewerRefresh As Boolean,
            Optional mFallbackReason As String = "",
            Optional mVerification As VerificationResult = Nothing)
   If mPlan Is Nothing Then Throw New ArgumentNullException(ID.AY305)
   Plan = mPlan
   Succeeded = mSucceeded
   Verification = mVerification
   GeometryChangedMembers = ToUniqueReadOnlyList(mGeometryChangedMembers)
   DisplayChangedMembers = ToUniqueReadOnlyList(mDisplayChangedMembers)
   ' A Full plan forces a full viewer refresh regardless of the caller's flag.
   RequiresFullViewerRefresh = mRequiresFullViewerRefresh OrElse
                               mPlan.Mode = IFCIncrementalCalculationMode.Full
   ' Null, empty or whitespace-only reasons fall back to the plan's own reason.
   FallbackReason = If(String.IsNullOrWhiteSpace(mFallbackReason),
                       mPlan.FallbackReason,
                       mFallbackReason)
  End Sub

  Friend Shared Function CreateFallback(mPlan As CalculationPlan,
            mFallbackReason As String) As RecalculationResult
   ' Builds a failed result with no changed members. The mPlan IsNot Nothing test avoids
   ' dereferencing a null plan here, so the constructor can raise its ArgumentNullException
   ' instead.
   Return New RecalculationResult(mPlan,
                 False,
                 Nothing,
                 Nothing,
                 mPlan IsNot Nothing AndAlso mPlan.Mode = IFCIncrementalCalculationMode.Full,
                 mFallbackReason,
                 Nothing)
  End Function

  ''' <summary>
  ''' Same rule as the plan's helper: first occurrence per instance is kept and nulls are dropped.
  ''' </summary>
  Private Shared Function ToUniqueReadOnlyList(mMembers As System.Collections.Generic.IEnumerable(Of Pat_IFC_Member)) As System.Collections.Generic.IReadOnlyList(Of Pat_IFC_Member)
   Dim lResult As New List(Of Pat_IFC_Member)()
   Dim lSeen As New HashSet(Of Pat_IFC_Member)(IdentityComparer(Of Pat_IFC_Member).Instance)

   For Each lMember In If(mMembers, Enumerable.Empty(Of Pat_IFC_Member)())
    If lMember Is Nothing OrElse Not lSeen.Add(lMember) Then Continue For
    lResult.Add(lMember)
   Next

   Return lResult.AsReadOnly()
  End Function
#End Region
 End Class

End Namespace
