' Supplies small objects and selector functions for queries over Pat_IFC_Member lists: sort and
' grouping keys, null checks, matches by PanelID and MemberNum, connection lookups, node-based
' neighbour tests and parameter sample filters. Most classes carry public fields that the caller
' fills in before one of their methods is passed on as a delegate, and those methods use the
' fields without checking them for Nothing. Copy constructors copy field references from another
' instance, so copies share the same lists, sets and maps. ArmTopBackmarkSampler sets flags that
' the caller reads after sampling. ConnectionRestore writes a stored set of connection properties
' back onto the member held by its MemberHolder.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices
Imports Syleza_wrapper.Syleza_presenter.FINI
Imports Syleza_wrapper.Syleza_presenter.SMANI
Imports EM.Geometry
Partial Public Class Pat_IFC_Member
    Inherits Pat_Member
    Implements IDisposable
    Implements INotifyPropertyChanged

    Partial Friend NotInheritable Class LambdaCache

        ''' <summary>
        ''' Calls GetMClassConnectionOrderValue twice and maps any negative value to
        ''' Decimal.MaxValue, so a sort on this key puts those members after every member with a
        ''' value of zero or more. For example, values 2, -1 and 0 sort as 0, 2 and then the -1
        ''' member.
        ''' </summary>
        Friend Function ConnectionOrderKey(ByVal member As Pat_IFC_Member) As Decimal
            Return If(GetMClassConnectionOrderValue(member.MClass) >= 0D, GetMClassConnectionOrderValue(member.MClass), Decimal.MaxValue)
        End Function
        ''' <summary>
        ''' The key is whatever GetPanelIDSortKey builds from PanelID, so ordering follows that
        ''' helper rather than the raw PanelID string.
        ''' </summary>
        Friend Function PanelSortKey(ByVal member As Pat_IFC_Member) As String
            Return GetPanelIDSortKey(member.PanelID)
        End Function
        Friend Function MemberNumSortKey(ByVal member As Pat_IFC_Member) As String
            Return GetMemberNumSortKey(member.MemberNum)
        End Function
        ''' <summary>
        ''' Returns PanelID unchanged and may return Nothing, unlike PanelIDOrDefault below.
        ''' </summary>
        Friend Function PanelIDKey(ByVal member As Pat_IFC_Member) As String
            Return member.PanelID
        End Function
        Friend Function MemberNumKey(ByVal member As Pat_IFC_Member) As String
            Return member.MemberNum
        End Function
        ''' <summary>
        ''' Only tests whether SpecialSurfaceViewAnchors is assigned; an assigned but empty value
        ''' still counts as True.
        ''' </summary>
        Friend Function HasSpecialSurfaceViewAnchors(ByVal member As Pat_IFC_Member) As Boolean
            Return Not (member.SpecialSurfaceViewAnchors Is Nothing)
        End Function
        Friend Function Identity(ByVal member As Pat_IFC_Member) As Pat_IFC_Member
            Return member
        End Function
        ''' <summary>
        ''' Projects each member to the result of its own CreateTopologyMaterialization; a Nothing
        ''' member throws NullReferenceException here.
        ''' </summary>
        Friend Function CreateMaterialization(ByVal member As Pat_IFC_Member) As Pat_IFC_Member
            Return member.CreateTopologyMaterialization()
        End Function
        Friend Function IsMemberNotNull(ByVal member As Pat_IFC_Member) As Boolean
            Return Not (member Is Nothing)
        End Function
        ''' <summary>
        ''' A Nothing PanelID is replaced by the value of hd.ij.A(), so a member with no PanelID and
        ''' a member whose PanelID equals that value give the same key.
        ''' </summary>
        Friend Function PanelIDOrDefault(ByVal member As Pat_IFC_Member) As String
            Return If(member.PanelID, hd.ij.A())
        End Function
        Friend Function MemberNumOrDefault(ByVal member As Pat_IFC_Member) As String
            Return If(member.MemberNum, hd.ij.A())
        End Function
        Friend Function NameOrDefault(ByVal member As Pat_IFC_Member) As String
            Return If(member.Name, hd.ij.A())
        End Function
        Friend Function NameOrDefault2(ByVal member As Pat_IFC_Member) As String
            Return If(member.Name, hd.ij.A())
        End Function
        Friend Function MemberNumOrDefault2(ByVal member As Pat_IFC_Member) As String
            Return If(member.MemberNum, hd.ij.A())
        End Function
        Friend Function NameOrDefault3(ByVal member As Pat_IFC_Member) As String
            Return If(member.Name, hd.ij.A())
        End Function
        Friend Function MemberNumOrDefault3(ByVal member As Pat_IFC_Member) As String
            Return If(member.MemberNum, hd.ij.A())
        End Function
        ''' <summary>
        ''' Because OrElse short-circuits, IsMatchingMember is only reached when both Key and Value
        ''' are set. A pair is invalid when either side is Nothing or the two do not match under
        ''' IsMatchingMember with its third argument True.
        ''' </summary>
        Friend Function IsInvalidPair(ByVal pair As KeyValuePair(Of Pat_IFC_Member, Pat_IFC_Member)) As Boolean
            Return pair.Key Is Nothing OrElse pair.Value Is Nothing OrElse Not IsMatchingMember(pair.Key, pair.Value, True)
        End Function
        ''' <summary>
        ''' Builds a three-part key with the same Nothing substitution as the OrDefault selectors.
        ''' Tuple equality compares each component with Equals, so members that agree on PanelID,
        ''' MemberNum and FlangeSymmetrySide fall into one group.
        ''' </summary>
        Friend Function DuplicateKey(ByVal member As Pat_IFC_Member) As Tuple(Of String, String, Object)
            Return Tuple.Create(Of String, String, Object)(If(member.PanelID, hd.ij.A()), If(member.MemberNum, hd.ij.A()), If(member.FlangeSymmetrySide, hd.ij.A()))
        End Function
        ''' <summary>
        ''' Keeps only groups of two or more, i.e. the keys shared by several members; Count
        ''' enumerates the grouping.
        ''' </summary>
        Friend Function HasDuplicates(ByVal group As IGrouping(Of Tuple(Of String, String, Object), Pat_IFC_Member)) As Boolean
            Return group.Count > 1
        End Function
        Friend Function IsSegmentNotNull(ByVal segment As IFCMemberSegment) As Boolean
            Return Not (segment Is Nothing)
        End Function
        Friend Function IsSegmentNotNull2(ByVal segment As IFCMemberSegment) As Boolean
            Return Not (segment Is Nothing)
        End Function
        Friend Function IsMemberNotNull2(ByVal member As Pat_IFC_Member) As Boolean
            Return Not (member Is Nothing)
        End Function
        Friend Function IsSegmentNotNull3(ByVal segment As IFCMemberSegment) As Boolean
            Return Not (segment Is Nothing)
        End Function
        ''' <summary>
        ''' Nothing members return False before MClass is read; otherwise MClass must equal the
        ''' value of hd.ij.at().
        ''' </summary>
        Friend Function IsPillarArm(ByVal member As Pat_IFC_Member) As Boolean
            Return Not (member Is Nothing) AndAlso (member.MClass = hd.ij.at())
        End Function
        Friend Function IsPillarArm2(ByVal member As Pat_IFC_Member) As Boolean
            Return Not (member Is Nothing) AndAlso (member.MClass = hd.ij.at())
        End Function
        Friend Function IsSegmentNotNull4(ByVal segment As IFCMemberSegment) As Boolean
            Return Not (segment Is Nothing)
        End Function
        ''' <summary>
        ''' The inverse of the IsSegmentNotNull selectors, used where Nothing segments are to be
        ''' found rather than dropped.
        ''' </summary>
        Friend Function IsSegmentNull(ByVal segment As IFCMemberSegment) As Boolean
            Return segment Is Nothing
        End Function
        Friend Function IsSegmentNotNull5(ByVal segment As IFCMemberSegment) As Boolean
            Return Not (segment Is Nothing)
        End Function
        Friend Function IsSegmentNotNull6(ByVal segment As IFCMemberSegment) As Boolean
            Return Not (segment Is Nothing)
        End Function
    End Class

    ''' <summary>
    ''' Carries the member list for GetIFCMemberByConnection; Members must be assigned before
    ''' FindByConnection is used as a delegate. The other ConnectionLookup classes follow the same
    ''' pattern.
    ''' </summary>
    Friend NotInheritable Class ConnectionLookupA
        Public Members As List(Of Pat_IFC_Member)

        Public Sub New()
        End Sub

        Friend Function FindByConnection(ByVal connection As IFCMemConnect) As Pat_IFC_Member
            Return GetIFCMemberByConnection(Members, connection)
        End Function
    End Class

    Friend NotInheritable Class ConnectionLookupB
        Public Members As List(Of Pat_IFC_Member)

        Public Sub New()
        End Sub

        Friend Function FindByConnection(ByVal connection As IFCMemConnect) As Pat_IFC_Member
            Return GetIFCMemberByConnection(Members, connection)
        End Function
    End Class

    ''' <summary>
    ''' Groups the collections shared by several member filters so one instance can serve all of
    ''' them. The copy constructor copies the nine collection fields but not the cached predicates,
    ''' so a copy builds its own AffectedPredicate the first time it needs one.
    ''' </summary>
    Friend NotInheritable Class MemberFilterState
        Public SourceMembers As List(Of Pat_IFC_Member)
        Public RetainedMembers As List(Of Pat_IFC_Member)
        Public MemberMap As IReadOnlyDictionary(Of Pat_IFC_Member, Pat_IFC_Member)
        Public ConnectionMembers As List(Of Pat_IFC_Member)
        Public AffectedMembers As HashSet(Of Pat_IFC_Member)
        Public StartKeys As HashSet(Of String)
        Public SideKeys As HashSet(Of String)
        Public ExcludedMembers As HashSet(Of Pat_IFC_Member)
        Public SelectedMembers As ISet(Of Pat_IFC_Member)
        Public AffectedPredicate As Func(Of Pat_IFC_Member, Boolean)
        Public SelectedPredicate As Func(Of Pat_IFC_Member, Boolean)

        Public Sub New(ByVal other As MemberFilterState)
            If other IsNot Nothing Then
                SourceMembers = other.SourceMembers
                RetainedMembers = other.RetainedMembers
                MemberMap = other.MemberMap
                ConnectionMembers = other.ConnectionMembers
                AffectedMembers = other.AffectedMembers
                StartKeys = other.StartKeys
                SideKeys = other.SideKeys
                ExcludedMembers = other.ExcludedMembers
                SelectedMembers = other.SelectedMembers
            End If
        End Sub

        ''' <summary>
        ''' Nothing counts as not in the source list. List.Contains is a linear scan, so cost grows
        ''' with SourceMembers.
        ''' </summary>
        Friend Function IsNotInSource(ByVal member As Pat_IFC_Member) As Boolean
            Return member Is Nothing OrElse Not SourceMembers.Contains(member)
        End Function
        Friend Function IsNotRetained(ByVal member As Pat_IFC_Member) As Boolean
            Return Not RetainedMembers.Contains(member)
        End Function
        ''' <summary>
        ''' For an IReadOnlyDictionary the indexer throws KeyNotFoundException when a member has no
        ''' entry, so every member passed here must be a key of MemberMap; the MapMember variants
        ''' below behave the same.
        ''' </summary>
        Friend Function MapMember(ByVal member As Pat_IFC_Member) As Pat_IFC_Member
            Return MemberMap(member)
        End Function
        Friend Function FindByConnection(ByVal connection As IFCMemConnect) As Pat_IFC_Member
            Return GetIFCMemberByConnection(ConnectionMembers, connection)
        End Function
        Friend Function MapMember2(ByVal member As Pat_IFC_Member) As Pat_IFC_Member
            Return MemberMap(member)
        End Function
        Friend Function MapMember3(ByVal member As Pat_IFC_Member) As Pat_IFC_Member
            Return MemberMap(member)
        End Function
        ''' <summary>
        ''' A shift counts as affected when its own Member is in AffectedMembers or, failing that,
        ''' when any of its MovedMembers is. For example, Member A not in the set, MovedMembers {B,
        ''' C}, AffectedMembers {C} gives True.
        ''' </summary>
        Private Function IsAffected(ByVal info As CommonPointShift) As Boolean
            If Not AffectedMembers.Contains(info.Member) Then
                If AffectedPredicate Is Nothing Then
                    ' The predicate is built once and cached. It reads AffectedMembers through
                    ' this object at call time, so it sees the current set even if the field is
                    ' reassigned later.
                    AffectedPredicate = Function(moved As Pat_IFC_Member) AffectedMembers.Contains(moved)
                End If
                Return info.MovedMembers.Any(AffectedPredicate)
            End If
            Return True
        End Function
        ''' <summary>
        ''' Only the start end of the member is looked up, because GetMemberEndKey is called with
        ''' True.
        ''' </summary>
        Friend Function HasStartKey(ByVal member As Pat_IFC_Member) As Boolean
            Return StartKeys.Contains(GetMemberEndKey(member, True))
        End Function
        Friend Function MapMember4(ByVal member As Pat_IFC_Member) As Pat_IFC_Member
            Return MemberMap(member)
        End Function
        Friend Function MapMember5(ByVal member As Pat_IFC_Member) As Pat_IFC_Member
            Return MemberMap(member)
        End Function
        Friend Function MapMember6(ByVal member As Pat_IFC_Member) As Pat_IFC_Member
            Return MemberMap(member)
        End Function
        ''' <summary>
        ''' Unlike HasStartKey, the end is chosen by info.IsStartSide, so one member can pass on one
        ''' side and fail on the other.
        ''' </summary>
        Private Function HasSideKey(ByVal info As CommonPointShift) As Boolean
            Return SideKeys.Contains(GetMemberEndKey(info.Member, info.IsStartSide))
        End Function
        Friend Function IsAffectedMember(ByVal member As Pat_IFC_Member) As Boolean
            Return AffectedMembers.Contains(member)
        End Function
        ''' <summary>
        ''' Negates IsAffectedBy over ExcludedMembers, so shifts touching an excluded member are
        ''' dropped.
        ''' </summary>
        Private Function IsNotExcluded(ByVal info As CommonPointShift) As Boolean
            Return Not IsAffectedBy(info, ExcludedMembers)
        End Function
        ''' <summary>
        ''' SelectedMembers is an ISet, so how fast Contains runs depends on the set implementation
        ''' assigned to it.
        ''' </summary>
        Friend Function IsSelected(ByVal member As Pat_IFC_Member) As Boolean
            Return SelectedMembers.Contains(member)
        End Function
    End Class

    ''' <summary>
    ''' A smaller filter state with the same lookup and exclusion test as MemberFilterState; both
    ''' fields must be assigned before its methods are used.
    ''' </summary>
    Friend NotInheritable Class ConnectionFilterState
        Public Members As List(Of Pat_IFC_Member)
        Public ExcludedMembers As HashSet(Of Pat_IFC_Member)

        Public Sub New(ByVal other As ConnectionFilterState)
            If other IsNot Nothing Then
                Members = other.Members
                ExcludedMembers = other.ExcludedMembers
            End If
        End Sub

        Friend Function FindByConnection(ByVal connection As IFCMemConnect) As Pat_IFC_Member
            Return GetIFCMemberByConnection(Members, connection)
        End Function
        Private Function IsNotExcluded(ByVal info As CommonPointShift) As Boolean
            Return Not IsAffectedBy(info, ExcludedMembers)
        End Function
    End Class

    ''' <summary>
    ''' Uses the single-member overload of IsAffectedBy, so only shifts involving Target pass.
    ''' </summary>
    Friend NotInheritable Class MovedMemberMatch
        Public Target As Pat_IFC_Member

        Public Sub New(ByVal other As MovedMemberMatch)
            If other IsNot Nothing Then
                Target = other.Target
            End If
        End Sub

        Private Function MatchesTarget(ByVal info As CommonPointShift) As Boolean
            Return IsAffectedBy(info, Target)
        End Function
    End Class

    Friend NotInheritable Class ConnectionLookupC
        Public Members As List(Of Pat_IFC_Member)

        Public Sub New()
        End Sub

        Friend Function FindByConnection(ByVal connection As IFCMemConnect) As Pat_IFC_Member
            Return GetIFCMemberByConnection(Members, connection)
        End Function
    End Class

    Friend NotInheritable Class ConnectionLookupD
        Public Members As List(Of Pat_IFC_Member)

        Public Sub New()
        End Sub

        Friend Function FindByConnection(ByVal connection As IFCMemConnect) As Pat_IFC_Member
            Return GetIFCMemberByConnection(Members, connection)
        End Function
    End Class

    ''' <summary>
    ''' Matches on both PanelID and MemberNum with VB string equality, under which Nothing and an
    ''' empty string compare equal. Neither the candidate nor Connection is null-checked, so both
    ''' must be set.
    ''' </summary>
    Friend NotInheritable Class ConnectionIdMatch
        Public Connection As IFCMemConnect

        Public Sub New(ByVal other As ConnectionIdMatch)
            If other IsNot Nothing Then
                Connection = other.Connection
            End If
        End Sub

        Friend Function MatchesConnection(ByVal member As Pat_IFC_Member) As Boolean
            Return member.PanelID = Connection.PanelID AndAlso member.MemberNum = Connection.MemberNum
        End Function
    End Class

    Friend NotInheritable Class ConnectionLookupE
        Public Members As List(Of Pat_IFC_Member)

        Public Sub New()
        End Sub

        Friend Function FindByConnection(ByVal connection As IFCMemConnect) As Pat_IFC_Member
            Return GetIFCMemberByConnection(Members, connection)
        End Function
    End Class

    Friend NotInheritable Class ConnectionLookupF
        Public Members As List(Of Pat_IFC_Member)

        Public Sub New(ByVal other As ConnectionLookupF)
            If other IsNot Nothing Then
                Members = other.Members
            End If
        End Sub

        Friend Function FindByConnection(ByVal connection As IFCMemConnect) As Pat_IFC_Member
            Return GetIFCMemberByConnection(Members, connection)
        End Function
    End Class

    ''' <summary>
    ''' Gives index-guarded access to a shared point list. Callers are expected to test IsOutOfRange
    ''' before CopyPoint, because the list indexer throws ArgumentOutOfRangeException outside 0 to
    ''' Count-1.
    ''' </summary>
    Friend NotInheritable Class PointListAccess
        Public Points As List(Of Point3)

        Public Sub New(ByVal other As PointListAccess)
            If other IsNot Nothing Then
                Points = other.Points
            End If
        End Sub

        Friend Function IsOutOfRange(ByVal index As Integer) As Boolean
            ' With Count = 3, indices -1 and 3 are out of range and 0, 1 and 2 are in range.
            Return index < 0 OrElse Not (index < Points.Count)
        End Function
        Friend Function CopyPoint(ByVal index As Integer) As Point3
            ' Builds a new Point3 from the stored point instead of handing back the list element
            ' itself.
            Return New Point3(Points(index))
        End Function
    End Class

    ''' <summary>
    ''' Maps a fraction in 0 to 1 onto a parameter range of Segment and evaluates the arm top
    ''' backmark there through Owner. Every field except the three flags must be set before the
    ''' first Evaluate. The flags are only ever set to True, never reset, so after a series of
    ''' samples they tell whether any sample succeeded, hit a degenerate front projection, or failed
    ''' for another reason.
    ''' </summary>
    Friend NotInheritable Class ArmTopBackmarkSampler
        Public StartParameter As Double
        Public ParameterSpan As Double
        Public Segment As IFCMemberSegment
        Public StartPoint As Point3
        Public EndPoint As Point3
        Public FirstValue As Decimal
        Public SecondValue As Decimal
        Public ArmMember As Pat_IFC_Member
        Public Evaluated As Boolean
        Public DegenerateFound As Boolean
        Public FailureFound As Boolean
        Public Owner As Pat_IFC_Member

        Public Sub New()
        End Sub

        Friend Function Evaluate(ByVal fraction As Double) As Double
            Dim result As Double
            Dim backmark As Double
            Dim outcome As ArmTopBackmarkEvaluationOutcome
            ' The fraction is clamped to 0 to 1 before scaling. With StartParameter 2 and
            ' ParameterSpan 4, fraction 0.25 gives 3, fraction 1.5 gives 6 and fraction -0.2 gives
            ' 2.
            Dim parameter As Double = StartParameter + Math.Max(0.0, Math.Min(1.0, fraction)) * ParameterSpan
            ' backmark and outcome are written by TryEvaluateArmTopBackmark; outcome is only
            ' inspected when the call returns False.
            If Owner.TryEvaluateArmTopBackmark(Segment, StartPoint, EndPoint, FirstValue, SecondValue, parameter, backmark, ArmMember, outcome) Then
                Evaluated = True
                result = backmark
            Else
                If outcome = ArmTopBackmarkEvaluationOutcome.DegenerateFrontProjection Then
                    DegenerateFound = True
                Else
                    FailureFound = True
                End If
                ' NaN marks a failed sample, so callers must drop non-finite results before using
                ' them as backmarks.
                result = Double.NaN
            End If
            Return result
        End Function
    End Class

    ''' <summary>
    ''' Holds a residual tolerance and a target parameter for filtering and ranking samples. A
    ''' sample passes when both values pass IsFinite and the residual lies within Tolerance. A NaN
    ''' residual also fails the Math.Abs comparison. With Tolerance 0.001, a residual of -0.0005
    ''' passes and 0.002 fails; DistanceToTarget then ranks survivors by how close their parameter
    ''' is to TargetParameter.
    ''' </summary>
    Friend NotInheritable Class ParameterSampleFilter
        Public Tolerance As Double
        Public TargetParameter As Double

        Public Sub New(ByVal other As ParameterSampleFilter)
            If other IsNot Nothing Then
                Tolerance = other.Tolerance
                TargetParameter = other.TargetParameter
            End If
        End Sub

        Private Function IsWithinTolerance(ByVal sample As ParameterSample) As Boolean
            Return IsFinite(sample.Parameter) AndAlso IsFinite(sample.Residual) AndAlso Math.Abs(sample.Residual) <= Tolerance
        End Function
        Private Function DistanceToTarget(ByVal sample As ParameterSample) As Double
            Return Math.Abs(sample.Parameter - TargetParameter)
        End Function
    End Class

    Friend NotInheritable Class ParameterSampleMatch
        Public Parameter As Double

        Public Sub New()
        End Sub

        Private Function IsAtParameter(ByVal sample As ParameterSample) As Boolean
            ' Uses a fixed absolute tolerance of 1e-9 rather than a caller-supplied one, so
            ' parameters 1.0 and 1.0000000005 count as the same sample.
            Return Math.Abs(sample.Parameter - Parameter) <= 0.000000001
        End Function
    End Class

    Friend NotInheritable Class MemberEqualityMatch
        Public Target As Pat_IFC_Member

        Public Sub New(ByVal other As MemberEqualityMatch)
            If other IsNot Nothing Then
                Target = other.Target
            End If
        End Sub

        Friend Function MatchesTarget(ByVal member As Pat_IFC_Member) As Boolean
            Return IsMatchingMember(member, Target)
        End Function
    End Class

    Friend NotInheritable Class OtherMemberAtNodeMatch
        Public Member As Pat_IFC_Member
        Public Node As Pat_Node

        Public Sub New()
        End Sub

        Friend Function IsOtherMemberAtNode(ByVal candidate As Pat_IFC_Member) As Boolean
            ' Other means a different PanelID or MemberNum, not a different object: a separate
            ' instance with the same two ids is treated as the same member and rejected.
            ' IsConnectedAtNode is only reached for members that differ.
            Return (candidate.PanelID <> Member.PanelID OrElse candidate.MemberNum <> Member.MemberNum) AndAlso IsConnectedAtNode(candidate, Node)
        End Function
    End Class

    Friend NotInheritable Class SurfaceNeighborMatch
        Public Member As Pat_IFC_Member

        Public Sub New(ByVal other As SurfaceNeighborMatch)
            If other IsNot Nothing Then
                Member = other.Member
            End If
        End Sub

        ''' <summary>
        ''' A candidate qualifies when it is not Nothing, its Surface equals the value of
        ''' hd.ij.BR(), it is not the same object as Member, and some node in Member.OrderNodesArray
        ''' equals the candidate's start or end node. A fresh NodeEndMatch is made on each call;
        ''' passing Nothing to its copy constructor leaves it empty until Candidate is set. The
        ''' AndAlso order keeps the node matches from running on a Nothing candidate.
        ''' </summary>
        Friend Function IsSurfaceNeighbor(ByVal candidate As Pat_IFC_Member) As Boolean
            Dim nodeMatch As NodeEndMatch = Nothing
            nodeMatch = New NodeEndMatch(nodeMatch)
            nodeMatch.Candidate = candidate
            Return nodeMatch.Candidate IsNot Nothing AndAlso nodeMatch.Candidate.Surface = hd.ij.BR() AndAlso Not Object.ReferenceEquals(nodeMatch.Candidate, Member) AndAlso (Member.OrderNodesArray.Any(AddressOf nodeMatch.MatchesStartNode) OrElse Member.OrderNodesArray.Any(AddressOf nodeMatch.MatchesEndNode))
        End Function
    End Class

    Friend NotInheritable Class NodeEndMatch
        Public Candidate As Pat_IFC_Member

        Public Sub New(ByVal other As NodeEndMatch)
            If other IsNot Nothing Then
                Candidate = other.Candidate
            End If
        End Sub

        ''' <summary>
        ''' Nodes are compared with a 0.00002 tolerance. A Nothing node or a candidate without a
        ''' start node simply fails instead of throwing; MatchesEndNode does the same for the end
        ''' node.
        ''' </summary>
        Friend Function MatchesStartNode(ByVal node As Pat_Node) As Boolean
            Return node IsNot Nothing AndAlso Candidate.PG_StartNode IsNot Nothing AndAlso node.IsEqual(Candidate.PG_StartNode, 0.00002D)
        End Function
        Friend Function MatchesEndNode(ByVal node As Pat_Node) As Boolean
            Return node IsNot Nothing AndAlso Candidate.PG_EndNode IsNot Nothing AndAlso node.IsEqual(Candidate.PG_EndNode, 0.00002D)
        End Function
    End Class

    Friend NotInheritable Class ConnectionLookupG
        Public Members As List(Of Pat_IFC_Member)

        Public Sub New()
        End Sub

        Friend Function FindByConnection(ByVal connection As IFCMemConnect) As Pat_IFC_Member
            Return GetIFCMemberByConnection(Members, connection)
        End Function
    End Class

    Friend NotInheritable Class EndNodeMatch
        Public Member As Pat_IFC_Member

        Public Sub New(ByVal other As EndNodeMatch)
            If other IsNot Nothing Then
                Member = other.Member
            End If
        End Sub

        ''' <summary>
        ''' Unlike NodeEndMatch there are no null checks here, so node and Member must be
        ''' non-Nothing.
        ''' </summary>
        Friend Function MatchesEndNode(ByVal node As Pat_Node) As Boolean
            Return node.IsEqual(Member.PG_EndNode, 0.00002D)
        End Function
    End Class

    Friend NotInheritable Class ConnectionLookupH
        Public Members As List(Of Pat_IFC_Member)

        Public Sub New()
        End Sub

        Friend Function FindByConnection(ByVal connection As IFCMemConnect) As Pat_IFC_Member
            Return GetIFCMemberByConnection(Members, connection)
        End Function
    End Class

    ''' <summary>
    ''' The connection lists hold Object items, and CommonNode is read from them by late binding at
    ''' run time. Any item without a CommonNode member raises a run-time error there.
    ''' </summary>
    Friend NotInheritable Class ConnectionCountFilter
        Public ConnectedMembers As HashSet(Of Pat_IFC_Member)
        Public ConnectionsByMember As Dictionary(Of Pat_IFC_Member, List(Of Object))
        Public Predicate1 As Func(Of Pat_IFC_Member, Boolean)
        Public Predicate2 As Func(Of Pat_IFC_Member, Boolean)
        Public Predicate3 As Func(Of Pat_IFC_Member, Boolean)

        Public Sub New(ByVal other As ConnectionCountFilter)
            If other IsNot Nothing Then
                ConnectedMembers = other.ConnectedMembers
                ConnectionsByMember = other.ConnectionsByMember
            End If
        End Sub

        Friend Function HasUnusualConnections(ByVal member As Pat_IFC_Member) As Boolean
            ' A member is unusual when it is not in ConnectedMembers or has more than two
            ' connections. Counts 1 and 2 give False and 3 gives True. OrElse means the dictionary
            ' is only read for members in ConnectedMembers, so each of those needs an entry.
            Return Not ConnectedMembers.Contains(member) OrElse ConnectionsByMember(member).Count > 2
        End Function
        Friend Function HasTwoConnectionsAtSameNode(ByVal member As Pat_IFC_Member) As Boolean
            ' True only for exactly two connections whose common nodes coincide within 0.00002.
            ' The member must be a key, or the indexer throws.
            Return ConnectionsByMember(member).Count = 2 AndAlso ConnectionsByMember(member)(0).CommonNode.IsEqual(ConnectionsByMember(member)(1).CommonNode, 0.00002D)
        End Function
        Friend Function HasSingleConnection(ByVal member As Pat_IFC_Member) As Boolean
            Return ConnectionsByMember(member).Count = 1
        End Function
    End Class

    Friend NotInheritable Class FirstBackmarkMatch
        Public Reference As Pat_IFC_Member

        Public Sub New(ByVal other As FirstBackmarkMatch)
            If other IsNot Nothing Then
                Reference = other.Reference
            End If
        End Sub

        Friend Function HasDifferentFirstBackmark(ByVal member As Pat_IFC_Member) As Boolean
            ' Compares FirstBM of the member's and Reference's design group profiles with a
            ' 0.00002 tolerance. The whole property chain must be set on both members.
            Return Not Pat_Math.EqualApprox(member.DesignGroupData.TGProfile.FirstBM, Reference.DesignGroupData.TGProfile.FirstBM, 0.00002D)
        End Function
    End Class

    Friend NotInheritable Class NullableConnectionIdMatch
        Public Connection As IFCMemConnect

        Public Sub New()
        End Sub

        Friend Function MatchesConnection(ByVal member As Pat_IFC_Member) As Boolean
            ' Same PanelID and MemberNum test as ConnectionIdMatch, but a Nothing member yields
            ' False instead of throwing.
            Return member IsNot Nothing AndAlso member.PanelID = Connection.PanelID AndAlso member.MemberNum = Connection.MemberNum
        End Function
    End Class

    ''' <summary>
    ''' Evaluates Owner's node helpers for each member at one fixed Node. Node, Owner, Members and
    ''' MemberLookup must all be set before the predicates are used.
    ''' </summary>
    Friend NotInheritable Class NodeNeighborFilter
        Public Node As Pat_Node
        Public Members As ObservableCollection(Of Pat_IFC_Member)
        Public MemberLookup As Func(Of String, IReadOnlyList(Of Pat_IFC_Member))
        Public Owner As Pat_IFC_Member

        Public Sub New()
        End Sub

        Friend Function HasOffsetAtNode(ByVal member As Pat_IFC_Member) As Boolean
            ' The offset counts only above an absolute 0.000001. An offset of -0.0000005 gives
            ' False and 0.00001 gives True.
            Return Math.Abs(Owner.GetOffsetAtNode(member, Node)) > 0.000001D
        End Function
        Friend Function IsValidNeighbor(ByVal member As Pat_IFC_Member) As Boolean
            ' AndAlso means IsValidNeighborAtNode only runs for members Owner reports as attached
            ' at Node.
            Return Owner.IsAttachedAtNode(member, Node) AndAlso IsValidNeighborAtNode(member, Members, Node, MemberLookup)
        End Function
        Friend Function IsAttached(ByVal member As Pat_IFC_Member) As Boolean
            Return Owner.IsAttachedAtNode(member, Node)
        End Function
        Friend Function GetNodeZ(ByVal member As Pat_IFC_Member) As Decimal
            ' Takes only the z coordinate of the member's point at Node, e.g. for sorting attached
            ' members by height.
            Return Owner.GetPointAtNode(member, Node).z
        End Function
        Friend Function IsAttached2(ByVal member As Pat_IFC_Member) As Boolean
            Return Owner.IsAttachedAtNode(member, Node)
        End Function
        Friend Function GetNodeZ2(ByVal member As Pat_IFC_Member) As Decimal
            Return Owner.GetPointAtNode(member, Node).z
        End Function
    End Class

    Friend NotInheritable Class MemberNumPanelMatch
        Public Connection As IFCMemConnect

        Public Sub New(ByVal other As MemberNumPanelMatch)
            If other IsNot Nothing Then
                Connection = other.Connection
            End If
        End Sub

        Friend Function MatchesConnection(ByVal member As Pat_IFC_Member) As Boolean
            Return member.MemberNum = Connection.MemberNum AndAlso member.PanelID = Connection.PanelID
        End Function
    End Class

    Friend NotInheritable Class MemberIdentityMatch
        Public Member As Pat_IFC_Member

        Public Sub New(ByVal other As MemberIdentityMatch)
            If other IsNot Nothing Then
                Member = other.Member
            End If
        End Sub

        Friend Function MatchesMember(ByVal candidate As Pat_IFC_Member) As Boolean
            ' Uses non-short-circuit And, so both string comparisons always run. The result is the
            ' same as with AndAlso, but Member and candidate must both be non-Nothing.
            Return candidate.MemberNum = Member.MemberNum And candidate.PanelID = Member.PanelID
        End Function
        Friend Function MatchesMember2(ByVal candidate As Pat_IFC_Member) As Boolean
            Return candidate.MemberNum = Member.MemberNum And candidate.PanelID = Member.PanelID
        End Function
        Friend Function MatchesMember3(ByVal candidate As Pat_IFC_Member) As Boolean
            Return candidate.MemberNum = Member.MemberNum And candidate.PanelID = Member.PanelID
        End Function
    End Class

    ''' <summary>
    ''' Bundles two member maps and a mapping delegate. Resolve passes a member and both maps to
    ''' ResolveMappedMember, while ApplyMapper and ApplyMapper2 invoke Mapper, which must be
    ''' assigned first.
    ''' </summary>
    Friend NotInheritable Class MemberMappingState
        Public FirstMap As Dictionary(Of Pat_IFC_Member, Pat_IFC_Member)
        Public SecondMap As Dictionary(Of Pat_IFC_Member, Pat_IFC_Member)
        Public Mapper As Func(Of Pat_IFC_Member, Pat_IFC_Member)
        Public Mapper2 As Func(Of Pat_IFC_Member, Pat_IFC_Member)
        Public Mapper3 As Func(Of Pat_IFC_Member, Pat_IFC_Member)

        Public Sub New(ByVal other As MemberMappingState)
            If other IsNot Nothing Then
                FirstMap = other.FirstMap
                SecondMap = other.SecondMap
                Mapper = other.Mapper
            End If
        End Sub

        Friend Function Resolve(ByVal member As Pat_IFC_Member) As Pat_IFC_Member
            Return ResolveMappedMember(member, FirstMap, SecondMap)
        End Function
        Friend Function ApplyMapper(ByVal member As Pat_IFC_Member) As Pat_IFC_Member
            Return Mapper.Invoke(member)
        End Function
        Friend Function ApplyMapper2(ByVal member As Pat_IFC_Member) As Pat_IFC_Member
            Return Mapper.Invoke(member)
        End Function
    End Class

    Friend NotInheritable Class TargetMemberMatch
        Public Target As Pat_IFC_Member

        Public Sub New()
        End Sub

        Friend Function MatchesTarget(ByVal member As Pat_IFC_Member) As Boolean
            ' Uses the same IsMatchingMember overload with True that IsInvalidPair uses, so both
            ' apply one matching rule.
            Return IsMatchingMember(member, Target, True)
        End Function
    End Class

    Friend NotInheritable Class ConnectionLookupI
        Public Members As List(Of Pat_IFC_Member)

        Public Sub New(ByVal other As ConnectionLookupI)
            If other IsNot Nothing Then
                Members = other.Members
            End If
        End Sub

        Friend Function FindByConnection(ByVal connection As IFCMemConnect) As Pat_IFC_Member
            Return GetIFCMemberByConnection(Members, connection)
        End Function
    End Class

    ''' <summary>
    ''' A shared box for a member reference. ConnectionRestore reads the member through it, so
    ''' Holder.Member can be assigned or replaced after the restore object is built.
    ''' </summary>
    Friend NotInheritable Class MemberHolder
        Public Member As Pat_IFC_Member

        Public Sub New(ByVal other As MemberHolder)
            If other IsNot Nothing Then
                Member = other.Member
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Keeps ten connection-related values for one member and puts them back with Restore. The copy
    ''' constructor does not copy Holder, so Holder must be assigned separately before Restore is
    ''' called.
    ''' </summary>
    Friend NotInheritable Class ConnectionRestore
        Public StartConnections As List(Of IFCMemConnect)
        Public EndConnections As List(Of IFCMemConnect)
        Public PrimaryStartConnection As IFCMemConnect
        Public PrimaryEndConnection As IFCMemConnect
        Public SecondaryStartConnections As List(Of IFCMemConnect)
        Public SecondaryEndConnections As List(Of IFCMemConnect)
        Public StartFlag As Boolean
        Public EndFlag As Boolean
        Public StartConnection As IFCMemConnect
        Public EndConnection As IFCMemConnect
        Public Holder As MemberHolder

        Public Sub New(ByVal other As ConnectionRestore)
            If other IsNot Nothing Then
                StartConnections = other.StartConnections
                EndConnections = other.EndConnections
                PrimaryStartConnection = other.PrimaryStartConnection
                PrimaryEndConnection = other.PrimaryEndConnection
                SecondaryStartConnections = other.SecondaryStartConnections
                SecondaryEndConnections = other.SecondaryEndConnections
                StartFlag = other.StartFlag
                EndFlag = other.EndFlag
                StartConnection = other.StartConnection
                EndConnection = other.EndConnection
            End If
        End Sub

        Friend Sub Restore()
            ' Assigns the stored list references themselves, so after Restore the member shares
            ' these lists with this object.
            Holder.Member.StartIFCMemConnect = StartConnections
            Holder.Member.EndIFCMemConnect = EndConnections
            Holder.Member.PrimStartConnBeamID = PrimaryStartConnection
            Holder.Member.PrimEndConnBeamID = PrimaryEndConnection
            Holder.Member.SecStartConnBeamIDs = SecondaryStartConnections
            Holder.Member.SecEndConnBeamIDs = SecondaryEndConnections
            Holder.Member.StartConnResolved = StartFlag
            Holder.Member.EndConnResolved = EndFlag
            Holder.Member.ResolvedStartConn = StartConnection
            Holder.Member.ResolvedEndConn = EndConnection
        End Sub
    End Class

    ''' <summary>
    ''' Tests whether a candidate list has the same members as Members by comparing counts and then
    ''' containment. Duplicates are not balanced: [A, A] against [A, B] returns True, because the
    ''' counts match and every candidate is contained.
    ''' </summary>
    Friend NotInheritable Class MemberSetMatch
        Public Members As List(Of Pat_IFC_Member)
        Public ContainsPredicate As Func(Of Pat_IFC_Member, Boolean)

        Public Sub New(ByVal other As MemberSetMatch)
            If other IsNot Nothing Then
                Members = other.Members
            End If
        End Sub

        Friend Function HasSameMembers(ByVal candidates As List(Of Pat_IFC_Member)) As Boolean
            If candidates.Count = Members.Count Then
                If ContainsPredicate Is Nothing Then
                    ' The containment predicate is built once and cached. It reads Members at call
                    ' time, so later reassignment of Members is respected.
                    ContainsPredicate = Function(candidate As Pat_IFC_Member) Members.Contains(candidate)
                End If
                Return candidates.All(ContainsPredicate)
            End If
            Return False
        End Function
    End Class
End Class
