' Holds the data types that record a set of members and the topology around them.
' MemberSignatureSet snapshots members in a fixed order and compares two sets, either by position
' or by persisted node ID, returning indices, node IDs or MemberDifference records built by
' MemberSnapshot.Compare. TopologyDescriptor freezes lane, group, node ID, port and settings
' lists. TopologyView pairs a descriptor with resolved member objects and can rebuild a descriptor
' from it. JointSnapshot and ParticipantEntry describe one joint and its participants, and
' ParticipantStore keeps joints and text values under case-insensitive keys, copying joints when
' they are stored and when the store is cloned.
Option Strict On
Option Explicit On

Imports System.Windows.Media.Media3D
Imports AlreTor
Imports BelneRex

Namespace MemberTopology
    ''' <summary>
    ''' Ordered, per-member snapshots built once by Create; comparisons read only the snapshot
    ''' lists, never the live members.
    ''' </summary>
    Friend NotInheritable Class MemberSignatureSet
        ''' <summary>
        ''' _members and _signatures are parallel: the snapshot at index i belongs to the member at
        ''' index i, because Create adds to both lists in the same step.
        ''' </summary>
        Private ReadOnly _members As List(Of Pat_IFC_Member)
        Private ReadOnly _signatures As List(Of MemberSnapshot)
        ''' <summary>
        ''' Keyed with RuleCatalog.IdentityComparer, so lookups and the duplicate check use that
        ''' comparer rather than the member's own Equals.
        ''' </summary>
        Private ReadOnly _signatureByMember As Dictionary(Of Pat_IFC_Member, MemberSnapshot)

        Friend ReadOnly Property Members As IReadOnlyList(Of Pat_IFC_Member)
            Get
                ' AsReadOnly wraps the stored list without copying it, so callers cannot add or
                ' remove items.
                Return _members.AsReadOnly()
            End Get
        End Property

        Friend ReadOnly Property Signatures As IReadOnlyList(Of MemberSnapshot)
            Get
                Return _signatures.AsReadOnly()
            End Get
        End Property

        ''' <summary>
        ''' Keeps the caller's order and snapshots each member once with the given tolerance. Any
        ''' Nothing or duplicate entry throws, and the partly built local lists are dropped, so no
        ''' set is returned.
        ''' </summary>
        Friend Shared Function Create(ByVal membersOrdered As IEnumerable(Of Pat_IFC_Member),
                                      Optional ByVal _CoordinateTolerance As Decimal = MemberSnapshot.DefaultTolerance) As MemberSignatureSet
            If membersOrdered Is Nothing Then
                Throw New ArgumentNullException("membersOrdered")
            End If

            Dim orderedMembers As New List(Of Pat_IFC_Member)()
            Dim orderedSignatures As New List(Of MemberSnapshot)()
            Dim signatureByMember As New Dictionary(Of Pat_IFC_Member, MemberSnapshot)(RuleCatalog.IdentityComparer(Of Pat_IFC_Member).Instance)
            For Each member As Pat_IFC_Member In membersOrdered
                If member Is Nothing Then
                    Throw New ArgumentException("membersOrdered cannot contain Nothing.", "membersOrdered")
                End If
                ' The duplicate check runs before MemberSnapshot.Create, so a repeated member is
                ' rejected without being snapshotted a second time.
                If signatureByMember.ContainsKey(member) Then
                    Throw New ArgumentException("membersOrdered cannot contain duplicate members.", "membersOrdered")
                End If

                Dim signature = MemberSnapshot.Create(member, _CoordinateTolerance)
                orderedMembers.Add(member)
                orderedSignatures.Add(signature)
                signatureByMember.Add(member, signature)
            Next

            Return New MemberSignatureSet(orderedMembers, orderedSignatures, signatureByMember)
        End Function

        ''' <summary>
        ''' Private, so Create is the only way to build a set and the three collections always stay
        ''' aligned.
        ''' </summary>
        Private Sub New(ByVal members As List(Of Pat_IFC_Member), ByVal signatures As List(Of MemberSnapshot), ByVal signatureByMember As Dictionary(Of Pat_IFC_Member, MemberSnapshot))
            _members = members
            _signatures = signatures
            _signatureByMember = signatureByMember
        End Sub

        ''' <summary>
        ''' Positional equality: the same snapshots in a different order count as not equivalent.
        ''' DifferingNodeIds matches by node ID instead.
        ''' </summary>
        Friend Function IsEquivalentTo(ByVal other As MemberSignatureSet) As Boolean
            Return Me.DifferingIndices(other).Count = 0
        End Function

        ''' <summary>
        ''' Compares snapshots position by position. For example, 3 own snapshots against 5 others
        ''' where index 1 differs gives [1, 3, 4]. A Nothing other reports every own index, from 0
        ''' to Count-1.
        ''' </summary>
        Friend Function DifferingIndices(ByVal other As MemberSignatureSet) As IReadOnlyList(Of Integer)
            If other Is Nothing Then
                Return Enumerable.ToList(Enumerable.Range(0, _signatures.Count)).AsReadOnly()
            End If

            Dim indices As New List(Of Integer)()
            ' Runs to the longer count, so trailing entries that only one side has are reported as
            ' differing.
            For index As Integer = 0 To Math.Max(_signatures.Count, other._signatures.Count) - 1
                If index >= _signatures.Count OrElse index >= other._signatures.Count OrElse Not _signatures(index).Equals(other._signatures(index)) Then
                    indices.Add(index)
                End If
            Next
            Return indices.AsReadOnly()
        End Function

        ''' <summary>
        ''' Matches snapshots by MemberNodeID, so reordering alone reports nothing. Own IDs come
        ''' first in own order, then IDs found only in other. Example: own A,B against other B',C,
        ''' where B' differs from B, gives [A, B, C]. Both indexes are built first, so a blank or
        ''' duplicate node ID throws even when nothing differs.
        ''' </summary>
        Friend Function DifferingNodeIds(ByVal other As MemberSignatureSet) As IReadOnlyList(Of String)
            Dim ownByNodeId As Dictionary(Of String, MemberSnapshot) = Me.BuildNodeIdIndex()
            ' A Nothing other becomes an empty index, so every own node ID is reported.
            Dim otherByNodeId As Dictionary(Of String, MemberSnapshot) = If(other Is Nothing, New Dictionary(Of String, MemberSnapshot)(StringComparer.OrdinalIgnoreCase), other.BuildNodeIdIndex())
            Dim nodeIds As New List(Of String)()
            For Each signature As MemberSnapshot In _signatures
                Dim otherSignature As MemberSnapshot = Nothing
                If Not otherByNodeId.TryGetValue(signature.MemberNodeID, otherSignature) OrElse Not signature.Equals(otherSignature) Then
                    nodeIds.Add(signature.MemberNodeID)
                End If
            Next

            ' The second pass adds only IDs missing from this set; IDs present on both sides were
            ' already judged in the first pass.
            If other IsNot Nothing Then
                For Each otherOnly As MemberSnapshot In other._signatures
                    If Not ownByNodeId.ContainsKey(otherOnly.MemberNodeID) Then
                        nodeIds.Add(otherOnly.MemberNodeID)
                    End If
                Next
            End If

            Return nodeIds.AsReadOnly()
        End Function

        ''' <summary>
        ''' Uses the same matching and ordering as DifferingNodeIds but returns
        ''' MemberSnapshot.Compare results. The precision is checked before any index is built.
        ''' </summary>
        Friend Function DescribeChanges(ByVal other As MemberSignatureSet, Optional ByVal precision As Integer = 12) As IReadOnlyList(Of MemberDifference)
            If precision < 0 Then
                Throw New ArgumentOutOfRangeException("precision")
            End If

            Dim ownByNodeId As Dictionary(Of String, MemberSnapshot) = Me.BuildNodeIdIndex()
            Dim otherByNodeId As Dictionary(Of String, MemberSnapshot) = If(other Is Nothing, New Dictionary(Of String, MemberSnapshot)(StringComparer.OrdinalIgnoreCase), other.BuildNodeIdIndex())
            Dim differences As New List(Of MemberDifference)()
            For Each signature As MemberSnapshot In _signatures
                Dim otherSignature As MemberSnapshot = Nothing
                If Not otherByNodeId.TryGetValue(signature.MemberNodeID, otherSignature) OrElse Not signature.Equals(otherSignature) Then
                    ' When the lookup fails, TryGetValue leaves otherSignature as Nothing, so
                    ' Compare receives Nothing for the missing side. For an ID found only in
                    ' other, Compare receives Nothing as its first argument instead.
                    differences.Add(MemberSnapshot.Compare(signature, otherSignature, precision))
                End If
            Next

            If other IsNot Nothing Then
                For Each otherOnly As MemberSnapshot In other._signatures
                    If Not ownByNodeId.ContainsKey(otherOnly.MemberNodeID) Then
                        differences.Add(MemberSnapshot.Compare(Nothing, otherOnly, precision))
                    End If
                Next
            End If

            Return differences.AsReadOnly()
        End Function

        ''' <summary>
        ''' Builds a case-insensitive index of node IDs. A blank ID, or two IDs that differ only in
        ''' case (such as "n1" and "N1"), throws InvalidOperationException.
        ''' </summary>
        Private Function BuildNodeIdIndex() As Dictionary(Of String, MemberSnapshot)
            Dim index As New Dictionary(Of String, MemberSnapshot)(StringComparer.OrdinalIgnoreCase)
            For Each signature As MemberSnapshot In _signatures
                If String.IsNullOrWhiteSpace(signature.MemberNodeID) Then
                    Throw New InvalidOperationException(String.Format("Member {0} is missing a persisted Tekla NodeID.", signature.MemberIdentity))
                End If
                If index.ContainsKey(signature.MemberNodeID) Then
                    Throw New InvalidOperationException(String.Format("Duplicate persisted Tekla NodeID '{0}' detected in Design Group member signatures.", signature.MemberNodeID))
                End If
                index.Add(signature.MemberNodeID, signature)
            Next

            Return index
        End Function

        ''' <summary>
        ''' A Nothing member returns False without a lookup. On a miss, signature stays Nothing.
        ''' </summary>
        Friend Function TryGetSignature(ByVal member As Pat_IFC_Member, ByRef signature As MemberSnapshot) As Boolean
            signature = Nothing
            Return member IsNot Nothing AndAlso _signatureByMember.TryGetValue(member, signature)
        End Function
    End Class

    ''' <summary>
    ''' Mutable bag of per-member settings with no validation, carried as SourceInputSnapshots in
    ''' TopologyDescriptor.
    ''' </summary>
    Friend NotInheritable Class MemberDesignSettings
        Friend Property DesignGroupData As DesignGroup
        Friend Property FlangeDirection As Pat_IFC_Member.Flange
        Friend Property IsAutoAxisEndOffsetEnabled As Boolean
        Friend Property IsAutoAxisStartOffsetEnabled As Boolean
        Friend Property IsAutoEndThicknessOffsetEnabled As Boolean
        Friend Property IsAutoStartThicknessOffsetEnabled As Boolean
        Friend Property IsBackmarkEnabled As Boolean
        Friend Property IsFlangeABSwapped As Boolean
        Friend Property IsHiddenInViewer As Boolean
        Friend Property IsHorizontalFlangeDown As Boolean
        Friend Property IsHorizontalFlangeDownUserDefined As Boolean
        Friend Property Material As String
        Friend Property UIAngleSection As String
        Friend Property UIAxisEndOffset As Decimal
        Friend Property UIAxisStartOffset As Decimal
        Friend Property UIEndThicknessOffset As Decimal
        Friend Property UIFlangeDirection As String
        Friend Property UIStartThicknessOffset As Decimal
    End Class

    ''' <summary>
    ''' Lane and group identifiers plus source, participant and output lists, all fixed at
    ''' construction. Nothing inputs become empty lists or empty strings.
    ''' </summary>
    Friend NotInheritable Class TopologyDescriptor
        Friend ReadOnly Property OutputMemberNums As IReadOnlyList(Of String)
            Get
                Return _outputMemberNums
            End Get
        End Property

        Friend ReadOnly Property OutputNames As IReadOnlyList(Of String)
            Get
                Return _outputNames
            End Get
        End Property

        Friend ReadOnly Property OutputNodeIDs As IReadOnlyList(Of String)
            Get
                Return _outputNodeIds
            End Get
        End Property

        Friend ReadOnly Property OutputPanelIDs As IReadOnlyList(Of String)
            Get
                Return _outputPanelIds
            End Get
        End Property

        ''' <summary>
        ''' These fields are assigned only in the constructor and have no setters.
        ''' </summary>
        Private _outputMemberNums As IReadOnlyList(Of String)
        Private _outputNames As IReadOnlyList(Of String)
        Private _outputNodeIds As IReadOnlyList(Of String)
        Private _outputPanelIds As IReadOnlyList(Of String)

        Friend ReadOnly Property ParticipantNodeIDs As IReadOnlyList(Of String)
            Get
                Return _participantNodeIds
            End Get
        End Property

        Friend ReadOnly Property ParticipantPorts As IReadOnlyList(Of IFCMemberTopologyPort)
            Get
                Return _participantPorts
            End Get
        End Property

        Friend ReadOnly Property SourceInputSnapshots As IReadOnlyList(Of MemberDesignSettings)
            Get
                Return _sourceInputSnapshots
            End Get
        End Property

        Friend ReadOnly Property SourceNodeIDs As IReadOnlyList(Of String)
            Get
                Return _sourceNodeIds
            End Get
        End Property

        Friend ReadOnly Property SourcePorts As IReadOnlyList(Of IFCMemberTopologyPort)
            Get
                Return _sourcePorts
            End Get
        End Property

        Friend ReadOnly Property SymmetryGroupID As String
            Get
                Return _symmetryGroupId
            End Get
        End Property

        Friend ReadOnly Property SymmetryLane As String
            Get
                Return _symmetryLane
            End Get
        End Property

        Private _participantNodeIds As IReadOnlyList(Of String)
        Private _participantPorts As IReadOnlyList(Of IFCMemberTopologyPort)
        Private _sourceInputSnapshots As IReadOnlyList(Of MemberDesignSettings)
        Private _sourceNodeIds As IReadOnlyList(Of String)
        Private _sourcePorts As IReadOnlyList(Of IFCMemberTopologyPort)
        Private _symmetryGroupId As String
        Private _symmetryLane As String

        ''' <summary>
        ''' Copies each sequence into a new list, so later changes to the caller's collections do
        ''' not show here. Only the string lists replace Nothing elements.
        ''' </summary>
        Friend Sub New(ByVal symmetryLane As String, ByVal symmetryGroupId As String, ByVal sourceNodeIds As IEnumerable(Of String), ByVal sourcePorts As IEnumerable(Of IFCMemberTopologyPort), ByVal outputNodeIds As IEnumerable(Of String), ByVal outputNames As IEnumerable(Of String), ByVal outputPanelIds As IEnumerable(Of String), ByVal outputMemberNums As IEnumerable(Of String), Optional ByVal sourceInputSnapshots As IEnumerable(Of MemberDesignSettings) = Nothing, Optional ByVal participantNodeIds As IEnumerable(Of String) = Nothing, Optional ByVal participantPorts As IEnumerable(Of IFCMemberTopologyPort) = Nothing)
            _symmetryLane = If(symmetryLane, String.Empty)
            _symmetryGroupId = If(symmetryGroupId, String.Empty)
            _sourceNodeIds = ToReadOnlyList(sourceNodeIds)
            ' Port and participant lists are copied as given; their elements are not checked for
            ' Nothing.
            _sourcePorts = Enumerable.ToList(If(sourcePorts, Enumerable.Empty(Of IFCMemberTopologyPort)())).AsReadOnly()
            _participantNodeIds = ToReadOnlyList(participantNodeIds)
            _participantPorts = Enumerable.ToList(If(participantPorts, Enumerable.Empty(Of IFCMemberTopologyPort)())).AsReadOnly()
            _outputNodeIds = ToReadOnlyList(outputNodeIds)
            _outputNames = ToReadOnlyList(outputNames)
            _outputPanelIds = ToReadOnlyList(outputPanelIds)
            _outputMemberNums = ToReadOnlyList(outputMemberNums)
            ' Only the list is new. The MemberDesignSettings objects are the caller's instances,
            ' so changing one shows through every descriptor that holds it.
            _sourceInputSnapshots = Enumerable.ToList(If(sourceInputSnapshots, Enumerable.Empty(Of MemberDesignSettings)())).AsReadOnly()
        End Sub

        ''' <summary>
        ''' A Nothing sequence becomes an empty list, and each Nothing element becomes String.Empty,
        ''' so callers can read entries without null checks.
        ''' </summary>
        Private Shared Function ToReadOnlyList(ByVal values As IEnumerable(Of String)) As IReadOnlyList(Of String)
            Dim source As IEnumerable(Of String) = values
            If values Is Nothing Then
                source = Enumerable.Empty(Of String)()
            End If

            Return Enumerable.ToList(Enumerable.Select(Of String, String)(source, Function(value) If(value, String.Empty))).AsReadOnly()
        End Function
    End Class

    ''' <summary>
    ''' Wraps a TopologyDescriptor with the member objects resolved for its sources and
    ''' participants. Descriptor values are forwarded rather than copied.
    ''' </summary>
    Friend NotInheritable Class TopologyView
        ''' <summary>
        ''' Every node ID the lane touches: sources, participants and outputs (a move lane has only
        ''' participants). MainWindow.CADLink reads it.
        ''' </summary>
        Friend ReadOnly Property AffectedMemberNodeIDs As IEnumerable(Of String)
            Get
                ' Order is sources, then participants, then outputs. Distinct keeps the first
                ' spelling of IDs that differ only in case. The query is lazy, so it runs again on
                ' each enumeration.
                Return SourceNodeIDs.Concat(ParticipantNodeIDs).Concat(OutputNodeIDs).Distinct(StringComparer.OrdinalIgnoreCase)
            End Get
        End Property

        Friend ReadOnly Property ParticipantMembers As IReadOnlyList(Of Pat_IFC_Member)
            Get
                Return _participantMembers
            End Get
        End Property

        Private _participantMembers As IReadOnlyList(Of Pat_IFC_Member)

        Friend ReadOnly Property SourceMembers As IReadOnlyList(Of Pat_IFC_Member)
            Get
                Return _sourceMembers
            End Get
        End Property

        Friend ReadOnly Property OutputMemberNums As IReadOnlyList(Of String)
            Get
                Return _descriptor.OutputMemberNums
            End Get
        End Property

        Friend ReadOnly Property OutputNames As IReadOnlyList(Of String)
            Get
                Return _descriptor.OutputNames
            End Get
        End Property

        Friend ReadOnly Property OutputNodeIDs As IReadOnlyList(Of String)
            Get
                Return _descriptor.OutputNodeIDs
            End Get
        End Property

        Friend ReadOnly Property OutputPanelIDs As IReadOnlyList(Of String)
            Get
                Return _descriptor.OutputPanelIDs
            End Get
        End Property

        Friend ReadOnly Property SourceInputSnapshots As IReadOnlyList(Of MemberDesignSettings)
            Get
                Return _descriptor.SourceInputSnapshots
            End Get
        End Property

        Friend ReadOnly Property ParticipantNodeIDs As IReadOnlyList(Of String)
            Get
                Return _descriptor.ParticipantNodeIDs
            End Get
        End Property

        Friend ReadOnly Property ParticipantPorts As IReadOnlyList(Of IFCMemberTopologyPort)
            Get
                Return _descriptor.ParticipantPorts
            End Get
        End Property

        Friend ReadOnly Property SourceNodeIDs As IReadOnlyList(Of String)
            Get
                Return _descriptor.SourceNodeIDs
            End Get
        End Property

        Friend ReadOnly Property SourcePorts As IReadOnlyList(Of IFCMemberTopologyPort)
            Get
                Return _descriptor.SourcePorts
            End Get
        End Property

        Friend ReadOnly Property SymmetryGroupID As String
            Get
                Return _descriptor.SymmetryGroupID
            End Get
        End Property

        Friend ReadOnly Property SymmetryLane As String
            Get
                Return _descriptor.SymmetryLane
            End Get
        End Property

        ''' <summary>
        ''' Held by reference; TopologyDescriptor exposes no setters, so the forwarded values cannot
        ''' change after construction.
        ''' </summary>
        Private ReadOnly _descriptor As TopologyDescriptor
        Private _sourceMembers As IReadOnlyList(Of Pat_IFC_Member)

        ''' <summary>
        ''' Nothing member sequences become empty and Nothing members are dropped, so SourceMembers
        ''' can be shorter than SourceNodeIDs and their indices need not line up.
        ''' </summary>
        Friend Sub New(ByVal descriptor As TopologyDescriptor, ByVal sourceMembers As IEnumerable(Of Pat_IFC_Member), Optional ByVal participantMembers As IEnumerable(Of Pat_IFC_Member) = Nothing)
            If descriptor Is Nothing Then
                Throw New ArgumentNullException("assembly")
            End If

            _descriptor = descriptor
            Me._sourceMembers = Enumerable.ToList(Enumerable.Where(Of Pat_IFC_Member)(If(sourceMembers, Enumerable.Empty(Of Pat_IFC_Member)()), Function(member) member IsNot Nothing)).AsReadOnly()
            Me._participantMembers = Enumerable.ToList(Enumerable.Where(Of Pat_IFC_Member)(If(participantMembers, Enumerable.Empty(Of Pat_IFC_Member)()), Function(member) member IsNot Nothing)).AsReadOnly()
        End Sub

        ''' <summary>
        ''' Rebuilds a descriptor from the forwarded values. The constructor copies every list, but
        ''' the settings objects are shared, and the resolved member lists are not part of a
        ''' descriptor.
        ''' </summary>
        Friend Function CloneTopology() As TopologyDescriptor
            Return New TopologyDescriptor(SymmetryLane, SymmetryGroupID, SourceNodeIDs, SourcePorts, OutputNodeIDs, OutputNames, OutputPanelIDs, OutputMemberNums, SourceInputSnapshots, ParticipantNodeIDs, ParticipantPorts)
        End Function
    End Class

    ''' <summary>
    ''' One member end at a joint: node ID, port, away vector and terminal length. A Nothing node ID
    ''' is stored as String.Empty.
    ''' </summary>
    Friend NotInheritable Class ParticipantEntry
        Friend ReadOnly Property AwayVector As Vector3D
            Get
                Return _awayVector
            End Get
        End Property


        Friend ReadOnly Property NodeID As String
            Get
                Return _nodeId
            End Get
        End Property

        Private _nodeId As String


        Friend ReadOnly Property Port As IFCMemberTopologyPort
            Get
                Return _port
            End Get
        End Property

        Friend ReadOnly Property TerminalLengthMillimeters As Decimal
            Get
                Return _terminalLengthMillimeters
            End Get
        End Property

        Private _terminalLengthMillimeters As Decimal

        Friend Sub New(ByVal nodeId As String, ByVal port As IFCMemberTopologyPort, ByVal awayVector As Vector3D, ByVal terminalLengthMillimeters As Decimal)
            _nodeId = If(nodeId, String.Empty)
            _port = port
            _awayVector = awayVector
            _terminalLengthMillimeters = terminalLengthMillimeters
        End Sub

        ''' <summary>
        ''' Vector3D is a structure, so the copy holds its own vector value.
        ''' </summary>
        Friend Function Copy() As ParticipantEntry
            Return New ParticipantEntry(NodeID, Port, AwayVector, TerminalLengthMillimeters)
        End Function
        Private _awayVector As Vector3D
        Private _port As IFCMemberTopologyPort

    End Class

    ''' <summary>
    ''' A joint's basis ID, its point and copies of its participants. Both the constructor and Copy
    ''' copy these, so a snapshot shares no ParticipantEntry or Point3 objects with whoever built
    ''' it.
    ''' </summary>
    Friend NotInheritable Class JointSnapshot
        Friend ReadOnly Property BasisID As String
            Get
                Return _basisId
            End Get
        End Property

        Private _basisId As String

        Friend ReadOnly Property OriginalJoint As Point3
            Get
                Return _originalJoint
            End Get
        End Property

        Private _originalJoint As Point3

        Friend ReadOnly Property Participants As IReadOnlyList(Of ParticipantEntry)
            Get
                Return _participants
            End Get
        End Property

        Private _participants As IReadOnlyList(Of ParticipantEntry)

        Friend Sub New(ByVal basisId As String, ByVal originalJoint As Point3, ByVal participants As IEnumerable(Of ParticipantEntry))
            _basisId = If(basisId, String.Empty)
            ' Copies the point through the Point3 constructor so later changes to the caller's
            ' point do not leak in; a Nothing point stays Nothing.
            _originalJoint = If(originalJoint Is Nothing, Nothing, New Point3(originalJoint))
            ' Drops Nothing participants and stores a Copy of each remaining one.
            Me._participants = Enumerable.ToList(Enumerable.Select(Of ParticipantEntry, ParticipantEntry)(Enumerable.Where(Of ParticipantEntry)(If(participants, Enumerable.Empty(Of ParticipantEntry)()), Function(p) p IsNot Nothing), Function(p) p.Copy())).AsReadOnly()
        End Sub

        ''' <summary>
        ''' Goes through the constructor again, so the point and every participant are copied once
        ''' more.
        ''' </summary>
        Friend Function Copy() As JointSnapshot
            Return New JointSnapshot(BasisID, OriginalJoint, Participants)
        End Function

        ''' <summary>
        ''' The node ID matches case-insensitively, with Nothing treated as String.Empty, and the
        ''' port must be equal. Returns the first match, or Nothing when none matches.
        ''' </summary>
        Friend Function FindParticipant(ByVal nodeId As String, ByVal port As IFCMemberTopologyPort) As ParticipantEntry
            Return Enumerable.FirstOrDefault(Of ParticipantEntry)(Participants, Function(p) String.Equals(p.NodeID, If(nodeId, String.Empty), StringComparison.OrdinalIgnoreCase) AndAlso p.Port = port)
        End Function

    End Class

    ''' <summary>
    ''' Joints keyed by basis ID, plus free text keyed by name. Joints are copied when they are
    ''' stored and when the store is cloned.
    ''' </summary>
    Friend NotInheritable Class ParticipantStore
        Private ReadOnly _joints As Dictionary(Of String, JointSnapshot)
        Private ReadOnly _texts As Dictionary(Of String, String)

        Friend Sub New()
            ' Both dictionaries ignore case, so "J1" and "j1" address the same entry.
            _texts = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            _joints = New Dictionary(Of String, JointSnapshot)(StringComparer.OrdinalIgnoreCase)
        End Sub

        ''' <summary>
        ''' Builds a new store and fills it through CopyFrom, so the clone shares no JointSnapshot
        ''' objects with this store.
        ''' </summary>
        Friend Function Clone() As ParticipantStore
            Dim copy As New ParticipantStore()
            copy.CopyFrom(Me)
            Return copy
        End Function

        Friend Sub Clear()
            _texts.Clear()
            _joints.Clear()
        End Sub

        ''' <summary>
        ''' Clear runs first, so a source of Nothing, or this same store, leaves the store empty.
        ''' </summary>
        Friend Sub CopyFrom(ByVal source As ParticipantStore)
            Clear()
            If source Is Nothing Then
                Return
            End If

            For Each joint In source._joints
                ' Each joint is copied through JointSnapshot.Copy; text values are strings and are
                ' assigned directly.
                _joints(joint.Key) = joint.Value.Copy()
            Next

            For Each text As KeyValuePair(Of String, String) In source._texts
                _texts(text.Key) = text.Value
            Next
        End Sub

        ''' <summary>
        ''' A Nothing basis ID is looked up as String.Empty. The stored snapshot itself is returned;
        ''' it exposes only read-only properties.
        ''' </summary>
        Friend Function TryGetEntry(ByVal basisId As String, ByRef joint As JointSnapshot) As Boolean
            Return _joints.TryGetValue(If(basisId, String.Empty), joint)
        End Function

        ''' <summary>
        ''' Ignores Nothing or a blank basis ID. Otherwise stores a copy and replaces any joint
        ''' whose key differs only in case.
        ''' </summary>
        Friend Sub AddEntry(ByVal joint As JointSnapshot)
            If joint Is Nothing OrElse String.IsNullOrWhiteSpace(joint.BasisID) Then
                Return
            End If

            _joints(joint.BasisID) = joint.Copy()
        End Sub

        ''' <summary>
        ''' A Nothing key is looked up as String.Empty; on a miss, value is Nothing.
        ''' </summary>
        Friend Function TryGetText(ByVal key As String, ByRef value As String) As Boolean
            Return _texts.TryGetValue(If(key, String.Empty), value)
        End Function

        ''' <summary>
        ''' Blank keys are ignored and a Nothing value is stored as String.Empty. An existing key is
        ''' overwritten.
        ''' </summary>
        Friend Sub SetText(ByVal key As String, ByVal value As String)
            If String.IsNullOrWhiteSpace(key) Then
                Return
            End If

            _texts(key) = If(value, String.Empty)
        End Sub

    End Class

End Namespace
