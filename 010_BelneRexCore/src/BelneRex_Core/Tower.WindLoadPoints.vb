' Writes a tower's wind-load points and name lists into ClosedXML worksheets, and provides the
' small geometry and lookup helpers this work needs. WriteWindLoadRows makes two passes over one
' panel's tip-loaded parts and over matching arms of neighbouring panels. The first pass writes
' cells through WriteWindCells and records which parts produced output. The second pass writes
' rows through WriteWindRows, guided by those flags. Node names are tracked in _seenNames and the
' _gridColsA/_gridColsB counters are shared across calls, so a node advances the counters only
' once per run. LoadUsedNames must seed _seenKeys and _nextRow for a sheet before WriteNameRow or
' WriteNamePair append to it.
Imports ClosedXML.Excel
Imports AlreTor
Imports Resources

Namespace BelneRex_Core
Partial Public Class Tower


    ''' <summary>
    ''' Checks four separator texts in a fixed order and keeps the first one found, so an earlier
    ''' entry wins when the text holds several. If none is present, the GetText0 text is used. head
    ''' receives everything before the first occurrence of the chosen separator.
    ''' </summary>
    Private Shared Sub SplitFirstToken(text As String, ByRef head As String, ByRef separator As String)
        ' InStr returns a 1-based position, or 0 when the text is absent. The If treats any
        ' nonzero position as True.
        If InStr(text, StringTable.GetText2) Then
            separator = StringTable.GetText2
        ElseIf InStr(text, StringTable.GetText11) Then
            separator = StringTable.GetText11
        ElseIf InStr(text, StringTable.GetText12) Then
            separator = StringTable.GetText12
        ElseIf InStr(text, StringTable.GetText13) Then
            separator = StringTable.GetText13
        Else
            separator = StringTable.GetText0
        End If
        ' Split always returns at least one element, so index 0 is always present.
        head = Split(text, separator)(0)
    End Sub
    ''' <summary>
    ''' Rotates (x, y) about the origin by angle, given in radians as Math.Cos and Math.Sin expect,
    ''' and returns the new x. The result is rounded to 3 decimals with Math.Round's default to-even
    ''' midpoint rule. Example: (1, 0) at π/2 gives about 6.1E-17, which rounds to 0.
    ''' </summary>
    Private Shared Function RotateXCoord(x As Double, y As Double, angle As Double) As Double
        Return Math.Round(x * Math.Cos(angle) - y * Math.Sin(angle), 3)
    End Function

    ''' <summary>
    ''' Companion of RotateXCoord that returns the rotated y, with the same rounding. Example: (1,
    ''' 0) at π/2 gives 1. Call both helpers with the same angle to get one consistent point.
    ''' </summary>
    Private Shared Function RotateYCoord(x As Double, y As Double, angle As Double) As Double
        Return Math.Round(x * Math.Sin(angle) + y * Math.Cos(angle), 3)
    End Function


    ''' <summary>
    ''' Returns the group name formula of the member that owns the sub-member numbered memberNum.
    ''' The search covers the member list of the panel part chosen by partName. An unrecognised
    ''' partName returns an empty string before the cache is touched. A number that is not found
    ''' also gives an empty string. slopeIndex and panelIndex must be valid indexes into _slopes and
    ''' its panels.
    ''' </summary>
    Private Function LookupGroupName(memberNum As String, slopeIndex As Integer, panelIndex As Integer, partName As String) As String
        Dim result As String
        Dim members As IList(Of Pat_Member) = Nothing
        Dim current As Panel = _slopes(slopeIndex).panels(panelIndex)
        ' Each case selects one part of the panel (the panel itself, an inner point, an arm or an
        ' inner-point arm) whose Members list is then searched.
        Select Case partName
            Case StringTable.GetText0
                members = current.Members
            Case StringTable.CachedText533
                members = current.LeftIP.Members
            Case StringTable.CachedText534
                members = current.RightIP.Members
            Case StringTable.CachedText535
                members = current.LeftArm.Members
            Case StringTable.CachedText536
                members = current.RightArm.Members
            Case StringTable.CachedText537
                members = current.BackArm.Members
            Case StringTable.CachedText538
                members = current.FrontArm.Members
            Case StringTable.CachedText539
                members = current.LeftIP_Arm.Members
            Case StringTable.CachedText540
                members = current.RightIP_Arm.Members
            Case StringTable.CachedText541
                members = current.BackIP_Arm.Members
            Case StringTable.CachedText542
                members = current.FrontIP_Arm.Members
            Case Else
                Return String.Empty
        End Select

        current = Nothing


        Dim groupNames As Dictionary(Of String, String) = Nothing
        ' The lookup map is cached in MemberCache2 under the selected members collection. It is
        ' built on the first request for that collection and then reused, so items added to the
        ' collection later are not reflected.
        If Not Me.MemberCache2.TryGetValue(members, groupNames) Then
            ' The ordinal comparer makes matching exact and case-sensitive.
            groupNames = New Dictionary(Of String, String)(StringComparer.Ordinal)

            For Each member In members
                For Each subNum As String In member.SubMembers.Select(Function(c) c.MemberNum)
                    ' A Nothing member number is stored as an empty string, because a dictionary
                    ' key cannot be Nothing.
                    subNum = If(subNum, String.Empty)
                    ' When several members list the same sub-member number, the first member in
                    ' list order keeps the entry and later ones are ignored.
                    If Not groupNames.ContainsKey(subNum) Then
                        groupNames.Add(subNum, member.GroupNameFormula)
                    End If
                Next
            Next

            Me.MemberCache2.Add(members, groupNames)
        End If


        Dim groupName As String = Nothing
        ' memberNum gets the same Nothing-to-empty treatment, so a Nothing argument matches
        ' sub-members that have no number.
        If groupNames.TryGetValue(If(memberNum, String.Empty), groupName) Then
            result = groupName
        Else
            result = String.Empty
        End If
        Return result
    End Function

    ''' <summary>
    ''' Projects the arm's basic nodes onto the XZ plane, or onto the YZ plane when useY is set, and
    ''' returns the area that Pat_Math.CalculateQuadArea computes from the resulting points. Points
    ''' are added in a fixed order because that order defines the outline handed on.
    ''' </summary>
    Private Shared Function CalculateArmArea(arm As Pat_Arm, Optional useY As Boolean = False) As Decimal
        Dim source As Pat_Arm = arm

        ' The first two points are node 1 and then node 0.
        Dim points As New List(Of Windows.Point) From {
            If(Not useY,
               New Windows.Point(Convert.ToDouble(source.BasicNodes(1).X), Convert.ToDouble(source.BasicNodes(1).Z)),
               New Windows.Point(Convert.ToDouble(source.BasicNodes(1).Y), Convert.ToDouble(source.BasicNodes(1).Z))),
            If(Not useY,
               New Windows.Point(Convert.ToDouble(source.BasicNodes(0).X), Convert.ToDouble(source.BasicNodes(0).Z)),
               New Windows.Point(Convert.ToDouble(source.BasicNodes(0).Y), Convert.ToDouble(source.BasicNodes(0).Z)))
        }
        ' A double-slope arm adds nodes 3, 2 and 4, for five points in total, so BasicNodes must
        ' hold at least five entries. Otherwise only node 2 is added, giving three points.
        If arm.WithDoubleSlope Then
            points.Add(If(Not useY,
                     New Windows.Point(Convert.ToDouble(source.BasicNodes(3).X), Convert.ToDouble(source.BasicNodes(3).Z)),
                     New Windows.Point(Convert.ToDouble(source.BasicNodes(3).Y), Convert.ToDouble(source.BasicNodes(3).Z))))
            points.Add(If(Not useY,
                     New Windows.Point(Convert.ToDouble(source.BasicNodes(2).X), Convert.ToDouble(source.BasicNodes(2).Z)),
                     New Windows.Point(Convert.ToDouble(source.BasicNodes(2).Y), Convert.ToDouble(source.BasicNodes(2).Z))))
            points.Add(If(Not useY,
                     New Windows.Point(Convert.ToDouble(source.BasicNodes(4).X), Convert.ToDouble(source.BasicNodes(4).Z)),
                     New Windows.Point(Convert.ToDouble(source.BasicNodes(4).Y), Convert.ToDouble(source.BasicNodes(4).Z))))
        Else
            points.Add(If(Not useY,
                     New Windows.Point(Convert.ToDouble(arm.BasicNodes(2).X), Convert.ToDouble(arm.BasicNodes(2).Z)),
                     New Windows.Point(Convert.ToDouble(source.BasicNodes(2).Y), Convert.ToDouble(source.BasicNodes(2).Z))))
        End If

        Return Pat_Math.CalculateQuadArea(points)
    End Function

    ''' <summary>
    ''' Splits names on the GetText1 text and writes the first part to _frontIPSheet. The second
    ''' part is written only when the separator is present, and any further parts are ignored. Both
    ''' writes go through WriteNameRow, so blank or already-recorded names are skipped.
    ''' </summary>
    Private Sub WriteNamePair(names As String)
        Dim parts As String() = Split(names, StringTable.GetText1)
        Me.WriteNameRow(Me._frontIPSheet, parts(0))
        If names.Contains(StringTable.GetText1) Then
            Me.WriteNameRow(Me._frontIPSheet, parts(1))
        End If
    End Sub

    ''' <summary>
    ''' Prepares a sheet for appending. It clears _seenKeys and sets _nextRow to the row after the
    ''' last used row. Every non-blank column-1 value is then recorded as seen. Example: if the last
    ''' used row is 7, writing starts at row 8. An empty sheet starts at row 1.
    ''' </summary>
    Private Sub LoadUsedNames(sheet As IXLWorksheet)
        Me._seenKeys.Clear()

        ' LastRowUsed considers every column, so the next row falls below all existing content
        ' even when column 1 is blank in that row.
        Dim lastRow As IXLRow = sheet.LastRowUsed()
        Me._nextRow = If(lastRow Is Nothing, 1, lastRow.RowNumber + 1)

        For Each cell As IXLCell In sheet.Column(1).CellsUsed()
            Dim text As String = cell.GetString()
            If Not String.IsNullOrWhiteSpace(text) Then
                Me._seenKeys.Add(text)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Appends name to columns 1 and 2 of the next free row. Blank names are ignored. A name
    ''' already in _seenKeys writes nothing and leaves _nextRow unchanged, so each distinct name
    ''' appears once in a run.
    ''' </summary>
    Private Sub WriteNameRow(sheet As IXLWorksheet, name As String)
        If String.IsNullOrWhiteSpace(name) Then Return

        ' Add reports whether the name was new. That single call both checks for a duplicate and
        ' records the name.
        If Me._seenKeys.Add(name) Then
            sheet.Cell(Me._nextRow, 1).Value = name
            sheet.Cell(Me._nextRow, 2).Value = name

            Me._nextRow += 1
        End If
    End Sub

    ''' <summary>
    ''' Emits wind-load data for one panel in two passes over the same parts in the same order:
    ''' inner points, arms, inner-point arms, then neighbour arms. The first pass writes cells,
    ''' threading col through each WriteWindCells call and setting a has flag for each part that
    ''' wrote. The second pass writes rows and passes those flags on. When no part wrote anything,
    ''' the panel's own base or top node is written instead, labelled with baseLabel or topLabel.
    ''' </summary>
    Private Sub WriteWindLoadRows(currentPanel As Panel, index As Integer, windSheet As IXLWorksheet, loadSheet As IXLWorksheet, extraFlag As Boolean, topNeighbor As Panel, baseNeighbor As Panel, baseLabel As String, topLabel As String)
        ' Starting column for the first cell write. Each later write uses the value returned by
        ' the previous WriteWindCells call.
        Dim col As Integer = 32

        Dim hasLeftIP As Boolean = False
        Dim hasRightIP As Boolean = False
        Dim hasLeftArm As Boolean = False
        Dim hasRightArm As Boolean = False
        Dim hasLeftIPArm As Boolean = False
        Dim hasRightIPArm As Boolean = False

        ' Panels whose WindLoadLevel equals the GetText0 text produce no output.
        If currentPanel.WindLoadLevel = StringTable.GetText0 Then Return

        With currentPanel
            ' A null LeftIP yields a null condition, which If treats as False, so the block is
            ' skipped.
            If .LeftIP?.WindLoadAtTip Then
                ' The first time LeftIP's tip is seen, RightIP's tip is marked as seen too, so the
                ' RightIP block below does not record it again.
                If Not Me._seenNames.Contains(.LeftIP.Node2P) Then
                    Me._seenNames.Add(.LeftIP.Node2P)

                    If .RightIP IsNot Nothing Then
                        Me._seenNames.Add(.RightIP.Node2P)
                    End If
                End If

                col = Me.WriteWindCells(currentPanel, .LeftIP.Node2P, index, col, .LeftIP.BasicNodes(1).Symmetry, windSheet, loadSheet, extraFlag, StringTable.GetText0, StringTable.GetText0, False)
                hasLeftIP = True
            End If
            ' When LeftIP reports SameIP, the right inner point is not written separately. The
            ' If(..., False) wrappers turn missing parts into False.
            If If(.RightIP?.WindLoadAtTip, False) AndAlso Not If(.LeftIP?.SameIP, False) Then
                If Not Me._seenNames.Contains(.RightIP.Node2P) Then
                    Me._seenNames.Add(.RightIP.Node2P)
                End If

                col = Me.WriteWindCells(currentPanel, .RightIP.Node2P, index, col, .RightIP.BasicNodes(1).Symmetry, windSheet, loadSheet, extraFlag, StringTable.GetText0, StringTable.GetText0, False)
                hasRightIP = True
            End If
            ' An arm counts only when its node 2 lies at the panel's base height for the
            ' GetText245 level, or at its top height for the GetText244 level.
            If If(.LeftArm?.WindLoadAtTip, False) AndAlso (.WindLoadLevel = StringTable.GetText245 And .LeftArm.BasicNodes(2).z = .BaseHeightZ _
 Or .WindLoadLevel = StringTable.GetText244 And .LeftArm.BasicNodes(2).z = .TopHeightZ) Then
                If Not Me._seenNames.Contains(.LeftArm.Node3P) Then
                    Me._seenNames.Add(.LeftArm.Node3P)

                    If .WithRightCrossArm Then
                        Me._seenNames.Add(.RightArm.Node3P)
                    End If

                    ' A newly seen arm node advances _gridColsA and resets _gridColsB. The
                    ' exception is the last panel whose level is GetText244, where the counters
                    ' are left alone.
                    If Not (.WindLoadLevel = StringTable.GetText244 And currentPanel Is TowerPanels.Where(Function(c) c.WindLoadLevel = StringTable.GetText244).Last) Then
                        Me._gridColsA += 1
                        Me._gridColsB = 0
                    End If
                End If

                col = Me.WriteWindCells(currentPanel, .LeftArm.Node3P, index, col, .LeftArm.BasicNodes(2).Symmetry, windSheet, loadSheet, extraFlag, StringTable.GetText0, StringTable.GetText0, False)
                hasLeftArm = True
            End If
            If If(.RightArm?.WindLoadAtTip, False) AndAlso (.WindLoadLevel = StringTable.GetText245 And .RightArm.BasicNodes(2).z = .BaseHeightZ _
                Or .WindLoadLevel = StringTable.GetText244 And .RightArm.BasicNodes(2).z = .TopHeightZ) Then
                ' When LeftArm reports SameArm, the right arm is neither counted nor written.
                If Not If(.LeftArm?.SameArm, False) Then
                    If Not Me._seenNames.Contains(.RightArm.Node3P) Then
                        Me._seenNames.Add(.RightArm.Node3P)

                        If Not (.WindLoadLevel = StringTable.GetText244 And currentPanel Is TowerPanels.Where(Function(c) c.WindLoadLevel = StringTable.GetText244).Last) Then
                            Me._gridColsA += 1
                            Me._gridColsB = 0
                        End If
                    End If

                    col = Me.WriteWindCells(currentPanel, .RightArm.Node3P, index, col, .RightArm.BasicNodes(2).Symmetry, windSheet, loadSheet, extraFlag, StringTable.GetText0, StringTable.GetText0, False)
                    hasRightArm = True
                End If
            End If

            ' Inner-point arms follow the same pattern as inner points. Recording the left tip
            ' also records the right tip, and SameIP_Arm suppresses the right side.
            If .LeftIP_Arm?.WindLoadAtTip Then
                If Not Me._seenNames.Contains(.LeftIP_Arm.Node2P) Then
                    Me._seenNames.Add(.LeftIP_Arm.Node2P)

                    If .RightIP_Arm IsNot Nothing Then
                        Me._seenNames.Add(.RightIP_Arm.Node2P)
                    End If
                End If

                col = Me.WriteWindCells(currentPanel, .LeftIP_Arm.Node2P, index, col, .LeftIP_Arm.BasicNodes(1).Symmetry, windSheet, loadSheet, extraFlag, StringTable.GetText0, StringTable.GetText0, False)
                hasLeftIPArm = True
            End If

            If If(.RightIP_Arm?.WindLoadAtTip, False) AndAlso Not If(.LeftIP_Arm?.SameIP_Arm, False) Then
                If Not Me._seenNames.Contains(.RightIP_Arm.Node2P) Then
                    Me._seenNames.Add(.RightIP_Arm.Node2P)
                End If

                col = Me.WriteWindCells(currentPanel, .RightIP_Arm.Node2P, index, col, .RightIP_Arm.BasicNodes(1).Symmetry, windSheet, loadSheet, extraFlag, StringTable.GetText0, StringTable.GetText0, False)
                hasRightIPArm = True
            End If

            ' For a GetText245 panel, arms of baseNeighbor whose node 2 sits at this panel's
            ' BaseHeightZ are written as part of this panel. For neighbour arms the counters
            ' always advance on first sight, with no last-panel exception.
            If .WindLoadLevel = StringTable.GetText245 Then
                If baseNeighbor IsNot Nothing Then
                    If If(baseNeighbor.LeftArm?.WindLoadAtTip, False) AndAlso baseNeighbor.LeftArm.BasicNodes(2).Z = .BaseHeightZ Then
                        If Not Me._seenNames.Contains(baseNeighbor.LeftArm.Node3P) Then
                            Me._seenNames.Add(baseNeighbor.LeftArm.Node3P)
                            Me._gridColsA += 1
                            Me._gridColsB = 0
                        End If

                        col = Me.WriteWindCells(baseNeighbor, baseNeighbor.LeftArm.Node3P, index, col, baseNeighbor.LeftArm.BasicNodes(2).Symmetry, windSheet, loadSheet, extraFlag, StringTable.GetText0, StringTable.GetText0, False)
                        hasLeftArm = True
                    End If

                    If If(baseNeighbor.RightArm?.WindLoadAtTip, False) AndAlso Not If(baseNeighbor.LeftArm?.SameArm, False) AndAlso baseNeighbor.RightArm.BasicNodes(2).Z = .BaseHeightZ Then
                        If Not Me._seenNames.Contains(baseNeighbor.RightArm.Node3P) Then
                            Me._seenNames.Add(baseNeighbor.RightArm.Node3P)
                            Me._gridColsA += 1
                            Me._gridColsB = 0
                        End If

                        col = Me.WriteWindCells(baseNeighbor, baseNeighbor.RightArm.Node3P, index, col, baseNeighbor.RightArm.BasicNodes(2).Symmetry, windSheet, loadSheet, extraFlag, StringTable.GetText0, StringTable.GetText0, False)
                        hasRightArm = True
                    End If
                End If
                ' This fallback runs only when no part of this panel or its neighbour wrote cells.
                ' The panel's Node1P is then written with baseLabel, first as cells and then as
                ' rows.
                If Not (hasLeftIP OrElse hasRightIP OrElse hasLeftArm OrElse hasRightArm OrElse hasLeftIPArm OrElse hasRightIPArm) Then
                    Me.WriteWindCells(currentPanel, .Node1P, index, col, .BasicNodes(0).Symmetry, windSheet, loadSheet, extraFlag, baseLabel, StringTable.GetText0, True)
                    Me.WriteWindRows(currentPanel, .Node1P, index, .BasicNodes(0).Symmetry, windSheet, False, False, baseLabel, StringTable.GetText0, StringTable.GetText0, True)
                End If
            ' For a GetText244 panel, topNeighbor arms at this panel's TopHeightZ are considered
            ' instead.
            ElseIf .WindLoadLevel = StringTable.GetText244 Then
                If topNeighbor IsNot Nothing Then
                    If If(topNeighbor.LeftArm?.WindLoadAtTip, False) AndAlso topNeighbor.LeftArm.BasicNodes(2).Z = .TopHeightZ Then
                        If Not Me._seenNames.Contains(topNeighbor.LeftArm.Node3P) Then
                            Me._seenNames.Add(topNeighbor.LeftArm.Node3P)
                            Me._gridColsA += 1
                            Me._gridColsB = 0
                        End If

                        col = Me.WriteWindCells(topNeighbor, topNeighbor.LeftArm.Node3P, index, col, topNeighbor.LeftArm.BasicNodes(2).Symmetry, windSheet, loadSheet, extraFlag, StringTable.GetText0, StringTable.GetText0, False)
                        hasLeftArm = True
                    End If
                    If If(topNeighbor.RightArm?.WindLoadAtTip, False) AndAlso Not If(topNeighbor.LeftArm?.SameArm, False) AndAlso topNeighbor.RightArm.BasicNodes(2).Z = .TopHeightZ Then
                        If Not Me._seenNames.Contains(topNeighbor.RightArm.Node3P) Then
                            Me._seenNames.Add(topNeighbor.RightArm.Node3P)
                            Me._gridColsA += 1
                            Me._gridColsB = 0
                        End If

                        col = Me.WriteWindCells(topNeighbor, topNeighbor.RightArm.Node3P, index, col, topNeighbor.RightArm.BasicNodes(2).Symmetry, windSheet, loadSheet, extraFlag, StringTable.GetText0, StringTable.GetText0, False)
                        hasRightArm = True
                    End If
                End If
                ' This fallback writes Node2P with topLabel and the panel type.
                If Not (hasLeftIP OrElse hasRightIP OrElse hasLeftArm OrElse hasRightArm OrElse hasLeftIPArm OrElse hasRightIPArm) Then
                    col = Me.WriteWindCells(currentPanel, .Node2P, index, col, .BasicNodes(1).Symmetry, windSheet, loadSheet, extraFlag, StringTable.GetText0, topLabel, True)

                    Me.WriteWindRows(currentPanel, .Node2P, index, .BasicNodes(1).Symmetry, windSheet, False, False, StringTable.GetText0, topLabel, .PanelType, True)
                    ' Panels of type GetText207 also get a second node. Its name joins the
                    ' GetText314 text to the part of Node2P after the GetText313 text. Node2P must
                    ' contain that text, or indexing the split result with (1) fails.
                    If .PanelType = StringTable.GetText207 Then
                        Me.WriteWindCells(currentPanel, StringTable.GetText314 & Split(.Node2P, StringTable.GetText313)(1), index, col, .BasicNodes(1).Symmetry, windSheet, loadSheet, extraFlag, StringTable.GetText0, StringTable.GetText0, True)
                        Me.WriteWindRows(currentPanel, StringTable.GetText314 & Split(.Node2P, StringTable.GetText313)(1), index, .BasicNodes(1).Symmetry, windSheet, False, False, StringTable.GetText0, StringTable.GetText0, .PanelType, True)
                    End If
                End If
            End If

            ' The second pass repeats the first pass's conditions so that rows line up with the
            ' cells already written. Names were recorded in the first pass, so these checks
            ' normally find them and leave the counters unchanged.
            If .LeftIP?.WindLoadAtTip Then
                If Not Me._seenNames.Contains(.LeftIP.Node2P) Then
                    Me._seenNames.Add(.LeftIP.Node2P)
                End If

                ' Both inner-point flags from the first pass are passed on, so the row writer
                ' knows which sides produced cells.
                Me.WriteWindRows(currentPanel, .LeftIP.Node2P, index, .LeftIP.BasicNodes(1).Symmetry, windSheet, hasLeftIP, hasRightIP, StringTable.GetText0, StringTable.GetText0, StringTable.GetText0, False)
            End If
            If If(.RightIP?.WindLoadAtTip, False) AndAlso Not If(.LeftIP?.SameIP, False) Then
                If Not Me._seenNames.Contains(.RightIP.Node2P) Then
                    Me._seenNames.Add(.RightIP.Node2P)
                End If

                Me.WriteWindRows(currentPanel, .RightIP.Node2P, index, .RightIP.BasicNodes(1).Symmetry, windSheet, hasLeftIP, hasRightIP, StringTable.GetText0, StringTable.GetText0, StringTable.GetText0, False)
            End If
            If If(.LeftArm?.WindLoadAtTip, False) AndAlso (.WindLoadLevel = StringTable.GetText245 And .LeftArm.BasicNodes(2).z = .BaseHeightZ _
            Or .WindLoadLevel = StringTable.GetText244 And .LeftArm.BasicNodes(2).z = .TopHeightZ) Then
                If Not Me._seenNames.Contains(.LeftArm.Node3P) Then
                    Me._seenNames.Add(.LeftArm.Node3P)

                    If Not (.WindLoadLevel = StringTable.GetText244 And currentPanel Is TowerPanels.Where(Function(c) c.WindLoadLevel = StringTable.GetText244).Last) Then
                        Me._gridColsA += 1
                        Me._gridColsB = 0
                    End If
                End If

                ' The arm rows receive the arm flags, which also cover neighbour arms written in
                ' the first pass.
                Me.WriteWindRows(currentPanel, .LeftArm.Node3P, index, .LeftArm.BasicNodes(2).Symmetry, windSheet, hasLeftArm, hasRightArm, StringTable.GetText0, StringTable.GetText0, StringTable.GetText0, False)
            End If
            If If(.RightArm?.WindLoadAtTip, False) AndAlso Not If(.LeftArm?.SameArm, False) AndAlso (.WindLoadLevel = StringTable.GetText245 And .RightArm.BasicNodes(2).z = .BaseHeightZ _
                Or .WindLoadLevel = StringTable.GetText244 And .RightArm.BasicNodes(2).z = .TopHeightZ) Then
                If Not Me._seenNames.Contains(.RightArm.Node3P) Then
                    Me._seenNames.Add(.RightArm.Node3P)

                    If Not (.WindLoadLevel = StringTable.GetText244 And currentPanel Is TowerPanels.Where(Function(c) c.WindLoadLevel = StringTable.GetText244).Last) Then
                        Me._gridColsA += 1
                        Me._gridColsB = 0
                    End If
                End If

                Me.WriteWindRows(currentPanel, .RightArm.Node3P, index, .RightArm.BasicNodes(2).Symmetry, windSheet, hasLeftArm, hasRightArm, StringTable.GetText0, StringTable.GetText0, StringTable.GetText0, False)
            End If

            If .LeftIP_Arm?.WindLoadAtTip Then
                If Not Me._seenNames.Contains(.LeftIP_Arm.Node2P) Then
                    Me._seenNames.Add(.LeftIP_Arm.Node2P)
                End If

                ' The inner-point-arm rows use their own pair of flags from the first pass.
                Me.WriteWindRows(currentPanel, .LeftIP_Arm.Node2P, index, .LeftIP_Arm.BasicNodes(1).Symmetry, windSheet, hasLeftIPArm, hasRightIPArm, StringTable.GetText0, StringTable.GetText0, StringTable.GetText0, False)
            End If
            If If(.RightIP_Arm?.WindLoadAtTip, False) AndAlso Not If(.LeftIP_Arm?.SameIP_Arm, False) Then
                If Not Me._seenNames.Contains(.RightIP_Arm.Node2P) Then
                    Me._seenNames.Add(.RightIP_Arm.Node2P)
                End If

                Me.WriteWindRows(currentPanel, .RightIP_Arm.Node2P, index, .RightIP_Arm.BasicNodes(1).Symmetry, windSheet, hasLeftIPArm, hasRightIPArm, StringTable.GetText0, StringTable.GetText0, StringTable.GetText0, False)
            End If
            ' Neighbour rows are written under the same height and SameArm conditions as the
            ' neighbour cells in the first pass.
            If .WindLoadLevel = StringTable.GetText245 Then
                If baseNeighbor IsNot Nothing Then
                    If If(baseNeighbor.LeftArm?.WindLoadAtTip, False) AndAlso baseNeighbor.LeftArm.BasicNodes(2).z = .BaseHeightZ Then
                        If Not Me._seenNames.Contains(baseNeighbor.LeftArm.Node3P) Then
                            Me._seenNames.Add(baseNeighbor.LeftArm.Node3P)
                            Me._gridColsA += 1
                            Me._gridColsB = 0
                        End If

                        Me.WriteWindRows(baseNeighbor, baseNeighbor.LeftArm.Node3P, index, baseNeighbor.LeftArm.BasicNodes(2).Symmetry, windSheet, hasLeftArm, hasRightArm, StringTable.GetText0, StringTable.GetText0, StringTable.GetText0, False)
                    End If

                    If If(baseNeighbor.RightArm?.WindLoadAtTip, False) AndAlso Not If(baseNeighbor.LeftArm?.SameArm, False) AndAlso baseNeighbor.RightArm.BasicNodes(2).z = .BaseHeightZ Then
                        If Not Me._seenNames.Contains(baseNeighbor.RightArm.Node3P) Then
                            Me._seenNames.Add(baseNeighbor.RightArm.Node3P)
                            Me._gridColsA += 1
                            Me._gridColsB = 0
                        End If

                        Me.WriteWindRows(baseNeighbor, baseNeighbor.RightArm.Node3P, index, baseNeighbor.RightArm.BasicNodes(2).Symmetry, windSheet, hasLeftArm, hasRightArm, StringTable.GetText0, StringTable.GetText0, StringTable.GetText0, False)
                    End If
                End If
            ' Unlike the first pass, the level test and the null check are combined here, but a
            ' GetText244 panel without a top neighbour still writes no neighbour rows in either
            ' pass.
            ElseIf .WindLoadLevel = StringTable.GetText244 AndAlso topNeighbor IsNot Nothing Then
                If If(topNeighbor.LeftArm?.WindLoadAtTip, False) AndAlso topNeighbor.LeftArm.BasicNodes(2).Z = .TopHeightZ Then
                    If Not Me._seenNames.Contains(topNeighbor.LeftArm.Node3P) Then
                        Me._seenNames.Add(topNeighbor.LeftArm.Node3P)
                        Me._gridColsA += 1
                        Me._gridColsB = 0
                    End If

                    Me.WriteWindRows(topNeighbor, topNeighbor.LeftArm.Node3P, index, topNeighbor.LeftArm.BasicNodes(2).Symmetry, windSheet, hasLeftArm, hasRightArm, StringTable.GetText0, StringTable.GetText0, StringTable.GetText0, False)
                End If

                If If(topNeighbor.RightArm?.WindLoadAtTip, False) AndAlso Not If(topNeighbor.LeftArm?.SameArm, False) AndAlso topNeighbor.RightArm.BasicNodes(2).Z = .TopHeightZ Then
                    If Not Me._seenNames.Contains(topNeighbor.RightArm.Node3P) Then
                        Me._seenNames.Add(topNeighbor.RightArm.Node3P)
                        Me._gridColsA += 1
                        Me._gridColsB = 0
                    End If

                    Me.WriteWindRows(topNeighbor, topNeighbor.RightArm.Node3P, index, topNeighbor.RightArm.BasicNodes(2).Symmetry, windSheet, hasLeftArm, hasRightArm, StringTable.GetText0, StringTable.GetText0, StringTable.GetText0, False)
                End If
            End If
        End With
    End Sub

End Class
End Namespace
