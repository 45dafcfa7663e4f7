' Renumbers the members and member groups of an AlreTor.Pat_Panel, and checks that numeric
' references between members still resolve once some member numbers are removed. Member numbers
' are text that one parser splits into an integer plus an optional suffix, and a compiled regex
' finds member references inside factor text. A renumbering plan is a pair of old-to-new
' dictionaries, for members and for groups. ApplyRenumbering pushes a plan through every member
' list of the panel and through the semicolon-separated entry strings, then re-sorts all of them
' by the new numbers. The validators return False and fill a ByRef message at the first reference
' that no longer resolves.
Imports System.Text.RegularExpressions
Imports App.Text

Namespace Grouping
''' <summary>
''' Holds only shared members, so all state lives in the panel and entry lists passed to each call.
''' </summary>
Friend NotInheritable Class PanelNumbering
#Region " Fields "
    ''' <summary>
    ''' Shared by validation and RenumberReferences; capture group 1 of each match must hold the
    ''' referenced member number, because every caller converts it with CInt.
    ''' </summary>
    Private Shared ReadOnly MemberRefPattern As New Regex(StringTable.b(), RegexOptions.Compiled)
#End Region ' Fields

#Region " Constructors "
    ''' <summary>
    ''' Private so the class cannot be instantiated.
    ''' </summary>
    Private Sub New()
    End Sub
#End Region ' Constructors


#Region " Check "
    ''' <summary>
    ''' Splits on ';' and looks only at the first field, which is a comma list of member numbers.
    ''' Each item is trimmed and compared to value ordinally, with no number parsing, so "3" does
    ''' not match "03".
    ''' </summary>
    Friend Shared Function MatchesFirstEntry(ByVal entry As String, ByVal value As String) As Boolean
        If String.IsNullOrWhiteSpace(entry) OrElse String.IsNullOrWhiteSpace(value) Then Return False
        Dim parts() As String = entry.Split(";"c)
        If parts.Length = 0 Then Return False
        Return PanelNumbering.ContainsListItem(parts(0), value)
    End Function ' MatchesFirstEntry

    ''' <summary>
    ''' Returns True when no member outside the entries' numbers refers, through any of its four
    ''' factor texts, to a number missing from the surviving set. A null panel or member list counts
    ''' as valid.
    ''' </summary>
    Friend Shared Function ValidateMemberReferences(ByVal panel As AlreTor.Pat_Panel, ByVal entries As IEnumerable(Of String), ByRef message As String) As Boolean
        ' The message is reset before any early return, so the caller never keeps text from an
        ' earlier call.
        message = StringTable.C()
        If panel Is Nothing OrElse panel.Members Is Nothing Then Return True

        ' Each entry string goes whole through TryParseMemberNum, so only entries that are a bare
        ' member number, with or without a suffix, add to this set.
        Dim entryNums As HashSet(Of Integer) = PanelNumbering.ParseMemberNums(entries)
        Dim memberNums As HashSet(Of Integer) = PanelNumbering.GetMemberNums(panel.Members)

        ' After this loop memberNums holds only the panel numbers that survive removal. For
        ' example, members {1,2,3} minus entries {2} leaves {1,3}.
        For Each entryNum As Integer In entryNums
            memberNums.Remove(entryNum)
        Next ' entryNum

        ' Members that are themselves being removed are skipped, so references among removed
        ' members are not reported.
        For Each member As AlreTor.Pat_Member In panel.Members
            Dim memberNum As Integer
            If Not PanelNumbering.TryParseMemberNum(member.MemberNum, memberNum) Then Continue For
            If entryNums.Contains(memberNum) Then Continue For

            ' Stops at the first failing factor. The checks run in the order shown, so one member
            ' can report at most one factor.
            If Not ValidateFactorReferences(member, member.PG_Rxfac, StringTable.c(), memberNums, entryNums, message) Then Return False
            If Not ValidateFactorReferences(member, member.PG_Ryfac, StringTable.D(), memberNums, entryNums, message) Then Return False
            If Not ValidateFactorReferences(member, member.PG_Rminfac, StringTable.d(), memberNums, entryNums, message) Then Return False
            If Not ValidateFactorReferences(member, member.PG_Bendlenfac, StringTable.E(), memberNums, entryNums, message) Then Return False
        Next ' member

        Return True
    End Function ' ValidateMemberReferences

    ''' <summary>
    ''' Checks the entries that survive against removedNums and fails when fields 2 to 5 of a
    ''' surviving entry reference a removed number. With nothing removed there is nothing to break,
    ''' so the method returns True at once.
    ''' </summary>
    Friend Shared Function ValidateEntryReferences(ByVal entries As IEnumerable(Of String), ByVal removedNums As ISet(Of Integer), ByRef message As String) As Boolean
        message = StringTable.C()
        If entries Is Nothing OrElse removedNums Is Nothing OrElse removedNums.Count = 0 Then Return True

        For Each entry As String In entries
            If String.IsNullOrWhiteSpace(entry) Then Continue For

            Dim parts() As String = entry.Split(";"c)
            ' Entries with fewer than three fields have no reference fields to scan.
            If parts.Length < 3 Then Continue For

            Dim entryNum As Integer
            ' A first field holding a comma list such as "3,4" fails to parse, so that entry is
            ' skipped in the same way as an entry that is itself removed.
            If Not PanelNumbering.TryParseMemberNum(parts(0), entryNum) OrElse removedNums.Contains(entryNum) Then Continue For

            ' The upper bound is clamped to the last field. For example, a four-field entry scans
            ' indexes 2 and 3 only.
            For partIndex As Integer = 2 To Math.Min(5, parts.Length - 1)
                For Each refMatch As Match In PanelNumbering.MemberRefPattern.Matches(parts(partIndex))
                    ' The regex must capture digits only in group 1, or CInt throws here.
                    Dim refNum As Integer = CInt(refMatch.Groups(1).Value)
                    If Not removedNums.Contains(refNum) Then Continue For

                    message = String.Format(StringTable.e(), parts(0), refNum)
                    Return False
                Next ' refMatch
            Next ' partIndex
        Next ' entry

        Return True
    End Function ' ValidateEntryReferences

    ''' <summary>
    ''' Checks one factor text of one member. Each reference must be in memberNums, the set that
    ''' survives. The message depends on whether a missing number is one being removed or one that
    ''' never existed.
    ''' </summary>
    Private Shared Function ValidateFactorReferences(ByVal member As AlreTor.Pat_Member, ByVal factorText As String, ByVal factorName As String, ByVal memberNums As HashSet(Of Integer), ByVal entryNums As HashSet(Of Integer), ByRef message As String) As Boolean
        If String.IsNullOrWhiteSpace(factorText) Then Return True

        For Each refMatch As Match In PanelNumbering.MemberRefPattern.Matches(factorText)
            Dim refNum As Integer = CInt(refMatch.Groups(1).Value)
            ' The first reference not in the surviving set decides the result. Later matches are
            ' never examined.
            If memberNums.Contains(refNum) Then Continue For

            ' The F format receives refNum twice, which is why it takes one argument more than the
            ' f format.
            If entryNums.Contains(refNum) Then
                message = String.Format(StringTable.F(), member.MemberNum, factorName, refNum, refNum)
            Else
                message = String.Format(StringTable.f(), member.MemberNum, factorName, refNum)
            End If
            Return False
        Next ' refMatch

        Return True
    End Function ' ValidateFactorReferences
#End Region ' Check

#Region " Apply "
    ''' <summary>
    ''' Compacts the panel numbering as it stands. Members become 1..n in ascending order of their
    ''' old numbers, and groups become 1..m independently, with no grouping of member numbers by
    ''' group. Returns False, and changes nothing, for a missing or empty member list.
    ''' </summary>
    Friend Shared Function RenumberPanel(ByVal panel As AlreTor.Pat_Panel, ByVal entries As IList(Of String)) As Boolean
        If panel Is Nothing OrElse panel.Members Is Nothing Then Return False
        If panel.Members.Count = 0 Then Return False

        ' Both maps are built only from panel.Members, so numbers that appear only in the other
        ' lists or in entries stay as they are.
        Dim memberMap As Dictionary(Of Integer, Integer) = PanelNumbering.BuildMemberNumMap(panel.Members)
        Dim groupMap As Dictionary(Of Integer, Integer) = PanelNumbering.BuildGroupNumMap(panel.Members)

        PanelNumbering.ApplyRenumbering(panel, entries, memberMap, groupMap)
        Return True
    End Function ' RenumberPanel
#End Region ' Apply

#Region " Compact "
    ''' <summary>
    ''' Plans numbering in which group order comes first. Groups keep the preferred order where it
    ''' names existing groups, then any remaining groups follow in ascending order. Members are
    ''' numbered consecutively group by group, and ungrouped members get the numbers after those.
    ''' </summary>
    Friend Shared Function BuildRenumberPlan(ByVal panel As AlreTor.Pat_Panel, ByVal preferredGroupOrder As IEnumerable(Of Integer)) As MemberGroupMap
        ' INPUT: member.GroupNum values
        Dim memberMap As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)()
        Dim groupMap As Dictionary(Of Integer, Integer) = New Dictionary(Of Integer, Integer)()
        Dim sortedGroups As List(Of Integer) = New List(Of Integer)()

        ' A null panel yields empty maps and an empty group order.
        If panel Is Nothing OrElse panel.Members Is Nothing Then Return New MemberGroupMap(memberMap, groupMap, sortedGroups)

        Dim groupNums As HashSet(Of Integer) = New HashSet(Of Integer)()
        For Each member As AlreTor.Pat_Member In panel.Members
            ' Group numbers of zero or below mean "no group" and are not renumbered.
            If member IsNot Nothing AndAlso member.GroupNum > 0 Then groupNums.Add(member.GroupNum)
        Next ' member

        sortedGroups = (From sortedGroup As Integer In groupNums Order By sortedGroup Ascending Select sortedGroup).ToList()

        ' let's see if we can preserve the group renumbering as much as possible
        Dim groupOrder As List(Of Integer) = New List(Of Integer)()
        Dim seenGroups As HashSet(Of Integer) = New HashSet(Of Integer)()
        ' Entries in preferredGroupOrder that are unknown or repeated are ignored. For example,
        ' groups {3,5,7} with preference [7,9,3,7] give the order [7,3], with 5 appended after.
        If preferredGroupOrder IsNot Nothing Then
            For Each preferredGroup As Integer In preferredGroupOrder
                If Not groupNums.Contains(preferredGroup) Then Continue For
                If Not seenGroups.Add(preferredGroup) Then Continue For
                groupOrder.Add(preferredGroup)
            Next ' preferredGroup
        End If

        ' Groups the preference did not mention are appended in ascending order, so every existing
        ' group appears exactly once.
        For Each remainingGroup As Integer In sortedGroups
            If Not seenGroups.Add(remainingGroup) Then Continue For
            groupOrder.Add(remainingGroup)
        Next ' remainingGroup

        ' apply the new group number
        For groupIndex As Integer = 0 To groupOrder.Count - 1
            ' Continuing the example, the map is 7→1, 3→2 and 5→3. Unlike BuildGroupNumMap,
            ' identity pairs are kept in this map.
            groupMap(groupOrder(groupIndex)) = groupIndex + 1
        Next ' groupIndex

        ' now assign new member numbers, grouped together
        Dim nextNum As Integer = 1
        ' A member number shared by members in two groups is assigned once, in the first group
        ' reached.
        Dim assignedNums As HashSet(Of Integer) = New HashSet(Of Integer)()

        For Each groupNum As Integer In groupOrder
            Dim currentGroup As Integer = groupNum
            ' currentGroup copies the loop variable so the deferred LINQ query captures a fixed
            ' value for each iteration.
            Dim groupMembers As IEnumerable(Of AlreTor.Pat_Member) = From groupMember As AlreTor.Pat_Member In panel.Members Where groupMember IsNot Nothing AndAlso groupMember.GroupNum = currentGroup
            ' GetMemberNums drops suffixed and unparsable numbers, so those members keep their
            ' text unchanged.
            Dim groupMemberNums As List(Of Integer) = (From groupMemberNum As Integer In PanelNumbering.GetMemberNums(groupMembers) Order By groupMemberNum Ascending Select groupMemberNum).ToList()

            For Each memberNum As Integer In groupMemberNums
                ' For example, group 7 holding old members {4,9} and group 3 holding {1} give 4→1,
                ' 9→2 and 1→3.
                If Not assignedNums.Add(memberNum) Then Continue For
                memberMap(memberNum) = nextNum
                nextNum += 1
            Next ' memberNum
        Next ' groupNum

        ' Members in no group, or with a number not yet mapped, follow in ascending order of their
        ' old numbers.
        For Each otherNum As Integer In (From allNum As Integer In PanelNumbering.GetMemberNums(panel.Members) Order By allNum Ascending)
            If Not assignedNums.Add(otherNum) Then Continue For
            memberMap(otherNum) = nextNum
            nextNum += 1
        Next ' otherNum

        ' The early return above passes the empty sortedGroups list, while this one passes the
        ' group order that was actually used.
        Return New MemberGroupMap(memberMap, groupMap, groupOrder)
    End Function ' BuildRenumberPlan

    ''' <summary>
    ''' Builds the group-ordered plan and applies it only when the plan reports changes. Returns
    ''' whether anything was applied.
    ''' </summary>
    Friend Shared Function RenumberIfChanged(ByVal panel As AlreTor.Pat_Panel, ByVal entries As IList(Of String), ByVal preferredGroupOrder As IEnumerable(Of Integer)) As Boolean
        Dim plan As MemberGroupMap = PanelNumbering.BuildRenumberPlan(panel, preferredGroupOrder)
        If Not plan.HasChanges Then Return False

        PanelNumbering.ApplyRenumbering(panel, entries, plan.MemberMap, plan.GroupMap)
        Return True
    End Function ' RenumberIfChanged

    Friend Shared Function GetOrderedGroupNumbers(ByVal panel As AlreTor.Pat_Panel, ByVal preferredGroupOrder As IEnumerable(Of Integer)) As List(Of Integer)
        ' The order is the plan's group order, re-sorted by the lowest class rank in each group.
        ' LINQ Order By is stable, so groups with equal rank keep the plan order.
        Return (From groupNum As Integer In PanelNumbering.BuildRenumberPlan(panel, preferredGroupOrder).OrderedGroupNumbers Order By PanelNumbering.GetGroupClassRank(panel, groupNum) Ascending).ToList()
    End Function ' GetOrderedGroupNumbers

    Friend Shared Function IsGroupOrderStable(ByVal panel As AlreTor.Pat_Panel, ByVal preferredGroupOrder As IEnumerable(Of Integer)) As Boolean
        Dim plan As MemberGroupMap = PanelNumbering.BuildRenumberPlan(panel, preferredGroupOrder)
        ' True when sorting by class rank would not move any group. The plan's own order is fed
        ' back as the preference, so only class rank can reorder it.
        Return plan.OrderedGroupNumbers.SequenceEqual(PanelNumbering.GetOrderedGroupNumbers(panel, plan.OrderedGroupNumbers))
    End Function ' IsGroupOrderStable

    ''' <summary>
    ''' Returns the lowest recommended class rank among the group's members. A null panel or a group
    ''' with no members ranks Integer.MaxValue and sorts last.
    ''' </summary>
    Private Shared Function GetGroupClassRank(ByVal panel As AlreTor.Pat_Panel, ByVal groupNum As Integer) As Integer
        If panel Is Nothing OrElse panel.Members Is Nothing Then Return Integer.MaxValue

        Dim ranks As List(Of Integer) = (From member As AlreTor.Pat_Member In panel.Members
            Where member IsNot Nothing AndAlso member.GroupNum = groupNum
            Select AlreTor.Pat_Panel.GetRecommendedMemberClassRank(member.MClass)).ToList()

        If ranks.Count = 0 Then Return Integer.MaxValue
        Return ranks.Min()
    End Function ' GetGroupClassRank

    ''' <summary>
    ''' Applies old-to-new maps to every member list, to IFC-specific fields and to entries, then
    ''' re-sorts everything by the new numbers. Sorting must come last, because it reads the
    ''' renumbered text.
    ''' </summary>
    Private Shared Sub ApplyRenumbering(ByVal panel As AlreTor.Pat_Panel, ByVal entries As IList(Of String), ByVal memberMap As Dictionary(Of Integer, Integer), ByVal groupMap As Dictionary(Of Integer, Integer))
        ' One member object can sit in several lists. Without this set it would be mapped twice;
        ' for example, with 3→2 and 2→1, member 3 would end up as 1.
        Dim visited As New HashSet(Of AlreTor.Pat_Member)
        ' panel.Members goes first, so its objects are marked visited before the other lists reach
        ' them.
        PanelNumbering.RenumberMembers(panel.Members, memberMap, groupMap, visited)
        PanelNumbering.RenumberMembers(panel.AllMembers, memberMap, groupMap, visited)
        PanelNumbering.RenumberMembers(panel.AllSubMembers, memberMap, groupMap, visited)
        PanelNumbering.RenumberMembers(panel.QuadMembers, memberMap, groupMap, visited)
        PanelNumbering.RenumberMembers(panel.QuadSubMembers, memberMap, groupMap, visited)
        PanelNumbering.RenumberMembers(panel.DSymmMembers, memberMap, groupMap, visited)
        PanelNumbering.RenumberIfcMembers(panel.IFC_Members, memberMap, groupMap, visited)
        ' Entries carry no object identity, so they are renumbered by text and need no visited
        ' tracking.
        PanelNumbering.RenumberEntries(entries, memberMap, groupMap)
        ' Each list is sorted in place, so callers holding these list references see the new
        ' order.
        PanelNumbering.SortMembers(Of AlreTor.Pat_Member)(panel.Members)
        PanelNumbering.SortMembers(Of AlreTor.Pat_Member)(panel.AllMembers)
        PanelNumbering.SortMembers(Of AlreTor.Pat_Member)(panel.AllSubMembers)
        PanelNumbering.SortMembers(Of AlreTor.Pat_Member)(panel.QuadMembers)
        PanelNumbering.SortMembers(Of AlreTor.Pat_Member)(panel.QuadSubMembers)
        PanelNumbering.SortMembers(Of AlreTor.Pat_Member)(panel.DSymmMembers)
        PanelNumbering.SortMembers(Of AlreTor.Pat_IFC_Member)(panel.IFC_Members)
        PanelNumbering.SortEntries(entries)
    End Sub ' ApplyRenumbering

    ''' <summary>
    ''' Returns one past the highest plain member number. Gaps are not reused, so {1,2,7} gives 8. A
    ''' null panel, or one with no parsable numbers, gives 1.
    ''' </summary>
    Friend Shared Function GetNextMemberNum(ByVal panel As AlreTor.Pat_Panel) As Integer
        If panel Is Nothing OrElse panel.Members Is Nothing Then Return 1

        Dim memberNums As HashSet(Of Integer) = PanelNumbering.GetMemberNums(panel.Members)
        If memberNums.Count = 0 Then Return 1
        Return memberNums.Max() + 1
    End Function ' GetNextMemberNum

    ''' <summary>
    ''' Returns one past the highest positive group number, or 1 when there is none. Gaps are not
    ''' reused.
    ''' </summary>
    Friend Shared Function GetNextGroupNum(ByVal panel As AlreTor.Pat_Panel) As Integer
        If panel Is Nothing OrElse panel.Members Is Nothing Then Return 1

        Dim groupNums As HashSet(Of Integer) = PanelNumbering.GetGroupNums(panel.Members)
        If groupNums.Count = 0 Then Return 1
        Return groupNums.Max() + 1
    End Function ' GetNextGroupNum

    ''' <summary>
    ''' Compacts the sorted numbers to 1..n. For example, {2,5,9} maps 2→1, 5→2 and 9→3. Numbers
    ''' already in place are left out, so {1,4} yields only 4→2.
    ''' </summary>
    Private Shared Function BuildMemberNumMap(ByVal members As IEnumerable(Of AlreTor.Pat_Member)) As Dictionary(Of Integer, Integer)
        Dim sortedNums As List(Of Integer) = (From memberNum As Integer In PanelNumbering.GetMemberNums(members) Order By memberNum Ascending).ToList()
        Dim numMap As New Dictionary(Of Integer, Integer)()
        For index As Integer = 0 To sortedNums.Count - 1
            Dim newNum As Integer = index + 1
            ' Identity pairs are skipped, so an empty map means nothing needs to move. MapNumber
            ' and RenumberMemberNumText leave unmapped numbers as they are.
            If sortedNums(index) = newNum Then Continue For
            numMap(sortedNums(index)) = newNum
        Next ' index

        Return numMap
    End Function ' BuildMemberNumMap

    ''' <summary>
    ''' Compacts positive group numbers to 1..m in the same way as BuildMemberNumMap, and skips
    ''' identity pairs.
    ''' </summary>
    Private Shared Function BuildGroupNumMap(ByVal members As IEnumerable(Of AlreTor.Pat_Member)) As Dictionary(Of Integer, Integer)
        Dim sortedNums As List(Of Integer) = (From groupNum As Integer In PanelNumbering.GetGroupNums(members) Order By groupNum Ascending).ToList()
        Dim numMap As New Dictionary(Of Integer, Integer)()
        For index As Integer = 0 To sortedNums.Count - 1
            Dim newNum As Integer = index + 1
            If sortedNums(index) = newNum Then Continue For
            numMap(sortedNums(index)) = newNum
        Next ' index

        Return numMap
    End Function ' BuildGroupNumMap

    ''' <summary>
    ''' Collects distinct member numbers that parse as an integer with no recognised suffix
    ''' stripped. Null members are skipped, and duplicates collapse into one entry.
    ''' </summary>
    Private Shared Function GetMemberNums(ByVal members As IEnumerable(Of AlreTor.Pat_Member)) As HashSet(Of Integer)
        Dim memberNums As New HashSet(Of Integer)()
        If members Is Nothing Then Return memberNums

        Dim memberNum As Integer
        For Each member As AlreTor.Pat_Member In members
            If member Is Nothing Then Continue For
            Dim suffix As String = StringTable.C()
            ' A member whose parsed suffix differs from the parser's starting default is left out,
            ' so it is neither mapped nor counted as a surviving member.
            If Not PanelNumbering.TryParseMemberNum(member.MemberNum, memberNum, suffix) OrElse suffix <> StringTable.C() Then Continue For
            memberNums.Add(memberNum)
        Next ' member

        Return memberNums
    End Function ' GetMemberNums

    ''' <summary>
    ''' Unlike GetMemberNums, suffixed numbers are kept here under their integer part.
    ''' </summary>
    Private Shared Function ParseMemberNums(ByVal values As IEnumerable(Of String)) As HashSet(Of Integer)
        Dim memberNums As New HashSet(Of Integer)()
        If values Is Nothing Then Return memberNums

        Dim memberNum As Integer
        For Each value As String In values
            If Not PanelNumbering.TryParseMemberNum(value, memberNum) Then Continue For
            memberNums.Add(memberNum)
        Next ' value

        Return memberNums
    End Function ' ParseMemberNums

    ''' <summary>
    ''' Only positive group numbers count, which matches how the plan builders treat zero or
    ''' negative groups as ungrouped.
    ''' </summary>
    Private Shared Function GetGroupNums(ByVal members As IEnumerable(Of AlreTor.Pat_Member)) As HashSet(Of Integer)
        Dim groupNums As New HashSet(Of Integer)()
        If members Is Nothing Then Return groupNums

        For Each member As AlreTor.Pat_Member In members
            ' Non-positive group numbers are treated as "no group".
            If member Is Nothing OrElse member.GroupNum <= 0 Then Continue For
            groupNums.Add(member.GroupNum)
        Next ' member

        Return groupNums
    End Function ' GetGroupNums

    ''' <summary>
    ''' A null list is skipped. The shared visited set is what prevents double mapping across lists.
    ''' </summary>
    Private Shared Sub RenumberMembers(ByVal members As IEnumerable(Of AlreTor.Pat_Member), ByVal memberMap As Dictionary(Of Integer, Integer), ByVal groupMap As Dictionary(Of Integer, Integer), ByVal visited As HashSet(Of AlreTor.Pat_Member))
        If members Is Nothing Then Return

        For Each member As AlreTor.Pat_Member In members
            PanelNumbering.RenumberMember(member, memberMap, groupMap, visited)
        Next ' member
    End Sub ' RenumberMembers

    ''' <summary>
    ''' Rewrites every numbered field of one member: its own number, its group, its main-member
    ''' connections, the four factor reference texts and both IFC connection lists.
    ''' </summary>
    Private Shared Sub RenumberMember(ByVal member As AlreTor.Pat_Member, ByVal memberMap As Dictionary(Of Integer, Integer), ByVal groupMap As Dictionary(Of Integer, Integer), ByVal visited As HashSet(Of AlreTor.Pat_Member))
        If member Is Nothing Then Return
        ' This guard is the only place visited is checked, so each object is mapped at most once
        ' per ApplyRenumbering call.
        If visited.Contains(member) Then Return

        visited.Add(member)
        ' Suffixes are kept, so an old number mapped to 3 keeps whatever suffix it carried.
        member.MemberNum = PanelNumbering.RenumberMemberNumText(member.MemberNum, memberMap)
        member.GroupNum = PanelNumbering.MapNumber(member.GroupNum, groupMap)
        ' MainMemConnect is a '|'-separated list. Items are trimmed, so spaces around the
        ' separators are lost on rewrite.
        member.MainMemConnect = PanelNumbering.RenumberDelimited(member.MainMemConnect, "|"c, memberMap)
        member.PG_Rxfac = PanelNumbering.RenumberReferences(member.PG_Rxfac, memberMap)
        member.PG_Ryfac = PanelNumbering.RenumberReferences(member.PG_Ryfac, memberMap)
        member.PG_Rminfac = PanelNumbering.RenumberReferences(member.PG_Rminfac, memberMap)
        member.PG_Bendlenfac = PanelNumbering.RenumberReferences(member.PG_Bendlenfac, memberMap)
        ' Connection objects are changed in place, and the lists themselves are not replaced.
        PanelNumbering.RenumberConnections(member.StartIFCMemConnect, memberMap)
        PanelNumbering.RenumberConnections(member.EndIFCMemConnect, memberMap)
    End Sub ' RenumberMember

    ''' <summary>
    ''' The generic constraint on SortMembers shows that Pat_IFC_Member derives from Pat_Member, so
    ''' the shared visited set and RenumberMember both apply to these members.
    ''' </summary>
    Private Shared Sub RenumberIfcMembers(ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member), ByVal memberMap As Dictionary(Of Integer, Integer), ByVal groupMap As Dictionary(Of Integer, Integer), ByVal visited As HashSet(Of AlreTor.Pat_Member))
        If members Is Nothing Then Return

        For Each member As AlreTor.Pat_IFC_Member In members
            ' RenumberMember ignores null, but the IFC-only fields below need their own null
            ' check.
            PanelNumbering.RenumberMember(member, memberMap, groupMap, visited)
            ' An IFC member already handled through another list is skipped by RenumberMember, yet
            ' these two fields are still mapped here.
            If member Is Nothing Then Continue For

            member.CrossMemNum = PanelNumbering.RenumberMemberNumText(member.CrossMemNum, memberMap)
            member.MergeContMemNum = PanelNumbering.RenumberMemberNumText(member.MergeContMemNum, memberMap)
        Next ' member
    End Sub ' RenumberIfcMembers

    ''' <summary>
    ''' Rewrites each entry in place. Field 0, the comma list of member numbers, goes through the
    ''' member map, and field 9, when present, goes through the group map. All other fields are left
    ''' untouched, including the reference fields 2 to 5.
    ''' </summary>
    Private Shared Sub RenumberEntries(ByVal entries As IList(Of String), ByVal memberMap As Dictionary(Of Integer, Integer), ByVal groupMap As Dictionary(Of Integer, Integer))
        If entries Is Nothing Then Return

        For index As Integer = 0 To entries.Count - 1
            Dim parts() As String = entries(index).Split(";"c)
            If parts.Length = 0 Then Continue For

            parts(0) = PanelNumbering.RenumberList(parts(0), memberMap)
            ' Field 9 is only mapped when it parses as a whole integer. Any other text is kept as
            ' it is.
            If parts.Length > 9 Then parts(9) = PanelNumbering.RenumberNumberText(parts(9), groupMap)
            entries(index) = String.Join(StringTable.G(), parts)
        Next ' index
    End Sub ' RenumberEntries

    ''' <summary>
    ''' Sorts by member-number text with CompareEntryKeys. Null members get a substitute key instead
    ''' of throwing.
    ''' </summary>
    Private Shared Sub SortMembers(Of T As AlreTor.Pat_Member)(ByVal members As List(Of T))
        If members Is Nothing Then Return
        ' A null item is keyed by a value that fails to parse, and unparsed keys sort after parsed
        ' ones.
        members.Sort(Function(x As T, y As T) PanelNumbering.CompareEntryKeys(If(x IsNot Nothing, x.MemberNum, StringTable.C()), If(y IsNot Nothing, y.MemberNum, StringTable.C())))
    End Sub ' SortMembers

    ''' <summary>
    ''' Sorts by the first member number of each entry. The sorted copy is written back index by
    ''' index, so the caller's list object is kept.
    ''' </summary>
    Private Shared Sub SortEntries(ByVal entries As IList(Of String))
        If entries Is Nothing Then Return

        ' Null entries are allowed. GetEntryKey gives them a key that does not parse, so they sort
        ' after numbered entries.
        Dim sorted As New List(Of String)(entries)
        sorted.Sort(Function(x As String, y As String) PanelNumbering.CompareEntryKeys(PanelNumbering.GetEntryKey(x), PanelNumbering.GetEntryKey(y)))
        For index As Integer = 0 To sorted.Count - 1
            entries(index) = sorted(index)
        Next ' index
    End Sub ' SortEntries

    ''' <summary>
    ''' The key is the first comma item of the first semicolon field, trimmed. For example,
    ''' "4,7;..." yields "4".
    ''' </summary>
    Private Shared Function GetEntryKey(ByVal entry As String) As String
        If String.IsNullOrWhiteSpace(entry) Then Return StringTable.C()

        Dim parts() As String = entry.Split(";"c)
        If parts.Length = 0 OrElse String.IsNullOrWhiteSpace(parts(0)) Then Return StringTable.C()

        Dim items() As String = parts(0).Split(","c)
        If items.Length = 0 Then Return StringTable.C()

        Return items(0).Trim()
    End Function ' GetEntryKey

    ''' <summary>
    ''' Numeric keys sort before unparsable keys and are ordered by their integer value. Equal
    ''' numbers are ordered by suffix rank. Two unparsable keys, or keys that tie on both, fall back
    ''' to ordinal text comparison.
    ''' </summary>
    Private Shared Function CompareEntryKeys(ByVal x As String, ByVal y As String) As Integer
        Dim xNum As Integer
        Dim yNum As Integer
        Dim xSuffix As String = StringTable.C()
        Dim ySuffix As String = StringTable.C()
        ' Comparing numerically puts "10" after "9", which a plain text comparison would not.
        Dim xParsed As Boolean = PanelNumbering.TryParseMemberNum(x, xNum, xSuffix)
        Dim yParsed As Boolean = PanelNumbering.TryParseMemberNum(y, yNum, ySuffix)
        If xParsed AndAlso yParsed Then
            Dim numResult As Integer = xNum.CompareTo(yNum)
            If numResult <> 0 Then
                Return numResult
            Else
                Dim suffixResult As Integer = PanelNumbering.GetSuffixRank(xSuffix).CompareTo(PanelNumbering.GetSuffixRank(ySuffix))
                If suffixResult <> 0 Then Return suffixResult
            End If
        ElseIf xParsed Then
            ' x parsed and y did not, so x sorts first.
            Return -1
        ElseIf yParsed Then
            Return 1
        End If

        ' Null keys are swapped for a default so String.Compare never receives Nothing.
        Return String.Compare(If(x, StringTable.C()), If(y, StringTable.C()), StringComparison.Ordinal)
    End Function ' CompareEntryKeys

    ''' <summary>
    ''' Ranks suffixes for tie-breaking. The parser's starting default ranks first, the three
    ''' recognised suffixes follow, and anything else ranks last.
    ''' </summary>
    Private Shared Function GetSuffixRank(ByVal suffix As String) As Integer
        ' Lowercasing makes the rank match the case-insensitive suffix detection in
        ' TryParseMemberNum.
        Select Case (If(suffix, StringTable.C())).ToLowerInvariant()
            Case StringTable.C()
                Return 0
            Case StringTable.g()
                Return 1
            Case StringTable.H()
                Return 2
            Case StringTable.h()
                Return 3
            ' Any unrecognised suffix text ranks after all known ones.
            Case Else
                Return 4
        End Select
    End Function ' GetSuffixRank

    ''' <summary>
    ''' Maps each comma-separated item as a member number. Items are trimmed, and the list is
    ''' rejoined with the StringTable.I() separator.
    ''' </summary>
    Private Shared Function RenumberList(ByVal text As String, ByVal memberMap As Dictionary(Of Integer, Integer)) As String
        If String.IsNullOrWhiteSpace(text) Then Return text

        Dim items() As String = text.Split(","c)
        For index As Integer = 0 To items.Length - 1
            items(index) = PanelNumbering.RenumberMemberNumText(items(index).Trim(), memberMap)
        Next ' index

        Return String.Join(StringTable.I(), items)
    End Function ' RenumberList

    ''' <summary>
    ''' Like RenumberList, but the caller chooses the separator, and the same separator is used to
    ''' rejoin the items.
    ''' </summary>
    Private Shared Function RenumberDelimited(ByVal text As String, ByVal separator As Char, ByVal memberMap As Dictionary(Of Integer, Integer)) As String
        If String.IsNullOrWhiteSpace(text) Then Return text

        Dim items() As String = text.Split(separator)
        For index As Integer = 0 To items.Length - 1
            items(index) = PanelNumbering.RenumberMemberNumText(items(index).Trim(), memberMap)
        Next ' index

        Return String.Join(separator.ToString(), items)
    End Function ' RenumberDelimited

    ''' <summary>
    ''' Returns the number unchanged when there is no map or no entry for it, so maps that skip
    ''' identity pairs behave correctly.
    ''' </summary>
    Private Shared Function MapNumber(ByVal number As Integer, ByVal numMap As Dictionary(Of Integer, Integer)) As Integer
        If numMap Is Nothing OrElse Not numMap.ContainsKey(number) Then Return number

        Return numMap(number)
    End Function ' MapNumber

    ''' <summary>
    ''' Text that does not parse as a whole integer, including suffixed text, is returned as it is.
    ''' </summary>
    Private Shared Function RenumberNumberText(ByVal text As String, ByVal numMap As Dictionary(Of Integer, Integer)) As String
        Dim number As Integer
        ' A null text is turned into a default first, so Trim cannot throw.
        If Not Integer.TryParse(If(text, StringTable.C()).Trim(), number) Then Return text

        Return PanelNumbering.MapNumber(number, numMap).ToString()
    End Function ' RenumberNumberText

    ''' <summary>
    ''' Rewrites only the regex matches whose captured number is in the map. Unmapped references and
    ''' all surrounding text stay byte-for-byte the same.
    ''' </summary>
    Friend Shared Function RenumberReferences(ByVal text As String, ByVal memberMap As Dictionary(Of Integer, Integer)) As String
        If String.IsNullOrWhiteSpace(text) Then Return text

        ' A null memberMap would throw inside the evaluator. The callers in this file always pass
        ' a constructed map.
        Return PanelNumbering.MemberRefPattern.Replace(text, Function(refMatch As Match)
                                   Dim refNum As Integer = CInt(refMatch.Groups(1).Value)
                                   ' Returning the whole match unchanged keeps references to
                                   ' numbers that are not being moved.
                                   If Not memberMap.ContainsKey(refNum) Then Return refMatch.Value

                                   Return StringTable.GetString628() & CStr(memberMap(refNum)) & StringTable.CW()
                               End Function)
    End Function ' RenumberReferences

    ''' <summary>
    ''' Maps the member number of each connection in place. Null entries are skipped.
    ''' </summary>
    Private Shared Sub RenumberConnections(ByVal connections As List(Of AlreTor.IFCMemConnect), ByVal memberMap As Dictionary(Of Integer, Integer))
        If connections Is Nothing Then Return

        For Each connection As AlreTor.IFCMemConnect In connections
            If connection Is Nothing Then Continue For
            connection.MemberNum = PanelNumbering.RenumberMemberNumText(connection.MemberNum, memberMap)
        Next ' connection
    End Sub ' RenumberConnections

    ''' <summary>
    ''' Parses the text, maps the integer part and reattaches the suffix. With the map 12→3, "12"
    ''' becomes "3". Text that is unparsable or unmapped is returned unchanged, untrimmed.
    ''' </summary>
    Friend Shared Function RenumberMemberNumText(ByVal text As String, ByVal memberMap As Dictionary(Of Integer, Integer)) As String
        Dim number As Integer
        Dim suffix As String = StringTable.C()
        ' A suffixed number that is not in the map keeps its original text.
        If Not PanelNumbering.TryParseMemberNum(text, number, suffix) Then Return text
        If Not memberMap.ContainsKey(number) Then Return text

        Return memberMap(number).ToString() & suffix
    End Function ' RenumberMemberNumText
#End Region ' Compact

#Region " Helpers "
    ''' <summary>
    ''' Matching is ordinal and exact after trimming each item. value itself is not trimmed.
    ''' </summary>
    Private Shared Function ContainsListItem(ByVal list As String, ByVal value As String) As Boolean
        If String.IsNullOrWhiteSpace(list) Then Return False

        Dim items() As String = list.Split(","c)
        For index As Integer = 0 To items.Length - 1
            If String.Equals(items(index).Trim(), value, StringComparison.Ordinal) Then Return True
        Next ' index

        Return False
    End Function ' ContainsListItem

    ''' <summary>
    ''' Shorter overload for callers that do not need the suffix.
    ''' </summary>
    Friend Shared Function TryParseMemberNum(ByVal text As String, ByRef number As Integer) As Boolean
        Dim suffix As String = StringTable.C()
        Return PanelNumbering.TryParseMemberNum(text, number, suffix)
    End Function ' TryParseMemberNum

    ''' <summary>
    ''' Strips at most one recognised suffix from the end of the trimmed text, and keeps its
    ''' original casing in suffix. The remainder must then parse as an integer. number and suffix
    ''' are reset first, so a failed parse leaves them at their defaults.
    ''' </summary>
    Private Shared Function TryParseMemberNum(ByVal text As String, ByRef number As Integer, ByRef suffix As String) As Boolean
        number = 0
        suffix = StringTable.C()
        If String.IsNullOrWhiteSpace(text) Then Return False

        Dim numText As String = text.Trim()
        ' The two-character suffix is checked first, so its trailing character is never mistaken
        ' for a one-character suffix.
        If numText.EndsWith(StringTable.h(), StringComparison.OrdinalIgnoreCase) Then
            suffix = numText.Substring(numText.Length - 2)
            numText = numText.Substring(0, numText.Length - 2)
        ElseIf numText.EndsWith(StringTable.g(), StringComparison.OrdinalIgnoreCase) OrElse numText.EndsWith(StringTable.H(), StringComparison.OrdinalIgnoreCase) Then
            suffix = numText.Substring(numText.Length - 1)
            numText = numText.Substring(0, numText.Length - 1)
        End If

        ' Integer.TryParse accepts a sign, so "-3" parses as a member number.
        Return Integer.TryParse(numText, number)
    End Function ' TryParseMemberNum
#End Region ' Helpers
End Class ' PanelNumbering
End Namespace ' Grouping
