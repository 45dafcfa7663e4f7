' Builds ordinal sort keys for member position names and numbered labels, and finds and corrects
' straight back-to-back pairs of diagonal or redundant members. The two public Shared entry points
' resolve each connection to the list member with the same MemberNum, then collect pairs that meet
' at a common node. Alignment hands each pair to AlignStraightBackToBackDiagonalBackmarkPair.
' Restoring links the candidate pairs into simple chains and moves the shared ends of each chain
' onto one straight line between the chain's two outer ends. When backmarks are equal this is a
' direct interpolation; otherwise an iterative solve runs on member copies, and the originals
' change only when it converges. After any endpoint change the members get a one-segment IFC path
' and are synced, in that order.
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports System.Xml.Serialization
Imports System.Windows
Imports System.Windows.Media.Media3D
Imports System.Globalization
Imports System.Windows.Threading

Partial Public Class Pat_IFC_Member
    Inherits Pat_Member
    Implements IDisposable, INotifyPropertyChanged

    ''' <summary>
    ''' Compared against squared lengths, so 1e-12 stands for a distance of about 1e-6.
    ''' </summary>
    Private Const Tolerance As Double = 0.000000000001

    Private Const MEM_SEG_MAX_ANGLE As Integer = 257
    Private _memSegMinExtLen As Integer

    Private _legSlopeXyDirectionInfo As String

    Private Const DefaultDecimalLimit As Decimal = 50D

' Repeats properties of Pat_IFC_Member.vb (built from there):
#If False Then
    ''' <summary>
    ''' Because of #If False these declarations are never compiled, so editing them changes nothing
    ''' at run time.
    ''' </summary>
    Public Property StartX As Decimal

    Public Property StartY As Decimal

    Public Property StartZ As Decimal

    Public Property EndX As Decimal

    Public Property EndY As Decimal

    Public Property EndZ As Decimal

    Public Property FlangeDirection As Flange

    Public Property DesignGroupData As DesignGroup

    Public Property IsFlangeABSwapped As Boolean
    Public Property IsHorizontalFlangeDown As Boolean
#End If

    Private Shared Function GetMemberPositionSortKey(ByVal positionName As String) As String
        Dim sortKey As String
        ' Null becomes an empty string, which fails the "P_" test below and yields the key "~".
        Dim text As String = If(positionName, "").Trim()
        ' Under ordinal comparison, "0" sorts ahead of the numeric keys below and "~" keys sort
        ' after them.
        If String.Equals(text, "SPECIAL", StringComparison.OrdinalIgnoreCase) Then
            sortKey = "0"
        Else
            Dim parts As String() = text.Split(New Char() {"_"c})
            Dim first As Integer
            Dim second As Integer
            ' The "P" test is case-sensitive, unlike the "SPECIAL" test, and needs both the second
            ' and third parts to be integers.
            If parts.Length >= 3 AndAlso String.Equals(parts(0), "P") AndAlso Integer.TryParse(parts(1), first) AndAlso Integer.TryParse(parts(2), second) Then
                ' The second number takes the sign of the first, so "P_-2_3" sorts by -3 in the
                ' second field.
                Dim signedSecond As Integer = If(first < 0, -second, second)
                Dim suffixRank As Integer = 0
                Dim suffix As String = ""
                If parts.Length > 3 Then
                    Dim index As Integer
                    If Integer.TryParse(parts(3), index) Then
                        ' A numeric fourth part ranks 100 plus its value. For a small index this
                        ' puts it before any lettered suffix, whose ranks start at 201.
                        suffixRank = 100 + index
                    Else
                        suffix = String.Join("_", parts.Skip(3)).ToUpperInvariant()
                        ' The leading letter A to D gives 1 to 4, any other gives 9. For example,
                        ' "P_2_3_AX1" has suffix "AX1" and rank 401, so its key is
                        ' "1000002|1000003|401|AX1".
                        Dim prefixRank As Integer = If(suffix.StartsWith("A", StringComparison.Ordinal), 1, If(suffix.StartsWith("B", StringComparison.Ordinal), 2, If(suffix.StartsWith("C", StringComparison.Ordinal), 3, If(suffix.StartsWith("D", StringComparison.Ordinal), 4, 9))))
                        ' X1 or X2 is tested before Y and Z, so a suffix containing both X1 and Y
                        ' ranks in the 400s.
                        If suffix.Contains("X1") OrElse suffix.Contains("X2") Then
                            suffixRank = 400 + prefixRank
                        ElseIf suffix.Contains("Y") Then
                            suffixRank = 300 + prefixRank
                        ElseIf suffix.Contains("Z") Then
                            suffixRank = 200 + prefixRank
                        Else
                            suffixRank = 900
                        End If
                    End If
                End If
                ' Adding one million makes negative first and second numbers non-negative before
                ' they are formatted. The suffix text breaks ties within one rank.
                sortKey = String.Format(CultureInfo.InvariantCulture, "{0}|{1}|{2}|{3}", first + 1000000, signedSecond + 1000000, suffixRank, suffix)
            Else
                sortKey = "~" & text.ToUpperInvariant()
            End If
        End If
        Return sortKey
    End Function

    ''' <summary>
    ''' Builds a key from leading digits plus a suffix, with none, A, B and C ranked 0–3 and other
    ''' suffixes 9. For example, "12B" gives "0000000012|2|B". Empty input gives "~". Digits that overflow
    ''' Integer or do not parse also fall to the "~" branch.
    ''' </summary>
    Private Shared Function GetNumberSuffixSortKey(ByVal label As String) As String
        Dim sortKey As String
        Dim text As String = If(label, "").Trim()
        If text = "" Then
            sortKey = "~"
        Else
            Dim digitCount As Integer = 0
            While digitCount < text.Length AndAlso Char.IsDigit(text(digitCount))
                digitCount += 1
            End While
            Dim number As Integer
            If digitCount > 0 AndAlso Integer.TryParse(text.Substring(0, digitCount), number) Then
                Dim suffix As String = text.Substring(digitCount).ToUpperInvariant()
                Dim suffixRank As Integer = If(suffix = "", 0, If(suffix = "A", 1, If(suffix = "B", 2, If(suffix = "C", 3, 9))))
                ' Padding to ten digits, the width of Integer.MaxValue, makes ordinal comparison
                ' of keys follow numeric order: "9" gives "0000000009" and sorts before
                ' "0000000012".
                sortKey = String.Format(CultureInfo.InvariantCulture, "{0:D10}|{1}|{2}", number, suffixRank, suffix)
            Else
                sortKey = "~" & text.ToUpperInvariant()
            End If
        End If
        Return sortKey
    End Function

    Private Function IsMemberAtNode(ByVal member As Pat_IFC_Member, ByVal node As Pat_Node) As Boolean
        Dim result As Boolean
        If member Is Nothing OrElse node Is Nothing Then
            result = False
        Else
            ' A member matches when either end node equals the node within the 0.00002 tolerance
            ' given to IsEqual. A missing end node counts as no match.
            result = (member.PG_StartNode IsNot Nothing AndAlso member.PG_StartNode.IsEqual(node, 0.00002D)) OrElse (member.PG_EndNode IsNot Nothing AndAlso member.PG_EndNode.IsEqual(node, 0.00002D))
        End If
        Return result
    End Function

    Public Shared Sub AlignStraightBackToBackMemberBackmarks(ByVal TowerIFCMembers As List(Of Pat_IFC_Member))
        If TowerIFCMembers IsNot Nothing Then
            ' Each connection resolves to the first list member with the same MemberNum. With no
            ' match the resolver returns Nothing, which is passed on to IsBackToBackPair.
            AlignBackToBackPairs(TowerIFCMembers, Function(connect) TowerIFCMembers.FirstOrDefault(Function(m) m IsNot Nothing AndAlso m.MemberNum = connect.MemberNum))
        End If
    End Sub

    Friend Shared Sub AlignBackToBackPairs(ByVal members As List(Of Pat_IFC_Member), ByVal resolveMember As Func(Of IFCMemConnect, Pat_IFC_Member))
        ' The pairs come in the order CollectStraightBackToBackPairs finds them, and each is
        ' aligned at its own common node.
        For Each pair As hp In CollectStraightBackToBackPairs(members, resolveMember)
            AlignStraightBackToBackDiagonalBackmarkPair(pair.MemberA, pair.MemberB, pair.CommonNode)
        Next
    End Sub

    Private Shared Function CollectStraightBackToBackPairs(ByVal members As List(Of Pat_IFC_Member), ByVal resolveMember As Func(Of IFCMemConnect, Pat_IFC_Member)) As List(Of hp)
        Dim pairs As New List(Of hp)()
        Dim isStart As Boolean
        If members Is Nothing OrElse resolveMember Is Nothing Then
            Return pairs
        End If
        ' Pair keys seen so far. The first member that finds a pair becomes its MemberA, and later
        ' discoveries with the same key are dropped.
        Dim seenKeys As New HashSet(Of String)(StringComparer.Ordinal)
        For Each member As Pat_IFC_Member In members
            If member IsNot Nothing AndAlso member.IsDiagonalOrRedundantMember() Then
                Dim nodes As New List(Of Pat_Node)()
                If member.PG_StartNode IsNot Nothing Then
                    nodes.Add(member.PG_StartNode)
                End If
                ' The reference check stops a member whose two ends are the same node object from
                ' being scanned twice.
                If member.PG_EndNode IsNot Nothing AndAlso Not nodes.Any(Function(n) n Is member.PG_EndNode) Then
                    nodes.Add(member.PG_EndNode)
                End If
                For Each node As Pat_Node In nodes
                    ' The isStart output picks which connection list belongs to this node. Nodes
                    ' where no side can be found are skipped.
                    If member.TryGetMemberSideAtCommonNode(node, isStart) Then
                        Dim connects As List(Of IFCMemConnect) = If(isStart, member.StartIFCMemConnect, member.EndIFCMemConnect)
                        If connects IsNot Nothing Then
                            For Each connect As IFCMemConnect In connects
                                Dim other As Pat_IFC_Member = resolveMember(connect)
                                If member.IsBackToBackPair(other, node) Then
                                    Dim pairKey As String = GetStraightBackToBackDiagonalPairKey(member, other)
                                    ' An empty key means no pair key could be built, and such a
                                    ' pair is skipped.
                                    If pairKey <> "" AndAlso Not seenKeys.Contains(pairKey) Then
                                        seenKeys.Add(pairKey)
                                        pairs.Add(New hp() With {.MemberA = member, .MemberB = other, .CommonNode = node})
                                    End If
                                End If
                            Next
                        End If
                    End If
                Next
            End If
        Next
        Return pairs
    End Function

    Public Shared Sub RestoreStraightBackToBackMemberHeelLines(ByVal TowerIFCMembers As List(Of Pat_IFC_Member))
        If TowerIFCMembers IsNot Nothing Then
            RestoreBackToBackHeelLines(TowerIFCMembers, Function(connect) TowerIFCMembers.FirstOrDefault(Function(m) m IsNot Nothing AndAlso m.MemberNum = connect.MemberNum))
        End If
    End Sub

    Friend Shared Sub RestoreBackToBackHeelLines(ByVal members As List(Of Pat_IFC_Member), ByVal resolveMember As Func(Of IFCMemConnect, Pat_IFC_Member))
        Dim visited As HashSet(Of Pat_IFC_Member)
        If members IsNot Nothing AndAlso resolveMember IsNot Nothing Then
            ' Used below to reject groups that reach a member the resolver returned from outside
            ' the input list.
            Dim memberSet As New HashSet(Of Pat_IFC_Member)(members)
            Dim pairsByMember As New Dictionary(Of Pat_IFC_Member, List(Of hp))()
            For Each pair As hp In CollectStraightBackToBackPairs(members, resolveMember)
                ' Only pairs that pass the candidate checks, including the common-node check,
                ' become links. Each member maps to every pair it belongs to.
                If IsHeelLineRestoreCandidate(pair, True) Then
                    For Each pairMember As Pat_IFC_Member In New Pat_IFC_Member() {pair.MemberA, pair.MemberB}
                        If Not pairsByMember.ContainsKey(pairMember) Then
                            pairsByMember.Add(pairMember, New List(Of hp)())
                        End If
                        pairsByMember(pairMember).Add(pair)
                    Next
                End If
            Next
            ' Breadth-first walk over the pair links. Each unvisited member starts a new connected
            ' group.
            visited = New HashSet(Of Pat_IFC_Member)()
            For Each startMember As Pat_IFC_Member In pairsByMember.Keys
                If Not visited.Contains(startMember) Then
                    Dim group As New List(Of Pat_IFC_Member)()
                    Dim groupPairs As New HashSet(Of hp)()
                    Dim queue As New Queue(Of Pat_IFC_Member)()
                    queue.Enqueue(startMember)
                    While queue.Count > 0
                        Dim current As Pat_IFC_Member = queue.Dequeue()
                        ' A member can be queued more than once through different pairs.
                        ' visited.Add returns False on repeats, so each member joins its group
                        ' once.
                        If visited.Add(current) Then
                            group.Add(current)
                            For Each linkedPair As hp In pairsByMember(current)
                                groupPairs.Add(linkedPair)
                                queue.Enqueue(If(linkedPair.MemberA Is current, linkedPair.MemberB, linkedPair.MemberA))
                            Next
                        End If
                    End While
                    ' Groups are restored only if every member is in the input list, no member is
                    ' in more than two pairs, and exactly two members are in one pair each. That
                    ' shape is a simple chain; a closed ring has no single-pair ends and is
                    ' skipped.
                    If Not group.Any(Function(m) Not memberSet.Contains(m)) Then
                        If Not group.Any(Function(m) pairsByMember(m).Count > 2) Then
                            ' Ordering the two ends by MemberNum and then Name makes the choice of
                            ' first and second end independent of list order.
                            Dim endMembers As List(Of Pat_IFC_Member) = group.Where(Function(m) pairsByMember(m).Count = 1).OrderBy(Function(m) m.MemberNum, StringComparer.Ordinal).ThenBy(Function(m) m.Name, StringComparer.Ordinal).ToList()
                            If endMembers.Count = 2 Then
                                RestoreHeelLineGroup(group, groupPairs, endMembers, pairsByMember)
                            End If
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    Private Shared Function IsHeelLineRestoreCandidate(ByVal pair As hp, Optional ByVal checkNode As Boolean = True) As Boolean
        Dim memberA As Pat_IFC_Member = pair.MemberA
        Dim memberB As Pat_IFC_Member = pair.MemberB
        For Each member As Pat_IFC_Member In New Pat_IFC_Member() {memberA, memberB}
            ' Both members need a profile with a positive FirstBM, since the backmark drives the
            ' offsets in the iterative restore.
            If member.DesignGroupData?.TGProfile Is Nothing OrElse member.DesignGroupData.TGProfile.FirstBM <= 0D Then
                Return False
            End If
            ' Members with a user topology path, a leg slope change, or anything other than
            ' exactly one non-null IFC segment are excluded. The restore rewrites the path as a
            ' single segment.
            If member.HasUserTopologyPath OrElse member.IsLegSlopeChange OrElse member.IFCSegments Is Nothing OrElse member.IFCSegments.Count <> 1 OrElse member.IFCSegments(0) Is Nothing Then
                Return False
            End If
            If checkNode AndAlso Not member.HasMemberNode(pair.CommonNode) Then
                Return False
            End If
        Next
        ' The flange settings must agree so that both members put their heel on the same side.
        If memberA.FlangeDirection <> memberB.FlangeDirection OrElse memberA.IsFlangeABSwapped <> memberB.IsFlangeABSwapped OrElse memberA.IsHorizontalFlangeDown <> memberB.IsHorizontalFlangeDown Then
            Return False
        End If
        Return SurfacesMatch(memberA.Surface, memberB.Surface) AndAlso String.Equals(memberA.MemDirection, memberB.MemDirection, StringComparison.Ordinal)
    End Function

    Private Shared Sub RestoreHeelLineGroup(ByVal group As List(Of Pat_IFC_Member), ByVal groupPairs As HashSet(Of hp), ByVal endMembers As List(Of Pat_IFC_Member), ByVal pairsByMember As Dictionary(Of Pat_IFC_Member, List(Of hp)))
        Dim firstEnd As Pat_IFC_Member = endMembers(0)
        Dim secondEnd As Pat_IFC_Member = endMembers(1)
        Dim firstIsStart As Boolean
        Dim secondIsStart As Boolean
        Dim isStart As Boolean
        ' Each end member has exactly one pair, so index 0 is its only common node. The isStart
        ' outputs tell which side of each end sits there.
        If firstEnd.TryGetMemberSideAtCommonNode(pairsByMember(firstEnd)(0).CommonNode, firstIsStart) AndAlso secondEnd.TryGetMemberSideAtCommonNode(pairsByMember(secondEnd)(0).CommonNode, secondIsStart) Then
            ' The far node is the end away from the chain, and these two far nodes fix the heel
            ' line.
            Dim firstNode As Pat_Node = If(firstIsStart, firstEnd.PG_EndNode, firstEnd.PG_StartNode)
            Dim secondNode As Pat_Node = If(secondIsStart, secondEnd.PG_EndNode, secondEnd.PG_StartNode)
            If firstNode IsNot Nothing AndAlso secondNode IsNot Nothing Then
                Dim firstNodePoint As New Point3(firstNode.x, firstNode.y, firstNode.z, "")
                Dim secondNodePoint As New Point3(secondNode.x, secondNode.y, secondNode.z, "")
                ' Far endpoints come from the member coordinates, which can differ from the node
                ' positions. The shared points are interpolated between these.
                Dim firstPoint As Point3 = If(firstIsStart, New Point3(firstEnd.EndX, firstEnd.EndY, firstEnd.EndZ, ""), New Point3(firstEnd.StartX, firstEnd.StartY, firstEnd.StartZ, ""))
                Dim secondPoint As Point3 = If(secondIsStart, New Point3(secondEnd.EndX, secondEnd.EndY, secondEnd.EndZ, ""), New Point3(secondEnd.StartX, secondEnd.StartY, secondEnd.StartZ, ""))
                ' Nothing changes if the far nodes, or the far endpoints, coincide within
                ' Tolerance.
                If Not ((secondNodePoint - firstNodePoint).LengthSquared <= Tolerance) Then
                    If Not ((secondPoint - firstPoint).LengthSquared <= Tolerance) Then
                        Dim ratios As New Dictionary(Of hp, Decimal)()
                        For Each pair As hp In groupPairs
                            Dim node As Pat_Node = pair.CommonNode
                            ' Each common node gets a fraction along first node to second node.
                            ' Any fraction outside the open interval (0, 1) aborts the whole
                            ' group, and since nothing has been written yet the members stay
                            ' unchanged.
                            Dim nodeRatio As Double = ComputeProjectionRatio(New Point3(node.x, node.y, node.z, ""), firstNodePoint, secondNodePoint, "")
                            If nodeRatio <= 0.0 OrElse nodeRatio >= 1.0 Then
                                Return
                            End If
                            ratios.Add(pair, CDec(nodeRatio))
                        Next
                        ' Mixed backmarks mean each member sits at its own offset from the heel
                        ' line, so the direct interpolation below does not apply.
                        If group.Any(Function(m) m.DesignGroupData.TGProfile.FirstBM <> firstEnd.DesignGroupData.TGProfile.FirstBM) Then
                            RestoreHeelLineGroupIterative(group, groupPairs, ratios, firstEnd, secondEnd, firstNode, secondNode)
                            Return
                        End If
                        For Each pair As hp In groupPairs
                            Dim ratio As Decimal = ratios(pair)
                            ' Linear interpolation between the far endpoints. For example, ratio
                            ' 0.25 with x from 0 to 8 gives x = 2.
                            Dim heelPoint As New Point3(firstPoint.x + ratio * (secondPoint.x - firstPoint.x), firstPoint.y + ratio * (secondPoint.y - firstPoint.y), firstPoint.z + ratio * (secondPoint.z - firstPoint.z), "")
                            ' Both members of the pair take the same point at their shared end;
                            ' the far ends are not moved.
                            For Each pairMember As Pat_IFC_Member In New Pat_IFC_Member() {pair.MemberA, pair.MemberB}
                                pairMember.TryGetMemberSideAtCommonNode(pair.CommonNode, isStart)
                                If isStart Then
                                    pairMember.StartX = heelPoint.x
                                    pairMember.StartY = heelPoint.y
                                    pairMember.StartZ = heelPoint.z
                                Else
                                    pairMember.EndX = heelPoint.x
                                    pairMember.EndY = heelPoint.y
                                    pairMember.EndZ = heelPoint.z
                                End If
                            Next
                        Next
                        For Each member As Pat_IFC_Member In group
                            ' Rebuilding the segment list after the coordinate writes keeps the
                            ' single IFC segment matching the new endpoints before syncing.
                            member.SetIFCSegments(New List(Of Point3)() From {New Point3(member.StartX, member.StartY, member.StartZ, ""), New Point3(member.EndX, member.EndY, member.EndZ, "")})
                            member.SyncMemberFromEndpoints()
                        Next
                    End If
                End If
            End If
        End If
    End Sub

    Private Shared Sub RestoreHeelLineGroupIterative(ByVal group As List(Of Pat_IFC_Member), ByVal groupPairs As HashSet(Of hp), ByVal ratios As Dictionary(Of hp, Decimal), ByVal firstEnd As Pat_IFC_Member, ByVal secondEnd As Pat_IFC_Member, ByVal firstNode As Pat_Node, ByVal secondNode As Pat_Node)
        Dim copies As Dictionary(Of Pat_IFC_Member, Pat_IFC_Member)
        Dim iteration As Integer
        Dim firstPoint As Point3
        Dim secondPoint As Point3
        Dim lineParameter As Decimal
        Dim direction As Vector3D
        Dim converged As Boolean
        Dim deviation As Vector3D
        Dim offsets As Dictionary(Of Pat_IFC_Member, Vector3D)
        Dim isStart As Boolean
        ' The candidate checks have already required every profile, but this guard also protects
        ' direct calls.
        If Not group.Any(Function(m) m.DesignGroupData?.TGProfile Is Nothing) Then
            ' All trial edits go to these new objects. The originals are written only in the
            ' converged branch, so any early Return or Exit For leaves them unchanged.
            copies = group.ToDictionary(Function(m) m, Function(m) New Pat_IFC_Member(m))
            For Each copy As Pat_IFC_Member In copies.Values
                ' A copy with a non-finite or zero-length axis stops the restore before any
                ' iteration.
                Dim axis As New Vector3D(CDbl(copy.EndX - copy.StartX), CDbl(copy.EndY - copy.StartY), CDbl(copy.EndZ - copy.StartZ))
                If Not IsFiniteVector(axis) OrElse axis.LengthSquared <= Tolerance Then
                    Return
                End If
                copy.SetIFCSegments(New List(Of Point3)() From {New Point3(copy.StartX, copy.StartY, copy.StartZ, ""), New Point3(copy.EndX, copy.EndY, copy.EndZ, "")})
                copy.SyncMemberFromEndpoints()
            Next
            ' At most 33 passes, indexed 0 to 32.
            For iteration = 0 To 32
                firstPoint = Nothing
                secondPoint = Nothing
                ' Heel points are taken at the far nodes of the two end copies. lineParameter is
                ' an output that is not used here.
                If Not TryGetHeelPointAtNode(copies(firstEnd), firstNode, firstPoint, lineParameter) OrElse Not TryGetHeelPointAtNode(copies(secondEnd), secondNode, secondPoint, lineParameter) Then
                    Exit For
                End If
                direction = secondPoint - firstPoint
                If Not IsFiniteVector(direction) OrElse direction.LengthSquared <= Tolerance Then
                    Exit For
                End If
                direction.Normalize()
                ' Convergence needs two things: every copy's axis parallel to the heel line, and
                ' both members of every pair giving the same heel point at their common node.
                converged = True
                For Each copy As Pat_IFC_Member In copies.Values
                    Dim axis As New Vector3D(CDbl(copy.EndX - copy.StartX), CDbl(copy.EndY - copy.StartY), CDbl(copy.EndZ - copy.StartZ))
                    If Not IsFiniteVector(axis) OrElse axis.LengthSquared <= Tolerance Then
                        Return
                    End If
                    axis.Normalize()
                    deviation = Vector3D.CrossProduct(axis, direction)
                    ' For unit vectors the cross product's length is the sine of the angle, so
                    ' 1e-18 on its square allows a sine of about 1e-9.
                    If deviation.LengthSquared > 1.0E-18 Then
                        converged = False
                    End If
                Next
                For Each pair As hp In groupPairs
                    Dim pointA As Point3 = Nothing
                    Dim pointB As Point3 = Nothing
                    If Not TryGetHeelPointAtNode(copies(pair.MemberA), pair.CommonNode, pointA, lineParameter) OrElse Not TryGetHeelPointAtNode(copies(pair.MemberB), pair.CommonNode, pointB, lineParameter) Then
                        Return
                    End If
                    deviation = pointA - pointB
                    ' Heel points at a common node must agree within Tolerance, which is about
                    ' 1e-6 apart.
                    If deviation.LengthSquared > Tolerance Then
                        converged = False
                    End If
                Next
                ' Only here are the originals updated, each from its own copy, with their segments
                ' rebuilt and synced.
                If converged Then
                    For Each member As Pat_IFC_Member In group
                        Dim copy As Pat_IFC_Member = copies(member)
                        member.StartX = copy.StartX
                        member.StartY = copy.StartY
                        member.StartZ = copy.StartZ
                        member.EndX = copy.EndX
                        member.EndY = copy.EndY
                        member.EndZ = copy.EndZ
                        member.SetIFCSegments(New List(Of Point3)() From {New Point3(member.StartX, member.StartY, member.StartZ, ""), New Point3(member.EndX, member.EndY, member.EndZ, "")})
                        member.SyncMemberFromEndpoints()
                    Next
                    Exit For
                End If
                ' The last pass only tests convergence, so the originals stay as they were if it
                ' fails.
                If iteration = 32 Then
                    Exit For
                End If
                offsets = New Dictionary(Of Pat_IFC_Member, Vector3D)()
                For Each member As Pat_IFC_Member In group
                    Dim copy As Pat_IFC_Member = copies(member)
                    Dim offset As Vector3D = copy.GetEndFlangeVector(True)
                    If Not IsFiniteVector(offset) OrElse offset.LengthSquared <= Tolerance Then
                        Return
                    End If
                    offset.Normalize()
                    ' The offset is the copy's own direction from GetEndFlangeVector(True), scaled by that
                    ' member's FirstBM. This lets members with different backmarks each sit their own distance
                    ' from the shared heel line.
                    offsets.Add(member, CDbl(copy.DesignGroupData.TGProfile.FirstBM) * offset)
                Next
                For Each pair As hp In groupPairs
                    Dim ratio As Decimal = ratios(pair)
                    ' Same interpolation as the direct case, but between the heel points found at
                    ' the far nodes in this pass.
                    Dim heelPoint As New Point3(firstPoint.x + ratio * (secondPoint.x - firstPoint.x), firstPoint.y + ratio * (secondPoint.y - firstPoint.y), firstPoint.z + ratio * (secondPoint.z - firstPoint.z), "")
                    For Each pairMember As Pat_IFC_Member In New Pat_IFC_Member() {pair.MemberA, pair.MemberB}
                        Dim copy As Pat_IFC_Member = copies(pairMember)
                        Dim offset As Vector3D = offsets(pairMember)
                        ' Subtracting the scaled flange vector moves the end back from the heel
                        ' point to the member's own line. For example, FirstBM 35 with offset (0,
                        ' 0, 1) and heel z = 100 puts the end at z = 65.
                        Dim workPoint As New Point3(heelPoint.x - CDec(offset.X), heelPoint.y - CDec(offset.Y), heelPoint.z - CDec(offset.Z), "")
                        ' As in the direct case, only the end at the common node moves.
                        copy.TryGetMemberSideAtCommonNode(pair.CommonNode, isStart)
                        If isStart Then
                            copy.StartX = workPoint.x
                            copy.StartY = workPoint.y
                            copy.StartZ = workPoint.z
                        Else
                            copy.EndX = workPoint.x
                            copy.EndY = workPoint.y
                            copy.EndZ = workPoint.z
                        End If
                    Next
                Next
                ' Each moved copy is checked for a degenerate axis and its segment is rebuilt, so
                ' the next pass's heel points use the new geometry.
                For Each copy As Pat_IFC_Member In copies.Values
                    Dim axis As New Vector3D(CDbl(copy.EndX - copy.StartX), CDbl(copy.EndY - copy.StartY), CDbl(copy.EndZ - copy.StartZ))
                    If Not IsFiniteVector(axis) OrElse axis.LengthSquared <= Tolerance Then
                        Return
                    End If
                    copy.SetIFCSegments(New List(Of Point3)() From {New Point3(copy.StartX, copy.StartY, copy.StartZ, ""), New Point3(copy.EndX, copy.EndY, copy.EndZ, "")})
                    copy.SyncMemberFromEndpoints()
                Next
            Next
        End If
    End Sub

End Class
