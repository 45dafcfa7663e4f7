' Derives stable identifiers and lookup keys for members of symmetric topologies, plus small
' helpers shared across ConnectionBuilder. Each member gets a node ID and a lane key. The node ID
' is either the stored value or an encoding of the member's fields. The lane key is either the
' stored lane or one read from the end of the name. EnsureTopologyIds writes both back onto
' members. FindMemberByName and BuildMemberLookup read them to locate members or group symmetry
' peers by lane. Null members are dropped by FilterValidMembers first, and null strings are
' swapped for resource fallbacks so that comparisons and formatting don't throw.
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
Imports AlreTor

Namespace MemberTopology
Partial Friend NotInheritable Class ConnectionBuilder

#Region " Side-specific Topology ID Generation "

    ''' <summary>
    ''' Picks the anchor's peer group by a fallback chain. First it tries members sharing its
    ''' TopologySymmetryGroupID (case-insensitive), then the symmetry family from OffsetSolver that
    ''' contains it, and finally the anchor alone. It then indexes the group by lane key.
    ''' </summary>
    Private Shared Function BuildMemberLookup(ByVal anchorMember As AlreTor.Pat_IFC_Member,
                              ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member)) As Dictionary(Of String, AlreTor.Pat_IFC_Member)
        Dim group As List(Of AlreTor.Pat_IFC_Member) = Nothing
        Dim validMembers As List(Of AlreTor.Pat_IFC_Member) = FilterValidMembers(members)
        If Not String.IsNullOrWhiteSpace(anchorMember?.TopologySymmetryGroupID) Then group = validMembers.Where(Function(candidate) ReferenceEquals(candidate.TopologySymmetryGroupID, anchorMember.TopologySymmetryGroupID) OrElse String.Equals(candidate.TopologySymmetryGroupID, anchorMember.TopologySymmetryGroupID, StringComparison.OrdinalIgnoreCase)).ToList()
        If group Is Nothing OrElse Not group.Any() Then group = OffsetSolver.FindSymmetryFamilies(validMembers).FirstOrDefault(Function(candidateGroup) candidateGroup.Contains(anchorMember))
        If group Is Nothing OrElse Not group.Any() Then group = New List(Of AlreTor.Pat_IFC_Member) From {anchorMember}
        Dim lookup As New Dictionary(Of String, AlreTor.Pat_IFC_Member)(StringComparer.OrdinalIgnoreCase)
        ' When two peers share a lane key, the first one enumerated keeps the slot and later ones
        ' are dropped.
        For Each member As AlreTor.Pat_IFC_Member In group
            Dim laneKey As String = GetLaneKey(member)
            If Not lookup.ContainsKey(laneKey) Then lookup.Add(laneKey, member)
        Next
        ' The anchor must always be reachable in the result. If a peer took its lane slot, the
        ' anchor overwrites that entry under its own lane key.
        If Not lookup.ContainsValue(anchorMember) Then
            lookup(GetLaneKey(anchorMember)) = anchorMember
        End If

        Return lookup
    End Function

    ''' <summary>
    ''' A stored lane is normalised by trimming and upper-casing. Otherwise the name suffixes are
    ''' tested in this order and the first match wins. A null member and an unmatched name both fall
    ''' back to the same default lane key.
    ''' </summary>
    Private Shared Function GetLaneKey(ByVal member As AlreTor.Pat_IFC_Member) As String
        If member Is Nothing Then Return Resources2.ResourceStrings.EX()
        If Not String.IsNullOrWhiteSpace(member.TopologySymmetryLane) Then Return member.TopologySymmetryLane.Trim().ToUpperInvariant()
        Dim name As String = (If(member.Name, Resources2.ResourceStrings.c())).Trim()
        If name.EndsWith(Resources2.ResourceStrings.bN(), StringComparison.OrdinalIgnoreCase) Then Return Resources2.ResourceStrings.bN()
        If name.EndsWith(Resources2.ResourceStrings.bO(), StringComparison.OrdinalIgnoreCase) Then Return Resources2.ResourceStrings.bO()
        If name.EndsWith(Resources2.ResourceStrings.bo(), StringComparison.OrdinalIgnoreCase) Then Return Resources2.ResourceStrings.bo()
        Return Resources2.ResourceStrings.EX()
    End Function

    ''' <summary>
    ''' Joins a prefix with text, avoiding a repeated prefix. The regex match taken from
    ''' prefixSource is cut from the front of text only when text starts with it and is longer. For
    ''' example, a 3-character match and a 5-character text keep only the last 2 characters, while a
    ''' text equal to the match is kept whole, so stripping never leaves nothing.
    ''' </summary>
    Private Shared Function JoinStripPrefix(ByVal prefixSource As String,
                              ByVal text As String) As String
        Dim prefixText As String = (If(prefixSource, Resources2.ResourceStrings.c()))
        Dim valueText As String = (If(text, Resources2.ResourceStrings.c()))
        Dim prefixMatch As Match = Regex.Match(prefixText, Resources2.ResourceStrings.xf())
        Dim remainder As String = valueText
        If prefixMatch.Success AndAlso valueText.StartsWith(prefixMatch.Value, StringComparison.OrdinalIgnoreCase) AndAlso valueText.Length > prefixMatch.Length Then remainder = valueText.Substring(prefixMatch.Length)
        Return String.Format(Resources2.ResourceStrings.Eo(), prefixText, remainder)
    End Function

    ''' <summary>
    ''' A stored TopologyNodeID wins. Otherwise the ID is rebuilt from the fields on every call, so
    ''' it stays the same only while PanelID, MemberNum, Name, FlangeSymmetrySide and lane are
    ''' unchanged.
    ''' </summary>
    Private Shared Function GetNodeId(ByVal member As AlreTor.Pat_IFC_Member) As String
        If member Is Nothing Then Return Resources2.ResourceStrings.c()
        If Not String.IsNullOrWhiteSpace(member.TopologyNodeID) Then Return member.TopologyNodeID
        Dim key As String = String.Join(Resources2.ResourceStrings.Xf(), If(member.PanelID, Resources2.ResourceStrings.c()), If(member.MemberNum, Resources2.ResourceStrings.c()), If(member.Name, Resources2.ResourceStrings.c()), CStr(If(member.FlangeSymmetrySide, Resources2.ResourceStrings.c())), GetLaneKey(member))
        ' Base64 of the UTF-8 key keeps every character of the joined fields, so two members with
        ' different field values get different IDs.
        Return Resources2.ResourceStrings.xG() & Convert.ToBase64String(Encoding.UTF8.GetBytes(key))
    End Function

    ''' <summary>
    ''' MD5 of the formatted inputs yields exactly 16 bytes, which fill a Guid. The same first,
    ''' second and index therefore always produce the same ID across runs, and the invariant culture
    ''' keeps the index text independent of locale.
    ''' </summary>
    Private Shared Function ComputeGuid(ByVal first As String,
                              ByVal second As String,
                              ByVal index As Integer) As String
        Using hasher As MD5 = MD5.Create()
            Dim data() As Byte = Encoding.UTF8.GetBytes(String.Format(Resources2.ResourceStrings.of(), If(first, Resources2.ResourceStrings.c()), If(second, Resources2.ResourceStrings.c()), index.ToString(CultureInfo.InvariantCulture)))
            Return New Guid(hasher.ComputeHash(data)).ToString(Resources2.ResourceStrings.Ew(), CultureInfo.InvariantCulture)
        End Using
    End Function

    ''' <summary>
    ''' Fills in missing values only and never overwrites existing IDs or lanes. The node ID is
    ''' computed before the lane is stored, so it uses the lane derived from the name.
    ''' </summary>
    Friend Shared Sub EnsureTopologyIds(ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member))
        For Each member As AlreTor.Pat_IFC_Member In FilterValidMembers(members)
            If String.IsNullOrWhiteSpace(member.TopologyNodeID) Then member.TopologyNodeID = GetNodeId(member)
            If String.IsNullOrWhiteSpace(member.TopologySymmetryLane) Then member.TopologySymmetryLane = GetLaneKey(member)
        Next

    End Sub

    ''' <summary>
    ''' Matches on the node ID computed by GetNodeId, not on Name, so members without a stored ID
    ''' are still found through their derived ID. A blank nodeId returns Nothing without scanning.
    ''' </summary>
    Private Shared Function FindMemberByName(ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member),
                              ByVal nodeId As String) As AlreTor.Pat_IFC_Member
        If String.IsNullOrWhiteSpace(nodeId) Then Return Nothing
        Return FilterValidMembers(members).FirstOrDefault(Function(candidate) String.Equals(GetNodeId(candidate), nodeId, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' A null sequence yields an empty list. Each call returns a new list, so callers may change it
    ''' freely.
    ''' </summary>
    Private Shared Function FilterValidMembers(ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member)) As List(Of AlreTor.Pat_IFC_Member)
        Dim source As IEnumerable(Of AlreTor.Pat_IFC_Member) = If(members, Enumerable.Empty(Of AlreTor.Pat_IFC_Member)())
        Return source.Where(Function(member) member IsNot Nothing).ToList()
    End Function

    ''' <summary>
    ''' The noun is singular only when exactly one valid member remains. Names are appended only if
    ''' every member has a non-blank name; for example, 3 members with one unnamed give 2 labels, so
    ''' no names are shown.
    ''' </summary>
    Private Shared Function DescribeMembers(ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member),
                              ByVal primaryWording As Boolean,
                              ByVal reason As String) As String
        Dim validMembers As List(Of AlreTor.Pat_IFC_Member) = FilterValidMembers(members)
        Dim noun As String = If(validMembers.Count = 1, Resources2.ResourceStrings.xH(), Resources2.ResourceStrings.xg())
        Dim description As String = If(primaryWording, String.Format(Resources2.ResourceStrings.xI(), noun), String.Format(Resources2.ResourceStrings.xh(), noun))
        Dim names As IEnumerable(Of String) = validMembers.Select(Function(member) (If(member.Name, Resources2.ResourceStrings.c())).Trim()).Where(Function(name) name <> Resources2.ResourceStrings.c())
        Dim labels As List(Of String) = names.Select(Function(name) String.Format(Resources2.ResourceStrings.QG(), name)).ToList()
        If labels.Any() AndAlso labels.Count = validMembers.Count Then description &= Resources2.ResourceStrings.LF() & String.Join(Resources2.ResourceStrings.xi(), labels)
        Return String.Format(Resources2.ResourceStrings.xJ(), description, (If(reason, Resources2.ResourceStrings.c())).Trim())
    End Function

    ''' <summary>
    ''' A control character is passed to the format between panel and member number, which keeps a
    ''' pair like ("A1","2") apart from ("A","12") as long as the format places it between the two.
    ''' </summary>
    Private Shared Function BuildPanelMemberKey(ByVal panelId As String,
                              ByVal memberNum As String) As String
        Return String.Format(Resources2.ResourceStrings.rL(), If(panelId, Resources2.ResourceStrings.c()), ChrW(&H1F), If(memberNum, Resources2.ResourceStrings.c()))
    End Function

    ''' <summary>
    ''' Null and fallback values map to the same key, so a null panel or member number equals the
    ''' fallback text.
    ''' </summary>
    Private Shared Function SameMemberKey(ByVal firstPanelId As String,
                              ByVal firstMemberNum As String,
                              ByVal secondPanelId As String,
                              ByVal secondMemberNum As String) As Boolean
        Return String.Equals(BuildPanelMemberKey(firstPanelId, firstMemberNum), BuildPanelMemberKey(secondPanelId, secondMemberNum), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Nothing is compared as the fallback text, so Nothing against Nothing gives True.
    ''' </summary>
    Private Shared Function EqualsIgnoreCase(ByVal first As String,
                              ByVal second As String) As Boolean
        Return String.Equals(If(first, Resources2.ResourceStrings.c()), If(second, Resources2.ResourceStrings.c()), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Null-propagating, so a Nothing group returns Nothing instead of throwing.
    ''' </summary>
    Private Shared Function CloneDesignGroup(ByVal designGroup As AlreTor.DesignGroup) As AlreTor.DesignGroup
        Return designGroup?.Clone()
    End Function

    Private Shared Function CreateMemberGroup(ByVal panelId As String,
                              ByVal memberNum As String,
                              ByVal members As IEnumerable(Of AlreTor.Pat_IFC_Member)) As MemberChangeSet
        ' A null panel ID uses a different fallback resource than the other helpers use, while
        ' memberNum is passed through even when it is Nothing.
        Return New MemberChangeSet(False, If(panelId, Resources2.ResourceStrings.ad()), memberNum, Nothing, Nothing, members, Nothing)
    End Function

#End Region

#Region " Helper Classes "

    ''' <summary>
    ''' Holds one matched point pair between a participant and an external member.
    ''' </summary>
    Private NotInheritable Class ConnectionPair

        Friend Property ExternalPoint As AlreTor.Point3
        Friend ReadOnly Property ExternalMember As AlreTor.Pat_IFC_Member
        Friend Property ParticipantPoint As AlreTor.Point3

        ''' <summary>
        ''' The points are stored as new Point3 instances built from the arguments, while the
        ''' external member is kept as the given reference.
        ''' </summary>
        Friend Sub New(ByVal externalMember As AlreTor.Pat_IFC_Member,
                       ByVal participantPoint As AlreTor.Point3,
                       ByVal externalPoint As AlreTor.Point3)
            Me.ExternalMember = externalMember
            Me.ParticipantPoint = New AlreTor.Point3(participantPoint)
            Me.ExternalPoint = New AlreTor.Point3(externalPoint)
        End Sub

    End Class

    ''' <summary>
    ''' Records the output members produced for one panel and member number.
    ''' </summary>
    Private NotInheritable Class OutputMapping

        Friend ReadOnly Property MemberNum As String
        Friend ReadOnly Property Outputs As IReadOnlyList(Of AlreTor.Pat_IFC_Member)
        Friend ReadOnly Property PanelID As String

        Friend Sub New(ByVal panelId As String,
                       ByVal memberNum As String,
                       ByVal outputs As IEnumerable(Of AlreTor.Pat_IFC_Member))
            Me.PanelID = If(panelId, Resources2.ResourceStrings.c())
            Me.MemberNum = If(memberNum, Resources2.ResourceStrings.c())
            ' Nulls are removed and the result is a read-only wrapper over a new list, so a null
            ' outputs argument gives an empty list.
            Me.Outputs = ConnectionBuilder.FilterValidMembers(outputs).AsReadOnly()
        End Sub

    End Class

#End Region

End Class
End Namespace
