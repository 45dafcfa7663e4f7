Imports System.Globalization
Imports RuleCatalog
Imports Resources2

Namespace MemberTopology
''' <summary>
''' Разрешение зависимостей перемещения элементов
''' </summary>
Friend NotInheritable Class DependencyResolver
    ''' <summary>
    ''' Определение элементов, перемещаемых вслед за заданными
    ''' </summary>
    ''' <param name="initialState">Исходное состояние системы</param>
    ''' <param name="movedMembers">Перемещаемые элементы</param>
    ''' <param name="stationaryMembers">Элементы, с которых начинается определение зависимых</param>
    ''' <param name="sourceNonMovableMembers">Элементы, допустимые в качестве зависимых</param>
    ''' <param name="InitialValues">Исходные состояния элементов</param>
    ''' <param name="stateChangedAction">Метод, выполняемый для перемещения элементов текущего шага (элементы передаются в параметре)</param>
    ''' <param name="stateSolver">Метод пересчёта состояния системы</param>
    ''' <param name="memberAddedAction">Метод, выполняемый при добавлении элемента в набор зависимых (добавляемый элемент, исходный элемент, тип связи и тип группы), опционально</param>
    ''' <param name="memberMovedAction">Метод, выполняемый после перемещения элементов шага (перемещённые элементы и элементы, отличающиеся от исходного состояния), опционально</param>
    ''' <param name="enableMovedSelection">Флаг повторного определения зависимых от заданных и изменивших положение элементов на каждом шаге</param>
    ''' <param name="ensureAtomicGroupCompletion">Флаг проверки, что зависимых элементов меньше половины</param>
    ''' <returns>Результат перемещения элементов</returns>
    Friend Shared Function ResolveMembers(
        initialState As MemberDependencyGraph,
        movedMembers As IEnumerable(Of AlreTor.Pat_IFC_Member),
        stationaryMembers As IEnumerable(Of AlreTor.Pat_IFC_Member),
        sourceNonMovableMembers As IEnumerable(Of AlreTor.Pat_IFC_Member),
        InitialValues As IReadOnlyDictionary(Of AlreTor.Pat_IFC_Member, MemberSnapshot),
        stateChangedAction As Action(Of IReadOnlyList(Of AlreTor.Pat_IFC_Member)),
        stateSolver As Func(Of MemberDependencyGraph),
        Optional memberAddedAction As DependencyLinkHandler = Nothing,
        Optional memberMovedAction As Action(Of IReadOnlyList(Of AlreTor.Pat_IFC_Member), IReadOnlyList(Of AlreTor.Pat_IFC_Member)) = Nothing,
        Optional enableMovedSelection As Boolean = False,
        Optional ensureAtomicGroupCompletion As Boolean = False
    ) As MemberPassResult

        If initialState Is Nothing Then Throw New ArgumentNullException($"{NameOf(initialState)}")
        If movedMembers Is Nothing Then Throw New ArgumentNullException($"{NameOf(movedMembers)}")
        If stationaryMembers Is Nothing Then Throw New ArgumentNullException($"{NameOf(stationaryMembers)}")
        If sourceNonMovableMembers Is Nothing Then Throw New ArgumentNullException($"{NameOf(sourceNonMovableMembers)}")
        If InitialValues Is Nothing Then Throw New ArgumentNullException($"{NameOf(InitialValues)}")
        If stateChangedAction Is Nothing Then Throw New ArgumentNullException($"{NameOf(stateChangedAction)}")
        If stateSolver Is Nothing Then Throw New ArgumentNullException($"{NameOf(stateSolver)}")

        ' Перемещаемые элементы
        Dim AllMembers As List(Of AlreTor.Pat_IFC_Member) = movedMembers.ToList

        ' Набор перемещаемых элементов
        Dim RootMembers As HashSet(Of AlreTor.Pat_IFC_Member) = New HashSet(Of AlreTor.Pat_IFC_Member)(IdentityComparer(Of AlreTor.Pat_IFC_Member).Instance)

        ' Словарь текущих состояний перемещаемых элементов
        Dim CurrentValues As Dictionary(Of AlreTor.Pat_IFC_Member, MemberSnapshot) =
            New Dictionary(Of AlreTor.Pat_IFC_Member, MemberSnapshot)(IdentityComparer(Of AlreTor.Pat_IFC_Member).Instance)

        ' Словарь номеров элементов в исходной последовательности
        Dim MemberIndices As Dictionary(Of AlreTor.Pat_IFC_Member, Integer) =
            New Dictionary(Of AlreTor.Pat_IFC_Member, Integer)(IdentityComparer(Of AlreTor.Pat_IFC_Member).Instance)

        For Each itemMovedMember In AllMembers

            ' Duplicates are detected under IdentityComparer.
            If itemMovedMember Is Nothing OrElse
                Not RootMembers.Add(itemMovedMember) Then

                Throw New InvalidOperationException("Movable member list state is incorrect: null or duplicate found.")
            Else

                Dim elementSkewValue As MemberSnapshot = Nothing

                ' Every moved member needs a non-null initial snapshot. It seeds CurrentValues and
                ' is used to report final changes.
                If Not InitialValues.TryGetValue(itemMovedMember, elementSkewValue) OrElse
                    elementSkewValue Is Nothing Then

                    Throw New InvalidOperationException($"{NameOf(InitialValues)}")
                Else

                    If Not initialState.ContainsMember(itemMovedMember) Then
                        Throw New InvalidOperationException($"The member is not a part of the current state and cannot be moved.")
                    Else

                        CurrentValues.Add(itemMovedMember, elementSkewValue)

                        ' The index is the member's position in movedMembers, so the third member
                        ' gets 2. All link and group keys are built from these positions.
                        MemberIndices.Add(itemMovedMember, MemberIndices.Count)

                    End If ' If Not initialState.ContainsMember(itemMovedMember) Then

                End If ' If Not InitialValues.TryGetValue(itemMovedMember, elementSkewValue) Then
            End If ' If Not RootMembers.Add(itemMovedMember) Then
        Next

        ' Множество элементов, допустимых в качестве зависимых
        Dim ExcludedMembers As New HashSet(Of AlreTor.Pat_IFC_Member)(sourceNonMovableMembers, IdentityComparer(Of AlreTor.Pat_IFC_Member).Instance)

        ' sourceNonMovableMembers must be a subset of movedMembers. Duplicates collapse in the
        ' set.
        If ExcludedMembers.Any(Function(q) q Is Nothing OrElse Not RootMembers.Contains(q)) Then
            Throw New InvalidOperationException("The set of source non-movable members is incorrect (null or not corresponding to the actual state) ")
        End If

        ' Множество обнаруженных при определении цепочки зависимостей элементов
        Dim nhsNMDependentSet As New HashSet(Of AlreTor.Pat_IFC_Member)(IdentityComparer(Of AlreTor.Pat_IFC_Member).Instance)

        ' Множество элементов, ожидающих перемещения
        Dim PendingMembers As New HashSet(Of AlreTor.Pat_IFC_Member)(IdentityComparer(Of AlreTor.Pat_IFC_Member).Instance)

        ' Множество перемещённых элементов
        Dim VisitedMembers As New HashSet(Of AlreTor.Pat_IFC_Member)(IdentityComparer(Of AlreTor.Pat_IFC_Member).Instance)

        ' Множество элементов, изменивших состояние
        Dim ChangedMembers As New HashSet(Of AlreTor.Pat_IFC_Member)(IdentityComparer(Of AlreTor.Pat_IFC_Member).Instance)

        ' Множество элементов, с которых начинается определение зависимых
        Dim ForcedMembers As New HashSet(Of AlreTor.Pat_IFC_Member)(stationaryMembers, IdentityComparer(Of AlreTor.Pat_IFC_Member).Instance)

        ' stationaryMembers must be a subset of sourceNonMovableMembers.
        If ForcedMembers.Any(Function(q) q Is Nothing OrElse Not ExcludedMembers.Contains(q)) Then
            Throw New InvalidOperationException("The set of movable members is incorrect (null or not corresponding to the actual state) ")
        End If

        For Each forcedItem In AllMembers.Where(Function(q) ForcedMembers.Contains(q))

            ' Stationary members are reported first with no source. They are then already in the
            ' dependent set, so the walk below queues them without reporting them a second time.
            If nhsNMDependentSet.Add(forcedItem) AndAlso memberAddedAction IsNot Nothing Then
                memberAddedAction.Invoke(forcedItem, Nothing, Nothing, Nothing)
            End If

        Next

        ' This seeds the pending set with the stationary members and every root member rigidly
        ' grouped with them. Without it the main loop would not run at all.
        For Each movableItem In AllMembers.Where(Function(q) ForcedMembers.Contains(q))

            determineDependentMembers(initialState, movableItem, Nothing, Nothing, RootMembers, ExcludedMembers, nhsNMDependentSet, PendingMembers, memberAddedAction)

        Next

        Dim iCounter As Integer = 0

        ' The limit on passes is the larger of 32 and twice the member count. For example, 10
        ' members give 32 and 100 give 200. The multiplication is done in Long so it cannot
        ' overflow.
        Dim iRuleReleaseCount As Long = Math.Max(32L, AllMembers.Count * 2L) ' Максимальное число шагов

        ' Ключи связей текущего состояния
        Dim ExcludedEdgeKeys As New HashSet(Of String)(getAtomicGroupDictionaryCollection(initialState, RootMembers).Select(Function(q) getGroupDesrString(q, MemberIndices)), StringComparer.Ordinal)

        ' Ключи жёстких групп текущего состояния
        Dim changedStatesSet As New HashSet(Of String)(
                atomicGroupListCollection(
                initialState,
                RootMembers) _
                .Select(Function(q) getMemberGroupIDString(q, MemberIndices)),
                StringComparer.Ordinal)

        ' Основной цикл
        ' Цикл останавливается, когда не осталось элементов, ожидающих перемещения
        While PendingMembers.Count > 0

            If iCounter >= iRuleReleaseCount Then

                Throw New InvalidOperationException($"Memory overflow ({iCounter}) when process released by ring of movements.")

            End If

            If enableMovedSelection Then
                ' Stationary members and members that changed are queued again each pass, together
                ' with their rigid groups. Members already pending are skipped by the walk.
                For Each movableItem In AllMembers.Where(Function(q) ForcedMembers.Contains(q) OrElse ChangedMembers.Contains(q))

                    determineDependentMembers(initialState, movableItem, Nothing, Nothing, RootMembers, ExcludedMembers, nhsNMDependentSet, PendingMembers, memberAddedAction)

                Next
            End If

            ' With 10 members, 5 dependents already fail this check, because 5 * 2 >= 10.
            If ensureAtomicGroupCompletion _
                AndAlso nhsNMDependentSet.Count * 2L >= AllMembers.Count Then

                Throw New InvalidOperationException($"An error occurred during the ""movement ring"" analysis: " _
                                                    & $"{nhsNMDependentSet.Count} / {AllMembers.Count} independent movable elements detected (more than half).")

            End If

            ' The pending members are kept in their original order, which is the order passed to
            ' the callbacks.
            Dim allNewMovedLst As IReadOnlyList(Of AlreTor.Pat_IFC_Member) = AllMembers _
                .Where(Function(q) PendingMembers.Contains(q)).ToList.AsReadOnly

            ' Связи до перемещения
            Dim changedGroupsCollection As IReadOnlyList(Of DependencyEdge) = getAtomicGroupDictionaryCollection(initialState, RootMembers)

            ' The list for this pass is already taken, so members queued from here on wait for the
            ' next pass. The pending set is cleared every pass, so a member may be queued and
            ' moved again later.
            PendingMembers.Clear()

            ' SettledMembers are the members being moved in this step. Every other member must
            ' stay as it is.
            Dim SettledMembers As New HashSet(Of AlreTor.Pat_IFC_Member)(allNewMovedLst, IdentityComparer(Of AlreTor.Pat_IFC_Member).Instance)

            ' Элементы, не перемещаемые на текущем шаге
            Dim lstActulaMembers As List(Of AlreTor.Pat_IFC_Member) = AllMembers.Where(Function(q) Not SettledMembers.Contains(q)).ToList

            ' Signature differences are read as indices into AllMembers, so both signature sets
            ' are built from the same list in the same order.
            Dim signaturesBefore As MemberSignatureSet = MemberSignatureSet.Create(AllMembers, 0.001D)

            ' Словарь состояний неперемещаемых элементов до перемещения
            Dim currentAndSavedMovedDict As IReadOnlyDictionary(Of AlreTor.Pat_IFC_Member, MemberSnapshot) = lstActulaMembers _
                .ToDictionary(Function(q) q, Function(q) MemberSnapshot.CreateForUi(q, MemberSnapshot.DefaultTolerance), IdentityComparer(Of AlreTor.Pat_IFC_Member).Instance)

            ' The callback may change only the members passed to it. Both checks below compare
            ' every other member before and after this call, and any difference aborts the
            ' resolution.
            stateChangedAction.Invoke(allNewMovedLst)

            Dim signaturesAfter As MemberSignatureSet = MemberSignatureSet.Create(AllMembers, 0.001D)

            ' Неперемещаемые элементы, изменившие состояние
            Dim ProcessedMembers As New HashSet(Of AlreTor.Pat_IFC_Member)(
                signaturesBefore.DifferingIndices(signaturesAfter) _
                    .Where(Function(q) Not SettledMembers.Contains(AllMembers(q))) _
                    .Select(Function(q) AllMembers(q)),
                IdentityComparer(Of AlreTor.Pat_IFC_Member).Instance)

            For Each actualMember In lstActulaMembers

                ' This is a second, finer check using the 0.000001 snapshot tolerance. A member
                ' counts as disturbed if either the coarse signature or the snapshot differs.
                If Not currentAndSavedMovedDict(actualMember).Equals(MemberSnapshot.CreateForUi(actualMember, MemberSnapshot.DefaultTolerance)) Then
                    ProcessedMembers.Add(actualMember)
                End If

            Next

            If ProcessedMembers.Count > 0 Then

                ' The disturbed members are listed by name in their original order.
                Throw New InvalidOperationException(String.Format(ResourceStrings.xp(), ProcessedMembers.Count,
                                                                  String.Join(ResourceStrings.MO(), AllMembers.Where(Function(q) ProcessedMembers.Contains(q)).Select(Function(q) q.Name))))

            End If

            ' Only passes whose move passed the checks are counted. The count is compared with the
            ' limit and returned in the result.
            iCounter += 1

            ' Элементы, изменившие состояние на текущем шаге
            Dim movedWithChangedValueList As New List(Of AlreTor.Pat_IFC_Member)

            ' Элементы, отличающиеся от исходного состояния
            Dim changedFromInitialList As New List(Of AlreTor.Pat_IFC_Member)

            For Each movedElement In allNewMovedLst

                VisitedMembers.Add(movedElement)

                Dim currentSnapshot As MemberSnapshot = MemberSnapshot.CreateForUi(movedElement, MemberSnapshot.DefaultTolerance)

                ' CurrentValues starts from InitialValues, so on a member's first move this
                ' compares it with its initial snapshot.
                If Not currentSnapshot.Equals(CurrentValues(movedElement)) Then
                    movedWithChangedValueList.Add(movedElement)
                    ChangedMembers.Add(movedElement)
                End If

                If Not currentSnapshot.Equals(InitialValues(movedElement)) Then
                    changedFromInitialList.Add(movedElement)
                End If

                CurrentValues(movedElement) = currentSnapshot

            Next

            ' The second list holds only moved members that differ from their initial snapshot,
            ' not members that changed in this step.
            If memberMovedAction IsNot Nothing Then
                memberMovedAction.Invoke(allNewMovedLst, changedFromInitialList.AsReadOnly)
            End If

            ' Вычисляем новое состояние системы
            Dim Graph As MemberDependencyGraph = stateSolver.Invoke()

            ' Every member must be in the new graph, because key building and later walks look
            ' members up in it.
            If Graph Is Nothing OrElse
                AllMembers.Any(Function(q) Not Graph.ContainsMember(q)) Then

                Throw New InvalidOperationException("The system has not been fully calculated.")

            End If

            For Each atomicGroupItem In atomicGroupListCollection(Graph, RootMembers)

                ' A rigid group that now holds two or more root members and touches a visited
                ' member must have had the same key in the previous graph. The key keeps only root
                ' members, so the group may gain or lose other members, but moving may not create
                ' a rigid group of root members or change its membership.
                If atomicGroupItem.Members.Any(Function(q) VisitedMembers.Contains(q)) AndAlso Not changedStatesSet.Contains(getMemberGroupIDString(atomicGroupItem, MemberIndices)) Then

                    Throw New InvalidOperationException(ResourceStrings.xq())

                End If

            Next

            For Each cgMember As AlreTor.Pat_IFC_Member In movedWithChangedValueList
                ' Only members whose snapshot changed in this pass spread movement along links. A
                ' member that was moved but stayed the same queues nothing.
                determineEdgeDependentMembers(Graph, changedGroupsCollection, cgMember, SettledMembers, RootMembers, ExcludedMembers, nhsNMDependentSet, PendingMembers, memberAddedAction)
            Next

            ' Связи после перемещения
            Dim currentEdges As IReadOnlyList(Of DependencyEdge) = getAtomicGroupDictionaryCollection(Graph, RootMembers)

            Dim ExcludedKeys As New HashSet(Of String)(
              currentEdges.Select(Function(q) getGroupDesrString(q, MemberIndices)),
              StringComparer.Ordinal)

            ' Появившиеся и исчезнувшие связи
            Dim newEdges As IEnumerable(Of DependencyEdge) = currentEdges _
                .Where(Function(q) Not ExcludedEdgeKeys.Contains(getGroupDesrString(q, MemberIndices))) _
                .Concat(changedGroupsCollection.Where(Function(q) Not ExcludedKeys.Contains(getGroupDesrString(q, MemberIndices))))

            For Each edgeItem In newEdges

                ' ChangedMembers accumulates over all passes, so a link that appears or disappears
                ' still propagates from a source that changed in an earlier pass. Dependents
                ' already rigidly connected to the source in the new graph are skipped.
                If ChangedMembers.Contains(edgeItem.SourceMember) AndAlso
                    Not determineDependentMembers(Graph, edgeItem.SourceMember, RootMembers).Contains(edgeItem.DependentMember) Then

                    determineDependentMembers(Graph, edgeItem.DependentMember, edgeItem.SourceMember, edgeItem.Kind, RootMembers, ExcludedMembers, nhsNMDependentSet, PendingMembers, memberAddedAction)

                End If

            Next

            ' The new graph becomes the reference for the next pass. Link keys and group keys are
            ' rebuilt from it so that the next pass compares against this state.
            initialState = Graph

            ExcludedEdgeKeys = ExcludedKeys

            changedStatesSet = New HashSet(Of String)(atomicGroupListCollection(initialState, RootMembers).Select(Function(q) getMemberGroupIDString(q, MemberIndices)), StringComparer.Ordinal)

        End While ' While PendingMembers.Count > 0

        ' Both lists keep the original order. A member visited several times is listed once, and
        ' it counts as changed only if its final snapshot differs from the initial one.
        Dim visitedMemberList As List(Of AlreTor.Pat_IFC_Member) = AllMembers.Where(Function(q) VisitedMembers.Contains(q)).ToList

        Dim changedMemberList As List(Of AlreTor.Pat_IFC_Member) = visitedMemberList.Where(Function(q) Not CurrentValues(q).Equals(InitialValues(q))).ToList

        Return New MemberPassResult(visitedMemberList, changedMemberList, initialState, iCounter)

    End Function ' ResolveMembers

    ''' <summary>
    ''' Определение зависимых элементов по связям, исходящим из элемента
    ''' </summary>
    ''' <param name="stateM">State</param>
    ''' <param name="previousEdges">Edges of the previous state</param>
    ''' <param name="Source">Source element</param>
    ''' <param name="settledMembers">Members moved on the current step</param>
    ''' <param name="movedMemberSet">Moved members set</param>
    ''' <param name="flatStationaryRequired">Members allowed as dependent</param>
    ''' <param name="dependentMemberSet">Dependent members set</param>
    ''' <param name="nonMovableMemberSet">Pending members set</param>
    ''' <param name="dependsAddedAction">Member added action</param>
    Private Shared Sub determineEdgeDependentMembers(
        stateM As MemberDependencyGraph,
        previousEdges As IEnumerable(Of DependencyEdge),
        Source As AlreTor.Pat_IFC_Member,
        settledMembers As HashSet(Of AlreTor.Pat_IFC_Member),
        movedMemberSet As HashSet(Of AlreTor.Pat_IFC_Member),
        flatStationaryRequired As HashSet(Of AlreTor.Pat_IFC_Member),
        dependentMemberSet As HashSet(Of AlreTor.Pat_IFC_Member),
        nonMovableMemberSet As HashSet(Of AlreTor.Pat_IFC_Member),
        dependsAddedAction As DependencyLinkHandler
    )

        ' Элементы, связанные с исходным через жёсткие группы
        Dim reachableMembers As HashSet(Of AlreTor.Pat_IFC_Member) = determineDependentMembers(stateM, Source, movedMemberSet)

        ' Links of the graph before the move are included so that a link the move removed still
        ' carries movement to its dependent. A dependent reached through both lists is walked only
        ' once, because the walk exits when it is already pending.
        For Each edgeItem In previousEdges.Concat(getAtomicGroupDictionaryCollection(stateM, movedMemberSet)).Where(Function(q) q.SourceMember Is Source)

            If Not reachableMembers.Contains(edgeItem.DependentMember) Then

                ' A SharedConnectionPoint dependent that already moved in this step is not queued
                ' again. Dependents reached through other kinds are queued even if they moved in
                ' this step.
                If edgeItem.Kind <> BelneRex.IFCMemberDependencyEdgeKind.SharedConnectionPoint OrElse
                    Not settledMembers.Contains(edgeItem.DependentMember) Then

                    determineDependentMembers(stateM, edgeItem.DependentMember, Source, edgeItem.Kind, movedMemberSet, flatStationaryRequired, dependentMemberSet, nonMovableMemberSet, dependsAddedAction)

                End If

            End If

        Next

    End Sub ' determineEdgeDependentMembers

    ''' <summary>
    ''' Internal dependent members obtaining
    '''   algorithm
    ''' </summary>
    ''' <param name="stateM">State</param>
    ''' <param name="resolutionItem">Searched element</param>
    ''' <param name="creationSource">Element, considered as construction source for firstItem</param>
    ''' <param name="creationType">Type of creation relation between items</param>
    ''' <param name="movedMemberSet">Moved members set</param>
    ''' <param name="flatStationaryRequired">Members allowed as dependent</param>
    ''' <param name="dependentMemberSet">Dependent members set</param>
    ''' <param name="nonMovableMemberSet">Pending members set</param>
    ''' <param name="dependsAddedAction">Member added action</param>
    Private Shared Sub determineDependentMembers(
        stateM As MemberDependencyGraph,
        resolutionItem As AlreTor.Pat_IFC_Member,
        creationSource As AlreTor.Pat_IFC_Member,
        creationType As BelneRex.IFCMemberDependencyEdgeKind?,
        movedMemberSet As HashSet(Of AlreTor.Pat_IFC_Member),
        flatStationaryRequired As HashSet(Of AlreTor.Pat_IFC_Member),
        dependentMemberSet As HashSet(Of AlreTor.Pat_IFC_Member),
        nonMovableMemberSet As HashSet(Of AlreTor.Pat_IFC_Member),
        dependsAddedAction As DependencyLinkHandler
    )

        ' Every member that movement reaches must be in sourceNonMovableMembers. Otherwise the
        ' resolution stops.
        If Not flatStationaryRequired.Contains(resolutionItem) Then

            Throw New InvalidOperationException($"The check of the element ""{resolutionItem?.Name}"" ends with an error")

        End If

        ' Если элемент уже определён
        If Not nonMovableMemberSet.Add(resolutionItem) Then Exit Sub

        ' The dependent set is never cleared, so the callback runs at most once per member for the
        ' whole resolution, even when the member is moved in several passes.
        If dependentMemberSet.Add(resolutionItem) AndAlso
            dependsAddedAction IsNot Nothing Then

            dependsAddedAction.Invoke(resolutionItem, creationSource, creationType, Nothing)

        End If

        ' Очередь элементов для анализа
        Dim memberQueue As New Queue(Of AlreTor.Pat_IFC_Member)

        memberQueue.Enqueue(resolutionItem)

        ' Обработка очереди
        Do While memberQueue.Count > 0

            Dim Current As AlreTor.Pat_IFC_Member = memberQueue.Dequeue()

            For Each resolutionGroup In stateM.AtomicGroups.Where(Function(g) g.Members.Any(Function(p) p Is Current))

                For Each connectedMember As AlreTor.Pat_IFC_Member In resolutionGroup.Members

                    ' Group members outside the root set are ignored and never queued.
                    If movedMemberSet.Contains(connectedMember) Then

                        ' A root member rigidly grouped with a reached member must also be allowed
                        ' as a dependent.
                        If Not flatStationaryRequired.Contains(connectedMember) Then

                            Throw New InvalidOperationException($"Checked item ""{connectedMember?.Name}"" is not in the source set.")

                        End If

                        If nonMovableMemberSet.Add(connectedMember) Then

                            If dependentMemberSet.Add(connectedMember) AndAlso
                                dependsAddedAction IsNot Nothing Then

                                ' The report names the member it was reached from and the group
                                ' kind. The link kind is left empty.
                                dependsAddedAction.Invoke(connectedMember, Current, Nothing, resolutionGroup.Kind)

                            End If

                            memberQueue.Enqueue(connectedMember)

                        End If ' If nonMovableMemberSet.Add(connectedMember) Then

                    End If 'If movedMemberSet.Contains(connectedMember) Then

                Next ' For Each connectedMember As AlreTor.Pat_IFC_Member In resolutionGroup.Members

            Next ' For Each resolutionGroup In stateM.AtomicGroups.Where(Function(g) g.Members.Any(Function(p) p Is Current))

        Loop ' Do While memberQueue.Count > 0

    End Sub ' determineDependentMembers

    ''' <summary>
    ''' Internal dependent members obtaining algorithm for initial step
    ''' </summary>
    ''' <param name="targetState">State</param>
    ''' <param name="resolutionItem">Searched element</param>
    ''' <param name="flatStationaryRequired">Required flat stationary members set</param>
    ''' <returns>Members, which are connected with resolutionItem</returns>
    Private Shared Function determineDependentMembers(
        targetState As MemberDependencyGraph,
        resolutionItem As AlreTor.Pat_IFC_Member,
        flatStationaryRequired As HashSet(Of AlreTor.Pat_IFC_Member)
    ) As HashSet(Of AlreTor.Pat_IFC_Member)

        ' Набор обнаруженных элементов
        Dim resultDependentMemberSet As New HashSet(Of AlreTor.Pat_IFC_Member)(IdentityComparer(Of AlreTor.Pat_IFC_Member).Instance) From {resolutionItem}

        ' Очередь элементов для анализа
        Dim memberQueue As New Queue(Of AlreTor.Pat_IFC_Member)

        memberQueue.Enqueue(resolutionItem)

        ' Обработка очереди
        Do While memberQueue.Count > 0

            Dim Reached As AlreTor.Pat_IFC_Member = memberQueue.Dequeue()

            For Each resolutionGroup In targetState.AtomicGroups.Where(Function(g) g.Members.Any(Function(p) p Is Reached))

                For Each connectedMember As AlreTor.Pat_IFC_Member In resolutionGroup.Members

                    If flatStationaryRequired.Contains(connectedMember) Then

                        If resultDependentMemberSet.Add(connectedMember) Then

                            memberQueue.Enqueue(connectedMember)

                        End If ' If resultDependentMemberSet.Add(connectedMember) Then

                    End If 'If flatStationaryRequired.Contains(connectedMember) Then

                Next ' For Each connectedMember As AlreTor.Pat_IFC_Member In resolutionGroup.Members

            Next ' For Each resolutionGroup In targetState.AtomicGroups.Where(Function(g) g.Members.Any(Function(p) p Is Reached))

        Loop ' Do While memberQueue.Count > 0

        Return resultDependentMemberSet

    End Function ' determineDependentMembers

    ''' <summary>
    ''' Получение списка связей между элементами множества
    ''' </summary>
    ''' <param name="state">Состояние</param>
    ''' <param name="Members">Перемещаемое множество</param>
    ''' <returns>Список связей</returns>
    Private Shared Function getAtomicGroupDictionaryCollection(state As MemberDependencyGraph, Members As HashSet(Of AlreTor.Pat_IFC_Member)) As IReadOnlyList(Of DependencyEdge)

        ' Only links with both ends in the set are kept. Key building throws for a member that has
        ' no index.
        Return state.Edges _
            .Where(Function(q) Members.Contains(q.SourceMember) AndAlso
                                Members.Contains(q.DependentMember)
                  ).ToList.AsReadOnly

    End Function ' getAtomicGroupDictionaryCollection

    ''' <summary>
    ''' Получение жёстких групп, содержащих не менее двух элементов множества
    ''' </summary>
    ''' <param name="state">Состояние</param>
    ''' <param name="AllowedMembers">Перемещаемое множество</param>
    ''' <returns>Жёсткие группы</returns>
    Private Shared Function atomicGroupListCollection(
        state As MemberDependencyGraph,
        AllowedMembers As HashSet(Of AlreTor.Pat_IFC_Member)
    ) As IEnumerable(Of DependencyGroup)

        ' Skip(1).Any() means at least two members of the set. A group with one root member and
        ' three others is left out.
        Return state.AtomicGroups _
            .Where(Function(q) q.Members.Where(Function(r) AllowedMembers.Contains(r)).Skip(1).Any())

    End Function ' atomicGroupListCollection

    ''' <summary>
    ''' Получение строки ключа жёсткой группы
    ''' </summary>
    ''' <param name="atomicGroup">Атомарная группа</param>
    ''' <param name="IndexMap">Словарь позиций элементов в последовательности</param>
    ''' <returns>Строка атомарной группы</returns>
    Private Shared Function getMemberGroupIDString(atomicGroup As DependencyGroup, IndexMap As IReadOnlyDictionary(Of AlreTor.Pat_IFC_Member, Integer)) As String

        ' Indices are sorted so the key does not depend on member order inside the group. For
        ' example, kind 1 with members at indices 4 and 2 gives "1ID", then 2 and 4 joined by the
        ' separator. Members without an index are dropped.
        Return CInt(atomicGroup.Kind).ToString(CultureInfo.InvariantCulture) &
                "ID" & String.Join(ResourceStrings.u(),
                                   atomicGroup.Members _
                                    .Where(Function(q) IndexMap.ContainsKey(q)) _
                                    .Select(Function(q) IndexMap(q)) _
                                    .OrderBy(Function(q) q))

    End Function ' getMemberGroupIDString

    ''' <summary>
    ''' Получение строки ключа связи
    ''' </summary>
    ''' <param name="groupDependency">Связь</param>
    ''' <param name="memberOrderDictionary">Словарь позиций элементов в последовательности</param>
    ''' <returns>Строка ключа связи</returns>
    Private Shared Function getGroupDesrString(groupDependency As DependencyEdge, memberOrderDictionary As IReadOnlyDictionary(Of AlreTor.Pat_IFC_Member, Integer)) As String

        If Not memberOrderDictionary.ContainsKey(groupDependency.SourceMember) _
            OrElse Not memberOrderDictionary.ContainsKey(groupDependency.DependentMember) Then

            Throw New InvalidOperationException("Source member is not in cyclic state set.")

        End If ' If Not memberOrderDictionary.ContainsKey(SourceMember) OrElse Not memberOrderDictionary.ContainsKey(DependentMember) Then

        ' For example, kind 2 from the member at index 0 to the member at index 3 gives "2-0-3".
        ' The key uses original positions, so it stays stable across graphs returned by the
        ' solver.
        Return $"{CInt(groupDependency.Kind)}-{memberOrderDictionary(groupDependency.SourceMember)}-{memberOrderDictionary(groupDependency.DependentMember)}"

    End Function ' getGroupDesrString

End Class ' Class DependencyResolver
End Namespace
