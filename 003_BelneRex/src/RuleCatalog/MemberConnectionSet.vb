' Keeps one topology snapshot per framing member and checks, restores and prepares them as a
' group. Create builds the snapshots in the order the members arrive and marks those found in the
' optional frozen set. Validate later compares against that order by position. PrepareMembers
' calls Validate on the selected snapshots and then passes them to _verify. _verify walks the
' anchor connections of the anchor-freezing snapshots and throws InvalidOperationException on the
' first reference that does not resolve to exactly one member, anchor and back-reference.
' ApplyToAll and ApplyTo call Restore on all or some snapshots, and GetConnections reads one
' snapshot's connections.
Imports AlreTor

Namespace RuleCatalog
    Friend NotInheritable Class MemberConnectionSet
        ''' <summary>
        ''' Snapshots in creation order. The field is never reassigned, and Validate relies on its
        ''' indexes matching the member list it is given.
        ''' </summary>
        Private ReadOnly _items As List(Of TopologySnapshot)
        Private Sub New(ByVal items As List(Of TopologySnapshot))
            Me._items = items
        End Sub
        ''' <summary>
        ''' A null members sequence gives an empty set. A null frozenMembers marks every snapshot as
        ''' not frozen. Membership in frozenMembers uses that set's own comparer.
        ''' </summary>
        Friend Shared Function Create(ByVal members As IEnumerable(Of Pat_IFC_Member),
                                      Optional ByVal frozenMembers As ISet(Of Pat_IFC_Member) = Nothing) As MemberConnectionSet
            Dim items = New List(Of TopologySnapshot)(
                From member In If(members, Enumerable.Empty(Of Pat_IFC_Member))
                Select TopologySnapshot.Create(member, frozenMembers IsNot Nothing AndAlso frozenMembers.Contains(member)))
            Return New MemberConnectionSet(items)
        End Function
        Friend Function GetConnections(ByVal member As Pat_IFC_Member, ByVal forceRecalc As Boolean) As IReadOnlyList(Of IFCMemConnect)
            ' Matching is by reference identity, not equality. An equal but different member
            ' object finds nothing, and the result is then Nothing. With duplicates the first
            ' snapshot wins.
            Dim memGeom = Me._items.FirstOrDefault(Function(e) e IsNot Nothing AndAlso Object.ReferenceEquals(e.Member, member))
            Return memGeom?.GetConnections(forceRecalc)
        End Function
        Friend Function Validate(ByVal members As IEnumerable(Of Pat_IFC_Member), ByRef ErrMsg As String) As Boolean
            ' Preset so that a True result still leaves a defined message in ErrMsg.
            ErrMsg = Resources2.ResourceStrings.msg_empty()
            Dim memberList = If(members, Enumerable.Empty(Of Pat_IFC_Member)).ToList()
            ' Counts must match before any per-item check. For example, 3 snapshots against 2
            ' members formats the mismatch message with 3 and then 2.
            If memberList.Count <> Me._items.Count Then
                ErrMsg = String.Format(Resources2.ResourceStrings.er_member_count_mismatch(), Me._items.Count, memberList.Count)
                Return False
            End If
            ' Snapshot and member are paired by position, so a reordered list fails even when it
            ' holds the same members. TryValidate's own message is wrapped with the zero-based
            ' index, and the first failure stops the loop.
            For i = 0 To Me._items.Count - 1
                If Not Me._items(i).TryValidate(memberList(i), ErrMsg) Then
                    ErrMsg = String.Format(Resources2.ResourceStrings.er_member_verify_failed(), i, ErrMsg)
                    Return False
                End If
            Next
            Return True
        End Function
        ''' <summary>
        ''' Calls Restore on each snapshot in list order, with no selection.
        ''' </summary>
        Friend Sub ApplyToAll()
            For Each e In Me._items
                e.Restore()
            Next
        End Sub
        Friend Sub ApplyTo(ByVal members As IEnumerable(Of Pat_IFC_Member))
            ' Selection uses the HashSet's default equality for Pat_IFC_Member. A null members
            ' argument restores nothing.
            Dim targetMembers = New HashSet(Of Pat_IFC_Member)(If(members, Enumerable.Empty(Of Pat_IFC_Member)))
            For Each memTarget In Me._items
                If memTarget IsNot Nothing AndAlso targetMembers.Contains(memTarget.Member) Then
                    memTarget.Restore()
                End If
            Next
        End Sub
        ''' <summary>
        ''' Nothing selects every snapshot. An empty sequence selects none, and _verify then returns
        ''' at once.
        ''' </summary>
        Friend Sub PrepareMembers(Optional ByVal members As IEnumerable(Of Pat_IFC_Member) = Nothing)
            Dim targetMembers As HashSet(Of Pat_IFC_Member) = Nothing
            If members IsNot Nothing Then
                targetMembers = New HashSet(Of Pat_IFC_Member)(members)
            End If
            Dim modifiedMembers = New List(Of TopologySnapshot)()
            For Each memTarget In Me._items
                If memTarget IsNot Nothing AndAlso
                    (targetMembers Is Nothing OrElse targetMembers.Contains(memTarget.Member)) Then
                    ' Each selected snapshot is validated before any cross-member check, so these
                    ' calls have already run if _verify later throws.
                    memTarget.Validate()
                    modifiedMembers.Add(memTarget)
                End If
            Next
            Me._verify(modifiedMembers)
        End Sub
        Private Sub _verify(ByVal affectedMembers As IEnumerable(Of TopologySnapshot))
            ' Only snapshots with FreezesAnchorPoints set and a member attached are checked. If
            ' there are none, nothing is verified.
            Dim memCached = (From e In If(affectedMembers, Enumerable.Empty(Of TopologySnapshot)) Where e IsNot Nothing AndAlso e.FreezesAnchorPoints AndAlso e.Member IsNot Nothing).
                ToList()
            If Not memCached.Any() Then Return

            ' Candidate targets come from every snapshot in the set, not only the affected ones,
            ' so a connection may point at any member held here.
            Dim affectedFramingMems As List(Of Pat_IFC_Member) = (From e In Me._items
                                                                  Where e IsNot Nothing AndAlso e.Member IsNot Nothing).
                                                                     Select(Function(e) e.Member).ToList()

            ' These are the members being verified. A target in this set is checked from its own
            ' side, so the claim checks below skip it.
            Dim affectedMems As New HashSet(Of Pat_IFC_Member)(From e In memCached Select e.Member)

            ' Maps a formatted panel, member and anchor key, ignoring case, to the verified member
            ' that first claimed that target anchor.
            Dim allMemberByName = New Dictionary(Of String, Pat_IFC_Member)(StringComparer.OrdinalIgnoreCase)
            For Each member In memCached
                ' Display name, used only in exception messages.
                Dim memberName = String.Format(Resources2.ResourceStrings.em_meminside_panel(),
                                               If(member.Member.PanelID, Resources2.ResourceStrings.msg_empty()),
                                               If(member.Member.MemberNum, Resources2.ResourceStrings.msg_empty()))
                For Each anchor In If(member.Member.IFCConnectionAnchors, New List(Of IFCMemberConnectionAnchor)())
                    If anchor IsNot Nothing Then
                        For Each Connect In If(anchor.Connections, New List(Of IFCMemberConnectionReference)())
                            If Connect IsNot Nothing Then

                                ' A null PanelID or MemberNum on either side is replaced by the
                                ' same resource string, so two nulls compare equal. Both parts
                                ' compare without case.
                                Dim targetMembers = (From e In affectedFramingMems
                                                     Where String.Equals(If(e.PanelID, Resources2.ResourceStrings.msg_empty()),
                                                                         If(Connect.PanelID, Resources2.ResourceStrings.msg_empty()),
                                                                         StringComparison.OrdinalIgnoreCase) AndAlso
                                                     String.Equals(If(e.MemberNum, Resources2.ResourceStrings.msg_empty()),
                                                                   If(Connect.MemberNum, Resources2.ResourceStrings.msg_empty()),
                                                                   StringComparison.OrdinalIgnoreCase)
                                                     ).ToList()

                                ' A blank target anchor ID is reported before the member-match
                                ' count, even when that count is also wrong.
                                If String.IsNullOrWhiteSpace(Connect.TargetAnchorID) Then
                                    Throw New InvalidOperationException(
                                                            String.Format(Resources2.ResourceStrings.er_connection_noTarget(),
                                                                          anchor.AnchorID,
                                                                          memberName))
                                ElseIf targetMembers.Count <> 1 Then
                                    Throw New InvalidOperationException(
                                                            String.Format(Resources2.ResourceStrings.er_connection_ambigousMember(),
                                                                          anchor.AnchorID,
                                                                          memberName))
                                End If

                                Dim TargetMember = targetMembers(0)
                                ' Anchor IDs compare with case, unlike panel IDs and member
                                ' numbers.
                                Dim targetAnchors = (From e In If(TargetMember.IFCConnectionAnchors, New List(Of IFCMemberConnectionAnchor)())
                                                     Where e IsNot Nothing AndAlso
                                                     String.Equals(If(e.AnchorID, Resources2.ResourceStrings.msg_empty()),
                                                                   Connect.TargetAnchorID,
                                                                   StringComparison.Ordinal)).
                                                         ToList()

                                If targetAnchors.Count <> 1 Then
                                    Throw New InvalidOperationException(
                                                            String.Format(Resources2.ResourceStrings.er_connection_ambigousAnchorReference(),
                                                                          anchor.AnchorID,
                                                                          memberName))
                                End If

                                Dim TargetAnchor = targetAnchors(0)
                                ' The target anchor must hold exactly one reference that points
                                ' back to this member and this source anchor, so a one-way link
                                ' fails here. For example, if member P1/M2 anchor A links to P1/M3
                                ' anchor B, then B must list P1/M2 with target A.
                                Dim TargetConnection = (From e In If(TargetAnchor.Connections, New List(Of IFCMemberConnectionReference)())
                                                        Where e IsNot Nothing AndAlso
                                                        String.Equals(If(e.PanelID, Resources2.ResourceStrings.msg_empty()),
                                                                      If(member.Member.PanelID, Resources2.ResourceStrings.msg_empty()),
                                                                      StringComparison.OrdinalIgnoreCase) AndAlso
                                                        String.Equals(If(e.MemberNum, Resources2.ResourceStrings.msg_empty()),
                                                                      If(member.Member.MemberNum, Resources2.ResourceStrings.msg_empty()),
                                                                      StringComparison.OrdinalIgnoreCase) AndAlso
                                                        String.Equals(If(e.TargetAnchorID, Resources2.ResourceStrings.msg_empty()),
                                                                      If(anchor.AnchorID, Resources2.ResourceStrings.msg_empty()),
                                                                      StringComparison.Ordinal)).ToList()

                                If TargetConnection.Count <> 1 Then
                                    Throw New InvalidOperationException(
                                                            String.Format(Resources2.ResourceStrings.er_connection_ambigousConnectionReference(),
                                                                           anchor.AnchorID, memberName))
                                End If

                                ' For a target outside the verified set, each target anchor may be
                                ' claimed by only one verified member. A second, different member
                                ' claiming the same key throws.
                                If Not affectedMems.Contains(TargetMember) Then
                                    Dim primaryKey = String.Format(Resources2.ResourceStrings.key_member_anchor(),
                                                     If(TargetMember.PanelID, Resources2.ResourceStrings.msg_empty()),
                                                     If(TargetMember.MemberNum, Resources2.ResourceStrings.msg_empty()),
                                                     If(TargetAnchor.AnchorID, Resources2.ResourceStrings.msg_empty()))
                                    Dim cachedMember As Pat_IFC_Member = Nothing
                                    If allMemberByName.TryGetValue(primaryKey, cachedMember) AndAlso
                                        Not Object.ReferenceEquals(cachedMember, member.Member) Then
                                        Throw New InvalidOperationException(
                                                        String.Format(Resources2.ResourceStrings.ers_invalid_connection_target_anchor(),
                                                                      TargetAnchor.AnchorID))
                                    End If
                                    ' Recorded after the check, so the same member reaching the
                                    ' same anchor again through another connection passes.
                                    allMemberByName(primaryKey) = member.Member
                                    ' Among the target anchor's references, exactly one may point
                                    ' to any verified member. References are matched by panel ID
                                    ' and member number only.
                                    Dim connections = (From e In If(TargetAnchor.Connections, New List(Of IFCMemberConnectionReference)())
                                                       Where e IsNot Nothing AndAlso
                                                       affectedMems.Any(Function(m) String.Equals(If(m.PanelID, Resources2.ResourceStrings.msg_empty()),
                                                                                                  If(e.PanelID, Resources2.ResourceStrings.msg_empty()),
                                                                                                  StringComparison.OrdinalIgnoreCase) AndAlso
                                                                                    String.Equals(If(m.MemberNum, Resources2.ResourceStrings.msg_empty()),
                                                                                                  If(e.MemberNum, Resources2.ResourceStrings.msg_empty()),
                                                                                                  StringComparison.OrdinalIgnoreCase))).ToList()
                                    If connections.Count <> 1 Then
                                        Throw New InvalidOperationException(
                                                            String.Format(Resources2.ResourceStrings.er_connection_ambigousFrozenConnectionReference(),
                                                                          TargetAnchor.AnchorID))
                                    End If
                                End If

                            End If
                        Next
                    End If
                Next
            Next
        End Sub
    End Class
End Namespace
