' Merges two members joined end to end into one, splits a single-segment member into two halves at
' its midpoint, and checks a connection offset at the joint between two members. A merge copies
' each source's segment traversals into a new member in one walking direction and collapses the
' two segments that meet at the junction into one. It then re-stations the connection anchors onto
' the combined length, sets the path, and refreshes stations, nodes, endpoints and connections in
' that order. A split clones the first path segment twice, divides the anchors by station and adds
' a pair of anchors at the midpoint that reference each other. Joint checks hash the two
' member/port pairs into a key and reuse or create a JointSnapshot in the ParticipantStore before
' testing the offset. The merge code reverses the first source when its port is Start and any
' later source when its port is End, so the merged path runs from the first member's free end,
' through the junction, to the second member's free end.
Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text
Imports System.Windows.Media.Media3D
Imports BelneRex

Namespace MemberTopology
Partial Friend NotInheritable Class ConnectionBuilder

    ''' <summary>
    ''' Returns an empty string when the operation may proceed and a message otherwise. Divide
    ''' checks only members(0); every other kind needs at least two members and checks the pair and
    ''' their touching ends.
    ''' </summary>
    Private Shared Function ValidateTopologyOperation(ByVal kind As IFCMemberTopologyOperationKind, ByVal view As TopologyView, ByVal members As IReadOnlyList(Of AlreTor.Pat_IFC_Member)) As String
        If kind = IFCMemberTopologyOperationKind.Divide Then
            Return ValidateSingleSegment(members(0))
        End If
        Dim pairMessage As String = ValidateMemberPair(members(0), members(1))
        If pairMessage <> "" Then Return pairMessage
        Dim firstPort As IFCMemberTopologyPort = Nothing
        Dim secondPort As IFCMemberTopologyPort = Nothing
        Dim endMessage As String = ValidateEndConnection(members(0), members(1), firstPort, secondPort)
        If endMessage <> "" Then Return endMessage
        ' BuildMemberTopology and SetMemberNodes choose which sources to reverse from
        ' view.SourcePorts, so the ports found here must match them in order, or the merged path
        ' would be joined at the wrong ends.
        If firstPort <> view.SourcePorts(0) OrElse secondPort <> view.SourcePorts(1) Then Return "Intersection port assignment could not be resolved for the chosen source order."
        Return ""
    End Function

    ''' <summary>
    ''' Builds one member from the sources. It takes output slot 0, the first source's
    ''' materialization and design group, and the view's symmetry group ID unchanged.
    ''' </summary>
    Private Shared Function BuildMemberTopology(ByVal view As TopologyView, ByVal sourceMembers As IReadOnlyList(Of AlreTor.Pat_IFC_Member)) As List(Of AlreTor.Pat_IFC_Member)
        Dim merged As AlreTor.Pat_IFC_Member = sourceMembers(0).CreateTopologyMaterialization()
        merged.DesignGroupData = sourceMembers(0).DesignGroupData
        ApplyTopologyIdentity(merged, view, 0, view.SymmetryGroupID)
        merged.IFCSegments = New List(Of AlreTor.IFCMemberSegment)()

        Dim traversals As New List(Of AlreTor.IFCMemberSegmentTraversal)()
        ' Lengths are read from the sources before any copying; they are needed to mirror anchor
        ' stations on reversed sources and to offset later sources.
        Dim lengths As List(Of Decimal) = sourceMembers.Select(Function(member) GetPathLength(member)).ToList()
        Dim spliceIndex As Integer = -1
        For index As Integer = 0 To sourceMembers.Count - 1
            ' Example: if the first member touches at Start it is reversed so the junction becomes
            ' its last point; if the second touches at End it is reversed so the junction becomes
            ' its first point.
            Dim reversed As Boolean = If(index = 0, view.SourcePorts(index) = IFCMemberTopologyPort.Start, view.SourcePorts(index) = IFCMemberTopologyPort.End)
            CopySegmentTraversals(sourceMembers(index), merged, reversed, traversals)
            ' spliceIndex marks the first source's last traversal, so spliceIndex and spliceIndex
            ' + 1 are the two segments at the junction. If the first source adds no traversals it
            ' stays -1 and MergeSegmentsAt throws.
            If index = 0 Then spliceIndex = traversals.Count - 1
        Next

        ' The junction segment of the first source is stretched to the far end of the second
        ' source's first segment, and that segment is removed.
        MergeSegmentsAt(merged, traversals, spliceIndex)

        ' References to any source member are stripped from the copied anchors, because those
        ' members are now combined into this one. Keys compare case-insensitively.
        Dim excludedConnectionKeys As New HashSet(Of String)(sourceMembers.Select(Function(member) BuildPanelMemberKey(member.PanelID, member.MemberNum)), StringComparer.OrdinalIgnoreCase)

        Dim anchors As New List(Of AlreTor.IFCMemberConnectionAnchor)()
        Dim stationOffset As Decimal = 0D
        For index As Integer = 0 To sourceMembers.Count - 1
            Dim source As AlreTor.Pat_IFC_Member = sourceMembers(index)
            Dim sourceLength As Decimal = lengths(index)
            Dim reversed As Boolean = If(index = 0, view.SourcePorts(index) = IFCMemberTopologyPort.Start, view.SourcePorts(index) = IFCMemberTopologyPort.End)
            For Each anchor As AlreTor.IFCMemberConnectionAnchor In GetMemberIFCConnectionAnchorList(source)
                Dim anchorCopy As AlreTor.IFCMemberConnectionAnchor = anchor.Clone()
                ' Example: first source 3000 mm long and reversed, anchor at 500 maps to 2500;
                ' second source not reversed, anchor at 400 maps to 3000 + 400 = 3400. Junction
                ' anchors from both sides therefore land at the same station, 3000.
                anchorCopy.StationMillimeters = stationOffset + If(reversed, sourceLength - anchor.StationMillimeters, anchor.StationMillimeters)
                anchorCopy.Connections = anchorCopy.Connections.Where(Function(reference) Not excludedConnectionKeys.Contains(BuildPanelMemberKey(reference.PanelID, reference.MemberNum))).ToList()
                MergeAnchor(anchors, anchorCopy)
            Next

            ' Each later source starts at the summed length of the sources before it.
            stationOffset += sourceLength
        Next

        ' The path and anchors must be in place first, because the steps after this read the
        ' merged path. UpdateEndpointsAndLength, for one, takes its points from
        ' GetOrderedIFCPathPoints.
        merged.SetUserTopologyPath(traversals, anchors)
        UpdateStationValues(merged)
        SetMemberNodes(merged, sourceMembers, view.SourcePorts)
        UpdateEndpointsAndLength(merged)
        RebuildConnections(merged)
        Return New List(Of AlreTor.Pat_IFC_Member) From {merged}
    End Function

    ''' <summary>
    ''' Uses only the first traversal of the ordered path, which fits the single-segment check done
    ''' for Divide. The midpoint is the plain average of that traversal's start and end points.
    ''' </summary>
    Private Shared Function SplitMemberAtCenter(ByVal view As TopologyView, ByVal member As AlreTor.Pat_IFC_Member) As List(Of AlreTor.Pat_IFC_Member)
        Dim path As List(Of AlreTor.IFCMemberSegmentTraversal) = member.GetOrderedIFCPath()
        Dim startPoint As New AlreTor.Point3(path(0).GetStartPoint())
        Dim endPoint As New AlreTor.Point3(path(0).GetEndPoint())
        Dim midPoint As New AlreTor.Point3((startPoint.x + endPoint.x) / 2D, (startPoint.y + endPoint.y) / 2D, (startPoint.z + endPoint.z) / 2D, "")
        Dim halves As New List(Of AlreTor.Pat_IFC_Member)()

        For half As Integer = 0 To 1
            Dim halfMember As AlreTor.Pat_IFC_Member = member.CreateTopologyMaterialization()
            halfMember.DesignGroupData = member.DesignGroupData
            ' Each half takes its own output slot, and its symmetry group is built by
            ' FormatNodeId, e.g. "G:1" and "G:2" for group "G".
            ApplyTopologyIdentity(halfMember, view, half, FormatNodeId(view.SymmetryGroupID, half))

            Dim segmentStart As AlreTor.Point3 = If(half = 0, startPoint, midPoint)
            Dim segmentEnd As AlreTor.Point3 = If(half = 0, midPoint, endPoint)
            ' The cloned segment gets new endpoints in traversal order, so the traversal below is
            ' never marked reversed.
            Dim segment As AlreTor.IFCMemberSegment = path(0).Segment.CloneForTopologyParent(halfMember)
            segment.SetTopologyEndpoint(True, segmentStart)
            segment.SetTopologyEndpoint(False, segmentEnd)
            halfMember.IFCSegments = New List(Of AlreTor.IFCMemberSegment) From {segment}
            halfMember.SetUserTopologyPath(New List(Of AlreTor.IFCMemberSegmentTraversal) From {
                New AlreTor.IFCMemberSegmentTraversal(segment, False)
            }, Nothing)

            SetNodesFromMember(halfMember, member, half)
            UpdateEndpointsAndLength(halfMember)
            halves.Add(halfMember)
        Next

        ' Anchors are split against half of the full path length, with a 0.02 mm tolerance on both
        ' sides of the midpoint.
        Dim halfLength As Decimal = GetPathLength(member) / 2D
        Dim firstAnchors As New List(Of AlreTor.IFCMemberConnectionAnchor)()
        Dim secondAnchors As New List(Of AlreTor.IFCMemberConnectionAnchor)()
        For Each anchor As AlreTor.IFCMemberConnectionAnchor In GetMemberIFCConnectionAnchorList(member)
            ' Example: length 4000, half 2000. An anchor at 2000.01 passes both tests; the first
            ' half clamps it to 2000 and the second gets 0.01. An anchor at 3000 goes only to the
            ' second half, at 1000.
            If anchor.StationMillimeters <= halfLength + 0.02D Then
                Dim firstCopy As AlreTor.IFCMemberConnectionAnchor = anchor.Clone()
                firstCopy.StationMillimeters = Math.Min(halfLength, Math.Max(0D, firstCopy.StationMillimeters))
                MergeAnchor(firstAnchors, firstCopy)
            End If

            If anchor.StationMillimeters >= halfLength - 0.02D Then
                Dim secondCopy As AlreTor.IFCMemberConnectionAnchor = anchor.Clone()
                ' The second half's stations are shifted back by halfLength and clamped to the
                ' range 0 to halfLength.
                secondCopy.StationMillimeters = Math.Min(halfLength, Math.Max(0D, secondCopy.StationMillimeters - halfLength))
                MergeAnchor(secondAnchors, secondCopy)
            End If
        Next

        ' The joint anchors at the cut have IDs "AX" plus each half's node ID, and each references
        ' the other half's anchor. This links the two halves at the midpoint: station halfLength
        ' on the first half and 0 on the second.
        Dim firstJoint As New AlreTor.IFCMemberConnectionAnchor() With {
            .AnchorID = $"AX{halves(0).TopologyNodeID}",
            .StationMillimeters = halfLength,
            .Point = New AlreTor.Point3(midPoint)
        }
        firstJoint.Connections.Add(New AlreTor.IFCMemberConnectionReference() With {
            .PanelID = halves(1).PanelID,
            .MemberNum = halves(1).MemberNum,
            .MClass = halves(1).MClass,
            .Surface = halves(1).Surface,
            .TargetAnchorID = $"AX{halves(1).TopologyNodeID}"
        })
        MergeAnchor(firstAnchors, firstJoint)

        Dim secondJoint As New AlreTor.IFCMemberConnectionAnchor() With {
            .AnchorID = $"AX{halves(1).TopologyNodeID}",
            .StationMillimeters = 0D,
            .Point = New AlreTor.Point3(midPoint)
        }
        secondJoint.Connections.Add(New AlreTor.IFCMemberConnectionReference() With {
            .PanelID = halves(0).PanelID,
            .MemberNum = halves(0).MemberNum,
            .MClass = halves(0).MClass,
            .Surface = halves(0).Surface,
            .TargetAnchorID = $"AX{halves(0).TopologyNodeID}"
        })
        MergeAnchor(secondAnchors, secondJoint)

        ' The path is set again so the final anchor lists are stored with each half's own ordered
        ' path before connections are rebuilt.
        halves(0).SetUserTopologyPath(halves(0).GetOrderedIFCPath(), firstAnchors)
        halves(1).SetUserTopologyPath(halves(1).GetOrderedIFCPath(), secondAnchors)
        RebuildConnections(halves(0))
        RebuildConnections(halves(1))
        Return halves
    End Function

    ''' <summary>
    ''' Clones each source segment under the target and appends it to both target.IFCSegments and
    ''' traversals in the same order. When reverse is set, the order of the traversals is flipped,
    ''' and the Xor flips each one's direction, so the source is walked backwards.
    ''' </summary>
    Private Shared Sub CopySegmentTraversals(ByVal source As AlreTor.Pat_IFC_Member, ByVal target As AlreTor.Pat_IFC_Member, ByVal reverse As Boolean, ByVal traversals As List(Of AlreTor.IFCMemberSegmentTraversal))
        Dim sourcePath As List(Of AlreTor.IFCMemberSegmentTraversal) = source.GetOrderedIFCPath()
        If reverse Then sourcePath.Reverse()
        For Each traversal As AlreTor.IFCMemberSegmentTraversal In sourcePath
            Dim segmentCopy As AlreTor.IFCMemberSegment = traversal.Segment.CloneForTopologyParent(target)
            target.IFCSegments.Add(segmentCopy)
            traversals.Add(New AlreTor.IFCMemberSegmentTraversal(segmentCopy, traversal.IsReversed Xor reverse))
        Next
    End Sub

    ''' <summary>
    ''' Collapses traversals(index) and traversals(index + 1) into one by keeping the first. Any
    ''' missing input, index out of range or segment not found on the member raises
    ''' InvalidOperationException.
    ''' </summary>
    Private Shared Sub MergeSegmentsAt(ByVal member As AlreTor.Pat_IFC_Member, ByVal traversals As List(Of AlreTor.IFCMemberSegmentTraversal), ByVal index As Integer)
        If member Is Nothing OrElse traversals Is Nothing OrElse index < 0 OrElse index + 1 >= traversals.Count Then
            Throw New InvalidOperationException("The transfer splice segments could not be collapsed.")
        End If

        Dim keptTraversal As AlreTor.IFCMemberSegmentTraversal = traversals(index)
        Dim removedTraversal As AlreTor.IFCMemberSegmentTraversal = traversals(index + 1)
        If keptTraversal Is Nothing OrElse removedTraversal Is Nothing OrElse keptTraversal.Segment Is Nothing OrElse removedTraversal.Segment Is Nothing Then
            Throw New InvalidOperationException("The transfer splice segments are missing physical member segment data.")
        End If

        ' GetEndPoint is the far end of the removed traversal in walking direction, which becomes
        ' the kept segment's new end.
        Dim boundaryPoint As AlreTor.Point3 = removedTraversal.GetEndPoint()
        If boundaryPoint Is Nothing Then
            Throw New InvalidOperationException("The transfer segment boundary could not be resolved.")
        End If

        ' The splice connection is taken from that same far end: the segment's Start when the
        ' traversal is reversed, otherwise its End. It is cloned, and it stays Nothing if there is
        ' none.
        Dim spliceConnection As AlreTor.IFCMemConnect = If(removedTraversal.IsReversed, removedTraversal.Segment.StartSpliceMemConn, removedTraversal.Segment.EndSpliceMemConn)?.Clone()
        ' A True flag sets the segment's start, as in SplitMemberAtCenter, so a reversed kept
        ' traversal has its start moved.
        keptTraversal.Segment.SetTopologyEndpoint(keptTraversal.IsReversed, boundaryPoint)
        If keptTraversal.IsReversed Then keptTraversal.Segment.StartSpliceMemConn = spliceConnection Else keptTraversal.Segment.EndSpliceMemConn = spliceConnection

        ' The segment is found by reference, because the traversal holds the same cloned instance
        ' stored in IFCSegments.
        Dim removedIndex As Integer = member.IFCSegments.FindIndex(Function(item As AlreTor.IFCMemberSegment) ReferenceEquals(item, removedTraversal.Segment))
        If removedIndex < 0 Then
            Throw New InvalidOperationException("The redundant transfer segment boundary could not be merged.")
        End If

        member.IFCSegments.RemoveAt(removedIndex)
        ' Both lists lose the removed entry, which keeps IFCSegments and traversals matching each
        ' other.
        traversals.RemoveAt(index + 1)
    End Sub

    ''' <summary>
    ''' Numbers are 1-based: ("G", 0) gives "G:1", and a Nothing group gives ":1".
    ''' </summary>
    Private Shared Function FormatNodeId(ByVal groupId As String, ByVal index As Integer) As String
        Return $"{If(groupId, "")}:{(index + 1).ToString(CultureInfo.InvariantCulture)}"
    End Function

    ''' <summary>
    ''' Copies the identity for one output slot from the view's parallel output lists, records all
    ''' source node IDs, and clears the continuous-merge flag and member number.
    ''' </summary>
    Private Shared Sub ApplyTopologyIdentity(ByVal member As AlreTor.Pat_IFC_Member, ByVal view As TopologyView, ByVal outputIndex As Integer, ByVal symmetryGroupId As String)
        member.TopologyNodeID = view.OutputNodeIDs(outputIndex)
        member.TopologySymmetryGroupID = If(symmetryGroupId, "")
        member.TopologySymmetryLane = view.SymmetryLane
        member.TopologySourceMemberIDs = view.SourceNodeIDs.ToList()
        member.Name = view.OutputNames(outputIndex)
        member.PanelID = view.OutputPanelIDs(outputIndex)
        member.MemberNum = view.OutputMemberNums(outputIndex)
        member.MergeContinuos = False
        member.MergeContMemNum = ""
    End Sub

    ''' <summary>
    ''' Refreshes cached endpoints from the ordered path points. With fewer than two points the
    ''' member is left as it is.
    ''' </summary>
    Private Shared Sub UpdateEndpointsAndLength(ByVal member As AlreTor.Pat_IFC_Member)
        Dim pathPoints As List(Of AlreTor.Point3) = member.GetOrderedIFCPathPoints()
        If pathPoints.Count < 2 Then Return

        Dim firstPoint As AlreTor.Point3 = pathPoints.First()
        Dim lastPoint As AlreTor.Point3 = pathPoints.Last()
        member.StartX = firstPoint.x
        member.StartY = firstPoint.y
        member.StartZ = firstPoint.z
        member.EndX = lastPoint.x
        member.EndY = lastPoint.y
        member.EndZ = lastPoint.z
        ' Length3D is the path length divided by 1000, e.g. 4500 gives 4.5. The direction vector
        ' is the unnormalized chord from first to last point.
        member.Length3D = GetPathLength(member) / 1000D
        member.Member_DirVector = lastPoint - firstPoint
    End Sub

    ''' <summary>
    ''' Joins the sources' node lists using the same reversal rule as the merged path. Coincident
    ''' consecutive nodes are added once, and the target is left unchanged if fewer than two nodes
    ''' result.
    ''' </summary>
    Private Shared Sub SetMemberNodes(ByVal target As AlreTor.Pat_IFC_Member, ByVal sourceMembers As IReadOnlyList(Of AlreTor.Pat_IFC_Member), ByVal ports As IReadOnlyList(Of IFCMemberTopologyPort))
        Dim nodes As New List(Of AlreTor.Pat_Node)()

        For index As Integer = 0 To sourceMembers.Count - 1
            Dim sourceNodes As List(Of AlreTor.Pat_Node) = GetMemberNodes(sourceMembers(index))
            If If(index = 0, ports(index) = IFCMemberTopologyPort.Start, ports(index) = IFCMemberTopologyPort.End) Then
                sourceNodes.Reverse()
            End If

            Dim firstNodeIndex As Integer = 0
            ' The junction node is dropped from both sides: first nodes A,B,J and second J,C,D
            ' give A,B,C,D, to match the collapsed junction segment.
            If index > 0 Then
                If nodes.Any() Then nodes.RemoveAt(nodes.Count - 1)
                firstNodeIndex = 1
            End If

            For nodeIndex As Integer = firstNodeIndex To sourceNodes.Count - 1
                Dim node As AlreTor.Pat_Node = sourceNodes(nodeIndex)
                If node Is Nothing Then Continue For

                If Not nodes.Any() OrElse Not AreNodesCoincident(nodes.Last(), node) Then
                    nodes.Add(node.Clone())
                End If
            Next
        Next

        If nodes.Count < 2 Then Return

        target.OrderNodesArray = nodes.Select(Function(item) item.Clone()).ToArray()
        target.StartNode = nodes.First().Clone()
        target.EndNode = nodes.Last().Clone()
        target.PG_StartNode = target.StartNode.Clone()
        target.PG_EndNode = target.EndNode.Clone()
    End Sub

    ''' <summary>
    ''' Gives each half two nodes: half 0 runs from the source's first node to the midpoint, and
    ''' half 1 from the midpoint to the last node.
    ''' </summary>
    Private Shared Sub SetNodesFromMember(ByVal target As AlreTor.Pat_IFC_Member, ByVal source As AlreTor.Pat_IFC_Member, ByVal half As Integer)
        Dim nodes As List(Of AlreTor.Pat_Node) = GetMemberNodes(source)
        If nodes.Count < 2 Then Return

        Dim firstNode As AlreTor.Pat_Node = nodes.First()
        Dim lastNode As AlreTor.Pat_Node = nodes.Last()
        Dim midNode As New AlreTor.Pat_Node((firstNode.x + lastNode.x) / 2D, (firstNode.y + lastNode.y) / 2D, (firstNode.z + lastNode.z) / 2D, 1D)
        Dim startNode As AlreTor.Pat_Node = If(half = 0, firstNode.Clone(), midNode.Clone())
        Dim endNode As AlreTor.Pat_Node = If(half = 0, midNode.Clone(), lastNode.Clone())
        target.StartNode = startNode
        target.EndNode = endNode
        target.PG_StartNode = startNode.Clone()
        target.PG_EndNode = endNode.Clone()
        target.OrderNodesArray = {startNode.Clone(), endNode.Clone()}
    End Sub

    ''' <summary>
    ''' Returns clones of the non-null ordered nodes when there are at least two. Otherwise it falls
    ''' back to StartNode and EndNode, so the result may hold zero or one node.
    ''' </summary>
    Private Shared Function GetMemberNodes(ByVal member As AlreTor.Pat_IFC_Member) As List(Of AlreTor.Pat_Node)
        Dim orderedNodes As AlreTor.Pat_Node() = If(member?.OrderNodesArray, Array.Empty(Of AlreTor.Pat_Node)())
        Dim nodes As List(Of AlreTor.Pat_Node) = orderedNodes.Where(Function(item) item IsNot Nothing).Select(Function(item) item.Clone()).ToList()
        If nodes.Count >= 2 Then Return nodes

        nodes.Clear()
        If member?.StartNode IsNot Nothing Then nodes.Add(member.StartNode.Clone())
        If member?.EndNode IsNot Nothing Then nodes.Add(member.EndNode.Clone())
        Return nodes
    End Function

    Private Shared Function AreNodesCoincident(ByVal first As AlreTor.Pat_Node, ByVal second As AlreTor.Pat_Node) As Boolean
        If first Is Nothing OrElse second Is Nothing Then Return False
        ' The distance is scaled by 1000 and compared with the same 0.02 tolerance used for
        ' stations. A null node never counts as coincident.
        Return first.Distance(second) * 1000D <= 0.02D
    End Function

    ''' <summary>
    ''' Builds a joint key from "index|nodeId|port" for the first two members, hashed with SHA-256
    ''' and Base64-encoded behind a fixed prefix. Each part starts with its index, so the sort
    ''' leaves index 0 first and swapping the members changes the key.
    ''' </summary>
    Private Shared Function CollectNeighborCandidates(ByVal members As IReadOnlyList(Of AlreTor.Pat_IFC_Member), ByVal ports As IReadOnlyList(Of IFCMemberTopologyPort)) As String
        Dim keyParts As List(Of String) = Enumerable.Range(0, 2).Select(Function(index As Integer) $"{index}|{GetNodeId(members(index))}|{ports(index)}").OrderBy(Function(item) item, StringComparer.OrdinalIgnoreCase).ToList()
        Using hasher As SHA256 = SHA256.Create()
            Return "ATP:" & Convert.ToBase64String(hasher.ComputeHash(Encoding.UTF8.GetBytes(String.Join("|", keyParts))))
        End Using
    End Function

    ''' <summary>
    ''' Returns Nothing unless there are exactly two members and ports, each terminal has a
    ''' direction, and each terminal is longer than 0.02. The joint point is the first member's port
    ''' point.
    ''' </summary>
    Private Shared Function CreateJoint(ByVal key As String, ByVal members As IReadOnlyList(Of AlreTor.Pat_IFC_Member), ByVal ports As IReadOnlyList(Of IFCMemberTopologyPort)) As JointSnapshot
        If members Is Nothing OrElse ports Is Nothing OrElse members.Count <> 2 OrElse ports.Count <> 2 Then Return Nothing

        Dim participants As New List(Of ParticipantEntry)()
        For index As Integer = 0 To 1
            Dim direction As Vector3D = Nothing
            If Not TryGetDirection(members(index), ports(index), direction) Then Return Nothing

            Dim terminalLength As Decimal = GetSegmentLength(members(index), ports(index))
            If terminalLength <= 0.02D Then Return Nothing

            participants.Add(New ParticipantEntry(GetNodeId(members(index)), ports(index), direction, terminalLength))
        Next

        Return New JointSnapshot(key, GetPortPoint(members(0), ports(0)), participants)
    End Function

    ''' <summary>
    ''' The terminal traversal is the first one for Start and the last one for End; it is Nothing
    ''' for a member that is null or has no path.
    ''' </summary>
    Private Shared Function GetEndTraversal(ByVal member As AlreTor.Pat_IFC_Member, ByVal port As IFCMemberTopologyPort) As AlreTor.IFCMemberSegmentTraversal
        Dim path As List(Of AlreTor.IFCMemberSegmentTraversal) = member?.GetOrderedIFCPath()
        If path Is Nothing OrElse Not path.Any() Then Return Nothing
        Return If(port = IFCMemberTopologyPort.Start, path.First(), path.Last())
    End Function

    Private Shared Function GetEndPoint2(ByVal member As AlreTor.Pat_IFC_Member, ByVal port As IFCMemberTopologyPort) As AlreTor.Point3
        Dim traversal As AlreTor.IFCMemberSegmentTraversal = GetEndTraversal(member, port)
        If traversal Is Nothing Then Return Nothing
        ' Returns the end of the terminal traversal opposite the port, so the port-to-this
        ' distance spans that traversal alone.
        Return If(port = IFCMemberTopologyPort.Start, traversal.GetEndPoint(), traversal.GetStartPoint())
    End Function

    Private Shared Function GetSegmentLength(ByVal member As AlreTor.Pat_IFC_Member, ByVal port As IFCMemberTopologyPort) As Decimal
        Dim portPoint As AlreTor.Point3 = GetPortPoint(member, port)
        Dim farPoint As AlreTor.Point3 = GetEndPoint2(member, port)
        If portPoint Is Nothing OrElse farPoint Is Nothing Then Return 0D
        Return portPoint.Distance(farPoint.x, farPoint.y, farPoint.z)
    End Function

    ''' <summary>
    ''' Gives the unit vector from the port point to the terminal's far end. It fails when either
    ''' point is missing or the squared length is at most 1e-12.
    ''' </summary>
    Private Shared Function TryGetDirection(ByVal member As AlreTor.Pat_IFC_Member, ByVal port As IFCMemberTopologyPort, ByRef direction As Vector3D) As Boolean
        direction = Nothing
        Dim portPoint As AlreTor.Point3 = GetPortPoint(member, port)
        Dim farPoint As AlreTor.Point3 = GetEndPoint2(member, port)
        If portPoint Is Nothing OrElse farPoint Is Nothing Then Return False

        direction = farPoint - portPoint
        If direction.LengthSquared <= 0.000000000001R Then Return False
        direction.Normalize()
        Return True
    End Function

    ''' <summary>
    ''' Projects the point's offset from the stored joint onto the participant's toward-joint
    ''' direction, the negated AwayVector. Missing inputs give 0.
    ''' </summary>
    Private Shared Function GetSignedOffset(ByVal joint As JointSnapshot, ByVal participant As ParticipantEntry, ByVal point As AlreTor.Point3) As Decimal
        If joint?.OriginalJoint Is Nothing OrElse participant Is Nothing OrElse point Is Nothing Then Return 0D
        Dim towardJoint As Vector3D = -participant.AwayVector
        Return CDec(Vector3D.DotProduct(point - joint.OriginalJoint, towardJoint))
    End Function

    ''' <summary>
    ''' Walks offset units from the stored joint along the participant's toward-joint direction, the
    ''' inverse of GetSignedOffset.
    ''' </summary>
    Private Shared Function OffsetJointPoint(ByVal joint As JointSnapshot, ByVal participant As ParticipantEntry, ByVal offset As Decimal) As AlreTor.Point3
        Dim towardJoint As Vector3D = -participant.AwayVector
        Return New AlreTor.Point3(joint.OriginalJoint.x + CDec(towardJoint.X) * offset, joint.OriginalJoint.y + CDec(towardJoint.Y) * offset, joint.OriginalJoint.z + CDec(towardJoint.Z) * offset, "")
    End Function

    ''' <summary>
    ''' Returns an empty string when the offset is usable and sets joint. Joints are cached by key,
    ''' so geometry captured on the first call is reused on later calls even if the members have
    ''' moved.
    ''' </summary>
    Private Shared Function ValidateConnection(ByVal plan As OperationPlan, ByVal view As TopologyView, ByVal members As IReadOnlyList(Of AlreTor.Pat_IFC_Member), ByVal neighbors As IReadOnlyList(Of AlreTor.Pat_IFC_Member), ByVal store As ParticipantStore, ByRef joint As JointSnapshot) As String
        Dim firstPort As IFCMemberTopologyPort = Nothing
        Dim secondPort As IFCMemberTopologyPort = Nothing
        Dim endMessage As String = ValidateEndConnection(members(0), members(1), firstPort, secondPort)
        If endMessage <> "" Then Return endMessage
        If firstPort <> view.ParticipantPorts(0) OrElse secondPort <> view.ParticipantPorts(1) Then Return "The participant device source ports do not match the active BF ports."

        Dim jointKey As String = CollectNeighborCandidates(members, view.ParticipantPorts)
        If Not store.TryGetEntry(jointKey, joint) Then
            joint = CreateJoint(jointKey, members, view.ParticipantPorts)
            If joint Is Nothing Then Return "Could not derive the source-symmetry topology join for the BF operation."
            store.AddEntry(joint)
        End If

        Dim firstParticipant As ParticipantEntry = joint.FindParticipant(GetNodeId(members(0)), view.ParticipantPorts(0))
        Dim secondParticipant As ParticipantEntry = joint.FindParticipant(GetNodeId(members(1)), view.ParticipantPorts(1))
        If firstParticipant Is Nothing OrElse secondParticipant Is Nothing Then Return "The participant device terminal geometry could not be resolved."

        ' Example: terminal lengths of 1500 and 800 give the open window (-1499.98, 799.98), so an
        ' offset of 800 is rejected.
        Dim lowerLimit As Decimal = -firstParticipant.TerminalLengthMillimeters + 0.02D
        Dim upperLimit As Decimal = secondParticipant.TerminalLengthMillimeters - 0.02D
        If plan.ConnectionOffsetMillimeters <= lowerLimit OrElse plan.ConnectionOffsetMillimeters >= upperLimit Then Return "The connection offset must keep the new BF node strictly inside the held terminal-length window."

        Dim connectionPoint As AlreTor.Point3 = OffsetJointPoint(joint, firstParticipant, plan.ConnectionOffsetMillimeters)
        Dim attachmentMessage As String = ValidateAttachment(members, view.ParticipantPorts, joint, connectionPoint)
        If attachmentMessage <> "" Then Return attachmentMessage

        ' The conflict check's result is returned directly as the final verdict, and it is empty
        ' when nothing conflicts.
        Return FindConflictMessage(members, neighbors, connectionPoint)
    End Function

End Class
End Namespace
