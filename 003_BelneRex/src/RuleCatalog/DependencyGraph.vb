' Decides, for a set of member changes, whether the work can be limited to members reachable in a
' previously accepted dependency graph or must fall back to a full recalculation of every member.
' IncrementalModel holds the accepted member order, the graph, per-member snapshots and an
' optional geometry session, all set together by Initialize. CalculateCore checks the caller's
' member list against that state, screens the changed input fields, adds child members for
' section-profile changes, then asks the graph for reachable members and packs the result into a
' CalculationPlan. Failures found during validation, child resolution or graph traversal return a
' full plan carrying a reason rather than throwing. A context revision, raised by Initialize,
' Invalidate and AttachSession, and the graph's own revision let IsResultValid reject plans built
' under older state.
Imports System.Text.Json
Imports MemberTopology
Imports AlreTor
Imports BelneRex

Namespace RuleCatalog
    Friend NotInheritable Class IncrementalModel
        ''' <summary>
        ''' The input fields whose change can still be handled incrementally, together with
        ''' BackmarkEnabled and HiddenInViewer, which CalculateCore also lets through; any other
        ''' changed bit forces a full plan.
        ''' </summary>
        Private Shared ReadOnly SupportedGeometryFields As MirilioMemberInputFields = MirilioMemberInputFields.SectionProfile Or
                                                                                     MirilioMemberInputFields.ThicknessOffsets Or
                                                                                     MirilioMemberInputFields.AxisOffsets Or
                                                                                     MirilioMemberInputFields.FlangeABSwapped

        ''' <summary>
        ''' One snapshot per accepted member, keyed by object identity and built in Initialize with
        ''' MemberSnapshot.DefaultTolerance.
        ''' </summary>
        Private _acceptedDependencySignatures As IReadOnlyDictionary(Of Pat_IFC_Member, MemberSnapshot)
        ''' <summary>
        ''' Raised by one on every Initialize, Invalidate and AttachSession, so a plan stamped with
        ''' an earlier value fails IsResultValid; after construction it is 1, because the
        ''' constructor runs Initialize once.
        ''' </summary>
        Private _contextRevision As Long
        Private _dependencyGraph As MemberDependencyGraph
        Private _geometrySession As ConnectionResolver
        Private _invalidReason As String = String.Empty
        Private _isValid As Boolean
        ''' <summary>
        ''' The accepted member order; its position order is what HasSameMembers compares and what
        ''' full plans and display lists follow.
        ''' </summary>
        Private _orderedMembers As List(Of Pat_IFC_Member) = New List(Of Pat_IFC_Member)

        Friend ReadOnly Property AcceptedDependencySignatures As IReadOnlyDictionary(Of Pat_IFC_Member, MemberSnapshot)
            Get
                Return _acceptedDependencySignatures
            End Get
        End Property

        Friend ReadOnly Property ContextRevision As Long
            Get
                Return _contextRevision
            End Get
        End Property

        Friend ReadOnly Property DependencyGraph As MemberDependencyGraph
            Get
                Return _dependencyGraph
            End Get
        End Property

        Friend ReadOnly Property GeometrySession As ConnectionResolver
            Get
                Return _geometrySession
            End Get
        End Property

        Friend ReadOnly Property GraphRevision As Long
            Get
                ' Reports 0 while no graph is set, so a plan stamped before a graph existed still
                ' compares cleanly.
                Return If(_dependencyGraph Is Nothing, 0L, _dependencyGraph.Revision)
            End Get
        End Property

        Friend ReadOnly Property InvalidReason As String
            Get
                Return _invalidReason
            End Get
        End Property

        Friend ReadOnly Property IsValid As Boolean
            Get
                Return _isValid
            End Get
        End Property

        Friend ReadOnly Property OrderedMembers As IReadOnlyList(Of Pat_IFC_Member)
            Get
                ' Handed out as a read-only wrapper so callers cannot reorder or grow the accepted
                ' list behind the model's back.
                Return _orderedMembers.AsReadOnly()
            End Get
        End Property

        Friend Sub New(ByVal orderedMembers As IEnumerable(Of Pat_IFC_Member),
                       ByVal dependencyGraph As MemberDependencyGraph,
                       Optional ByVal geometrySession As ConnectionResolver = Nothing)
            ' Shares Initialize so construction and later re-initialisation apply the same
            ' argument checks and state assignment.
            Initialize(orderedMembers, dependencyGraph, geometrySession)
        End Sub

        ''' <summary>
        ''' Builds a stable text form of the topology in which input order does not matter: entries
        ''' are sorted by TopologyNodeID, ignoring case, and each becomes an array of ID, user-path
        ''' flag, symmetry group, lane and source IDs. For example, a member with ID "b2", no user
        ''' path, no group, lane "l" and one source "a1" becomes ["B2","N","","L","A1"].
        ''' </summary>
        Friend Shared Function SerializeTopology(ByVal orderedMembers As IEnumerable(Of Pat_IFC_Member)) As String
            If orderedMembers Is Nothing Then
                Throw New ArgumentNullException(NameOf(orderedMembers))
            End If

            ' The case-insensitive comparer both orders the output and makes "a1" and "A1" count
            ' as the same ID, so such a pair is rejected as a duplicate.
            Dim signatureByMemberId As SortedDictionary(Of String, String()) = New SortedDictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
            Dim orderedMember As Pat_IFC_Member
            Dim enumerator As IEnumerator(Of Pat_IFC_Member) = Nothing
            ' The enumerator is driven by hand so the Finally block disposes it even when one of
            ' the checks below throws partway through the input.
            Try
                enumerator = orderedMembers.GetEnumerator()

                While enumerator.MoveNext()
                    orderedMember = enumerator.Current

                    If orderedMember Is Nothing Then
                        Throw New InvalidOperationException("Ordered IFC dependency graph members cannot be null.")
                    End If

                    If String.IsNullOrWhiteSpace(orderedMember.TopologyNodeID) Then
                        Throw New InvalidOperationException($"Ordered IFC dependency graph member '{orderedMember.Name}' has no TopologyNodeID.")
                    End If

                    If signatureByMemberId.ContainsKey(orderedMember.TopologyNodeID) Then
                        Throw New InvalidOperationException($"Ordered IFC dependency graph contains duplicate TopologyNodeID '{orderedMember.TopologyNodeID}'.")
                    End If

                    ' IDs, group and lane are upper-cased so that values differing only in case
                    ' give identical output; a missing group or lane becomes an empty string, so
                    ' missing and empty cannot be told apart.
                    Dim signatureFields As List(Of String) = New List(Of String) From {
                        orderedMember.TopologyNodeID.ToUpperInvariant(),
                        If(orderedMember.HasUserTopologyPath, "Y", "N"),
                        If(orderedMember.TopologySymmetryGroupID, String.Empty).ToUpperInvariant(),
                        If(orderedMember.TopologySymmetryLane, String.Empty).ToUpperInvariant()
                    }

                    ' Source IDs keep the member's own order and are not sorted, so reordering a
                    ' member's sources changes the output; a null source list adds nothing.
                    For Each sourceMemberId As String In If(orderedMember.TopologySourceMemberIDs, New List(Of String)())
                        If String.IsNullOrWhiteSpace(sourceMemberId) Then
                            Throw New InvalidOperationException($"Ordered IFC dependency graph member '{orderedMember.TopologyNodeID}' has an empty source TopologyNodeID.")
                        End If

                        signatureFields.Add(sourceMemberId.ToUpperInvariant())
                    Next

                    signatureByMemberId.Add(orderedMember.TopologyNodeID, signatureFields.ToArray())
                End While
            Finally
                If enumerator IsNot Nothing Then
                    enumerator.Dispose()
                End If
            End Try

            ' Only the values are written; the dictionary keys are already the first element of
            ' each array, and the key order fixes the array order.
            Return JsonSerializer.Serialize(signatureByMemberId.Values.ToArray())
        End Function

        ''' <summary>
        ''' Passes the accepted list as the member list, so TryValidate compares that list with
        ''' itself and only the validity flag, graph membership and session checks can force a full
        ''' plan.
        ''' </summary>
        Friend Function Calculate(ByVal context As ChangeSnapshot,
                                  Optional ByVal childResolver As MemberExpander = Nothing) As CalculationPlan
            If context Is Nothing Then
                Throw New ArgumentNullException(NameOf(context))
            End If

            Return CalculateCore(context.Changes, context.CalculationMode, _orderedMembers, childResolver, Nothing)
        End Function

        ''' <summary>
        ''' Lets the caller supply the current member list, so a list that was reordered, grown or
        ''' shrunk since Initialize falls back to a full plan.
        ''' </summary>
        Friend Function CalculateWithMembers(ByVal context As ChangeSnapshot,
                                             ByVal orderedMembers As IEnumerable(Of Pat_IFC_Member),
                                             Optional ByVal childResolver As MemberExpander = Nothing) As CalculationPlan
            If context Is Nothing Then
                Throw New ArgumentNullException(NameOf(context))
            End If

            Return CalculateCore(context.Changes, context.CalculationMode, orderedMembers, childResolver, Nothing)
        End Function

        Friend Function CalculateCore(ByVal changes As MemberChangeSet,
                                      ByVal calculationMode As IFCIncrementalCalculationMode,
                                      ByVal orderedMembers As IEnumerable(Of Pat_IFC_Member),
                                      Optional ByVal childResolver As MemberExpander = Nothing,
                                      Optional ByVal callerDisplayMembersById As IReadOnlyDictionary(Of String, String) = Nothing) As CalculationPlan
            If changes Is Nothing Then
                Throw New ArgumentNullException(NameOf(changes))
            End If

            ' Works on the result of Clone from here on, and that result is what every returned
            ' plan carries, rather than the caller's change set.
            Dim normalizedChanges As MemberChangeSet = changes.Clone()

            ' Checks run from cheapest to costliest: unsupported mode, Full mode, model validity,
            ' then a per-member field screen; the first one that fails decides the full plan and
            ' its reason.
            If Not IsSupportedMode(calculationMode) Then
                Return CreateFullPlan(normalizedChanges, calculationMode, "Only full and compare calculations can use the dependency graph.")
            End If

            ' Full mode needs no graph, so it returns before validation with an empty reason.
            If calculationMode = IFCIncrementalCalculationMode.Full Then
                Return CreateFullPlan(normalizedChanges, calculationMode, String.Empty)
            End If

            Dim invalidReason As String = String.Empty

            If Not TryValidate(orderedMembers, invalidReason) Then
                Return CreateFullPlan(normalizedChanges, calculationMode, invalidReason)
            End If

            ' Every changed member must be one of the accepted objects by reference; an
            ' equal-looking object from another load does not count.
            For Each changedMember As Pat_IFC_Member In normalizedChanges.ChangedMembers
                If Not IsAcceptedMember(changedMember) Then
                    Return CreateFullPlan(normalizedChanges, calculationMode, "The changed member is not part of the accepted dependency graph.")
                End If

                ' Keeps only the changed bits within All that are outside the allowed set. Worked
                ' case: if the member's changed fields are SectionProfile together with one other
                ' bit inside All, the result holds just that other bit, which is non-zero, and a
                ' full plan is returned naming it.
                Dim unsupportedFields As MirilioMemberInputFields = normalizedChanges.GetFields(changedMember) And
                                                                   MirilioMemberInputFields.All And
                                                                   Not (MirilioMemberInputFields.BackmarkEnabled Or
                                                                        MirilioMemberInputFields.HiddenInViewer Or
                                                                        SupportedGeometryFields)

                If unsupportedFields <> Nothing Then
                    Return CreateFullPlan(normalizedChanges,
                                          calculationMode,
                                          $"Unsupported incremental input fields: {unsupportedFields}.")
                End If
            Next

            ' The list keeps first-seen order for graph traversal, the set removes repeats by
            ' identity, and the map records which directly changed member pulled in each child.
            Dim geometryChangedMembers As List(Of Pat_IFC_Member) = New List(Of Pat_IFC_Member)()
            Dim geometryChangedMemberIdsByMember As Dictionary(Of Pat_IFC_Member, Pat_IFC_Member) = New Dictionary(Of Pat_IFC_Member, Pat_IFC_Member)(IdentityComparer(Of Pat_IFC_Member).Instance)
            Dim geometryDirectMembers As HashSet(Of Pat_IFC_Member) = New HashSet(Of Pat_IFC_Member)(IdentityComparer(Of Pat_IFC_Member).Instance)

            For Each changedMember As Pat_IFC_Member In normalizedChanges.GeometryChangedMembers
                If geometryDirectMembers.Add(changedMember) Then
                    geometryChangedMembers.Add(changedMember)
                End If

                ' A member that is itself directly changed is never recorded as pulled in.
                geometryChangedMemberIdsByMember.Remove(changedMember)

                ' Children are looked up only for section-profile changes and only when a resolver
                ' was supplied; without one, the changed member alone seeds the traversal.
                If (normalizedChanges.GetFields(changedMember) And MirilioMemberInputFields.SectionProfile) <> Nothing AndAlso childResolver IsNot Nothing Then
                    Dim resolvedChildren As IEnumerable(Of Pat_IFC_Member) = Nothing

                    Try
                        ' Any exception thrown by the resolver becomes a full plan carrying its
                        ' message, and a null result is treated as no children.
                        resolvedChildren = childResolver(changedMember)
                    Catch ex As Exception
                        Return CreateFullPlan(normalizedChanges, calculationMode, $"Child member resolution failed. {ex.Message}")
                    End Try

                    For Each childMember As Pat_IFC_Member In If(resolvedChildren, Enumerable.Empty(Of Pat_IFC_Member)())
                        ' One unknown or null child abandons the whole incremental plan, not just
                        ' that child.
                        If childMember Is Nothing OrElse Not IsAcceptedMember(childMember) Then
                            Return CreateFullPlan(normalizedChanges, calculationMode, "A child member is not part of the accepted dependency graph.")
                        End If

                        ' A child already seen, either directly changed or pulled in by an earlier
                        ' member, is skipped, so the first member to claim a child stays recorded
                        ' as its source.
                        If geometryDirectMembers.Add(childMember) Then
                            geometryChangedMembers.Add(childMember)
                            geometryChangedMemberIdsByMember.Add(childMember, changedMember)
                        End If
                    Next
                End If
            Next

            ' The builder receives the accepted list, not the caller's list; the two were already
            ' confirmed identical for this path by TryValidate.
            Dim signatureCalculation As DependencyExpansionBuilder = New DependencyExpansionBuilder(normalizedChanges,
                                                                                                    _orderedMembers,
                                                                                                    geometryChangedMemberIdsByMember,
                                                                                                    callerDisplayMembersById)
            Dim linkHandler As DependencyLinkHandler = Nothing

            If signatureCalculation IsNot Nothing Then
                ' During traversal the graph reports each member it reaches through this delegate,
                ' so the builder's snapshot lists the same members the traversal returns.
                linkHandler = New DependencyLinkHandler(AddressOf signatureCalculation.AddMemberNode)
            End If

            Dim affectedMembers As IReadOnlyList(Of Pat_IFC_Member)

            Try
                ' The graph is seeded with the direct and child geometry changes; members reached
                ' only through display-only changes are not added here.
                affectedMembers = _dependencyGraph.FindReachableMembers(geometryChangedMembers, _orderedMembers, linkHandler)
            Catch ex As Exception
                Return CreateFullPlan(normalizedChanges, calculationMode, $"Dependency graph calculation failed. {ex.Message}")
            End Try

            ' Requested and effective mode are the same here because the incremental path
            ' succeeded, and the reason is empty to mark that.
            Return New CalculationPlan(calculationMode,
                                       calculationMode,
                                       normalizedChanges,
                                       affectedMembers,
                                       GetDisplayChangedMembers(normalizedChanges.DisplayChangedMembers),
                                       _contextRevision,
                                       GraphRevision,
                                       String.Empty,
                                       signatureCalculation?.CreateSnapshot(),
                                       geometryChangedMembers,
                                       geometryChangedMemberIdsByMember)
        End Function

        ''' <summary>
        ''' Leaves the accepted members and graph in place but makes TryValidate fail, and raises
        ''' the context revision so plans built earlier are stale as well.
        ''' </summary>
        Friend Sub Invalidate(ByVal reason As String)
            _isValid = False
            ' A blank reason is replaced with a generic message, so callers always get non-empty
            ' text while the model stays invalid.
            _invalidReason = If(String.IsNullOrWhiteSpace(reason), "The dependency graph is invalid.", reason)
            _contextRevision += 1
        End Sub

        Friend Sub Initialize(ByVal orderedMembers As IEnumerable(Of Pat_IFC_Member),
                              ByVal dependencyGraph As MemberDependencyGraph,
                              Optional ByVal geometrySession As ConnectionResolver = Nothing)
            If orderedMembers Is Nothing Then
                Throw New ArgumentNullException(NameOf(orderedMembers))
            End If

            If dependencyGraph Is Nothing Then
                Throw New ArgumentNullException(NameOf(dependencyGraph))
            End If

            ' The list is copied and checked for null and repeated entries before anything is
            ' assigned, so an invalid list leaves the model's fields as they were.
            Dim orderedMembersCopy As List(Of Pat_IFC_Member) = CopyOrderedMembers(orderedMembers)

            For Each orderedMember As Pat_IFC_Member In orderedMembersCopy
                ' Each accepted member is added to the supplied graph before the fields are
                ' assigned, so the graph holds them by the time TryValidate checks ContainsMember.
                dependencyGraph.AddMember(orderedMember)
            Next

            Dim dependencySignatures As Dictionary(Of Pat_IFC_Member, MemberSnapshot) = New Dictionary(Of Pat_IFC_Member, MemberSnapshot)(IdentityComparer(Of Pat_IFC_Member).Instance)

            For Each orderedMember As Pat_IFC_Member In orderedMembersCopy
                dependencySignatures.Add(orderedMember, MemberSnapshot.CreateForUi(orderedMember, MemberSnapshot.DefaultTolerance))
            Next

            ' The model fields are only assigned below, after the graph and snapshots are built,
            ' and the validity flag is reset at the same time.
            _acceptedDependencySignatures = New System.Collections.ObjectModel.ReadOnlyDictionary(Of Pat_IFC_Member, MemberSnapshot)(dependencySignatures)
            _orderedMembers = orderedMembersCopy
            _dependencyGraph = dependencyGraph
            _geometrySession = geometrySession
            _isValid = True
            _invalidReason = String.Empty
            ' Raised rather than reset, so a plan made before re-initialisation cannot match the
            ' new context.
            _contextRevision += 1
        End Sub

        ''' <summary>
        ''' Replacing the session, including with Nothing, raises the context revision because
        ''' TryValidate's session check depends on it.
        ''' </summary>
        Friend Sub AttachSession(ByVal geometrySession As ConnectionResolver)
            _geometrySession = geometrySession
            _contextRevision += 1
        End Sub

        ''' <summary>
        ''' Each check returns the first failure as a reason; a False result means the caller must
        ''' recalculate everything.
        ''' </summary>
        Friend Function TryValidate(ByVal orderedMembers As IEnumerable(Of Pat_IFC_Member), ByRef invalidReason As String) As Boolean
            invalidReason = String.Empty

            If Not _isValid Then
                invalidReason = If(String.IsNullOrWhiteSpace(_invalidReason), "The dependency graph is invalid.", _invalidReason)
                Return False
            End If

            If _dependencyGraph Is Nothing Then
                invalidReason = "No accepted dependency graph is available."
                Return False
            End If

            Dim orderedMembersCopy As List(Of Pat_IFC_Member) = Nothing

            Try
                ' A null, null-containing or duplicate list is reported as an invalid reason
                ' instead of an exception.
                orderedMembersCopy = CopyOrderedMembers(orderedMembers)
            Catch ex As Exception
                invalidReason = ex.Message
                Return False
            End Try

            If Not HasSameMembers(_orderedMembers, orderedMembersCopy) Then
                invalidReason = "Ordered member list no longer matches the accepted dependency graph."
                Return False
            End If

            ' Catches members removed from the graph after Initialize added them.
            If _orderedMembers.Any(Function(orderedMember As Pat_IFC_Member)
                                       Return Not _dependencyGraph.ContainsMember(orderedMember)
                                   End Function) Then
                invalidReason = "The accepted dependency graph no longer contains all accepted ordered members."
                Return False
            End If

            ' Skipped when no session is attached; otherwise the session's active members must
            ' match the accepted list in the same order and by reference.
            If _geometrySession IsNot Nothing AndAlso Not HasSameMembers(_orderedMembers, _geometrySession.OrderedActiveMembers) Then
                invalidReason = "Ordered member list no longer matches the accepted geometry session."
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' A plan is only reusable when the model still validates against the current list and
        ''' neither the context revision nor the graph revision has moved since the plan was built.
        ''' </summary>
        Friend Function IsResultValid(ByVal session As CalculationPlan,
                                      ByVal orderedMembers As IEnumerable(Of Pat_IFC_Member),
                                      ByRef invalidReason As String) As Boolean
            invalidReason = String.Empty

            If session Is Nothing Then
                invalidReason = "No affected-members analysis session is available."
                Return False
            End If

            If Not TryValidate(orderedMembers, invalidReason) Then
                Return False
            End If

            If session.ContextRevision <> _contextRevision Then
                invalidReason = "The affected-members analysis session belongs to an older model context."
                Return False
            End If

            If session.GraphRevision <> GraphRevision Then
                invalidReason = "The affected-members analysis session belongs to an older dependency graph."
                Return False
            End If

            Return True
        End Function

        Private Function IsAcceptedMember(ByVal member As Pat_IFC_Member) As Boolean
            ' Uses reference identity with a linear scan, so each call costs time in proportion to
            ' the accepted member count.
            Return member IsNot Nothing AndAlso _orderedMembers.Any(Function(orderedMember As Pat_IFC_Member) ReferenceEquals(orderedMember, member))
        End Function

        ''' <summary>
        ''' Marks a fallback: the first mode records what was asked for, the second forces Full, and
        ''' every accepted member is listed as affected.
        ''' </summary>
        Private Function CreateFullPlan(ByVal changes As MemberChangeSet,
                                        ByVal calculationMode As IFCIncrementalCalculationMode,
                                        ByVal invalidReason As String) As CalculationPlan
            ' Only Compare and Incremental requests get an unavailable expansion snapshot holding
            ' the reason and member count; a plain Full request gets none.
            Dim verificationSnapshot As IFCDependencyExpansionSnapshot = If(calculationMode = IFCIncrementalCalculationMode.Compare OrElse
                                                                            calculationMode = IFCIncrementalCalculationMode.Incremental,
                                                                            IFCDependencyExpansionSnapshot.CreateUnavailable(invalidReason, _orderedMembers.Count),
                                                                            Nothing)
            Return New CalculationPlan(calculationMode,
                                       IFCIncrementalCalculationMode.Full,
                                       changes,
                                       _orderedMembers,
                                       GetDisplayChangedMembers(changes.DisplayChangedMembers),
                                       _contextRevision,
                                       GraphRevision,
                                       invalidReason,
                                       verificationSnapshot,
                                       Nothing,
                                       Nothing)
        End Function

        ''' <summary>
        ''' Order-sensitive, reference-based list equality: two Nothing values count as equal, one
        ''' Nothing does not, and the same members in another order fail.
        ''' </summary>
        Private Shared Function HasSameMembers(ByVal expectedMembers As IEnumerable(Of Pat_IFC_Member), ByVal actualMembers As IEnumerable(Of Pat_IFC_Member)) As Boolean
            If expectedMembers Is Nothing OrElse actualMembers Is Nothing Then
                Return expectedMembers Is Nothing AndAlso actualMembers Is Nothing
            End If

            Dim expectedMemberList As List(Of Pat_IFC_Member) = expectedMembers.ToList()
            Dim actualMemberList As List(Of Pat_IFC_Member) = actualMembers.ToList()

            If expectedMemberList.Count <> actualMemberList.Count Then
                Return False
            End If

            For memberIndex As Integer = 0 To expectedMemberList.Count - 1
                If Not ReferenceEquals(expectedMemberList(memberIndex), actualMemberList(memberIndex)) Then
                    Return False
                End If
            Next

            Return True
        End Function

        Private Shared Function IsSupportedMode(ByVal calculationMode As IFCIncrementalCalculationMode) As Boolean
            ' Any other enumeration value is sent to a full plan by CalculateCore.
            Return calculationMode = IFCIncrementalCalculationMode.Full OrElse
                   calculationMode = IFCIncrementalCalculationMode.Compare OrElse
                   calculationMode = IFCIncrementalCalculationMode.Incremental
        End Function

        Private Shared Function CopyOrderedMembers(ByVal orderedMembers As IEnumerable(Of Pat_IFC_Member)) As List(Of Pat_IFC_Member)
            If orderedMembers Is Nothing Then
                Throw New ArgumentNullException(NameOf(orderedMembers))
            End If

            Dim orderedMembersCopy As List(Of Pat_IFC_Member) = New List(Of Pat_IFC_Member)()
            ' Duplicates are detected by object identity, not value equality, so two distinct but
            ' equal-looking members are both allowed.
            Dim distinctMembers As New HashSet(Of Pat_IFC_Member)(IdentityComparer(Of Pat_IFC_Member).Instance)

            For Each orderedMember As Pat_IFC_Member In orderedMembers
                If orderedMember Is Nothing Then
                    Throw New ArgumentException("Ordered IFC dependency graph members cannot be null.", NameOf(orderedMembers))
                End If

                If Not distinctMembers.Add(orderedMember) Then
                    Throw New ArgumentException("Duplicate ordered IFC dependency graph members are not allowed.", NameOf(orderedMembers))
                End If

                orderedMembersCopy.Add(orderedMember)
            Next

            Return orderedMembersCopy
        End Function

        Private Function GetDisplayChangedMembers(ByVal changedMemberIds As IEnumerable(Of Pat_IFC_Member)) As IReadOnlyList(Of Pat_IFC_Member)
            ' Follows the accepted order rather than the change set's order, drops members outside
            ' the accepted list and collapses repeats; a null input gives an empty list.
            Dim changedMemberIdSet As HashSet(Of Pat_IFC_Member) = New HashSet(Of Pat_IFC_Member)(If(changedMemberIds, Enumerable.Empty(Of Pat_IFC_Member)()), IdentityComparer(Of Pat_IFC_Member).Instance)
            Return _orderedMembers.Where(Function(member As Pat_IFC_Member) changedMemberIdSet.Contains(member)).ToList().AsReadOnly()
        End Function
    End Class

    ''' <summary>
    ''' An immutable record of one graph link from a source member to the member that depends on it,
    ''' with the link's kind.
    ''' </summary>
    Friend NotInheritable Class DependencyEdge
        Friend ReadOnly Property DependentMember As Pat_IFC_Member
        Friend ReadOnly Property Kind As IFCMemberDependencyEdgeKind
        Friend ReadOnly Property SourceMember As Pat_IFC_Member

        Friend Sub New(ByVal sourceMember As Pat_IFC_Member,
                       ByVal dependentMember As Pat_IFC_Member,
                       ByVal kind As IFCMemberDependencyEdgeKind)
            Me.SourceMember = sourceMember
            Me.DependentMember = dependentMember
            Me.Kind = kind
        End Sub
    End Class

    ''' <summary>
    ''' An immutable record of an identified group of members of one kind.
    ''' </summary>
    Friend NotInheritable Class DependencyGroup
        Friend ReadOnly Property Id As Long
        Friend ReadOnly Property Kind As IFCMemberDependencyGroupKind
        Friend ReadOnly Property Members As IReadOnlyList(Of Pat_IFC_Member)

        Friend Sub New(ByVal id As Long,
                       ByVal kind As IFCMemberDependencyGroupKind,
                       ByVal members As IEnumerable(Of Pat_IFC_Member))
            Me.Id = id
            Me.Kind = kind
            ' ToList takes a snapshot of the sequence, so later changes to the caller's collection
            ' do not show through Members; a null argument throws here.
            Me.Members = members.ToList().AsReadOnly()
        End Sub
    End Class
End Namespace
