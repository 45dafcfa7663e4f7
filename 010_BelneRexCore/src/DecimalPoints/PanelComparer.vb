' Decides whether two panels have the same geometry and structure, so that saved mirror data for
' one can be reused for the other. ArePanelsEqual returns False early on a null panel, on a panel
' type other than the one string-table value, and on any difference in flags, pattern, girder
' widths, dimensions or body-slope settings. It then takes a translation from the first members'
' start nodes, and MembersMatch checks each member and sub-member pair, in list order, against
' that translation. Symmetry values limit which offsets are allowed, and every decimal comparison
' uses the tolerance 0.00002.
Namespace DecimalPoints
''' <summary>
''' Holds no state; both functions are Shared and depend only on their arguments.
''' </summary>
Friend NotInheritable Class PanelComparer

    ''' <summary>
    ''' Compares two panels for identity checks (used to reuse saved mirror data).
    ''' </summary>
    Public Shared Function ArePanelsEqual(ByVal panelA As BelneRex_Core.Panel, ByVal panelB As BelneRex_Core.Panel) As Boolean

        ''- No Panel
        If IsNothing(panelA) OrElse IsNothing(panelB) Then Return False

        ''- Check panel type
        If Not panelA.PanelType = Resources.StringTable.GetText319() Then Return False
        ' Both panels must have this one panel type, so panels of any other type never compare
        ' equal, even when they are otherwise identical.
        If Not panelB.PanelType = Resources.StringTable.GetText319() Then Return False

        ''- Exclude terminal leg combination
        If panelA.IsTerminalLegCombination <> panelB.IsTerminalLegCombination Then Return False

        ''- First Check
        If _
            Not panelA.PanelPattern = panelB.PanelPattern OrElse
            Not panelA.ExtnName = panelB.ExtnName OrElse
            Not panelA.LegCorner = panelB.LegCorner Then
            Return False
        End If

        ''- Common Check
        If _
            Not AlreTor.Pat_Math.EqualApprox(panelA.WidthOfGirderTran, panelB.WidthOfGirderTran, 0.00002D) OrElse
            Not AlreTor.Pat_Math.EqualApprox(panelA.WidthOfGirderLong, panelB.WidthOfGirderLong, 0.00002D) Then
            Return False
        End If

        ''- Dimensions Check
        If Not panelB.IsTerminalLegCombination Then
            If Not AlreTor.Pat_Math.EqualApprox(panelA.TopHeightZ, panelB.TopHeightZ, 0.00002D) OrElse
                Not AlreTor.Pat_Math.EqualApprox(panelA.BaseHeightZ, panelB.BaseHeightZ, 0.00002D) OrElse
                Not AlreTor.Pat_Math.EqualApprox(panelA.TopWidthX, panelB.TopWidthX, 0.00002D) OrElse
                Not AlreTor.Pat_Math.EqualApprox(panelA.BaseWidthX, panelB.BaseWidthX, 0.00002D) OrElse
                Not AlreTor.Pat_Math.EqualApprox(panelA.TopWidthY, panelB.TopWidthY, 0.00002D) OrElse
                Not AlreTor.Pat_Math.EqualApprox(panelA.BaseWidthY, panelB.BaseWidthY, 0.00002D) Then
                Return False
            End If

            ''- For Terminal Leg Panel
        Else
            ' Terminal leg combination panels are matched on PanelHeight alone; their top and base
            ' heights and widths are not compared.
            If _
                Not AlreTor.Pat_Math.EqualApprox(panelA.PanelHeight, panelB.PanelHeight, 0.00002D) Then
                Return False
            End If

        End If

        ''- Check common node
        If Not panelA.IsCommonNode = panelB.IsCommonNode Then Return False

        ''- Check Body Slope
        If Not panelA.IsBodySlopeAdded = panelB.IsBodySlopeAdded OrElse Not panelA.BodySlopeNode = panelB.BodySlopeNode Then Return False
        ' The slope widths and heights are compared even when IsBodySlopeAdded is False on both
        ' panels.
        If Not AlreTor.Pat_Math.EqualApprox(panelA.BodySlopeWidTran, panelB.BodySlopeWidTran, 0.00002D) OrElse Not AlreTor.Pat_Math.EqualApprox(panelA.BodySlopeHgtTran, panelB.BodySlopeHgtTran, 0.00002D) Then Return False
        If Not AlreTor.Pat_Math.EqualApprox(panelA.BodySlopeWidLong, panelB.BodySlopeWidLong, 0.00002D) OrElse Not AlreTor.Pat_Math.EqualApprox(panelA.BodySlopeHgtLong, panelB.BodySlopeHgtLong, 0.00002D) Then Return False

        ' Only panelA's count is tested for zero because the last test requires equal counts. An
        ' empty or missing member list on either side gives False.
        If panelA.Members Is Nothing OrElse panelB.Members Is Nothing OrElse panelA.Members.Count = 0 OrElse panelA.Members.Count <> panelB.Members.Count Then
            Return False
        End If

        ' The first members' start nodes fix the translation between the panels: every node of
        ' panelA, shifted by it, must land on the matching node of panelB.
        Dim nodeA As AlreTor.Pat_Node = panelA.Members(0).StartNode
        Dim nodeB As AlreTor.Pat_Node = panelB.Members(0).StartNode

        ' A missing start node on either first member gives False.
        If nodeA Is Nothing OrElse nodeB Is Nothing Then Return False

        ' Example: start nodes (0,0,0) in panelA and (5,0,0) in panelB give xDiff 5, so a panelA
        ' end node at (0,0,10) must match a panelB node at (5,0,10).
        Dim xDiff As Decimal = nodeB.x - nodeA.x
        Dim yDiff As Decimal = nodeB.y - nodeA.y
        Dim zDiff As Decimal = nodeB.z - nodeA.z

        ''- Go through each mem and compare
        For i = 0 To panelA.Members.Count - 1

            ' Members are paired by index, so the same members listed in a different order are
            ' treated as different panels.
            Dim memA As AlreTor.Pat_Member = panelA.Members(i)
            Dim memB As AlreTor.Pat_Member = panelB.Members(i)

            ''- First Check
            If Not memA.MClass = memB.MClass OrElse
               Not memA.MemDirection = memB.MemDirection OrElse
               Not memA.CreationType = memB.CreationType Then Return False

            ''- Group Check
            If Not memA.GroupName = memB.GroupName OrElse memA.GroupNum <> memB.GroupNum OrElse memA.Divisions <> memB.Divisions Then Return False

            ' The member is checked against the shared offset before its sub-members.
            If Not MembersMatch(memA, memB, xDiff, yDiff, zDiff) Then Return False

            ''- Check sub member and compare
            If memA.SubMembers Is Nothing OrElse
               memB.SubMembers Is Nothing OrElse
               memA.SubMembers.Count <> memB.SubMembers.Count Then Return False
            ' Sub-members are also paired by index and use the panel-level offset, not one of
            ' their own.
            For j = 0 To memA.SubMembers.Count - 1
                If Not MembersMatch(memA.SubMembers(j), memB.SubMembers(j), xDiff, yDiff, zDiff) Then Return False
            Next
        Next

        ' Reached only when every panel-level and member-level check has passed.
        Return True

    End Function

    ''' <summary>
    ''' Returns True when memberB equals memberA moved by the given offset. A missing member or end
    ''' node gives False. Symmetry must agree, and the three listed symmetry values also force a
    ''' zero offset on X, on Y or on both.
    ''' </summary>
    Private Shared Function MembersMatch(ByVal memberA As AlreTor.Pat_Member, ByVal memberB As AlreTor.Pat_Member, ByVal offsetX As Decimal, ByVal offsetY As Decimal, ByVal offsetZ As Decimal) As Boolean

        If IsNothing(memberA) OrElse IsNothing(memberB) OrElse
           IsNothing(memberA.StartNode) OrElse IsNothing(memberA.EndNode) OrElse
           IsNothing(memberB.StartNode) OrElse IsNothing(memberB.EndNode) Then Return False

        ''- Check symmetry
        If Not memberA.Symmetry = memberB.Symmetry Then Return False

        ' For these three symmetry values, the Symmetry of the start and end nodes must agree as
        ' well.
        If memberA.Symmetry = Resources.StringTable.GetText35() OrElse
            memberA.Symmetry = Resources.StringTable.GetText36() OrElse
            memberA.Symmetry = Resources.StringTable.GetText34() Then
            If Not memberA.StartNode.Symmetry = memberB.StartNode.Symmetry OrElse
                Not memberA.EndNode.Symmetry = memberB.EndNode.Symmetry Then Return False
        End If

        ''- Translation X is 0 in X Symmetry , Y also 0 in Y Symmetry
        If memberA.Symmetry = Resources.StringTable.GetText35() OrElse
           memberA.Symmetry = Resources.StringTable.GetText34() Then
            ' Members with these symmetry values match only when the panels are not shifted along
            ' X, within tolerance.
            If Not AlreTor.Pat_Math.EqualApprox(offsetX, 0D, 0.00002D) Then Return False
        End If

        If memberA.Symmetry = Resources.StringTable.GetText36() OrElse
           memberA.Symmetry = Resources.StringTable.GetText34() Then
            ' GetText34 appears in both tests, so a member with that value needs zero shift on
            ' both X and Y.
            If Not AlreTor.Pat_Math.EqualApprox(offsetY, 0D, 0.00002D) Then Return False
        End If

        ''- Done with symmetry related check, now compare the ones which are translated

        If Not AlreTor.Pat_Math.EqualApprox(CDec(memberA.Rxfac), CDec(memberB.Rxfac), 0.00002D) OrElse
           Not AlreTor.Pat_Math.EqualApprox(CDec(memberA.Ryfac), CDec(memberB.Ryfac), 0.00002D) OrElse
           Not AlreTor.Pat_Math.EqualApprox(CDec(memberA.Rminfac), CDec(memberB.Rminfac), 0.00002D) Then Return False

        ' The ghost flags of both end nodes must agree before positions are compared.
        If Not memberA.StartNode.IsGhost = memberB.StartNode.IsGhost OrElse
           Not memberA.EndNode.IsGhost = memberB.EndNode.IsGhost Then Return False

        ' Positions are checked last. Each panelB node must equal the panelA node plus the offset.
        ' No symmetry value restricts the Z offset.
        Return memberB.StartNode.IsEqual(memberA.StartNode.x + offsetX, memberA.StartNode.y + offsetY, memberA.StartNode.z + offsetZ, 0.00002D) AndAlso
               memberB.EndNode.IsEqual(memberA.EndNode.x + offsetX, memberA.EndNode.y + offsetY, memberA.EndNode.z + offsetZ, 0.00002D)

    End Function

End Class
End Namespace
