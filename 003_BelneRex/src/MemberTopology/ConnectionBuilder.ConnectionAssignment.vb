' Joins two paired members at a shared joint point and keeps their connection records consistent.
' ApplyConnectionTopology gathers neighbouring members through CollectNeighborCandidates and
' rewrites each member's IFCConnectionAnchors via GetMemberIFCConnectionAnchorList. It then moves
' both paired ends through SetEndpointAtPoint, which drags the matching nodes with
' ShiftMemberNodes and OffsetNode. Anchors and the start/end connection fields describe the same
' links: GetMemberIFCConnectionAnchorList folds the fields into endpoint anchors, and
' RebuildConnections with CollectConnectionsAt derives the fields back from anchors. Anchors must
' be refreshed before endpoints move, because SetEndpointAtPoint writes the member's current
' anchors into its path.
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Media.Media3D
Imports AlreTor
Imports BelneRex

Namespace MemberTopology
    Partial Friend NotInheritable Class ConnectionBuilder

#Region "Connection Assignment"

        ''' <summary>
        ''' Validates that both paired members end on the axis through the shared point.
        ''' </summary>
        Private Shared Function ValidateAttachment(pairMembers As IReadOnlyList(Of Pat_IFC_Member),
                                                   participantPorts As IReadOnlyList(Of IFCMemberTopologyPort),
                                                   basisEntry As JointSnapshot,
                                                   sharedPoint As Point3) As String
            ' Only indices 0 and 1 are checked, so both lists must hold at least two entries. The
            ' first failing member decides the message, and the second member is not examined
            ' after a failure.
            For memberIndex As Integer = 0 To 1
                Dim portNode As ParticipantEntry = basisEntry.FindParticipant(GetNodeId(pairMembers(memberIndex)),
                                                                              participantPorts(memberIndex))

                ' A member whose node id and port have no entry in the snapshot cannot be checked
                ' against an axis, so it fails before any geometry is read.
                If portNode Is Nothing Then
                    Return Resources2.ResourceStrings.ParticipantNotFound()
                End If

                Dim memberPoint As Point3 = GetEndPoint2(pairMembers(memberIndex),
                                                         participantPorts(memberIndex))
                ' The axis comes from the snapshot's away vector for that participant. The
                ' member's end must therefore sit a short way out from the shared point along that
                ' direction, not behind it or beside it.
                If Not IsPointOnMemberAxis(sharedPoint,
                                           memberPoint,
                                           portNode.AwayVector) Then
                    Return Resources2.ResourceStrings.PortNotOnAxis()
                End If
            Next

            ' NoMessage serves as the success result, matching how ApplyConnectionTopology
            ' compares its validation result.
            Return Resources2.ResourceStrings.NoMessage()
        End Function

        ''' <summary>
        ''' Determines whether a member point lies on the away axis beyond the shared point.
        ''' </summary>
        Private Shared Function IsPointOnMemberAxis(sharedPoint As Point3,
                                                    memberPoint As Point3,
                                                    awayVector As Vector3D) As Boolean
            ' Null points count as off axis rather than raising an error.
            If sharedPoint Is Nothing OrElse memberPoint Is Nothing Then
                Return False
            End If

            Dim offsetVector As Vector3D = memberPoint - sharedPoint
            ' The dot product equals the distance along the axis only when awayVector has unit
            ' length. Otherwise both this value and the residual below are scaled by the vector's
            ' length.
            Dim alongAwayVector As Double = Vector3D.DotProduct(offsetVector, awayVector)
            ' Points behind the shared point, at it, or within 0.02 of it along the axis are
            ' rejected. An end sitting exactly on the joint therefore does not count as attached.
            If alongAwayVector <= 0.02 Then
                Return False
            End If

            ' Removing the along-axis part leaves the sideways offset. Comparing its squared
            ' length with 0.0004 is the same as requiring a distance of at most 0.02, without
            ' taking a square root. For awayVector (1,0,0) and offset (5,0.01,0), along is 5 and
            ' the residual is (0,0.01,0). Its squared length of 0.0001 passes.
            Dim perpendicularVector As Vector3D = offsetVector - (awayVector * alongAwayVector)
            Return perpendicularVector.LengthSquared <= 0.0004
        End Function

        ''' <summary>
        ''' Builds the display key from the participant beam and coupler beam IDs.
        ''' </summary>
        Private Shared Function FormatPair(participantBeamID As String,
                                           couplerBeamID As String) As String
            ' Null IDs are replaced by the NoMessage resource before formatting, so both slots of
            ' PairFormat are filled from either an ID or a resource.
            Return String.Format(Resources2.ResourceStrings.PairFormat(),
                             If(participantBeamID, Resources2.ResourceStrings.NoMessage()),
                             If(couplerBeamID, Resources2.ResourceStrings.NoMessage()))
        End Function

        ''' <summary>
        ''' Builds a stable connection-assignment key from immutable inputs.
        ''' </summary>
        Private Shared Function ComputeConnectionHash(participantBeam As OperationPlan,
                                                      coupler As TopologyView,
                                                      basisEntry As JointSnapshot) As String
            ' The signature uses the basis ID, only the first participant node and port, the
            ' offset and the symmetry lane. Two assignments that differ only in the second
            ' participant therefore produce the same key. The port is written as its integer value
            ' and the offset with the invariant culture, so the key does not change with the
            ' machine's locale.
            Dim signature As String = String.Join(Resources2.ResourceStrings.KeySeparator(),
                                                  basisEntry.BasisID,
                                                  coupler.ParticipantNodeIDs(0),
                                                  CInt(coupler.ParticipantPorts(0)).ToString(CultureInfo.InvariantCulture),
                                                  participantBeam.ConnectionOffsetMillimeters.ToString(Resources2.ResourceStrings.OffsetFormat(), CultureInfo.InvariantCulture),
                                                  coupler.SymmetryLane)

            ' A SHA-256 digest is 32 bytes, so the Base64 key is always 44 characters, and equal
            ' signatures always give equal keys.
            Using sha As SHA256 = SHA256.Create()
                Return Convert.ToBase64String(sha.ComputeHash(Encoding.UTF8.GetBytes(signature)))
            End Using
        End Function

        ''' <summary>
        ''' Returns a conflict message when a neighbouring connection already sits at the location.
        ''' </summary>
        Private Shared Function FindConflictMessage(membersA As IReadOnlyList(Of Pat_IFC_Member),
                                                    membersB As IReadOnlyList(Of Pat_IFC_Member),
                                                    location As Point3) As String
            ' Neighbour candidates are recomputed from the members' anchors on every call. A
            ' conflict is reported when any recorded participant point is close to the location,
            ' as judged by ArePointsClose. Empty member lists yield no candidates and so return
            ' NoMessage.
            If CollectNeighborCandidates(membersA, membersB).Any(Function(pair) ArePointsClose(pair.ParticipantPoint, location)) Then
                Return Resources2.ResourceStrings.ConnectionConflict()
            Else
                Return Resources2.ResourceStrings.NoMessage()
            End If
        End Function

        ''' <summary>
        ''' Moves the paired member ends to the joint point and reconnects the neighbouring members.
        ''' </summary>
        Private Shared Function ApplyConnectionTopology(plan As OperationPlan,
                                                        view As TopologyView,
                                                        membersA As IReadOnlyList(Of Pat_IFC_Member),
                                                        membersB As IReadOnlyList(Of Pat_IFC_Member),
                                                        snapshot As JointSnapshot,
                                                        outputMembers As ICollection(Of Pat_IFC_Member)) As String
            ' Neighbours are found from the anchors as they stand before any endpoint moves, so
            ' their recorded points reflect the old geometry.
            Dim pairs As List(Of ConnectionPair) = CollectNeighborCandidates(membersA, membersB)
            ' The working set is membersA plus each neighbour's ExternalMember, deduplicated, so a
            ' member reachable in several ways is refreshed once.
            Dim allMembers As List(Of Pat_IFC_Member) = membersA.Concat(pairs.Select(Function(pair) pair.ExternalMember)).Distinct().ToList()

            ' Each member's stored anchors are replaced by the normalised list, which already
            ' holds endpoint anchors built from the legacy start/end fields. SetEndpointAtPoint
            ' writes these anchors into the path when it moves an end.
            For Each member As Pat_IFC_Member In allMembers
                member.IFCConnectionAnchors = GetMemberIFCConnectionAnchorList(member)
            Next

            ' The joint point is derived from the first member and first port only, shifted by the
            ' plan's offset. The second member is then moved to the same point.
            Dim participant As ParticipantEntry = snapshot.FindParticipant(GetNodeId(membersA(0)), view.ParticipantPorts(0))
            Dim sharedPoint As Point3 = OffsetJointPoint(snapshot, participant, plan.ConnectionOffsetMillimeters)

            ' Both paired ends are moved before validation, so validation sees the new geometry.
            For memberIndex As Integer = 0 To 1
                SetEndpointAtPoint(membersA(memberIndex), view.ParticipantPorts(memberIndex), sharedPoint)
            Next

            ' When a message comes back, the function returns with the endpoint edits above
            ' already applied to the members. Nothing here restores them.
            Dim message As String = ValidateAttachment(membersA, allMembers, pairs, sharedPoint)
            If message <> Resources2.ResourceStrings.NoMessage() Then
                Return message
            Else
                ' Only neighbour members are reported to outputMembers, each at most once. A null
                ' collection skips reporting without affecting the result.
                For Each neighborMember As Pat_IFC_Member In pairs.Select(Function(pair) pair.ExternalMember).Distinct()
                    If outputMembers IsNot Nothing Then
                        outputMembers.Add(neighborMember)
                    End If
                Next
                Return Resources2.ResourceStrings.NoMessage()
            End If
        End Function

        ''' <summary>
        ''' Moves the member's port end onto the shared point and shifts its nodes to match.
        ''' </summary>
        Private Shared Sub SetEndpointAtPoint(member As Pat_IFC_Member,
                                              portID As IFCMemberTopologyPort,
                                              sharedPoint As Point3)
            ' The traversal identifies the segment that carries the port end and whether the
            ' member runs along it backwards. Without a segment there is nothing to move, so the
            ' call throws instead of returning.
            Dim endpointTraversal As IFCMemberSegmentTraversal = GetEndTraversal(member, portID)
            If endpointTraversal?.Segment Is Nothing Then
                Throw New InvalidOperationException(Resources2.ResourceStrings.EndSegmentMissing())
            End If

            ' The old port point is read before the segment changes, because the node shift below
            ' is the difference between the new and old positions.
            Dim currentPortPoint As Point3 = GetPortPoint(member, portID)
            ' The Start port sits at the segment start unless the traversal is reversed, and the
            ' End port sits there only when it is. For example, an End port on a reversed
            ' traversal moves the segment's start endpoint.
            Dim setStartEndpoint As Boolean = If(portID = IFCMemberTopologyPort.Start, Not endpointTraversal.IsReversed, endpointTraversal.IsReversed)
            endpointTraversal.Segment.SetTopologyEndpoint(setStartEndpoint, sharedPoint)
            ' Refresh the authored path immediately so the path and mutated graph do not drift.
            member.SetUserTopologyPath(member.GetOrderedIFCPath(), member.IFCConnectionAnchors)
            ' Nodes receive the same delta as the segment, keeping nodes and path in step.
            ' UpdateEndpointsAndLength runs last so it sees both the moved segment and the shifted
            ' nodes.
            ShiftMemberNodes(member, portID, sharedPoint - currentPortPoint)
            UpdateEndpointsAndLength(member)
        End Sub


        ''' <summary>
        ''' Translates the nodes at one end of a member by a millimetre vector, touching each
        ''' distinct node object at most once.
        ''' </summary>
        Private Shared Sub ShiftMemberNodes(member As Pat_IFC_Member,
                                            portID As IFCMemberTopologyPort,
                                            translationVector As Vector3D)
            If member Is Nothing Then
                Return
            End If

            ' Each component is divided by 1000 into the nodes' coordinate units. For example, a
            ' shift of (500, 0, -250) adds 0.5 to x and -0.25 to z. CDec throws OverflowException
            ' for NaN or for values outside the Decimal range.
            Dim translationX As Decimal = CDec(translationVector.X) / 1000D
            Dim translationY As Decimal = CDec(translationVector.Y) / 1000D
            Dim translationZ As Decimal = CDec(translationVector.Z) / 1000D

            ' The Pat_Member end node and the PG_ end node for the port may be the same object,
            ' and the ReferenceEquals check stops that object being moved twice.
            Dim topologyNode As Pat_Node = If(portID = IFCMemberTopologyPort.Start, DirectCast(member, Pat_Member).StartNode, DirectCast(member, Pat_Member).EndNode)
            Dim physicalNode As Pat_Node = If(portID = IFCMemberTopologyPort.Start, member.PG_StartNode, member.PG_EndNode)
            OffsetNode(topologyNode, translationX, translationY, translationZ)
            If Not ReferenceEquals(physicalNode, topologyNode) Then
                OffsetNode(physicalNode, translationX, translationY, translationZ)
            End If

            ' Without ordered nodes there is nothing further to shift.
            If DirectCast(member, Pat_Member).OrderNodesArray Is Nothing OrElse Not DirectCast(member, Pat_Member).OrderNodesArray.Any() Then
                Return
            End If

            ' The first ordered node belongs to the Start port and the last to the End port. It is
            ' moved only when it is neither node already shifted, so no node receives the delta
            ' twice.
            Dim sharedNodeIndex As Integer = If(portID = IFCMemberTopologyPort.Start, 0, DirectCast(member, Pat_Member).OrderNodesArray.Length - 1)
            Dim sharedNode As Pat_Node = DirectCast(member, Pat_Member).OrderNodesArray(sharedNodeIndex)
            If Not ReferenceEquals(sharedNode, topologyNode) AndAlso
               Not ReferenceEquals(sharedNode, physicalNode) Then
                OffsetNode(sharedNode, translationX, translationY, translationZ)
            End If
        End Sub


        ''' <summary>
        ''' Null nodes are ignored, so callers can pass end nodes that may be absent.
        ''' </summary>
        Private Shared Sub OffsetNode(node As Pat_Node,
                                      translationX As Decimal,
                                      translationY As Decimal,
                                      translationZ As Decimal)
            If node Is Nothing Then
                Return
            End If

            node.x += translationX
            node.y += translationY
            node.z += translationZ
        End Sub

        ''' <summary>
        ''' Returns a new anchor list and leaves the member's stored list unchanged. Null anchors
        ''' are dropped and each remaining one is cloned. Endpoint anchors are then ensured at
        ''' station 0 and at the path length.
        ''' </summary>
        Private Shared Function GetMemberIFCConnectionAnchorList(member As Pat_IFC_Member) As List(Of IFCMemberConnectionAnchor)
            Dim anchorList As List(Of IFCMemberConnectionAnchor) = member.IFCConnectionAnchors
            If anchorList Is Nothing Then
                anchorList = New List(Of IFCMemberConnectionAnchor)()
            End If
            anchorList = anchorList.Where(Function(anchor) anchor IsNot Nothing).Select(Function(anchor) anchor.Clone()).ToList()
            ' The path length is the station of the End port anchor; for a 6000 mm path the End
            ' anchor lands at 6000.
            Dim memberLength As Decimal = GetPathLength(member)

            ' Legacy start/end connection metadata must also appear as endpoint anchors.
            Dim requiredStartConnBeamIDs As IEnumerable(Of IFCMemConnect) =
                If(member.PrimStartConnBeamID Is Nothing, Enumerable.Empty(Of IFCMemConnect)(), New IFCMemConnect() {
                    member.PrimStartConnBeamID
                }).Concat(If(DirectCast(member, Pat_Member).StartIFCMemConnect, New List(Of IFCMemConnect)())).Concat(If(member.SecStartConnBeamIDs, New List(Of IFCMemConnect)()))

            Dim requiredEndConnBeamIDs As IEnumerable(Of IFCMemConnect) =
                If(member.PrimEndConnBeamID Is Nothing, Enumerable.Empty(Of IFCMemConnect)(), New IFCMemConnect() {
                    member.PrimEndConnBeamID
                }).Concat(If(DirectCast(member, Pat_Member).EndIFCMemConnect, New List(Of IFCMemConnect)())).Concat(If(member.SecEndConnBeamIDs, New List(Of IFCMemConnect)()))

            AddConnectionAnchor(anchorList, member, IFCMemberTopologyPort.Start, 0D, requiredStartConnBeamIDs)
            AddConnectionAnchor(anchorList, member, IFCMemberTopologyPort.[End], memberLength, requiredEndConnBeamIDs)
            ' Sorting by station puts the start anchor first and the end anchor last among anchors
            ' whose stations run from 0 to the path length.
            Return anchorList.OrderBy(Function(anchor) anchor.StationMillimeters).ToList()
        End Function

        Private Shared Sub AddConnectionAnchor(anchorList As List(Of IFCMemberConnectionAnchor),
                                               member As Pat_IFC_Member,
                                               portID As IFCMemberTopologyPort,
                                               stationMillimeters As Decimal,
                                               requiredConnBeamIDs As IEnumerable(Of IFCMemConnect))
            ' A null sequence is treated as no required connections.
            If requiredConnBeamIDs Is Nothing Then
                requiredConnBeamIDs = Enumerable.Empty(Of IFCMemConnect)()
            End If

            Dim requiredConnections As List(Of IFCMemConnect) = requiredConnBeamIDs.Where(Function(connId) connId IsNot Nothing).ToList()
            Dim anchor As IFCMemberConnectionAnchor

            ' An endpoint is processed when it has connections to record, or when no anchor lies
            ' within PointTolerance of its station. Each endpoint therefore ends up with an anchor
            ' even when it has no connections.
            If requiredConnections.Any() OrElse
               Not anchorList.Any(Function(existingAnchor) Math.Abs(existingAnchor.StationMillimeters - stationMillimeters) <= ConnectionReadiness.PointTolerance) Then
                ' An existing anchor near the station is reused, so legacy connections merge into
                ' it instead of creating a second anchor at the same end.
                anchor = anchorList.FirstOrDefault(Function(existingAnchor) Math.Abs(existingAnchor.StationMillimeters - stationMillimeters) <= ConnectionReadiness.PointTolerance)

                If anchor Is Nothing Then
                    ' New anchor IDs combine the member's node id with a start or end suffix. The
                    ' point is a copy of the current port point, which in ApplyConnectionTopology
                    ' is taken before any endpoint moves.
                    anchor = New IFCMemberConnectionAnchor() With {
                        .AnchorID = String.Format(Resources2.ResourceStrings.AnchorIdFormat(), GetNodeId(member), If(portID = IFCMemberTopologyPort.Start, Resources2.ResourceStrings.StartSuffix(), Resources2.ResourceStrings.EndSuffix())),
                        .StationMillimeters = stationMillimeters,
                        .Point = New Point3(GetPortPoint(member, portID))
                    }
                    anchorList.Add(anchor)
                End If

                ' A connection already present with the same ConnNodeId and BeamId is skipped.
                ' Repeated calls, or an ID listed both as primary and in a list, therefore add it
                ' only once.
                For Each connection As IFCMemConnect In requiredConnections
                    If Not anchor.Connections.Any(Function(existingConnection) existingConnection.ConnNodeId = connection.ConnNodeId AndAlso
                                                                               existingConnection.BeamId = connection.BeamId) Then
                        anchor.Connections.Add(New IFCMemberConnectionReference(
                            connection,
                            Resources2.ResourceStrings.NoMessage()))
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Folds one anchor into a list. A match is an anchor with the same AnchorID, or one within
        ''' PointTolerance of the source station when both anchors have points.
        ''' </summary>
        Private Shared Sub MergeAnchor(anchorList As List(Of IFCMemberConnectionAnchor),
                                       sourceAnchor As IFCMemberConnectionAnchor)
            If sourceAnchor Is Nothing Then
                Return
            End If

            Dim targetAnchor As IFCMemberConnectionAnchor = anchorList.FirstOrDefault(Function(existingAnchor)
                                                                                           Return existingAnchor.AnchorID = sourceAnchor.AnchorID OrElse
                                                                                               (
                                                                                                   Math.Abs(existingAnchor.StationMillimeters - sourceAnchor.StationMillimeters) <= ConnectionReadiness.PointTolerance AndAlso
                                                                                                   existingAnchor.Point IsNot Nothing AndAlso
                                                                                                   sourceAnchor.Point IsNot Nothing
                                                                                               )
                                                                                       End Function)

            If targetAnchor Is Nothing Then
                ' With no match, the source object itself is added rather than a clone, so later
                ' edits to it show in the list.
                anchorList.Add(sourceAnchor)
                Return
            End If

            ' Existing values on the target win; only a blank ID or a null point is filled in from
            ' the source.
            If String.IsNullOrWhiteSpace(targetAnchor.AnchorID) Then
                targetAnchor.AnchorID = sourceAnchor.AnchorID
            End If

            ' Because a station match requires both points to be set, this copy can only happen on
            ' an ID match.
            If targetAnchor.Point Is Nothing AndAlso sourceAnchor.Point IsNot Nothing Then
                targetAnchor.Point = New Point3(sourceAnchor.Point)
            End If

            ' Connections are deduplicated by the ConnNodeId and BeamId pair and added as clones.
            ' Null entries and a null source list are skipped.
            For Each connection As IFCMemberConnectionReference In If(sourceAnchor.Connections, New List(Of IFCMemberConnectionReference)())
                If connection Is Nothing OrElse
                targetAnchor.Connections.Any(Function(existingConnection) existingConnection.ConnNodeId = connection.ConnNodeId AndAlso
                                                                          existingConnection.BeamId = connection.BeamId) Then
                    Continue For
                End If

                targetAnchor.Connections.Add(connection.Clone())
            Next
        End Sub

        ''' <summary>
        ''' Derives the legacy start and end connection fields from the member's anchors, reversing
        ''' the folding done by GetMemberIFCConnectionAnchorList.
        ''' </summary>
        Private Shared Sub RebuildConnections(member As Pat_IFC_Member)
            ' The path length is the station at which end connections are read.
            Dim startMemLength As Decimal = GetPathLength(member)
            DirectCast(member, Pat_Member).StartIFCMemConnect = CollectConnectionsAt(member.IFCConnectionAnchors, 0D)
            DirectCast(member, Pat_Member).EndIFCMemConnect = CollectConnectionsAt(member.IFCConnectionAnchors, startMemLength)
            ' The first connection at each end becomes the primary ID and the rest become the
            ' secondary list, all stored as clones. An end with no connections gets a null primary
            ' and an empty secondary list.
            member.PrimStartConnBeamID = DirectCast(member, Pat_Member).StartIFCMemConnect.FirstOrDefault()?.Clone()
            member.PrimEndConnBeamID = DirectCast(member, Pat_Member).EndIFCMemConnect.FirstOrDefault()?.Clone()
            member.SecStartConnBeamIDs = DirectCast(member, Pat_Member).StartIFCMemConnect.Skip(1).Select(Function(conn) conn.Clone()).ToList()
            member.SecEndConnBeamIDs = DirectCast(member, Pat_Member).EndIFCMemConnect.Skip(1).Select(Function(conn) conn.Clone()).ToList()
        End Sub

        Private Shared Function CollectConnectionsAt(anchors As IEnumerable(Of IFCMemberConnectionAnchor),
                                                     referenceStationMillimeters As Decimal) As List(Of IFCMemConnect)
            Dim legacyConnections As New List(Of IFCMemConnect)()

            ' Gathers connections from every anchor within PointTolerance of the station, in
            ' anchor order, converting each to the legacy type. A null anchor sequence gives an
            ' empty list.
            For Each anchor As IFCMemberConnectionAnchor In If(anchors, Enumerable.Empty(Of IFCMemberConnectionAnchor)()).Where(Function(a) Math.Abs(a.StationMillimeters - referenceStationMillimeters) <= ConnectionReadiness.PointTolerance)
                For Each connection As IFCMemberConnectionReference In anchor.Connections
                    If connection Is Nothing Then
                        Continue For
                    End If

                    Dim legacyConnection As IFCMemConnect = connection.ToLegacyConnection()
                    ' Duplicates are dropped through IFCMemConnect's equality, keeping the first
                    ' occurrence, which RebuildConnections then treats as primary.
                    If Not legacyConnections.Contains(legacyConnection) Then
                        legacyConnections.Add(legacyConnection)
                    End If
                Next
            Next

            Return legacyConnections
        End Function

        Private Shared Function CollectNeighborCandidates(membersA As IReadOnlyList(Of Pat_IFC_Member),
                                                          membersB As IReadOnlyList(Of Pat_IFC_Member)) As List(Of ConnectionPair)
            ' Finds neighbour connection points in two passes and records each one through
            ' RecordConnectionPoint. True marks entries found from a membersA anchor; False marks
            ' entries found from an anchor on a membersB member outside membersA.
            Dim candidateMembers As New List(Of ConnectionPair)
            For Each sourceMember As Pat_IFC_Member In membersA
                ' Anchors come from the normalised list, so legacy start/end connections are seen
                ' even when the member has no stored anchors.
                For Each candidateAnchor As IFCMemberConnectionAnchor In GetMemberIFCConnectionAnchorList(sourceMember)
                    If candidateAnchor?.Point Is Nothing Then
                        Continue For
                    End If

                    Dim anchorStationMillimeters As Decimal = 0D
                    Dim snappedSharedPoint As Point3 = Nothing
                    Dim snapDistanceMillimeters As Decimal = Decimal.MaxValue
                    ' The anchor point is snapped onto the source member's own path, and anchors
                    ' that cannot be projected are skipped. The snapped point, not the raw anchor
                    ' point, becomes the shared point.
                    If Not ProjectOntoPath(
                        sourceMember,
                        candidateAnchor.Point,
                        anchorStationMillimeters,
                        snappedSharedPoint,
                        snapDistanceMillimeters) Then
                        Continue For
                    End If

                    For Each connection As IFCMemberConnectionReference In If(candidateAnchor.Connections,
                                                                              New List(Of IFCMemberConnectionReference)())
                        ' Links to another member of membersA are internal to the pair and are not
                        ' treated as neighbours.
                        If connection Is Nothing OrElse
                            membersA.Any(Function(m) GetNodeId(m) = connection.ConnectedBeamID) Then
                            Continue For
                        End If

                        ' Only connected members present in membersB are recorded; references to
                        ' any other member are ignored.
                        Dim pairMember As Pat_IFC_Member =
                            membersB.FirstOrDefault(Function(m) m IsNot Nothing AndAlso GetNodeId(m) = connection.ConnectedBeamID)
                        If pairMember Is Nothing Then
                            Continue For
                        End If

                        ' ResolveAnchorPoint picks the pair member's preferred point from the
                        ' connection and the snapped point.
                        Dim preferredStartPoint As Point3 = ResolveAnchorPoint(pairMember, sourceMember, connection, snappedSharedPoint)

                        RecordConnectionPoint(candidateMembers, pairMember, snappedSharedPoint, preferredStartPoint, True)
                    Next
                Next
            Next

            ' The second pass looks from the other side: anchors on membersB members that point
            ' back to a membersA member. This catches links recorded only on the neighbour.
            For Each connectedMember As Pat_IFC_Member In membersB.Where(Function(m) Not membersA.Contains(m))
                For Each candidateAnchor As IFCMemberConnectionAnchor In GetMemberIFCConnectionAnchorList(connectedMember)
                    If candidateAnchor?.Point Is Nothing Then
                        Continue For
                    End If

                    For Each connection As IFCMemberConnectionReference In If(candidateAnchor.Connections,
                                                                              New List(Of IFCMemberConnectionReference)())
                        If connection Is Nothing Then
                            Continue For
                        End If

                        Dim sourceMember As Pat_IFC_Member =
                            membersA.FirstOrDefault(Function(m) GetNodeId(m) = connection.ConnectedBeamID)
                        If sourceMember Is Nothing Then
                            Continue For
                        End If

                        Dim anchorStationMillimeters As Decimal = 0D
                        Dim snappedSharedPoint As Point3 = Nothing
                        Dim snapDistanceMillimeters As Decimal = Decimal.MaxValue
                        ' Here the neighbour's anchor point is projected onto the membersA
                        ' member's path, and the raw anchor point is passed as the preferred
                        ' point.
                        If Not ProjectOntoPath(
                            sourceMember,
                            candidateAnchor.Point,
                            anchorStationMillimeters,
                            snappedSharedPoint,
                            snapDistanceMillimeters) Then
                            Continue For
                        End If

                        RecordConnectionPoint(candidateMembers, connectedMember, snappedSharedPoint, candidateAnchor.Point, False)
                    Next
                Next
            Next
            ' The same member can be recorded by both passes. ApplyConnectionTopology applies
            ' Distinct to the external members it takes from this list.
            Return candidateMembers
        End Function

#End Region

    End Class
End Namespace
