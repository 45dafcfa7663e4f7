' Links each tower member in TowerIFCMembers to the earlier members whose ordered nodes touch its
' start or end point, then folds members flagged for continuous merging into their partner member.
' The method walks the shared member list in order and compares each member only with the members
' before it. A member's connection lists are therefore complete before that same member is merged.
' A dictionary of merges already done lets later members skip a second link to a merged member's
' partner. Leg members met by section-height members are marked flange-down and take orientation
' vectors from the next panel.
Imports AlreTor
Imports MemberTopology
Imports RuleCatalog

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' All parameters are optional. With no progressCallBack, errors are shown in a message box.
    ''' With a resolver, panel order and member lookups come from the resolver instead of scans of
    ''' TowerIFCMembers. connectionCheck, when given, counts every member pair that is tested.
    ''' </summary>
    Private Sub ConnectIfcMembers(Optional progressCallBack As Action(Of Integer, String, String) = Nothing,
                                  Optional progressMessage As String = "", Optional progressMin As Integer = 0,
                                  Optional progressMax As Integer = 0, Optional connectionCheck As PassResult = Nothing,
                                  Optional resolver As ConnectionResolver = Nothing, Optional suppressCriticalMsg As Boolean = False)
        ' Declared outside the Try so that the Catch can log which member was being processed when
        ' the failure happened.
        Dim im As Integer = 0
        Try
            ' The key is PanelID & Tag & MemberNum of a member already merged, and the value is
            ' its MergeContMemNum. Entries are added only after a member's own linking pass, so
            ' lookups during that pass see only earlier members.
            Dim nodeIFCNumDic As New Dictionary(Of String, String)
            Dim currentLookThroughMemberOrderIndex As Integer
            Dim mergeIndex As Integer
            ' The order of panelIds matters: the flange-down step takes the panel just after a
            ' leg's panel. Without a resolver, Distinct keeps the first-seen order of panels in
            ' the member list.
            Dim panelIds As List(Of String)
            If resolver IsNot Nothing Then
                panelIds = resolver.PanelIDs.ToList()
            Else
                panelIds = AppGlobals.ViewModel.TowerIFCMembers.Select(Function(k) k.PanelID).Distinct().ToList()
            End If

            For im = 0 To AppGlobals.ViewModel.TowerIFCMembers.Count - 1
                ' Maps the member loop onto progress 5 to 29. For example, with 10 members and im
                ' = 4 the value is 5 + floor(5 * 24 / 10) = 17, and the last member gives 29.
                ' Math.Max avoids dividing by zero.
                Dim iProgress As Integer = 5 + CInt(Math.Floor((im + 1) * 24D / Math.Max(1, AppGlobals.ViewModel.TowerIFCMembers.Count)))
                MainWindowShowProgress(progressCallBack, progressMin, progressMax, iProgress, progressMessage, $"Merging colinear members... ({im + 1}/{AppGlobals.ViewModel.TowerIFCMembers.Count}): {AppGlobals.ViewModel.TowerIFCMembers(im).Name}")
                Dim ifcMem As Pat_IFC_Member = AppGlobals.ViewModel.TowerIFCMembers(im)
                ' Section-height members use their EndNode when one is set. Every other member
                ' builds an end node from EndX/EndY/EndZ scaled by 1/1000 so it compares in the
                ' same units as OrderNodesArray.
                Dim checkEndNode As Pat_Node = If(ifcMem.MClass = SectionHeightTag AndAlso CType(ifcMem, Pat_Member).EndNode IsNot Nothing, CType(ifcMem, Pat_Member).EndNode, New Pat_Node(ifcMem.EndX / 1000, ifcMem.EndY / 1000, ifcMem.EndZ / 1000, 1))
                ' Only earlier members are scanned, so each unordered pair is tested once. With 10
                ' members that is 45 pair checks in TopologyPairCheckCount.
                For oIfc As Integer = 0 To im - 1
                    currentLookThroughMemberOrderIndex = oIfc
                    If connectionCheck IsNot Nothing Then
                        connectionCheck.TopologyPairCheckCount += 1
                    End If
                    ' VB's And binds tighter than Or. The test therefore passes when the current
                    ' member is Dia, or XBracing meeting an earlier XBracing or Dia, or Brace
                    ' meeting an earlier Brace or Dia. In each case IsIntersectedBraces must also
                    ' be false. A member that is not a Pat_Member makes CType throw, which lands
                    ' in the Catch.
                    If (CType(ifcMem, Pat_Member).MemDirection = DiaTag Or CType(ifcMem, Pat_Member).MemDirection = XBracingTag And (CType(AppGlobals.ViewModel.TowerIFCMembers(oIfc), Pat_Member).MemDirection = XBracingTag Or CType(AppGlobals.ViewModel.TowerIFCMembers(oIfc), Pat_Member).MemDirection = DiaTag) Or
                                CType(ifcMem, Pat_Member).MemDirection = BraceTag And (CType(AppGlobals.ViewModel.TowerIFCMembers(oIfc), Pat_Member).MemDirection = BraceTag Or CType(AppGlobals.ViewModel.TowerIFCMembers(oIfc), Pat_Member).MemDirection = DiaTag)) AndAlso
                                Not Pat_IFC_Member.IsIntersectedBraces(AppGlobals.ViewModel.TowerIFCMembers(im), AppGlobals.ViewModel.TowerIFCMembers(oIfc)) Then
                        ' Every interior and end node of the earlier member is tried, so a
                        ' connection is found even when the current member's end lands mid-span on
                        ' the other member.
                        For m As Integer = 0 To CType(AppGlobals.ViewModel.TowerIFCMembers(oIfc), Pat_Member).OrderNodesArray.Length - 1
                            ' The start point is scaled by 1/1000 and matched with a tolerance of
                            ' 0.00002. The same tolerance is used for every node comparison in
                            ' this method.
                            If CType(AppGlobals.ViewModel.TowerIFCMembers(oIfc), Pat_Member).OrderNodesArray(m).IsEqual(ifcMem.StartX / 1000, ifcMem.StartY / 1000, ifcMem.StartZ / 1000, 0.00002D) Then
                                Dim isStartConnected As Boolean = False
                                ' For an earlier member already merged, the link is skipped if
                                ' StartIFCMemConnect already holds an entry for its merge partner,
                                ' whose member number is that member's value in nodeIFCNumDic.
                                If nodeIFCNumDic.ContainsKey(AppGlobals.ViewModel.TowerIFCMembers(oIfc).PanelID & Tag & AppGlobals.ViewModel.TowerIFCMembers(oIfc).MemberNum) Then
                                    ' currentLookThroughMemberOrderIndex equals oIfc here. The
                                    ' check asks whether the start list already names the earlier
                                    ' member's merge partner, taken from nodeIFCNumDic.
                                    If CType(ifcMem, Pat_Member).StartIFCMemConnect.Any(Function(k) (k.PanelID & Tag & k.MemberNum) = AppGlobals.ViewModel.TowerIFCMembers(currentLookThroughMemberOrderIndex).PanelID & Tag & nodeIFCNumDic(AppGlobals.ViewModel.TowerIFCMembers(currentLookThroughMemberOrderIndex).PanelID & Tag & AppGlobals.ViewModel.TowerIFCMembers(currentLookThroughMemberOrderIndex).MemberNum)) Then
                                        isStartConnected = True
                                    End If
                                End If
                                ' A start link is added once for each matching node. If the same
                                ' node appears twice in OrderNodesArray, it can add a second
                                ' entry.
                                If Not isStartConnected Then
                                    CType(ifcMem, Pat_Member).StartIFCMemConnect.Add(New IFCMemConnect(AppGlobals.ViewModel.TowerIFCMembers(oIfc).PanelID, AppGlobals.ViewModel.TowerIFCMembers(oIfc).MemberNum, AppGlobals.ViewModel.TowerIFCMembers(oIfc).MClass, CType(AppGlobals.ViewModel.TowerIFCMembers(oIfc), Pat_Member).Surface))
                                    ' This test has the same shape as the one for end links below.
                                    ' A section-height member resting on a leg qualifies unless
                                    ' the leg is Brace for a normal arm, or XBracing for an
                                    ' auxiliary arm.
                                    If ifcMem.MClass = SectionHeightTag And AppGlobals.ViewModel.TowerIFCMembers(oIfc).MClass = SectionLegTag And
                                       ((Not ifcMem.IsAuxilaryArm And CType(AppGlobals.ViewModel.TowerIFCMembers(oIfc), Pat_Member).MemDirection <> BraceTag) Or
                                        (ifcMem.IsAuxilaryArm And CType(AppGlobals.ViewModel.TowerIFCMembers(oIfc), Pat_Member).MemDirection <> XBracingTag)) Then
                                        Dim ifc As Pat_IFC_Member = AppGlobals.ViewModel.TowerIFCMembers(oIfc)
                                        ' A user-defined flange setting of False is left alone.
                                        ' Otherwise the leg is forced flange-down and records the
                                        ' section-height member as its common arm bottom member.
                                        If (Not ifc.IsHorizontalFlangeDownUserDefined OrElse ifc.IsHorizontalFlangeDown) Then
                                            ifc.IsHorizontalFlangeDown = True
                                            ifc.CommonArmBotMem = AppGlobals.ViewModel.TowerIFCMembers(im)
                                            ' FindIndex returns -1 when the panel is absent, which
                                            ' gives 0 here. For example, with panels P1, P2, P3 a
                                            ' leg in P2 gives index 2, so P3's first member
                                            ' supplies the vectors. A leg in P3 gives 3, and
                                            ' nothing is copied.
                                            Dim iPanelBot = panelIds.FindIndex(Function(k) k = AppGlobals.ViewModel.TowerIFCMembers(currentLookThroughMemberOrderIndex).PanelID) + 1
                                            If panelIds.Count > iPanelBot Then
                                                Dim pat_ifcMemPrevious = If(resolver Is Nothing, AppGlobals.ViewModel.TowerIFCMembers.FirstOrDefault(Function(k) k.PanelID = panelIds(iPanelBot)), resolver.FindFirstInPanel(panelIds(iPanelBot)))
                                                ' The transverse and longitudinal vectors are copied
                                                ' from the panel's first member.
                                                ' CanReAssignSlopeAngle is then cleared so those
                                                ' vectors are kept.
                                                ifc.T_OrthoVector = pat_ifcMemPrevious.T_OrthoVector
                                                ifc.T_PlaneVector = pat_ifcMemPrevious.T_PlaneVector
                                                ifc.L_OrthoVector = pat_ifcMemPrevious.L_OrthoVector
                                                ifc.L_PlaneVector = pat_ifcMemPrevious.L_PlaneVector
                                                ifc.CanReAssignSlopeAngle = False
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                            ' The end is checked for the same node independently of the start. A
                            ' very short member can match both on one node.
                            If CType(AppGlobals.ViewModel.TowerIFCMembers(oIfc), Pat_Member).OrderNodesArray(m).IsEqual(checkEndNode, 0.00002D) Then
                                If nodeIFCNumDic.ContainsKey(AppGlobals.ViewModel.TowerIFCMembers(oIfc).PanelID & Tag & AppGlobals.ViewModel.TowerIFCMembers(oIfc).MemberNum) Then
                                    ' Continue For moves on to the next m in the node loop. It
                                    ' skips only the end link for this node when the merge partner
                                    ' is already in EndIFCMemConnect.
                                    If CType(ifcMem, Pat_Member).EndIFCMemConnect.Any(Function(k) (k.PanelID & Tag & k.MemberNum) = AppGlobals.ViewModel.TowerIFCMembers(currentLookThroughMemberOrderIndex).PanelID & Tag & nodeIFCNumDic(AppGlobals.ViewModel.TowerIFCMembers(currentLookThroughMemberOrderIndex).PanelID & Tag & AppGlobals.ViewModel.TowerIFCMembers(currentLookThroughMemberOrderIndex).MemberNum)) Then Continue For
                                End If
                                CType(ifcMem, Pat_Member).EndIFCMemConnect.Add(New IFCMemConnect(AppGlobals.ViewModel.TowerIFCMembers(oIfc).PanelID, AppGlobals.ViewModel.TowerIFCMembers(oIfc).MemberNum, AppGlobals.ViewModel.TowerIFCMembers(oIfc).MClass, CType(AppGlobals.ViewModel.TowerIFCMembers(oIfc), Pat_Member).Surface))

                                ' This uses the same flange-down rule and next-panel vector copy
                                ' as the start branch, applied when the end meets the leg.
                                If ifcMem.MClass = SectionHeightTag And AppGlobals.ViewModel.TowerIFCMembers(oIfc).MClass = SectionLegTag And
                                   ((Not ifcMem.IsAuxilaryArm And CType(AppGlobals.ViewModel.TowerIFCMembers(oIfc), Pat_Member).MemDirection <> BraceTag) Or
                                    (ifcMem.IsAuxilaryArm And CType(AppGlobals.ViewModel.TowerIFCMembers(oIfc), Pat_Member).MemDirection <> XBracingTag)) Then
                                    Dim ifc As Pat_IFC_Member = AppGlobals.ViewModel.TowerIFCMembers(oIfc)
                                    If (Not ifc.IsHorizontalFlangeDownUserDefined OrElse ifc.IsHorizontalFlangeDown) Then
                                        ifc.IsHorizontalFlangeDown = True
                                        ifc.CommonArmBotMem = AppGlobals.ViewModel.TowerIFCMembers(im)
                                        Dim iPanelBot = panelIds.FindIndex(Function(k) k = AppGlobals.ViewModel.TowerIFCMembers(currentLookThroughMemberOrderIndex).PanelID) + 1
                                        If panelIds.Count > iPanelBot Then
                                            Dim pat_ifcMemPrevious = If(resolver Is Nothing, AppGlobals.ViewModel.TowerIFCMembers.FirstOrDefault(Function(k) k.PanelID = panelIds(iPanelBot)), resolver.FindFirstInPanel(panelIds(iPanelBot)))
                                            ifc.T_OrthoVector = pat_ifcMemPrevious.T_OrthoVector
                                            ifc.T_PlaneVector = pat_ifcMemPrevious.T_PlaneVector
                                            ifc.L_OrthoVector = pat_ifcMemPrevious.L_OrthoVector
                                            ifc.L_PlaneVector = pat_ifcMemPrevious.L_PlaneVector
                                            ifc.CanReAssignSlopeAngle = False
                                        End If
                                    End If
                                End If
                            End If
                        Next
                    End If
                Next
                ' The merge runs after this member's linking pass. The connection lists copied
                ' below therefore already hold its links to earlier members.
                If AppGlobals.ViewModel.TowerIFCMembers(im).MergeContinuos Then
                    mergeIndex = im
                    ' The partner is searched for by MemberNum = MergeContMemNum within the same
                    ' panel. If no partner is found, the member is left unmerged and is not
                    ' recorded in nodeIFCNumDic.
                    Dim ifc2 As Pat_IFC_Member = If(resolver Is Nothing, AppGlobals.ViewModel.TowerIFCMembers.FirstOrDefault(
                                                    Function(k) k.PanelID = AppGlobals.ViewModel.TowerIFCMembers(mergeIndex).PanelID And
                                                    k.MemberNum = AppGlobals.ViewModel.TowerIFCMembers(mergeIndex).MergeContMemNum),
                                                    resolver.FindMember(AppGlobals.ViewModel.TowerIFCMembers(mergeIndex).PanelID, AppGlobals.ViewModel.TowerIFCMembers(mergeIndex).MergeContMemNum))
                    If ifc2 IsNot Nothing Then
                        ' Dictionary.Add throws on a repeated key, so a second member with the
                        ' same panel and number ends in the Catch.
                        nodeIFCNumDic.Add(AppGlobals.ViewModel.TowerIFCMembers(im).PanelID & Tag & AppGlobals.ViewModel.TowerIFCMembers(im).MemberNum, AppGlobals.ViewModel.TowerIFCMembers(im).MergeContMemNum)
                        ' Case of a shared end point. For example, with ifc2 from A to B and this
                        ' member from C to B, the steps below give ifc2 from A to C and this
                        ' member from C to A. Both then span the whole line in opposite
                        ' directions.
                        If CType(ifc2, Pat_Member).EndNode.IsEqual(CType(AppGlobals.ViewModel.TowerIFCMembers(im), Pat_Member).EndNode, 0.00002D) Then
                            AppGlobals.ViewModel.TowerIFCMembers(im).SetLogicalGeometryOwner(ifc2)
                            ' ifc2's new end is this member's start, so it takes a copy of the
                            ' start connections.
                            CType(ifc2, Pat_Member).EndIFCMemConnect = New List(Of IFCMemConnect)(CType(AppGlobals.ViewModel.TowerIFCMembers(im), Pat_Member).StartIFCMemConnect)
                            ' A snapshot is iterated so that entries can be removed. The removal
                            ' drops links that point back to ifc2 itself.
                            For Each ifcConnect In New List(Of IFCMemConnect)(CType(ifc2, Pat_Member).EndIFCMemConnect)
                                If ifcConnect.MemberNum = ifc2.MemberNum And ifcConnect.PanelID = ifc2.PanelID Then
                                    CType(ifc2, Pat_Member).EndIFCMemConnect.Remove(ifcConnect)
                                End If
                            Next
                            ifc2.EndX = AppGlobals.ViewModel.TowerIFCMembers(im).StartX
                            ifc2.EndY = AppGlobals.ViewModel.TowerIFCMembers(im).StartY
                            ifc2.EndZ = AppGlobals.ViewModel.TowerIFCMembers(im).StartZ
                            ' The node is cloned so that the two members do not share one PG node
                            ' object.
                            ifc2.PG_EndNode = AppGlobals.ViewModel.TowerIFCMembers(im).PG_StartNode.Clone()
                            ' This member's nodes are appended in reverse, which keeps ifc2's node
                            ' list ordered from its start toward the new end. Nodes already
                            ' present by Contains are skipped.
                            For Each pNode In CType(AppGlobals.ViewModel.TowerIFCMembers(im), Pat_Member).OrderNodesArray.Reverse()
                                If Not CType(ifc2, Pat_Member).OrderNodesArray.Contains(pNode) Then
                                    ReDim Preserve CType(ifc2, Pat_Member).OrderNodesArray(CType(ifc2, Pat_Member).OrderNodesArray.Length)
                                    CType(ifc2, Pat_Member).OrderNodesArray(CType(ifc2, Pat_Member).OrderNodesArray.Length - 1) = pNode
                                End If
                            Next
                            ' This member's end moves to ifc2's start, so it takes ifc2's start
                            ' connections.
                            CType(AppGlobals.ViewModel.TowerIFCMembers(im), Pat_Member).EndIFCMemConnect = New List(Of IFCMemConnect)(CType(ifc2, Pat_Member).StartIFCMemConnect)
                            AppGlobals.ViewModel.TowerIFCMembers(im).EndX = ifc2.StartX
                            AppGlobals.ViewModel.TowerIFCMembers(im).EndY = ifc2.StartY
                            AppGlobals.ViewModel.TowerIFCMembers(im).EndZ = ifc2.StartZ
                            ' Both members are re-synced after their endpoints are rewritten, so
                            ' any values derived from the endpoints match the new extent.
                            ifc2.SyncMemberFromEndpoints()
                            AppGlobals.ViewModel.TowerIFCMembers(im).SyncMemberFromEndpoints()
                        ElseIf CType(ifc2, Pat_Member).StartNode.IsEqual(CType(AppGlobals.ViewModel.TowerIFCMembers(im), Pat_Member).StartNode, 0.00002D) Then
                            AppGlobals.ViewModel.TowerIFCMembers(im).SetLogicalGeometryOwner(ifc2)
                            ' ifc2's new start is this member's end, so it takes a copy of the end
                            ' connections, with self-references removed below.
                            CType(ifc2, Pat_Member).StartIFCMemConnect = New List(Of IFCMemConnect)(CType(AppGlobals.ViewModel.TowerIFCMembers(im), Pat_Member).EndIFCMemConnect)
                            For Each ifcConnect In New List(Of IFCMemConnect)(CType(ifc2, Pat_Member).StartIFCMemConnect)
                                If ifcConnect.MemberNum = ifc2.MemberNum And ifcConnect.PanelID = ifc2.PanelID Then
                                    CType(ifc2, Pat_Member).StartIFCMemConnect.Remove(ifcConnect)
                                End If
                            Next
                            ifc2.StartX = AppGlobals.ViewModel.TowerIFCMembers(im).EndX
                            ifc2.StartY = AppGlobals.ViewModel.TowerIFCMembers(im).EndY
                            ifc2.StartZ = AppGlobals.ViewModel.TowerIFCMembers(im).EndZ
                            ifc2.PG_StartNode = AppGlobals.ViewModel.TowerIFCMembers(im).PG_EndNode.Clone()
                            ' ifc2's nodes are reversed, the new nodes are appended, and the list
                            ' is reversed back. The effect is to prepend this member's nodes so
                            ' that the list still runs from the new start.
                            Dim newOrderedNodes As Pat_Node() = CType(ifc2, Pat_Member).OrderNodesArray.Reverse().ToArray()
                            For Each pNode In CType(AppGlobals.ViewModel.TowerIFCMembers(im), Pat_Member).OrderNodesArray
                                If Not newOrderedNodes.Contains(pNode) Then
                                    ReDim Preserve newOrderedNodes(newOrderedNodes.Length)
                                    newOrderedNodes(newOrderedNodes.Length - 1) = pNode
                                End If
                            Next
                            CType(ifc2, Pat_Member).OrderNodesArray = newOrderedNodes.Reverse().ToArray()
                            ' This member's start moves to ifc2's end, so it takes ifc2's end
                            ' connections.
                            CType(AppGlobals.ViewModel.TowerIFCMembers(im), Pat_Member).StartIFCMemConnect = New List(Of IFCMemConnect)(CType(ifc2, Pat_Member).EndIFCMemConnect)
                            AppGlobals.ViewModel.TowerIFCMembers(im).StartX = ifc2.EndX
                            AppGlobals.ViewModel.TowerIFCMembers(im).StartY = ifc2.EndY
                            AppGlobals.ViewModel.TowerIFCMembers(im).StartZ = ifc2.EndZ
                            ifc2.SyncMemberFromEndpoints()
                            AppGlobals.ViewModel.TowerIFCMembers(im).SyncMemberFromEndpoints()
                        End If
                    End If
                End If
                ifcMem = Nothing
            Next

        Catch ex As Exception

            ' The log uses im to name the member being processed when the exception occurred.
            AppGlobals.LoggerFor(MergeMemberLayer2Tag).Error(ex, String.Format("Error occured for IFC Panel {0} Member {1} while {2} error message {3}", AppGlobals.ViewModel.TowerIFCMembers(im).PanelID, AppGlobals.ViewModel.TowerIFCMembers(im).MemberNum, "merging colinear members", ex.Message))

            ' Without a callback, the error is shown to the user here.
            If progressCallBack Is Nothing Then
                MsgBox(ex.Message, MsgBoxStyle.Critical, ProductName)
            End If

            ' With a callback, the exception is always rethrown and no message box is shown.
            ' Without a callback, it is rethrown only when suppressCriticalMsg is set, after the
            ' message box.
            If suppressCriticalMsg OrElse progressCallBack IsNot Nothing Then
                Throw
            End If
        End Try

    End Sub

End Class
End Namespace
