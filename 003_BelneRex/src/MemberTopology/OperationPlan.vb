' Describes a member topology operation before it runs: its kind, its operation group, whether to
' apply it for symmetry, the TopologyView lanes it covers, a replay flag, and a set of connection
' offsets in millimeters. The constructor normalizes its inputs the same way MemberChangeSet does.
' It also derives IsEligible from the failure reason and the lanes, so a plan is eligible only
' when the reason equals StringExtensions.EMPTY and at least one non-Nothing lane remains. Every
' value is fixed once construction ends.
Imports BelneRex

Namespace MemberTopology
    Friend NotInheritable Class OperationPlan
        Private _ApplyForSymmetry As Boolean
        Friend ReadOnly Property ApplyForSymmetry As Boolean
            Get
                Return Me._ApplyForSymmetry
            End Get
        End Property

        Private _ConnectionOffsetMillimeters As Decimal
        Friend ReadOnly Property ConnectionOffsetMillimeters As Decimal
            Get
                Return Me._ConnectionOffsetMillimeters
            End Get
        End Property

        Private _CurrentConnectionOffsetMillimeters As Decimal
        Friend ReadOnly Property CurrentConnectionOffsetMillimeters As Decimal
            Get
                Return Me._CurrentConnectionOffsetMillimeters
            End Get
        End Property

        Private _MaximumConnectionOffsetMillimeters As Decimal
        Friend ReadOnly Property MaximumConnectionOffsetMillimeters As Decimal
            Get
                Return Me._MaximumConnectionOffsetMillimeters
            End Get
        End Property

        Private _MinimumConnectionOffsetMillimeters As Decimal
        Friend ReadOnly Property MinimumConnectionOffsetMillimeters As Decimal
            Get
                Return Me._MinimumConnectionOffsetMillimeters
            End Get
        End Property

        Private _FailureReason As String
        Friend ReadOnly Property FailureReason As String
            Get
                Return Me._FailureReason
            End Get
        End Property

        Private _IsEligible As Boolean
        Friend ReadOnly Property IsEligible As Boolean
            Get
                Return Me._IsEligible
            End Get
        End Property

        Private _Kind As IFCMemberTopologyOperationKind
        Friend ReadOnly Property Kind As IFCMemberTopologyOperationKind
            Get
                Return Me._Kind
            End Get
        End Property

        Private _Lanes As IReadOnlyList(Of TopologyView)
        Friend ReadOnly Property Lanes As IReadOnlyList(Of TopologyView)
            Get
                Return Me._Lanes
            End Get
        End Property

        Private _OperationGroupID As String
        Friend ReadOnly Property OperationGroupID As String
            Get
                Return Me._OperationGroupID
            End Get
        End Property

        Private _IsReplayPlan As Boolean
        Friend ReadOnly Property IsReplayPlan As Boolean
            Get
                Return Me._IsReplayPlan
            End Get
        End Property

        ''' <summary>
        ''' The offset arguments default to 0D and are stored as given; the constructor does not
        ''' check that the current or requested offset lies between the minimum and the maximum.
        ''' </summary>
        Friend Sub New(_Kind As IFCMemberTopologyOperationKind, _OperationGroupID As String, _ApplyForSymmetry As Boolean, _Lanes As IEnumerable(Of TopologyView),
                       _FailureReason As String, Optional _IsReplayPlan As Boolean = False, Optional _ConnectionOffsetMillimeters As Decimal = 0D,
                       Optional _MinimumConnectionOffsetMillimeters As Decimal = 0D, Optional _MaximumConnectionOffsetMillimeters As Decimal = 0D, Optional _CurrentConnectionOffsetMillimeters As Decimal = 0D)
            Me._Kind = _Kind
            Me._OperationGroupID = If(_OperationGroupID, StringExtensions.EMPTY)
            Me._ApplyForSymmetry = _ApplyForSymmetry
            ' Nothing lanes are removed and the rest copied before IsEligible counts them, so
            ' Lanes.Any sees only real entries and later changes to the caller's sequence do not
            ' affect the plan.
            Me._Lanes = If(_Lanes, Enumerable.Empty(Of TopologyView)).Where(Function(Y) Y IsNot Nothing).ToList.AsReadOnly
            Me._FailureReason = If(_FailureReason, StringExtensions.EMPTY)
            ' This line must run after _FailureReason and _Lanes are assigned, because it reads
            ' them through their properties and both are Nothing before that. For example, a
            ' reason of Nothing with lanes {Nothing, L1} gives FailureReason = EMPTY and one lane,
            ' so the plan is eligible. Any other reason text, or lanes {Nothing} alone, makes it
            ' False.
            Me._IsEligible = Me.FailureReason = StringExtensions.EMPTY AndAlso Me.Lanes.Any
            ' The replay flag and the offsets are stored without affecting IsEligible.
            Me._IsReplayPlan = _IsReplayPlan
            Me._ConnectionOffsetMillimeters = _ConnectionOffsetMillimeters
            Me._MinimumConnectionOffsetMillimeters = _MinimumConnectionOffsetMillimeters
            Me._MaximumConnectionOffsetMillimeters = _MaximumConnectionOffsetMillimeters
            Me._CurrentConnectionOffsetMillimeters = _CurrentConnectionOffsetMillimeters
        End Sub
    End Class
End Namespace
