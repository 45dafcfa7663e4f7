Imports AlreTor
Imports BelneRex

Namespace MemberTopology
''' <summary>
''' The state objects and delegate targets that BuildOperation, ValidateLanes,
''' ProcessLanes and ValidateOutputs (ConnectionBuilder.Lanes.vb) create and bind by name.
''' Each one holds what its caller stores in it; a new one starts from the previous one's values.
''' </summary>
Partial Friend NotInheritable Class ConnectionBuilder

    ''' <summary>The group ID, lane and source members of one planned output, and the output node IDs built from them.</summary>
    Private NotInheritable Class CompositeKeyBuilder
        Friend PanelKey As String
        Friend MemberPrefix As String
        Friend ExcludedMembers As List(Of Pat_IFC_Member)
        Friend ExcludedKeys As HashSet(Of String)

        Friend Sub New(previous As CompositeKeyBuilder)
            If previous Is Nothing Then Return
            PanelKey = previous.PanelKey
            MemberPrefix = previous.MemberPrefix
            ExcludedMembers = previous.ExcludedMembers
            ExcludedKeys = previous.ExcludedKeys
        End Sub

        ''' <summary>The node ID of output number index: the same group, lane and index always give the same ID.</summary>
        Friend Function BuildMemberKey(index As Integer) As String
            Return ComputeGuid(PanelKey, MemberPrefix, index)
        End Function
    End Class

    ''' <summary>The model order that a join's two members are sorted by.</summary>
    Private NotInheritable Class GroupState
        Friend Members As List(Of Pat_IFC_Member)

        Friend Sub New(previous As GroupState)
            If previous IsNot Nothing Then Members = previous.Members
        End Sub

        Friend Function IndexOfMember(member As Pat_IFC_Member) As Integer
            Return Members.IndexOf(member)
        End Function
    End Class

    ''' <summary>One planned output: its panel/member key and name, checked against the other members.</summary>
    Private NotInheritable Class KeyMatchFilter
        Friend KeyBuilder As CompositeKeyBuilder
        Friend ExpectedKey As String
        Friend ExpectedName As String

        Friend Sub New(previous As KeyMatchFilter)
            If previous Is Nothing Then Return
            KeyBuilder = previous.KeyBuilder
            ExpectedKey = previous.ExpectedKey
            ExpectedName = previous.ExpectedName
        End Sub

        ''' <summary>Another member (not one of the sources' keys) already has the output's panel/member key.</summary>
        Friend Function IsUnexcludedKeyMatch(member As Pat_IFC_Member) As Boolean
            If member Is Nothing Then Return False
            Dim key = BuildPanelMemberKey(member.PanelID, member.MemberNum)
            Return String.Equals(key, ExpectedKey, StringComparison.OrdinalIgnoreCase) AndAlso Not KeyBuilder.ExcludedKeys.Contains(key)
        End Function

        ''' <summary>A member other than the sources already has the output's name.</summary>
        Friend Function IsUnlistedNameMatch(member As Pat_IFC_Member) As Boolean
            Return member IsNot Nothing AndAlso Not KeyBuilder.ExcludedMembers.Contains(member) AndAlso EqualsIgnoreCase(member.Name, ExpectedName)
        End Function
    End Class

    ''' <summary>The working member list of ProcessLanes and the source node IDs used so far.</summary>
    Private NotInheritable Class MemberLookupCache
        Friend Members As List(Of Pat_IFC_Member)
        Friend Keys As HashSet(Of String)

        Friend Sub New(previous As MemberLookupCache)
            If previous Is Nothing Then Return
            Members = previous.Members
            Keys = previous.Keys
        End Sub

        Friend Function FindByKey(nodeId As String) As Pat_IFC_Member
            Return FindMemberByName(Members, nodeId)
        End Function

        Friend Function FindByName(nodeId As String) As Pat_IFC_Member
            Return FindMemberByName(Members, nodeId)
        End Function

        ''' <summary>True when the node ID was already used by an earlier lane.</summary>
        Friend Function TryAddKey(nodeId As String) As Boolean
            Return Not Keys.Add(nodeId)
        End Function

        Friend Function IndexOfMember(member As Pat_IFC_Member) As Integer
            Return Members.IndexOf(member)
        End Function
    End Class

    ''' <summary>The sources of one lane, left out when outputs are checked against the model.</summary>
    Private NotInheritable Class LaneFilter
        Friend ReadOnlyMembers As IReadOnlyList(Of Pat_IFC_Member)

        Friend Sub New(previous As LaneFilter)
            If previous IsNot Nothing Then ReadOnlyMembers = previous.ReadOnlyMembers
        End Sub

        Friend Function NotContainedIn(member As Pat_IFC_Member) As Boolean
            Return Not ReadOnlyMembers.Contains(member)
        End Function
    End Class

    ''' <summary>One output's node ID, name and panel/member key.</summary>
    Private NotInheritable Class NameMatchFilter
        Friend ExpectedPrimaryName As String
        Friend ExpectedMemberName As String
        Friend ExpectedConnectionKey As String

        Friend Sub New(previous As NameMatchFilter)
            If previous Is Nothing Then Return
            ExpectedPrimaryName = previous.ExpectedPrimaryName
            ExpectedMemberName = previous.ExpectedMemberName
            ExpectedConnectionKey = previous.ExpectedConnectionKey
        End Sub

        Friend Function MatchesPrimaryName(member As Pat_IFC_Member) As Boolean
            Return member IsNot Nothing AndAlso EqualsIgnoreCase(GetNodeId(member), ExpectedPrimaryName)
        End Function

        Friend Function MatchesMemberName(member As Pat_IFC_Member) As Boolean
            Return member IsNot Nothing AndAlso EqualsIgnoreCase(member.Name, ExpectedMemberName)
        End Function

        Friend Function MatchesConnectionKey(member As Pat_IFC_Member) As Boolean
            Return member IsNot Nothing AndAlso String.Equals(BuildPanelMemberKey(member.PanelID, member.MemberNum), ExpectedConnectionKey, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>The one-line selectors and tests that the topology code passes with AddressOf.</summary>
    Private NotInheritable Class DelegateCache
        Friend Shared ReadOnly Instance As New DelegateCache()

        Friend Function IsMissingNodeId(member As Pat_IFC_Member) As Boolean
            Return String.IsNullOrWhiteSpace(member.TopologyNodeID)
        End Function

        Friend Function GetPanelMemberKey(member As Pat_IFC_Member) As String
            Return BuildPanelMemberKey(member.PanelID, member.MemberNum)
        End Function

        Friend Function GetNodeIdSelector(member As Pat_IFC_Member) As String
            Return GetNodeId(member)
        End Function

        ''' <summary>The source's design inputs, kept with the plan (TopologyDescriptor.SourceInputSnapshots).</summary>
        Friend Function GetMemberCode(member As Pat_IFC_Member) As MemberDesignSettings
            Return CreateMemberData(member)
        End Function

        Friend Function IsNonNullNodeSet(view As TopologyView) As Boolean
            Return view IsNot Nothing
        End Function

        Friend Function IsBlankText(text As String) As Boolean
            Return String.IsNullOrWhiteSpace(text)
        End Function

        Friend Function IsUndefinedPort(port As IFCMemberTopologyPort) As Boolean
            Return Not [Enum].IsDefined(GetType(IFCMemberTopologyPort), port)
        End Function

        Friend Function GetOutputNodeIds(view As TopologyView) As IEnumerable(Of String)
            Return view.OutputNodeIDs
        End Function

        Friend Function CountOutputNodeIds(view As TopologyView) As Integer
            Return view.OutputNodeIDs.Count
        End Function

        Friend Function GetParticipantNodeIds(view As TopologyView) As IEnumerable(Of String)
            Return view.ParticipantNodeIDs
        End Function

        Friend Function CountParticipantNodeIds(view As TopologyView) As Integer
            Return view.ParticipantNodeIDs.Count
        End Function

        Friend Function IsNullMember(member As Pat_IFC_Member) As Boolean
            Return member Is Nothing
        End Function

        Friend Function IsMissingMember(member As Pat_IFC_Member) As Boolean
            Return member Is Nothing
        End Function

        Friend Function GetDesignGroup(member As Pat_IFC_Member) As DesignGroup
            Return member.DesignGroupData
        End Function
    End Class

End Class

''' <summary>Station tolerance in millimetres for anchors on one member: the distance ArePointsClose accepts (0.02 mm).</summary>
Friend NotInheritable Class ConnectionReadiness
    Private Sub New()
    End Sub

    Friend Const PointTolerance As Decimal = 0.02D
End Class

''' <summary>The empty text that plans and change sets store instead of Nothing.</summary>
Friend NotInheritable Class StringExtensions
    Private Sub New()
    End Sub

    Friend Const EMPTY As String = ""
End Class

''' <summary>Hidden string table read by ConnectionBuilder.Anchors.vb: no text (see the README).</summary>
Friend NotInheritable Class ILang
    Private Sub New()
    End Sub

    Friend Shared ReadOnly LANGSTR11 As String = String.Empty, LANGSTR231 As String = String.Empty, LANGSTR2473 As String = String.Empty,
        LANGSTR2474 As String = String.Empty, LANGSTR10328 As String = String.Empty, LANGSTR10502 As String = String.Empty,
        LANGSTR10529 As String = String.Empty, LANGSTR10530 As String = String.Empty, LANGSTR10531 As String = String.Empty,
        LANGSTR10532 As String = String.Empty, LANGSTR10533 As String = String.Empty, LANGSTR10534 As String = String.Empty,
        LANGSTR10535 As String = String.Empty, LANGSTR10536 As String = String.Empty, LANGSTR10537 As String = String.Empty,
        LANGSTR10538 As String = String.Empty, LANGSTR11623 As String = String.Empty, LANGSTR11625 As String = String.Empty,
        X As String = String.Empty, Ui As String = String.Empty, OX As String = String.Empty, SY As String = String.Empty,
        Ny As String = String.Empty, TV As String = String.Empty
End Class

''' <summary>Hidden format table read by ConnectionBuilder.Anchors.vb: no text (see the README).</summary>
Friend NotInheritable Class TIConstants
    Private Sub New()
    End Sub

    Friend NotInheritable Class X
        Private Sub New()
        End Sub

        Friend Shared ReadOnly D3 As String = String.Empty
    End Class
End Class
End Namespace
