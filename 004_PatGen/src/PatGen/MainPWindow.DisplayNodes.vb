' Builds pattern nodes from semicolon-separated node description lines and writes display settings
' out as text, inside the main window that holds the shared CADPanel and the StartN, EndN, StartN2
' and EndN2 fields. Each description line first goes through NormalizeFields, which copies it into
' eleven slots and gives it one canonical ghost flag. AddNodesFromString then looks up the end
' nodes named in the line, stores them in the shared fields and calls DisplayNodes, which reads
' those fields to place each new node and its optional face point. DisplayNodes sets
' DuplicateCheck on each node and face point it builds, so a failed position check can remove
' them, and it clears the flag on success. After each line, NodePrefix is raised past the count of
' names read and past the highest number parsed from them.
Imports System.Text
Imports System.Windows.Input
Imports App.Text
Imports AlreTor

Namespace PatGen
Partial Public Class MainPWindow
    Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' Appends a text dump of the display settings; a missing settings object produces one fixed
    ''' line instead of the detailed lines.
    ''' </summary>
    Private Sub WriteSettings(ByVal sb As StringBuilder, ByVal view As DisplaySettings)
        If view Is Nothing Then
            sb.AppendLine(StringTable.GetString582())
            Return
        End If

        sb.AppendLine(String.Format(StringTable.GetString575(), view.ModelColor, view.BGBLack, view.ShowAxes, view.ShowText, view.ShowViewCube))
        sb.AppendLine(String.Format(StringTable.GetString577(), view.NodeSize, view.NodeTextSize, view.MemberSize, view.MemberTextSize, view.FadeBacksideObjects, view.ShowMemberTopologyNotifications))
        sb.AppendLine(String.Format(StringTable.GetString583(), view.ToggleNodes, view.ToggleNodesText, view.ToggleSymmetryNodes, view.ToggleMembersText, view.ToggleGroupsText, view.ToggleSymmetryMembers, view.ToggleRedundants))

        If view.MemberVisibility IsNot Nothing Then
            ' Keys are sorted so the dump has the same order every time, whatever order the
            ' dictionary enumerates in.
            For Each memberName As String In view.MemberVisibility.Keys.OrderBy(Function(x) x)
                sb.AppendLine(memberName & StringTable.GetString579() & CStr(view.MemberVisibility(memberName)))
            Next
        End If

        If view.PanelViewChecks IsNot Nothing Then
            For Each check As PanelViewCheck In view.PanelViewChecks
                ' Panel view checks and toggle selections share one three-value format, so their
                ' lines can only be told apart by their content.
                sb.AppendLine(String.Format(StringTable.GetString584(), check.Header, check.Tag, check.IsChecked))
            Next
        End If

        If view.ToggleButtonSelections IsNot Nothing Then
            For Each toggleSelection As ToggleSelection In view.ToggleButtonSelections
                sb.AppendLine(String.Format(StringTable.GetString584(), toggleSelection.Name, toggleSelection.Content, toggleSelection.IsSelected))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the quick access menus first, then asks WPF to re-query CanExecute, so command
    ''' enablement reflects the rebuilt menus.
    ''' </summary>
    Private Sub HandleRefreshRequested(ByVal sender As Object, ByVal e As EventArgs)
        InitializeQuickAccessMenus()
        CommandManager.InvalidateRequerySuggested()
    End Sub

    ''' <summary>
    ''' After this, CADPanel is Nothing; AddNodesFromString and DisplayNodes dereference it, so a
    ''' panel must be assigned again before they run.
    ''' </summary>
    Private Sub ResetPanel()
        PanelType = StringTable.GetString4()
        PanelName = StringTable.GetString4()
        PanelShape = StringTable.GetString4()

        CADPanel = Nothing
        RefreshDrawing()

        Return
    End Sub

    ''' <summary>
    ''' A null input is treated like the replacement string before splitting on ';'. The result
    ''' always has eleven slots: extra fields are dropped and missing ones stay Nothing.
    ''' </summary>
    Friend Shared Function NormalizeFields(ByVal nodestring As String) As String
        Dim stringArray As String() = (If(nodestring, StringTable.GetString4())).Split(";"c)
        Dim normalized As String() = New String(10) {}
        ' Math.Min keeps Array.Copy within both arrays when the line has more or fewer than eleven
        ' fields.
        Array.Copy(stringArray, normalized, Math.Min(stringArray.Length, normalized.Length))
        ' The ghost slot becomes the canonical flag text only when the trimmed original field
        ' matches it without regard to case; anything else, including an absent field, becomes the
        ' replacement string. This is why callers can compare the flag ordinally.
        normalized(_GhostNodeFieldIndex) = If(stringArray.Length > _GhostNodeFieldIndex AndAlso String.Equals(stringArray(_GhostNodeFieldIndex).Trim(), StringTable.GetString585(), StringComparison.OrdinalIgnoreCase), StringTable.GetString585(), StringTable.GetString4())

        ' String.Join writes Nothing entries as empty text, so slots past the end of a short input
        ' come out as empty fields.
        Return String.Join(StringTable.GetString12(), normalized)
    End Function

    ''' <summary>
    ''' Returns the names from field 6 whose own ghost state, as parsed from the name, differs from
    ''' the line's ghost flag, prefixed with one of two texts that depend on that flag.
    ''' </summary>
    Friend Shared Function BuildNodeList(ByVal nodestring As String) As String
        Dim normalizedNodeString As String = NormalizeFields(nodestring)
        Dim stringArray As String() = normalizedNodeString.Split(";"c)
        Dim panelTypeText As String = stringArray(0)
        Dim ghostFlag As String = stringArray(_GhostNodeFieldIndex)
        Dim isGhostNodeString As Boolean = String.Equals(ghostFlag, StringTable.GetString585(), StringComparison.Ordinal)
        Dim referenceNodes As New List(Of String)()

        ' Extract reference nodes from the original node names to preserve names
        For Each nodeName As String In stringArray(6).Split(","c).Select(Function(x) x.Trim()).Where(Function(x) String.IsNullOrWhiteSpace(x) = False)
            Dim prefix As String = StringTable.GetString4()
            Dim number As Integer
            Dim tempGhost As Boolean
            ' Names that do not parse as ordinary names are skipped, and so are names whose ghost
            ' state matches the line's flag.
            If Pat_Node.TryParseOrdinaryName(nodeName, number, prefix, tempGhost) AndAlso tempGhost <> isGhostNodeString Then
                referenceNodes.Add(nodeName)
            End If
        Next

        ' No cross-state names yields the replacement string rather than a bare prefix.
        If referenceNodes.Count = 0 Then
            Return StringTable.GetString4()
        ElseIf isGhostNodeString Then
            Return StringTable.GetString586() & String.Join(StringTable.GetString95(), referenceNodes)
        End If

        Return StringTable.GetString587() & String.Join(StringTable.GetString95(), referenceNodes)
    End Function

    ''' <summary>
    ''' Field layout used here: 0 type, 1 and 2 start and end node names, 3 ratios, 4 face mode, 5
    ''' symmetry, 6 node names, 7 and 8 second start and end for the cross type, 9 second start for
    ''' reference types. StartN, EndN, StartN2 and EndN2 must be assigned before each DisplayNodes
    ''' call, because DisplayNodes reads them rather than taking them as parameters.
    ''' </summary>
    Public Sub AddNodesFromString(ByVal textline As String)
        Dim stringArray As String() = NormalizeFields(textline).Split(";"c)
        Dim panelTypeText As String = stringArray(0)
        Dim nodeList As String = stringArray(6)
        Dim ghostFlag As String = stringArray(_GhostNodeFieldIndex)
        Dim isGhostNodeString As Boolean = String.Equals(ghostFlag, StringTable.GetString585(), StringComparison.Ordinal)
        ' When a body slope node is configured, an extra pass runs first. It looks nodes up with
        ' the third FindNode argument True and calls DisplayNodes with AddUnmodifiedNodes True.
        If Not DefVal.BodySlopeNode = StringTable.GetString4() Then
            StartN = CADPanel.FindNode(stringArray(1), Nothing, True)
            EndN = CADPanel.FindNode(stringArray(2), Nothing, True)
            If stringArray(0) = StringTable.GetString588() Then
                StartN2 = CADPanel.FindNode(stringArray(7), Nothing, True)
                EndN2 = CADPanel.FindNode(stringArray(8), Nothing, True)
            ElseIf stringArray(0).Contains(StringTable.GetString589()) Then
                StartN2 = CADPanel.FindNode(stringArray(9), Nothing, True)
            End If
            ' Passes IsOpening True, so SetNodeSurface is skipped, and CheckErrors False, so no
            ' position checks run.
            DisplayNodes(stringArray(0), nodeList, Split(stringArray(3), StringTable.GetString16()), stringArray(4), stringArray(5), False, True, True, isGhostNodeString)
        End If
        ' Second pass: the lookups are repeated with the third argument False, because the first
        ' pass may have left the shared fields pointing at other nodes.
        StartN = CADPanel.FindNode(stringArray(1), Nothing, False)
        EndN = CADPanel.FindNode(stringArray(2), Nothing, False)
        If stringArray(0) = StringTable.GetString588() Then
            StartN2 = CADPanel.FindNode(stringArray(7), Nothing, False)
            EndN2 = CADPanel.FindNode(stringArray(8), Nothing, False)
        ElseIf stringArray(0).Contains(StringTable.GetString589()) Then
            StartN2 = CADPanel.FindNode(stringArray(9), Nothing, False)
        End If
        DisplayNodes(stringArray(0), nodeList, Split(stringArray(3), StringTable.GetString16()), stringArray(4), stringArray(5), False, True, False, isGhostNodeString)
        ' InStr returns 0 when the text is absent, and comparing with Nothing compares with 0.
        ' Example: NodePrefix 5 and three names gives 8.
        If InStr(nodeList, StringTable.GetString590()) = Nothing Then NodePrefix += 1 + UBound(Split(nodeList, StringTable.GetString16()))
        If InStr(nodeList, StringTable.GetString590()) = Nothing Then
            For Each nodename In Split(nodeList, StringTable.GetString16())
                Dim prefix As String = StringTable.GetString4()
                Dim number As Integer
                Dim tempGhost As Boolean
                ' If a parsed name numbers at or above the prefix, the prefix jumps to one past
                ' it. Example: at 8, a name numbered 12 sets it to 13, and a later name numbered 9
                ' leaves it at 13.
                If Pat_Node.TryParseOrdinaryName(nodename, number, prefix, tempGhost) AndAlso NodePrefix <= number Then
                    NodePrefix = number + 1
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Creates one node per ratio, plus a face point when face mode is on. Along a line type,
    ''' positions come from cumulative ratios; cross and reference types use Pat_Math. The function
    ''' returns False after removing flagged nodes when CheckErrors finds a clash, and True
    ''' otherwise.
    ''' </summary>
    Public Function DisplayNodes(NType As String, ByVal NodeNames As String, ratioArray As String(), NFace As String, NSymm As String, Optional ByVal CheckErrors As Boolean = False, Optional ByVal IsOpening As Boolean = False, Optional ByVal AddUnmodifiedNodes As Boolean = False, Optional ByVal _isGhost As Boolean = False) As Boolean
        Dim cyclic As Boolean = True
        Dim bypass As Boolean = False
        Dim ptimesN As Pat_Node = StartN
        Dim ptimesN2 As Pat_Node = EndN
        Dim p1pmesN As Pat_Node = StartN2
        Dim p1pmesN2 As Pat_Node = EndN2
        Dim startRatios As New List(Of String)
        Dim endRatios As New List(Of String)
        Dim currentRatio As Decimal = 0

        ' Compute the upper bound for the loops
        Dim ratioArrayUpper = UBound(ratioArray) - 1
        ' The last ratio entry never becomes a node. Example: four ratios give upper bound 2, so
        ' three nodes are made. For types other than the line type, the bound is clamped to 0, so
        ' one node is still built from a one-entry array.
        If (ratioArrayUpper < 0) And (NType <> StringTable.GetString591()) Then
            ratioArrayUpper = 0
        End If

        Dim SplitNames() = Split(NodeNames, StringTable.GetString16())
        ' Index of the configured body slope node among the names, or -1 when it is not there.
        Dim mySplitIndex = Array.IndexOf(SplitNames, DefVal.BodySlopeNode)
        Dim SpecialNHC = DefVal.BodySlopeNode, SpecialNFS = DefVal.BodySlopeFaceNode
        Dim bodySlopeDoubleRatioProcessing As Boolean
        ' In face mode, the first half of the names are nodes and the second half their face
        ' points. Example: six names with the slope node at index 4 give half 3 and position 1, so
        ' SpecialNHC is names(1) and SpecialNFS is names(4).
        If NFace = StringTable.GetString114() Then
            If mySplitIndex >= 0 Then
                Dim array_len = SplitNames.Length \ 2
                Dim array_pos = mySplitIndex Mod array_len
                SpecialNHC = SplitNames(array_pos)
                SpecialNFS = SplitNames(array_pos + array_len)
            End If
        End If

        ' Split-ratio handling applies only to the line type, only outside the unmodified pass,
        ' and only when the slope node is among the names. AdjustSlopeChangeRatios fills separate
        ' ratio lists for the two segments.
        bodySlopeDoubleRatioProcessing = Not AddUnmodifiedNodes AndAlso mySplitIndex >= 0 AndAlso NType = StringTable.GetString591()
        If bodySlopeDoubleRatioProcessing Then
            CADPanel.AdjustSlopeChangeRatios(ratioArrayUpper, NodeNames, ratioArray, startRatios, endRatios, SpecialNHC)
        End If

        ' Loop through all input ratios
        ' Adjust search to two path search when SpecialNHC is set
        cyclic = True

        For i = 0 To ratioArrayUpper ' loop for each nodes
            Dim NodeName As String = Split(NodeNames, StringTable.GetString16())(i)
            ' bypass stops the plain ratioArray accumulation below. Before the special node,
            ' positions run from StartN to it using startRatios; after it, they run from it to
            ' EndN using endRatios.
            If bodySlopeDoubleRatioProcessing Then
                bypass = True
                If Not NodeName = SpecialNHC Then
                    If cyclic Then
                        ptimesN = StartN
                        ptimesN2 = CADPanel.FindNode(SpecialNHC, Nothing, False)
                        currentRatio += CDbl(startRatios(i))
                    Else
                        ptimesN = CADPanel.FindNode(SpecialNHC, Nothing, False)
                        ptimesN2 = EndN
                        ' For the first node after the special one to read endRatios(0),
                        ' startRatios.Count must equal the special node's index plus one.
                        currentRatio += CDbl(endRatios(i - startRatios.Count))
                    End If
                Else
                    ' The special node itself is not created in this mode. The ratio restarts at 0
                    ' so the second segment measures from the special node.
                    cyclic = False
                    currentRatio = 0
                    Continue For
                End If
            End If

            ' DuplicateCheck marks this node as created by the current call; the Node_Error
            ' cleanup removes flagged nodes.
            Dim newNode As New Pat_Node With {.Name = NodeName, .NID = Pat_Node.GetPatGenNodeId(.Name)}
            newNode.IsGhost = _isGhost
            newNode.FrameWorkNode = False
            newNode.DuplicateCheck = True 'Added for preventing duplication

            If NType = StringTable.GetString591() Then
                If Not bypass Then
                    currentRatio += CDbl(ratioArray(i))
                End If
                ' Linear interpolation with the cumulative ratio. Example: start (0,0,0), end
                ' (4,0,0), ratios 0.25 and 0.25 give x = 1 and then x = 2.
                newNode.x = ptimesN.x + (currentRatio * (ptimesN2.x - ptimesN.x))
                newNode.y = ptimesN.y + (currentRatio * (ptimesN2.y - ptimesN.y))
                newNode.z = ptimesN.z + (currentRatio * (ptimesN2.z - ptimesN.z))
                newNode.Ratio = currentRatio

            ElseIf NType = StringTable.GetString588() Then
                Pat_Math.ComputeCrossPoint(newNode, ptimesN, ptimesN2, p1pmesN, p1pmesN2, StringTable.GetString4())
            ElseIf InStr(NType, StringTable.GetString589()) Then
                Pat_Math.ComputeRefPoint(newNode, ptimesN, ptimesN2, p1pmesN, NType)
            End If

            With CADPanel
                ' Positions are compared after rounding to three decimals. Any existing node at
                ' the same place aborts the call before newNode is added.
                If CheckErrors Then
                    For NN = 0 To .AllNodes.Count - 1
                        If Math.Round(newNode.x, 3) = Math.Round(.AllNodes(NN).x, 3) And Math.Round(newNode.y, 3) = Math.Round(.AllNodes(NN).y, 3) And Math.Round(newNode.z, 3) = Math.Round(.AllNodes(NN).z, 3) Then
                            MsgBox(StringTable.GetString592() & .AllNodes(NN).Name, , StringTable.GetString134())
                            GoTo Node_Error
                        End If
                    Next
                    ' For these symmetry values, a node on the mirror plane (x rounding to 0) is
                    ' rejected, and so is a node whose x-mirror lands on an existing node. The
                    ' blocks that follow do the same for y and for both axes.
                    If NSymm = StringTable.GetString195() Or NSymm = StringTable.GetString316() Then
                        If Math.Round(newNode.x, 3) = 0 Then
                            MsgBox(StringTable.GetString593(), , StringTable.GetString134())
                            GoTo Node_Error
                        End If
                        For NN = 0 To .AllNodes.Count - 1
                            If Math.Round(-newNode.x, 3) = Math.Round(.AllNodes(NN).x, 3) And Math.Round(newNode.y, 3) = Math.Round(.AllNodes(NN).y, 3) And Math.Round(newNode.z, 3) = Math.Round(.AllNodes(NN).z, 3) Then
                                MsgBox(StringTable.GetString594() & .AllNodes(NN).Name, , StringTable.GetString134())
                                GoTo Node_Error
                            End If
                        Next
                    End If
                    If NSymm = StringTable.GetString195() Or NSymm = StringTable.GetString317() Then
                        If Math.Round(newNode.y, 3) = 0 Then
                            MsgBox(StringTable.GetString595(), , StringTable.GetString134())
                            GoTo Node_Error
                        End If
                        For NN = 0 To .AllNodes.Count - 1
                            If Math.Round(newNode.x, 3) = Math.Round(.AllNodes(NN).x, 3) And Math.Round(-newNode.y, 3) = Math.Round(.AllNodes(NN).y, 3) And Math.Round(newNode.z, 3) = Math.Round(.AllNodes(NN).z, 3) Then
                                MsgBox(StringTable.GetString596() & .AllNodes(NN).Name, , StringTable.GetString134())
                                GoTo Node_Error
                            End If
                        Next
                    End If
                    If NSymm = StringTable.GetString195() Then
                        If Math.Round(newNode.x, 3) = 0 And Math.Round(newNode.y, 3) = 0 Then
                            MsgBox(StringTable.GetString597(), , StringTable.GetString134())
                            GoTo Node_Error
                        End If
                        For NN = 0 To .AllNodes.Count - 1
                            If Math.Round(-newNode.x, 3) = Math.Round(.AllNodes(NN).x, 3) And Math.Round(-newNode.y, 3) = Math.Round(.AllNodes(NN).y, 3) And Math.Round(newNode.z, 3) = Math.Round(.AllNodes(NN).z, 3) Then
                                MsgBox(StringTable.GetString598() & .AllNodes(NN).Name, , StringTable.GetString134())
                                GoTo Node_Error
                            End If
                        Next
                    End If
                End If

                If NFace = StringTable.GetString114() Then
                    ' The face point name sits half the name count past this node's index.
                    ' Example: six names, i = 1, gives index 4.
                    newNode.FacePoint = Split(NodeNames, StringTable.GetString16())(((UBound(Split(NodeNames, StringTable.GetString16())) + 1) / 2) + i)
                ElseIf NFace = StringTable.GetString196() Then
                    newNode.FacePoint = newNode.Name
                End If
                newNode.Direction = .GetDirection(newNode, Nothing)
                newNode.Symmetry = NSymm
                ' For this symmetry value, the node's symmetry is chosen from its computed
                ' direction.
                If NSymm = StringTable.GetString319() Then newNode.Symmetry = If(newNode.Direction = StringTable.GetString434(), StringTable.GetString317(), StringTable.GetString316())

                ' Surface assignment is skipped while opening.
                If Not IsOpening Then CADPanel.SetNodeSurface(newNode, False)

                ' In the unmodified pass the node is not added to BasicNodes; only its symmetry
                ' nodes are created, with the third argument True.
                If AddUnmodifiedNodes Then
                    ' When opening, the node is already added
                    .CreateSymmetryNodes(newNode, False, True)
                    ' For the body slope node, an adjusted clone is added as a regular node next
                    ' to the unmodified one.
                    If mySplitIndex >= 0 AndAlso newNode.Name = SpecialNHC Then
                        Dim altSpecialNode = newNode.Clone
                        .AdjustBodySlopeNode(altSpecialNode)
                        .BasicNodes.Add(altSpecialNode)
                        .CreateSymmetryNodes(altSpecialNode, False, False)
                    End If
                Else
                    .BasicNodes.Add(newNode)
                    .CreateSymmetryNodes(newNode, False, False)
                End If
            End With

            If NFace = StringTable.GetString114() Then
                Dim newFacePoint As New Pat_Node With {.Name = newNode.FacePoint}
                newFacePoint.NID = Pat_Node.GetPatGenNodeId(newFacePoint.Name)
                newFacePoint.IsGhost = _isGhost
                newFacePoint.FrameWorkNode = False
                newFacePoint.DuplicateCheck = True

                With CADPanel

                    ' Face points are found by name from the segment ends. In body slope mode,
                    ' those ends may be StartN, EndN or the special node.
                    Dim startFP As Pat_Node = .FindNode(ptimesN.FacePoint, Nothing, False)
                    Dim endFP As Pat_Node = .FindNode(ptimesN2.FacePoint, Nothing, False)
                    If NType = StringTable.GetString591() Then
                        newFacePoint.Ratio = newNode.Ratio
                        newFacePoint.x = startFP.x + (newFacePoint.Ratio * (endFP.x - startFP.x))
                        newFacePoint.y = startFP.y + (newFacePoint.Ratio * (endFP.y - startFP.y))
                        newFacePoint.z = startFP.z + (newFacePoint.Ratio * (endFP.z - startFP.z))

                    ElseIf NType = StringTable.GetString588() Then
                        ' The face point of a cross node is computed from the face points of all
                        ' four defining nodes, not from the nodes themselves.
                        Pat_Math.ComputeCrossPoint(newFacePoint, startFP, endFP, .FindNode(p1pmesN.FacePoint, Nothing, False), .FindNode(p1pmesN2.FacePoint, Nothing, False), StringTable.GetString4())
                    ElseIf InStr(NType, StringTable.GetString589()) Then
                        ' The swapped value is kept in a local copy, so later loop passes
                        ' still see the one passed in.
                        Dim faceNType As String = NType
                        If NType = StringTable.GetString599() Then
                            faceNType = StringTable.GetString600()
                        ElseIf NType = StringTable.GetString600() Then
                            faceNType = StringTable.GetString599()
                        End If
                        Pat_Math.ComputeRefPoint(newFacePoint, startFP, endFP, .FindNode(p1pmesN.FacePoint, Nothing, False), faceNType)

                    End If

                    If CheckErrors Then
                        For NN = 0 To .AllNodes.Count - 1
                            If Math.Round(newFacePoint.x, 3) = Math.Round(.AllNodes(NN).x, 3) And Math.Round(newFacePoint.y, 3) = Math.Round(.AllNodes(NN).y, 3) And Math.Round(newFacePoint.z, 3) = Math.Round(.AllNodes(NN).z, 3) Then
                                MsgBox(StringTable.GetString592() & .AllNodes(NN).Name, , StringTable.GetString134())
                                GoTo Node_Error
                            End If
                        Next
                        If NSymm = StringTable.GetString195() Or NSymm = StringTable.GetString316() Then
                            For NN = 0 To .AllNodes.Count - 1
                                If Math.Round(-newFacePoint.x, 3) = Math.Round(.AllNodes(NN).x, 3) And Math.Round(newFacePoint.y, 3) = Math.Round(.AllNodes(NN).y, 3) And Math.Round(newFacePoint.z, 3) = Math.Round(.AllNodes(NN).z, 3) Then
                                    MsgBox(StringTable.GetString594() & .AllNodes(NN).Name, , StringTable.GetString134())
                                    GoTo Node_Error
                                End If
                            Next
                        End If
                        If NSymm = StringTable.GetString195() Or NSymm = StringTable.GetString317() Then
                            For NN = 0 To .AllNodes.Count - 1
                                If Math.Round(newFacePoint.x, 3) = Math.Round(.AllNodes(NN).x, 3) And Math.Round(-newFacePoint.y, 3) = Math.Round(.AllNodes(NN).y, 3) And Math.Round(newFacePoint.z, 3) = Math.Round(.AllNodes(NN).z, 3) Then
                                    MsgBox(StringTable.GetString596() & .AllNodes(NN).Name, , StringTable.GetString134())
                                    GoTo Node_Error
                                End If
                            Next
                        End If
                        If NSymm = StringTable.GetString195() Then
                            For NN = 0 To .AllNodes.Count - 1
                                If Math.Round(-newFacePoint.x, 3) = Math.Round(.AllNodes(NN).x, 3) And Math.Round(-newFacePoint.y, 3) = Math.Round(.AllNodes(NN).y, 3) And Math.Round(newFacePoint.z, 3) = Math.Round(.AllNodes(NN).z, 3) Then
                                    MsgBox(StringTable.GetString598() & .AllNodes(NN).Name, , StringTable.GetString134())
                                    GoTo Node_Error
                                End If
                            Next
                        End If
                    End If

                    newFacePoint.FacePoint = newNode.Name
                    ' The face point's direction is always the opposite of its node's, and the two
                    ' names point at each other through FacePoint.
                    newFacePoint.Direction = If(newNode.Direction = StringTable.GetString434(), StringTable.GetString432(), StringTable.GetString434())
                    newFacePoint.Symmetry = NSymm
                    ' Working through both choices, the face point always ends up with the other
                    ' one of the two symmetry values its node received.
                    If NSymm = StringTable.GetString319() Then
                        newFacePoint.Symmetry = If(newFacePoint.Direction = StringTable.GetString432(), StringTable.GetString316(), StringTable.GetString317())
                    End If
                    If Not IsOpening Then CADPanel.SetNodeSurface(newFacePoint, False)

                    ' Mirrors the node handling above: the unmodified pass only creates symmetry
                    ' nodes, and a matching face point also gets an adjusted clone.
                    If AddUnmodifiedNodes Then
                        .CreateSymmetryNodes(newFacePoint, False, True)
                        If mySplitIndex >= 0 AndAlso newFacePoint.Name = SpecialNFS Then
                            Dim altSpecialNode = newFacePoint.Clone
                            .AdjustBodySlopeNode(altSpecialNode)
                            .BasicNodes.Add(altSpecialNode)
                            .CreateSymmetryNodes(altSpecialNode, False, False)
                        End If
                    Else
                        .BasicNodes.Add(newFacePoint)
                        .CreateSymmetryNodes(newFacePoint, False, False)
                    End If
                End With
            End If
        Next

        ' Reset duplicate check for all nodes as there are going to be nodes created with same names, replacing old ones
        For Each bNode As Pat_Node In CADPanel.BasicNodes
            ' On success all flags are cleared, including any left from earlier calls, so a later
            ' failure removes only nodes from that later call.
            bNode.DuplicateCheck = False
        Next
        For Each aNode As Pat_Node In CADPanel.AllNodes
            aNode.DuplicateCheck = False
        Next

        Return True

' Reached by GoTo from any failed check. Nodes and face points from earlier loop passes, and a
' node whose face point failed, still carry the flag and are removed here.
Node_Error:
        ' Removing all Nodes from list which has duplicateCheck as TRUE because it has failed error check
        For Each bNode As Pat_Node In New List(Of Pat_Node)(CADPanel.BasicNodes)
            ' Iterates over a copy because removing from a list while enumerating it directly
            ' throws.
            If bNode.DuplicateCheck = True Then CADPanel.BasicNodes.Remove(bNode)
        Next

        For Each aNode As Pat_Node In New List(Of Pat_Node)(CADPanel.AllNodes)
            If aNode.DuplicateCheck = True Then CADPanel.AllNodes.Remove(aNode)
        Next

        Return False
    End Function

End Class
End Namespace
