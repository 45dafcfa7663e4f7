' Filters the panel view to one surface and validates or performs the deletion of framing nodes.
' Selecting the section toggle shows only one surface's members, and clearing the last toggle
' unhides them all. The Nodes and Members data are semicolon-separated rows in NodesText and
' MembersText, and the delete path resolves the names in those rows to Pat_Node and Pat_Member
' objects of CADPanel. RunFramingNodesDeleteAction widens the selection to every node in the
' affected rows, then runs reference, view and chain checks. It collects the single interior
' Members row through each node and only then applies changes. Failures report through a ByRef
' message that is passed to NotifyMessage, and a failure after changes have started restores the
' backup PanelState.
Imports System.Windows
Imports HelixToolkit.Wpf.SharpDX
Imports AlreTor
Imports Fluent
Imports System.Windows.Controls
Imports App.Text
Imports Grouping

Namespace PatGen
Partial Public Class MainPWindow
    Inherits Fluent.RibbonWindow

#Region "Variables Declarations: Nodes Data, CAD Panel and Application Main Model View"

    'Sequential Number (FNum Field in Pat_Node)

    'Nodes and Members data in an array of strings

#End Region

#Region "Toggle Buttons for Drawing Sections Views"

    ''' <summary>
    ''' Runs only when handlers are not blocked and a view model exists. A non-null sender puts the
    ''' camera 200 units along -X, looking toward the origin with Z up. A null sender keeps the
    ''' current camera but still filters, redraws, zooms and records undo.
    ''' </summary>
    Private Sub TglBtnWInner_SelectionChanged(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Or ViewModel Is Nothing Then
        Else
            'Always Place the Camera in the inner surface looking to the outer surface
            If sender IsNot Nothing Then
                ViewModel.Camera.Position = New System.Windows.Media.Media3D.Point3D(-200, 0, 0)
                ViewModel.Camera.LookDirection = New System.Windows.Media.Media3D.Vector3D(200, 0, 0)
                ViewModel.Camera.UpDirection = New System.Windows.Media.Media3D.Vector3D(0, 0, 1)
            End If
            'Set Visibility of the members that are only in the selected surface
            If CADPanel IsNot Nothing Then
                ' A member is shown when its Surface contains the selected-surface text and its
                ' MemberNum lacks the first member suffix. Every other member is hidden, so
                ' earlier visibility is replaced rather than combined.
                For I = 0 To CADPanel.AllMembers.Count - 1
                    With CADPanel.AllMembers(I)
                        .Visible = InStr(.Surface, StringTable.GetString504()) <> 0 AndAlso InStr(.MemberNum, StringTable.GetMemberSuffix1()) = 0
                    End With
                Next
            End If
            'Draw the CAD Panel
            RefreshDrawing()
            ' Zoom comes after RefreshDrawing so the extents are taken from the newly filtered
            ' members.
            PCommands.ZoomExtents.Execute(Nothing, Me)
            'Record the Undo State
            RecordUndoState(StringTable.GetString505(), Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Unhides members only when the last toggle is cleared; while any list item is still selected,
    ''' that surface's filter stays in place.
    ''' </summary>
    Private Sub TglBtns_Unselected(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Then Return
        For Each i As System.Windows.Controls.ListBoxItem In ToggleButtonsList.Items
            If i.IsSelected Then Return
        Next
        PCommands.CmdUnhideMembers.Execute(Nothing, Me)
    End Sub

#End Region

#Region "Delete Nodes"

    ''' <summary>
    ''' Validates, before an addition, that the comma-separated node names sit on valid member
    ''' chains, using the non-drawing classification. Names that do not resolve are dropped, and a
    ''' null string is treated as the default text. On a failed check the backup is restored and the
    ''' message shown; an exception also restores the backup before it is rethrown.
    ''' </summary>
    Private Function ValidatePanelFrameConnectivityBeforeAddition(nodes As String, backup As PanelState) As Boolean
        Dim selectedNodes As HashSet(Of Integer) = ApplyMemberSelection((If(nodes, StringTable.GetDefaultText())).Split({","c}, StringSplitOptions.RemoveEmptyEntries))
        Dim visitedMembers As New HashSet(Of Integer)
        Dim originalNodesText As String = StringTable.GetDefaultText()

        Try
            'Check the member chains through the selected nodes and collect the interior members.
            If Not CollectNeighborhoodForFramingDeletion(selectedNodes, False, visitedMembers, originalNodesText, Nothing) Then
                RestoreUndoSnapshot(backup)
                NotifyMessage(originalNodesText, False)
                Return False
            End If

            ' No interior member through any selected node leaves nothing to apply, so the call
            ' succeeds without touching members.
            If visitedMembers.Count = 0 Then Return True

            'Apply the changes to the collected members.
            If Not TryApplyMembers(visitedMembers, originalNodesText, Nothing, Nothing) Then
                RestoreUndoSnapshot(backup)
                NotifyMessage(originalNodesText, False)
                Return False
            End If
            Return True
        Catch ex As Exception
            RestoreUndoSnapshot(backup)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Deletes in phases: resolve each node to its Nodes row, expand to every node listed in those
    ''' rows, run the checks, then apply. Example: if a row's column 6 reads "A,B" and only A is
    ''' selected, B is checked and removed as well, because the whole row is dropped.
    ''' </summary>
    Private Function RunFramingNodesDeleteAction(nodes As IEnumerable(Of Pat_Node), backup As PanelState) As Boolean
        Dim nodeRows As New HashSet(Of Integer)
        Dim neighborNodes As New HashSet(Of Integer)
        Dim neighborNodesNames As New List(Of String)
        Dim selectedNames As New List(Of String)
        Dim visitedMembers As New HashSet(Of Integer)
        Dim originalNodesText As String = StringTable.GetDefaultText()
        Dim changesStarted As Boolean = False

        Try
            Dim remainingNodesText As List(Of String)

            'Find the row of each selected node
            For Each node In nodes
                ' Null entries are skipped. A duplicate name is listed once and resolves to the
                ' same row, which the HashSet keeps once.
                If node IsNot Nothing Then
                    If Not selectedNames.Contains(node.Name) Then
                        selectedNames.Add(node.Name)
                    End If
                    ' A framework node aborts the whole delete before any row lookup.
                    If node.FrameWorkNode Then
                        NotifyMessage(String.Format(StringTable.GetString506(), node.Name), False)
                        Return False
                    End If
                    Dim nodeRow As Integer = FindNodeRow(node)
                    If nodeRow < 0 Then
                        NotifyMessage(String.Format(StringTable.GetString507(), node.Name), False)
                        Return False
                    End If
                    nodeRows.Add(nodeRow)
                End If
            Next

            'Collect the nodes listed in each selected row
            For Each nodeRow In nodeRows
                Dim nodeProperties = NodesText(nodeRow).Split(";"c)
                ' Column 6 holds the row's node names; a row with fewer than seven columns cannot
                ' be expanded, so the delete stops.
                If nodeProperties.Length <= 6 Then
                    NotifyMessage(StringTable.GetString508(), False)
                    Return False
                End If
                For Each rowNodeName In nodeProperties(6).Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim neighborName As String = rowNodeName.Trim()
                    Dim neighborNode = CADPanel.FindNode(neighborName, Nothing, False)
                    ' Every name in a selected row must resolve to a named panel node; otherwise
                    ' the row data and the model disagree and the delete stops.
                    If neighborNode Is Nothing OrElse String.IsNullOrWhiteSpace(neighborNode.Name) Then
                        NotifyMessage(String.Format(StringTable.GetString509(), neighborName), False)
                        Return False
                    End If
                    neighborNodes.Add(neighborNode.NID)
                    If Not neighborNodesNames.Contains(neighborName) Then
                        neighborNodesNames.Add(neighborName)
                    End If
                Next
            Next

            'Reject delete when other nodes still refer to the nodes
            If Not EnsureFramingNodesAreDeletable(neighborNodes, neighborNodesNames, originalNodesText) Then
                NotifyMessage(originalNodesText, False)
                Return False
            End If

            'Reject delete when the nodes define a view
            If Not EnsureFramingNodesAreNotInFramingViews(neighborNodes, neighborNodesNames, originalNodesText) Then
                NotifyMessage(originalNodesText, False)
                Return False
            End If

            'Check the member chains through the nodes and collect the interior members
            If Not CollectNeighborhoodForFramingDeletion(neighborNodes, True, visitedMembers, originalNodesText, selectedNames) Then
                NotifyMessage(originalNodesText, False)
                Return False
            End If

            ' Keeps the Nodes rows whose index is not selected, in their original order; with rows
            ' 0..4 and rows 1 and 3 selected, rows 0, 2 and 4 remain.
            remainingNodesText = NodesText.Where(Function(line, index) Not nodeRows.Contains(index)).ToList()
            ' Set just before applying, so a failure or exception from here on rolls back to the
            ' backup; an earlier exception is rethrown without a restore.
            changesStarted = True
            If Not TryApplyMembers(visitedMembers, originalNodesText, neighborNodes, remainingNodesText) Then
                RestoreUndoSnapshot(backup)
                NotifyMessage(originalNodesText, False)
                Return False
            End If
            Return True
        Catch ex As Exception
            If changesStarted Then
                RestoreUndoSnapshot(backup)
            End If
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Resolves the selected node names into their NIDs.
    ''' </summary>
    Private Function ApplyMemberSelection(selectedNames As IEnumerable(Of String)) As HashSet(Of Integer)
        ' Returns NIDs, so duplicate names collapse to one entry; a null list or no CADPanel gives
        ' an empty set.
        Dim selectedNodes As New HashSet(Of Integer)

        If selectedNames Is Nothing OrElse CADPanel Is Nothing Then Return selectedNodes

        For Each selectedName In selectedNames
            ' A null name becomes the default text before trimming. A node that is not found, or
            ' whose name is blank, is skipped.
            Dim node = CADPanel.FindNode((If(selectedName, StringTable.GetDefaultText())).Trim(), Nothing, False)
            If node IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(node.Name) Then
                selectedNodes.Add(node.NID)
            End If
        Next

        Return selectedNodes
    End Function

    ''' <summary>
    ''' Returns the row of the Nodes data that lists the node, or -1.
    ''' </summary>
    Private Function FindNodeRow(node As Pat_Node) As Integer
        ' Returns the first row whose column 6 names a node with the same NID, so matching is by
        ' model identity rather than by text; rows with fewer than seven columns are skipped.
        If node Is Nothing Then Return -1

        For I As Integer = 0 To NodesText.Count - 1
            Dim nodeProperties = NodesText(I).Split(";"c)
            If nodeProperties.Length > 6 Then
                For Each rowNodeName In nodeProperties(6).Split({","c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim rowNode = CADPanel.FindNode(rowNodeName.Trim(), Nothing, False)
                    If rowNode IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(rowNode.Name) AndAlso rowNode.NID = node.NID Then
                        Return I
                    End If
                Next
            End If
        Next

        Return -1
    End Function

    ''' <summary>
    ''' Ensures that no node row refers to the nodes selected for deletion.
    ''' </summary>
    Private Function EnsureFramingNodesAreDeletable(selectedNodes As HashSet(Of Integer),
                                                    selectedNames As List(Of String),
                                                    ByRef originalNodesText As String) As Boolean

        ' Columns 1, 2, 7, 8 and 9 of a Nodes row name other nodes the row depends on; any of them
        ' naming a node being deleted blocks the delete.
        Dim selectedDirectionColumns As Integer() = {1, 2, 7, 8, 9}

        ' Every row is scanned. The first hit writes a message with the selected names and that
        ' row's column 6, or a fallback text when the row has no column 6.
        For I As Integer = 0 To NodesText.Count - 1
            Dim nodeProperties = NodesText(I).Split(";"c)
            For Each columnIndex In selectedDirectionColumns
                If columnIndex >= nodeProperties.Length OrElse String.IsNullOrWhiteSpace(nodeProperties(columnIndex)) Then Continue For
                Dim dependentNode = CADPanel.FindNode(nodeProperties(columnIndex).Trim(), Nothing, False)
                If dependentNode Is Nothing OrElse String.IsNullOrWhiteSpace(dependentNode.Name) OrElse Not selectedNodes.Contains(dependentNode.NID) Then Continue For
                Dim directionNodes = If(nodeProperties.Length > 6,
                                        nodeProperties(6),
                                        StringTable.GetString510())
                originalNodesText = String.Format(StringTable.GetString511(), String.Join(StringTable.GetListSeparator(), selectedNames), directionNodes)
                Return False
            Next
        Next

        Return True
    End Function

    ''' <summary>
    ''' Only views flagged as framing-member views are checked. A view whose Point1, Point2 or
    ''' Point3 is a node being deleted blocks the delete, and the message names that view's SNum;
    ''' null points are ignored.
    ''' </summary>
    Private Function EnsureFramingNodesAreNotInFramingViews(selectedNodes As HashSet(Of Integer),
                                                            selectedNames As List(Of String),
                                                            ByRef originalNodesText As String) As Boolean

        For Each panelView In CADPanel.Views.Where(Function(v) v.FramingMember = FramingMemberEnum.Yes)
            Dim viewNodes() As Pat_Node = {panelView.Point1, panelView.Point2, panelView.Point3}
            If viewNodes.Any(Function(n) n IsNot Nothing AndAlso selectedNodes.Contains(n.NID)) Then
                originalNodesText = String.Format(StringTable.GetString512(), String.Join(StringTable.GetListSeparator(), selectedNames), panelView.SNum)
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Checks the member chains through each selected node and collects
    ''' the interior members that continue through it.
    ''' </summary>
    Private Function CollectNeighborhoodForFramingDeletion(selectedNodes As HashSet(Of Integer),
                                                           forDrawing As Boolean,
                                                           visitedMembers As HashSet(Of Integer),
                                                           ByRef originalNodesText As String,
                                                           Optional selectedNames As IEnumerable(Of String) = Nothing) As Boolean

        ' A null or empty selection has nothing to check and succeeds.
        If selectedNodes Is Nothing OrElse selectedNodes.Count = 0 Then Return True

        ' Iterates the panel's nodes rather than the NID set, so NIDs without a panel node are
        ' ignored.
        For Each start In CADPanel.AllNodes.Where(Function(n) selectedNodes.Contains(n.NID)).ToList()
            ' Keys are Members row indices, not member numbers; each value is the first member of
            ' the first chain in that row classified as interior.
            Dim interiorMembersAtNode As New Dictionary(Of Integer, Pat_Member)
            Dim outerEndpointMemberNumbers As New HashSet(Of Integer)

            'Classify each local chain incident on the selected node as either:
            '- interior to the current node; or
            '- an outer endpoint incident on the current node.
            For zIndex = 0 To MembersText.Count - 1
                ' Every chain of every Members row is classified against the node with a fixed
                ' tolerance; one row can give several chains, one per suffix and group.
                For Each chain In GetMemberChainsAtNode(zIndex)
                    If chain.Count = 0 Then Continue For

                    Dim classification = MemberChainClassifier.ClassifyChainNode(start, chain, forDrawing, 0.0016D)
                    If classification = PatGenMemberChainNodeClassification.Interior Then
                        If Not interiorMembersAtNode.ContainsKey(zIndex) Then
                            interiorMembersAtNode(zIndex) = chain.First()
                        End If
                    ElseIf forDrawing AndAlso classification = PatGenMemberChainNodeClassification.OuterEndpoint Then
                        outerEndpointMemberNumbers.Add(zIndex)
                    End If
                Next
            Next

            'Reject the deletion when an interior member belongs to a grouped chain.
            Dim multipleMemberNumbers = interiorMembersAtNode.Keys.
                Where(Function(z)
                          Return MembersText(z).Split(";"c).Length > 1 AndAlso
                                 String.Equals(MembersText(z).Split(";"c)(1).Trim(), StringTable.GetChainGroupTag(), StringComparison.OrdinalIgnoreCase)
                      End Function).ToList()
            If multipleMemberNumbers.Count > 0 Then
                originalNodesText = String.Format(StringTable.GetDeleteNodesChainGroupMessage(), FormatFramingSectionText(multipleMemberNumbers.First()))
                Return False
            End If

            'Reject the deletion when two or more members continue the chain through the node.
            If interiorMembersAtNode.Count > 1 Then
                Dim incidentMembersText As String = String.Join(StringTable.GetListSeparator(), interiorMembersAtNode.Keys.OrderBy(Function(z) z).Select(Function(z) FormatFramingSectionText(z)))
                originalNodesText = String.Format(StringTable.GetString513(), start.Name, incidentMembersText)
                Return False
            End If

            ' -1 when no row continues through the node.
            Dim interiorMemberNumber As Integer = If(interiorMembersAtNode.Count = 1,
                                                     interiorMembersAtNode.Keys.First(),
                                                     -1)

            If forDrawing Then
                ' A row that is both interior and an outer endpoint here is not counted; any other
                ' row ending at the node blocks the delete. Example: interior row 2 with outer
                ' endpoint rows {2, 7} is rejected, naming row 7's section.
                Dim firstOuterEndpointMemberNumber As Integer = outerEndpointMemberNumbers.FirstOrDefault(Function(zNum) zNum <> interiorMemberNumber)
                If outerEndpointMemberNumbers.Any(Function(zNum) zNum <> interiorMemberNumber) Then
                    originalNodesText = SummaryFormatter.FormatSummary(selectedNames,
                                                                       start.Name,
                                                                       FormatFramingSectionText(firstOuterEndpointMemberNumber))
                    Return False
                End If
            End If

            'The interior member must accept the symmetry of the node.
            If interiorMemberNumber >= 0 Then
                Dim interiorMember As Pat_Member = interiorMembersAtNode(interiorMemberNumber)
                If Not CheckNodeSymmetry(start, interiorMember.Symmetry) Then
                    originalNodesText = String.Format(StringTable.GetString514(), start.Name, ResolveNodeSymmetry(start), FormatFramingSectionText(interiorMemberNumber), interiorMember.Symmetry)
                    Return False
                End If
                visitedMembers.Add(interiorMemberNumber)
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Formats the conventional section names used by the panel user.
    ''' </summary>
    ''' <param name="zNum">Zero-based member index.</param>
    ''' <returns>Section name formatted for messages.</returns>
    Private Function FormatFramingSectionText(ByVal zNum As Integer) As String
        ' Example: row "12,13,14;..." gives "12". An index outside MembersText, or a row with no
        ' parseable numbers, gives the no-section text.
        If zNum < 0 OrElse zNum >= MembersText.Count Then Return StringTable.GetNoSectionText()

        Dim memberNumbers = GetMemberNumbersInOrder(MembersText(zNum))
        If memberNumbers.Count = 0 Then
            Return StringTable.GetNoSectionText()
        End If

        Return memberNumbers(0).ToString()
    End Function

    ''' <summary>
    ''' For each selected Members row in ascending order, traces the nodes of its first group, and
    ''' for symmetric rows also its second group. It checks the symmetry of the intermediate nodes
    ''' and that the two groups face each other node by node. It stops on the first failing row and
    ''' sets the message.
    ''' </summary>
    Private Function EnsureFramingNodesDoNotHaveRadialSupports(selectedMembers As HashSet(Of Integer),
                                                               analyzedNodes As Dictionary(Of Integer, Integer),
                                                               ByRef originalNodesText As String,
                                                               Optional visitedMembers As HashSet(Of Integer) = Nothing) As Boolean

        For Each zNum In selectedMembers.OrderBy(Function(z) z)
            Dim zProperties = MembersText(zNum).Split(";"c)
            ' Rows with six or fewer columns are rejected here, which also guarantees column 5
            ' exists for the symmetry test below.
            If zProperties.Length <= 6 Then
                originalNodesText = String.Format(StringTable.GetString515(), FormatFramingSectionText(zNum))
                Return False
            End If

            Dim radialSupportNodes As Pat_Node()
            radialSupportNodes = GetMemberModelNodes(zNum, 0, visitedMembers)
            ' Fewer than two nodes means no chain was traced; GetMemberModelNodes returns an empty
            ' array for malformed rows or missing members.
            If radialSupportNodes Is Nothing OrElse radialSupportNodes.Length < 2 Then
                originalNodesText = String.Format(StringTable.GetString516(), FormatFramingSectionText(zNum))
                Return False
            End If

            If Not EnsureSymmetryAllowsNoRadialSupportNode(zNum, 0, radialSupportNodes, originalNodesText) Then Return False

            If String.Equals((zProperties(5)).Trim(), StringTable.GetSymmetryTag(), StringComparison.OrdinalIgnoreCase) Then
                Dim radialSupportNodes1 As Pat_Node() = GetMemberModelNodes(zNum, 1, visitedMembers)
                ' Both groups must trace the same number of nodes so they can be paired by index
                ' below.
                If radialSupportNodes1.Length <> radialSupportNodes.Length Then
                    originalNodesText = String.Format(StringTable.GetString517(), FormatFramingSectionText(zNum))
                    Return False
                End If
                If Not EnsureSymmetryAllowsNoRadialSupportNode(zNum, 1, radialSupportNodes1, originalNodesText) Then Return False
                For I = 0 To radialSupportNodes.Length - 1
                    If Not String.Equals(radialSupportNodes(I).FacePoint, radialSupportNodes1(I).Name, StringComparison.Ordinal) OrElse
                            Not String.Equals(radialSupportNodes1(I).FacePoint, radialSupportNodes(I).Name, StringComparison.Ordinal) Then
                        originalNodesText = String.Format(StringTable.GetString518(), FormatFramingSectionText(zNum))
                        Return False
                    End If
                Next
            End If

            ' Stores the traced node count minus one; four traced nodes store 3.
            analyzedNodes(zNum) = radialSupportNodes.Length - 1
        Next

        Return True

    End Function

    ''' <summary>
    ''' Column 4 gives the division count. Example: 3 divisions and numbers [10,11,12,20,21,22] give
    ''' group 1 as 20, 21, 22. A missing or non-positive count, a short slice, or a member not found
    ''' with the default suffix returns an empty array.
    ''' </summary>
    Private Function GetMemberModelNodes(ByVal zNum As Integer, zGroup As Integer, visitedMembers As HashSet(Of Integer)) As Pat_Node()
        Dim zProperties = MembersText(zNum).Split(";"c)
        Dim zDivisionsNumber As Integer
        If zProperties.Length <= 4 OrElse Not Integer.TryParse(zProperties(4), zDivisionsNumber) OrElse zDivisionsNumber < 1 Then
            Return New Pat_Node() {}
        End If

        Dim zNumbers = GetMemberNumbersInOrder(MembersText(zNum)).Skip(zGroup * zDivisionsNumber).Take(zDivisionsNumber).ToList()
        If zNumbers.Count <> zDivisionsNumber Then Return New Pat_Node() {}

        Dim zMembers = GetSectionsMembers(zNumbers, StringTable.GetDefaultText())
        If zMembers.Count <> zDivisionsNumber Then Return New Pat_Node() {}

        Return MemberChainClassifier.TraceChainNodes(zMembers, CADPanel.AllNodes, visitedMembers, 0.0016D)
    End Function

    ''' <summary>
    ''' Looser than GetMemberModelNodes: a bad division count, a group past the end, or no members
    ''' found returns True, and a short final slice is still used.
    ''' </summary>
    Private Function EnsureSymmetryAllowsNoRadialSupportNode(ByVal zNum As Integer, ByVal zGroup As Integer, zNodes() As Pat_Node, ByRef zOriginalNodesText As String) As Boolean

        Dim zProperties = MembersText(zNum).Split(";"c)
        Dim zDivisionsNumber As Integer
        If zProperties.Length <= 4 OrElse Not Integer.TryParse(zProperties(4), zDivisionsNumber) OrElse zDivisionsNumber < 1 Then
            Return True
        End If

        Dim zMemberNumbers = GetMemberNumbersInOrder(MembersText(zNum))
        Dim zIndex As Integer = zGroup * zDivisionsNumber
        If zIndex >= zMemberNumbers.Count Then Return True

        Dim ZMembers = GetSectionsMembers(zMemberNumbers.Skip(zIndex).Take(zDivisionsNumber), StringTable.GetDefaultText())
        If ZMembers.Count = 0 Then Return True

        Dim zAMember As Pat_Member = ZMembers.First()

        'Every intermediate node must accept the symmetry of the first member of the group.
        For xIndex = 1 To zNodes.Length - 2
            If Not CheckNodeSymmetry(zNodes(xIndex), zAMember.Symmetry) Then
                zOriginalNodesText = String.Format(StringTable.GetString514(), zNodes(xIndex).Name, ResolveNodeSymmetry(zNodes(xIndex)), FormatFramingSectionText(zNum), zAMember.Symmetry)
                Return False
            End If
        Next

        Return True
    End Function

#End Region

#Region "Chains of Members at a Node"

    ''' <summary>
    ''' Returns the chains of members of a row of the Members data.
    ''' </summary>
    Private Function GetMemberChainsAtNode(ByVal zIndex As Integer) As List(Of List(Of Pat_Member))
        ' The result depends only on the Members row, not on any node; the caller classifies each
        ' chain against a node afterwards.
        Dim chains As New List(Of List(Of Pat_Member))
        Dim zProperties As String()
        Dim memberNumbers As List(Of Integer)
        Dim memberSuffixes As String()
        Dim zDivisionsNumber, zGroups As Integer

        ' Out-of-range indices and rows with six or fewer columns give no chains, so the caller's
        ' loop simply skips them.
        If zIndex < 0 OrElse zIndex >= MembersText.Count Then Return chains

        zProperties = MembersText(zIndex).Split(";"c)
        If zProperties.Length <= 5 Then Return chains

        memberNumbers = GetMemberNumbersInOrder(MembersText(zIndex))
        ' Every number set is looked up once per suffix, starting with the default text, so one
        ' row yields a separate chain for each suffixed variant of its members.
        memberSuffixes = {StringTable.GetDefaultText(), StringTable.GetMemberSuffix1(), StringTable.GetMemberSuffix2(), StringTable.GetMemberSuffix3()}

        ' A row tagged as a chain group in column 1 yields one single-member chain for each member
        ' number and suffix that exists, ignoring the division count.
        If zProperties.Length > 1 AndAlso String.Equals(zProperties(1).Trim(), StringTable.GetChainGroupTag(), StringComparison.OrdinalIgnoreCase) Then
            For Each memberNumber In memberNumbers
                For Each memberSuffix In memberSuffixes
                    Dim chain As List(Of Pat_Member) = GetSectionsMembers(New Integer() {memberNumber}, memberSuffix)
                    If chain.Count = 1 Then
                        chains.Add(chain)
                    End If
                Next
            Next
            Return chains
        End If

        If zProperties.Length <= 4 OrElse Not Integer.TryParse(zProperties(4), zDivisionsNumber) OrElse zDivisionsNumber < 1 Then Return chains

        ' A symmetry tag in column 5 means the numbers hold two groups of zDivisionsNumber each.
        ' Example: 2 divisions, symmetric, numbers [1,2,3,4] give groups [1,2] and [3,4], each
        ' tried with four suffixes, for up to eight chains.
        zGroups = If(String.Equals(zProperties(5).Trim(), StringTable.GetSymmetryTag(), StringComparison.OrdinalIgnoreCase), 2, 1)
        If memberNumbers.Count < zDivisionsNumber * zGroups Then Return chains

        For zGroup = 0 To zGroups - 1
            Dim groupNumbers As List(Of Integer) = memberNumbers.Skip(zGroup * zDivisionsNumber).Take(zDivisionsNumber).ToList()
            For Each memberSuffix In memberSuffixes
                Dim chain As List(Of Pat_Member) = GetSectionsMembers(groupNumbers, memberSuffix)
                ' Only complete chains are kept; a group missing any member for that suffix is
                ' dropped.
                If chain.Count = zDivisionsNumber Then
                    chains.Add(chain)
                End If
            Next
        Next

        Return chains
    End Function

    ''' <summary>
    ''' Returns the members with the given numbers and suffix, or an empty list when any of them is missing.
    ''' </summary>
    Private Function GetSectionsMembers(memberNumbers As IEnumerable(Of Integer), memberSuffix As String) As List(Of Pat_Member)
        Dim numbers As List(Of Integer) = memberNumbers.ToList()

        ' The first pass matches MemberNum exactly, comparing the number followed by the suffix
        ' case-sensitively; the case-insensitive pass below runs only when this one misses a
        ' member.
        Dim members As List(Of Pat_Member) = numbers.Select(Function(n) CADPanel.AllMembers.FirstOrDefault(Function(m) m.MemberNum = CStr(n) & memberSuffix)).ToList()
        If members.Count = numbers.Count Then
            If members.All(Function(m) m IsNot Nothing) Then
                Return members
            End If
        End If

        Dim subMembers As List(Of Pat_Member) = numbers.Select(Function(n) CADPanel.AllMembers.FirstOrDefault(Function(m) String.Equals(m.MemberNum, CStr(n) & memberSuffix, StringComparison.OrdinalIgnoreCase))).ToList()
        If subMembers.Count = numbers.Count Then
            If subMembers.All(Function(m) m IsNot Nothing) Then
                Return subMembers
            End If
        End If

        ' Partial results are never returned. Callers detect a miss by comparing Count with the
        ' expected size.
        Return New List(Of Pat_Member)
    End Function

    ''' <summary>
    ''' Returns the member numbers of a row of the Members data, in order and without repetitions.
    ''' </summary>
    Private Function GetMemberNumbersInOrder(memberText As String) As List(Of Integer)
        Dim memberNumbers As New List(Of Integer)
        Dim zProperties, numberItems As String()
        Dim I, memberNumber As Integer

        If String.IsNullOrWhiteSpace(memberText) Then Return memberNumbers

        zProperties = memberText.Split(";"c)
        If zProperties.Length = 0 Then Return memberNumbers

        ' Column 0 holds comma-separated member numbers. Example: "5,3,5" gives [5,3], keeping
        ' first occurrences; items that TryParseMemberNum rejects are skipped.
        numberItems = zProperties(0).Split({","c}, StringSplitOptions.RemoveEmptyEntries)
        For I = 0 To numberItems.Length - 1
            If PanelNumbering.TryParseMemberNum(numberItems(I).Trim(), memberNumber) AndAlso Not memberNumbers.Contains(memberNumber) Then
                memberNumbers.Add(memberNumber)
            End If
        Next

        Return memberNumbers
    End Function

#End Region

End Class
End Namespace
