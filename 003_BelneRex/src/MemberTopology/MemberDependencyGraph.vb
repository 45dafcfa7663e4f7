' Builds a directed graph of members with two kinds of links: kinded edges from a source to a
' dependent, and atomic groups whose members all reach one another. AddMember registers a member
' once and creates its per-member edge and group lists, and every other mutator calls it first, so
' later dictionary lookups by member always find an entry. Revision counts each successful change,
' while duplicate members, edges and groups leave it unchanged. FindReachableMembers walks edges
' and groups breadth-first within a caller-given scope, and HasCircularDependency runs a
' depth-first search that ignores SharedConnectionPoint edges.
Imports AlreTor
Imports BelneRex
Imports RuleCatalog

Namespace MemberTopology

    Friend NotInheritable Class MemberDependencyGraph

        Private ReadOnly _atomicGroups As List(Of DependencyGroup)
        Private ReadOnly _edges As List(Of DependencyEdge)
        Private ReadOnly _groupsByMember As Dictionary(Of Pat_IFC_Member, List(Of DependencyGroup))
        Private ReadOnly _memberSet As HashSet(Of Pat_IFC_Member)
        Private ReadOnly _members As List(Of Pat_IFC_Member)
        Private ReadOnly _edgesByMember As Dictionary(Of Pat_IFC_Member, List(Of DependencyEdge))
        ''' <summary>
        ''' Group IDs increase only when a new group is created, so the first group gets 1 and the
        ''' IDs run in sequence.
        ''' </summary>
        Private _lastGroupId As Long
        Private _revision As Long

        Public Sub New()

            _atomicGroups = New List(Of DependencyGroup)()
            _edges = New List(Of DependencyEdge)()
            _groupsByMember = New Dictionary(Of Pat_IFC_Member, List(Of DependencyGroup))(IdentityComparer(Of Pat_IFC_Member).Instance)
            _memberSet = New HashSet(Of Pat_IFC_Member)(IdentityComparer(Of Pat_IFC_Member).Instance)
            _members = New List(Of Pat_IFC_Member)()
            _edgesByMember = New Dictionary(Of Pat_IFC_Member, List(Of DependencyEdge))(IdentityComparer(Of Pat_IFC_Member).Instance)

        End Sub

        Friend ReadOnly Property AtomicGroups As IReadOnlyList(Of DependencyGroup)
            Get
                ' AsReadOnly returns a read-only view over the live list, so later additions
                ' appear through an earlier returned view.
                Return _atomicGroups.AsReadOnly()
            End Get
        End Property

        Friend ReadOnly Property Edges As IReadOnlyList(Of DependencyEdge)
            Get
                Return _edges.AsReadOnly()
            End Get
        End Property

        Friend ReadOnly Property Members As IReadOnlyList(Of Pat_IFC_Member)
            Get
                Return _members.AsReadOnly()
            End Get
        End Property

        Friend ReadOnly Property Revision As Long
            Get
                Return _revision
            End Get
        End Property

        ''' <summary>
        ''' Unlike DistinctMembers, ValidateMembers rejects null entries and duplicates by throwing,
        ''' so this factory fails rather than silently dropping bad input.
        ''' </summary>
        Friend Shared Function FromMembers(d As IEnumerable(Of Pat_IFC_Member)) As MemberDependencyGraph

            If d Is Nothing Then

                Throw New ArgumentNullException(Resources2.ResourceStrings.MembersParam())

            End If

            Dim e As MemberDependencyGraph = New MemberDependencyGraph()

            For Each f As Pat_IFC_Member In ValidateMembers(d)

                e.AddMember(f)

            Next

            Return e

        End Function

        Friend Function AddMember(d As Pat_IFC_Member) As Boolean

            If d Is Nothing Then

                Throw New ArgumentNullException(Resources2.ResourceStrings.MemberParam())

            End If

            ' Returns False for a member that is already registered, which leaves its existing
            ' edges and groups untouched.
            If Not _memberSet.Add(d) Then

                Return False

            End If

            _members.Add(d)
            _edgesByMember.Add(d, New List(Of DependencyEdge))
            _groupsByMember.Add(d, New List(Of DependencyGroup)())
            _revision += 1
            Return True

        End Function

        Friend Function AddEdge(d As Pat_IFC_Member, e As Pat_IFC_Member, f As IFCMemberDependencyEdgeKind) As Boolean

            If d Is Nothing Then

                Throw New ArgumentNullException(Resources2.ResourceStrings.SourceMemberParam())

            End If

            If e Is Nothing Then

                Throw New ArgumentNullException(Resources2.ResourceStrings.DependentMemberParam())

            End If

            ' Both endpoints are registered before the self-edge check, so rejecting A→A still
            ' adds A to the graph and may raise Revision.
            Me.AddMember(d)
            Me.AddMember(e)

            If Object.ReferenceEquals(d, e) Then

                Return False

            End If

            ' Edges are directed and are unique only per dependent and kind together, so A→B may
            ' exist once for each kind, and B→A is a separate edge.
            If _edgesByMember(d).Any(Function(g As DependencyEdge) Object.ReferenceEquals(g.DependentMember, e) AndAlso g.Kind = f) Then

                Return False

            End If

            Dim h As DependencyEdge = New DependencyEdge(d, e, f)
            _edgesByMember(d).Add(h)
            _edges.Add(h)
            _revision += 1
            Return True

        End Function

        ''' <summary>
        ''' Links every ordered pair of distinct members both ways. For three members this adds 3×2
        ''' = 6 edges, and AddEdge drops the self-pairs. The AddMember call still registers a lone
        ''' member that gets no edges.
        ''' </summary>
        Friend Sub AddConnectedMembers(d As IEnumerable(Of Pat_IFC_Member))

            If d Is Nothing Then

                Throw New ArgumentNullException(Resources2.ResourceStrings.GroupMembersParam())

            End If

            Dim e As List(Of Pat_IFC_Member) = DistinctMembers(d)

            For Each f As Pat_IFC_Member In e

                Me.AddMember(f)

                For Each g As Pat_IFC_Member In e

                    Me.AddEdge(f, g, IFCMemberDependencyEdgeKind.SharedConnectionPoint)

                Next

            Next

        End Sub

        Friend Function AddAtomicGroup(d As IEnumerable(Of Pat_IFC_Member), e As IFCMemberDependencyGroupKind) As DependencyGroup

            If d Is Nothing Then

                Throw New ArgumentNullException(Resources2.ResourceStrings.GroupMembersParam())

            End If

            Dim f As List(Of Pat_IFC_Member) = DistinctMembers(d)

            ' Nulls and repeats are removed first, so [A, A, Nothing] counts as one member and
            ' throws.
            If f.Count < 2 Then

                Throw New ArgumentException(Resources2.ResourceStrings.GroupNeedsTwoMembers(), Resources2.ResourceStrings.GroupMembersParam())

            End If

            For Each g As Pat_IFC_Member In f

                Me.AddMember(g)

            Next

            ' Groups match when their kinds are equal and their member sets are equal in any
            ' order. The existing group is returned, so repeated calls do not consume an ID or
            ' raise Revision.
            Dim h As DependencyGroup = _atomicGroups.FirstOrDefault(Function(k As DependencyGroup) As Boolean

                                                                        Return k.Kind = e AndAlso SameMembers(k.Members, f)

                                                                    End Function)

            If h IsNot Nothing Then

                Return h

            End If

            _lastGroupId += 1
            Dim i As DependencyGroup = New DependencyGroup(_lastGroupId, e, f)
            _atomicGroups.Add(i)

            For Each j As Pat_IFC_Member In f

                ' Indexing is safe because AddMember above created a group list for every member.
                _groupsByMember(j).Add(i)

            Next

            _revision += 1
            Return i

        End Function

        Friend Function ContainsMember(d As Pat_IFC_Member) As Boolean

            Return d IsNot Nothing AndAlso _memberSet.Contains(d)

        End Function

        Friend Function FindReachableMembers(d As IEnumerable(Of Pat_IFC_Member), e As IEnumerable(Of Pat_IFC_Member), Optional f As DependencyLinkHandler = Nothing) As IReadOnlyList(Of Pat_IFC_Member)

            If d Is Nothing Then

                Throw New ArgumentNullException(Resources2.ResourceStrings.StartMembersParam())

            End If

            If e Is Nothing Then

                Throw New ArgumentNullException(Resources2.ResourceStrings.MembersParam())

            End If

            ' The scope must have no nulls or duplicates. Null start members are skipped, and
            ' start members outside the scope throw.
            Dim g As List(Of Pat_IFC_Member) = ValidateMembers(e)
            Dim h As HashSet(Of Pat_IFC_Member) = New HashSet(Of Pat_IFC_Member)(g, IdentityComparer(Of Pat_IFC_Member).Instance)
            Dim i As HashSet(Of Pat_IFC_Member) = New HashSet(Of Pat_IFC_Member)(IdentityComparer(Of Pat_IFC_Member).Instance)

            For Each j As Pat_IFC_Member In d

                If j Is Nothing Then

                    Continue For

                End If

                If Not h.Contains(j) Then

                    Throw New ArgumentException(Resources2.ResourceStrings.StartMemberNotInScope(), Resources2.ResourceStrings.StartMembersParam())

                End If

                i.Add(j)

            Next

            Dim k As HashSet(Of Pat_IFC_Member) = New HashSet(Of Pat_IFC_Member)(IdentityComparer(Of Pat_IFC_Member).Instance)
            Dim l As Queue(Of Pat_IFC_Member) = New Queue(Of Pat_IFC_Member)()

            ' Seeds are enqueued in scope order. The handler sees each seed with no predecessor,
            ' edge kind or group kind.
            For Each m As Pat_IFC_Member In g

                If i.Contains(m) AndAlso k.Add(m) Then

                    l.Enqueue(m)
                    f?.Invoke(m, Nothing, Nothing, Nothing)

                End If

            Next

            Do While l.Count > 0
                Dim n As Pat_IFC_Member = l.Dequeue()
                Dim o As List(Of DependencyEdge) = Nothing

                If _edgesByMember.TryGetValue(n, o) Then

                    For Each p As DependencyEdge In o

                        ' Traversal never leaves the scope, even when an edge leads to a
                        ' registered member outside it. Set k marks members already visited, so
                        ' each is enqueued and reported once.
                        If h.Contains(p.DependentMember) AndAlso k.Add(p.DependentMember) Then

                            l.Enqueue(p.DependentMember)
                            f?.Invoke(p.DependentMember, n, p.Kind, Nothing)

                        End If

                    Next

                End If

                Dim q As List(Of DependencyGroup) = Nothing

                If _groupsByMember.TryGetValue(n, q) Then

                    For Each r As DependencyGroup In q

                        ' A group pulls in every one of its in-scope members whatever the group
                        ' kind. The handler receives the group kind instead of an edge kind.
                        For Each s As Pat_IFC_Member In r.Members

                            If h.Contains(s) AndAlso k.Add(s) Then

                                l.Enqueue(s)
                                f?.Invoke(s, n, Nothing, r.Kind)

                            End If

                        Next

                    Next

                End If

            Loop

            ' Results follow scope order, not discovery order. For example, with scope [A, B, C],
            ' start [C] and edge C→A, the result is [A, C].
            Return g.Where(Function(t As Pat_IFC_Member) k.Contains(t)).ToList().AsReadOnly()

        End Function

        ''' <summary>
        ''' A null or unregistered member yields an empty list. Otherwise dependents come back in
        ''' the order their edges were added, filtered by kind only when e has a value.
        ''' </summary>
        Friend Function GetDependentMembers(d As Pat_IFC_Member, Optional e As IFCMemberDependencyEdgeKind? = Nothing) As IReadOnlyList(Of Pat_IFC_Member)

            If d Is Nothing Then

                Return New List(Of Pat_IFC_Member)().AsReadOnly()

            End If

            Dim f As List(Of DependencyEdge) = Nothing

            If Not _edgesByMember.TryGetValue(d, f) Then

                Return New List(Of Pat_IFC_Member)().AsReadOnly()

            End If

            Return f.Where(Function(g As DependencyEdge) Not e.HasValue OrElse g.Kind = e.Value) _
                    .Select(Function(g As DependencyEdge) g.DependentMember) _
                    .ToList() _
                    .AsReadOnly()

        End Function

        Friend Function HasCircularDependency(d As IEnumerable(Of Pat_IFC_Member)) As Boolean

            If d Is Nothing Then

                Throw New ArgumentNullException(Resources2.ResourceStrings.CycleMembersParam())

            End If

            ' The visit-state map is shared across all start members, so a member finished from
            ' one start is not searched again from the next.
            Dim e As HashSet(Of Pat_IFC_Member) = New HashSet(Of Pat_IFC_Member)(DistinctMembers(d), IdentityComparer(Of Pat_IFC_Member).Instance)
            Dim f As Dictionary(Of Pat_IFC_Member, Integer) = New Dictionary(Of Pat_IFC_Member, Integer)(IdentityComparer(Of Pat_IFC_Member).Instance)

            For Each g As Pat_IFC_Member In e

                If Me.HasCycleFrom(g, e, f) Then

                    Return True

                End If

            Next

            Return False

        End Function

        Private Function HasCycleFrom(d As Pat_IFC_Member, e As HashSet(Of Pat_IFC_Member), f As Dictionary(Of Pat_IFC_Member, Integer)) As Boolean

            Dim g As Integer = 0

            ' State 1 means the member is on the current search path, so reaching it again closes
            ' a cycle. State 2 means its search has finished and found no cycle.
            If f.TryGetValue(d, g) Then

                If g = 1 Then

                    Return True

                End If

                If g = 2 Then

                    Return False

                End If

            End If

            f(d) = 1
            Dim h As List(Of DependencyEdge) = Nothing

            If _edgesByMember.TryGetValue(d, h) Then

                For Each i As DependencyEdge In h

                    ' SharedConnectionPoint edges are skipped because AddConnectedMembers always
                    ' adds them in both directions and would make every connected pair look
                    ' cyclic. Edges to members outside the checked set are also ignored.
                    If i.Kind <> IFCMemberDependencyEdgeKind.SharedConnectionPoint AndAlso e.Contains(i.DependentMember) AndAlso Me.HasCycleFrom(i.DependentMember, e, f) Then

                        Return True

                    End If

                Next

            End If

            f(d) = 2
            Return False

        End Function

        ''' <summary>
        ''' Both sides are deduplicated before the count check, so [A, A, B] and [B, A] compare as
        ''' equal.
        ''' </summary>
        Private Shared Function SameMembers(d As IEnumerable(Of Pat_IFC_Member), e As IEnumerable(Of Pat_IFC_Member)) As Boolean

            Dim f As List(Of Pat_IFC_Member) = DistinctMembers(d)
            Dim g As List(Of Pat_IFC_Member) = DistinctMembers(e)

            If f.Count <> g.Count Then

                Return False

            End If

            Dim h As HashSet(Of Pat_IFC_Member) = New HashSet(Of Pat_IFC_Member)(g, IdentityComparer(Of Pat_IFC_Member).Instance)

            Return f.All(Function(i As Pat_IFC_Member) h.Contains(i))

        End Function

        ''' <summary>
        ''' A null sequence is treated as empty and null entries are dropped. The first occurrence
        ''' of each member keeps its position.
        ''' </summary>
        Private Shared Function DistinctMembers(d As IEnumerable(Of Pat_IFC_Member)) As List(Of Pat_IFC_Member)

            Dim e As List(Of Pat_IFC_Member) = New List(Of Pat_IFC_Member)()
            Dim f As HashSet(Of Pat_IFC_Member) = New HashSet(Of Pat_IFC_Member)(IdentityComparer(Of Pat_IFC_Member).Instance)

            For Each g As Pat_IFC_Member In If(d, Enumerable.Empty(Of Pat_IFC_Member)())

                If g Is Nothing Then

                    Continue For

                End If

                If f.Add(g) Then

                    e.Add(g)

                End If

            Next

            Return e

        End Function

        Private Shared Function ValidateMembers(d As IEnumerable(Of Pat_IFC_Member)) As List(Of Pat_IFC_Member)

            Dim e As List(Of Pat_IFC_Member) = New List(Of Pat_IFC_Member)()
            Dim f As HashSet(Of Pat_IFC_Member) = New HashSet(Of Pat_IFC_Member)(IdentityComparer(Of Pat_IFC_Member).Instance)

            For Each g As Pat_IFC_Member In d

                If g Is Nothing Then

                    Throw New ArgumentException(Resources2.ResourceStrings.NullMemberInList(), Resources2.ResourceStrings.MemberListParam())

                End If

                If Not f.Add(g) Then

                    Throw New ArgumentException(Resources2.ResourceStrings.DuplicateMemberInList(), Resources2.ResourceStrings.MemberListParam())

                End If

                e.Add(g)

            Next

            Return e

        End Function

    End Class

End Namespace
