' Classifies a node's role against a set of members and walks members to build one ordered chain
' of nodes. Both routines compare positions through Pat_Node.IsEqual and InBetween using a shared
' tolerance, and neither changes the members, the nodes or the processed-ID set it is given.
' ClassifyChainNode reports whether a node is outside, an endpoint, an interior point or a merge
' point. TraceChainNodes follows the members in the order they are enumerated and lists, once
' each, the nodes that lie on each member.
Option Explicit On
Option Infer On
Option Strict On

Imports System.Collections.Generic
Imports System.Linq
Imports AlreTor

Namespace Grouping
''' <summary>
''' Pure helpers for reasoning about member chains and chain adjacency.
''' They operate on already-selected member/node collections.
''' </summary>
Friend NotInheritable Class MemberChainClassifier
    ''' <summary>
    ''' This is the default position tolerance for both public functions when the caller passes
    ''' none.
    ''' </summary>
    Friend Const DefaultTolerance As Decimal = 0.0016D

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Checks whether two panels are compatible for symmetry.
    ''' </summary>
    Friend Shared Function IsSymmetryPairValid(first As String,
                                               second As String,
                                               firstValue As Decimal,
                                               secondValue As Decimal) As Boolean

        ' All of the symmetry check is passed to PatGenPanelValidator.
        Return PatGenPanelValidator.IsSymmetryCompatible(first, second, firstValue, secondValue)
    End Function

    ''' <summary>
    ''' Classify how one node participates in a member topology.
    ''' </summary>
    Friend Shared Function ClassifyChainNode(node As Pat_Node,
                                             members As IEnumerable(Of Pat_Member),
                                             allowMerge As Boolean,
                                             Optional _tolerance As Decimal = DefaultTolerance
                                             ) As PatGen.PatGenMemberChainNodeClassification

        ' A missing or ghost node, or no member collection, is treated as outside rather than
        ' raising an error.
        If node Is Nothing OrElse node.IsGhost OrElse members Is Nothing Then
            Return PatGen.PatGenMemberChainNodeClassification.Outside
        End If

        ' Despite the name, this keeps every member that has both nodes set, whether or not it
        ' touches the node.
        Dim touchingMembers = members _
                                .Where(Function(mem) mem IsNot Nothing AndAlso
                                                    mem.StartNode IsNot Nothing AndAlso
                                                    mem.EndNode IsNot Nothing) _
                                .ToList()
        If touchingMembers.Count = 0 Then
            Return PatGen.PatGenMemberChainNodeClassification.Outside
        End If

        ' Counts members with an endpoint that matches the node within tolerance. A member whose
        ' start and end both match counts once.
        Dim outerEndpointTouchCount As Integer = touchingMembers.Where(Function(mem) node.IsEqual(mem.StartNode, _tolerance) OrElse
                                                                                     node.IsEqual(mem.EndNode, _tolerance)).Count()
        ' A node shared as an endpoint by two or more members is a junction. It is reported as
        ' Merge only when merging is allowed, and as Outside otherwise.
        If outerEndpointTouchCount > 1 Then
            Return If(allowMerge,
                      PatGen.PatGenMemberChainNodeClassification.Merge,
                      PatGen.PatGenMemberChainNodeClassification.Outside)

        ElseIf outerEndpointTouchCount = 1 Then
            Return PatGen.PatGenMemberChainNodeClassification.OuterEndpoint

        ElseIf touchingMembers.Any(Function(mem) node.InBetween(mem.StartNode, mem.EndNode, False, _tolerance)) Then
            Return PatGen.PatGenMemberChainNodeClassification.Interior
        End If

        Return PatGen.PatGenMemberChainNodeClassification.Outside
    End Function

    ''' <summary>
    ''' Build one ordered chain of nodes by walking the members in order.
    ''' </summary>
    Friend Shared Function TraceChainNodes(members As IEnumerable(Of Pat_Member),
                                           nodes As IEnumerable(Of Pat_Node),
                                           processedNodeIds As ISet(Of Integer),
                                           Optional _tolerance As Decimal = DefaultTolerance
                                           ) As Pat_Node()

        If members Is Nothing OrElse nodes Is Nothing Then Return {}

        Dim chainMembers = members.Where(Function(mem) mem IsNot Nothing AndAlso
                                                        mem.StartNode IsNot Nothing AndAlso
                                                        mem.EndNode IsNot Nothing).ToList()
        ' Ghost nodes, unnamed nodes and nodes whose NID is already in processedNodeIds are
        ' excluded. A Nothing set means nothing is excluded, and the set is never added to here.
        Dim chainNodes = nodes.Where(Function(chainNode) chainNode IsNot Nothing AndAlso
                                                         Not chainNode.IsGhost AndAlso
                                                         Not String.IsNullOrWhiteSpace(chainNode.Name) AndAlso
                                                         (processedNodeIds Is Nothing OrElse
                                                          Not processedNodeIds.Contains(chainNode.NID))).ToList()
        Dim orderedNodes As New List(Of Pat_Node)()
        Dim previousChainNode As Pat_Node = Nothing

        ' Members are not sorted, so the caller's order decides the direction of the chain.
        For Each mem In chainMembers
            Dim segmentStart = mem.StartNode
            Dim segmentEnd = mem.EndNode
            If previousChainNode IsNot Nothing Then
                ' The member is reversed when only its end meets the previous segment's end. For
                ' example, after A→B, a member C→B is walked B→C so the chain continues from B.
                If segmentEnd.IsEqual(previousChainNode, _tolerance) AndAlso
                        Not segmentStart.IsEqual(previousChainNode, _tolerance) Then
                    Dim prevEnd = segmentStart
                    segmentStart = segmentEnd
                    segmentEnd = prevEnd
                End If
            End If

            ' Nodes on the segment, with its endpoints included, are ordered by distance from the
            ' segment start.
            Dim segmentOrderedNodes = chainNodes.Where(Function(chainNode) IsPointOnSegment(chainNode, segmentStart, segmentEnd, _tolerance)) _
                                                .OrderBy(Function(chainNode) segmentStart.Distance(chainNode)) _
                                                .ToList()

            For Each chainNode In segmentOrderedNodes
                ' Only a node equal to the last added one is skipped. A shared joint such as B
                ' therefore appears once, but a node reached again later is added again.
                If orderedNodes.Count = 0 OrElse Not orderedNodes.Last().IsEqual(chainNode, _tolerance) Then
                    orderedNodes.Add(chainNode)
                End If
            Next

            ' The end after any reversal is kept so the next member can be matched against it.
            previousChainNode = segmentEnd
        Next

        Return orderedNodes.ToArray()
    End Function

    ''' <summary>
    ''' A node counts as on the segment when it equals either endpoint or lies between them within
    ''' tolerance.
    ''' </summary>
    Private Shared Function IsPointOnSegment(node As Pat_Node,
                                             sPt As Pat_Node,
                                             ePt As Pat_Node,
                                             tolerance As Decimal) As Boolean

        Return node.IsEqual(sPt, tolerance) OrElse
               node.IsEqual(ePt, tolerance) OrElse
               node.InBetween(sPt, ePt, False, tolerance)
    End Function
End Class
End Namespace
