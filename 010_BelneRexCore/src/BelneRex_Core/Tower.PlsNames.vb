' Builds drawing text for panel dimension labels, writes member-group and leg-node rows into
' spreadsheet buffers, and works out the Pls names of panel nodes. WriteBasicNodeRows calls
' AssignPlsNames on every panel of a leg-combination slope and then writes one row split across
' LeftCalculator and RightCalculator. ResolvePlsName tries a leg-combination shortcut first, then
' TowerDesigner, and only then BuildPlsName followed by ApplyPanelSuffix. ApplyPanelSuffix uses
' TryStripSuffix and LookupFormulaValue, and LookupFormulaValue reads column 2 of LeftCalculator,
' the column where WriteBasicNodeRows writes GetText34. ExportMemberRows copies naming from one
' panel to a matching one and numbers rows through counters in CountLabelMatch that keep their
' values between calls.
Imports ClosedXML.Excel
Imports ExternalApp
Imports AlreTor
Imports DecimalPoints
Imports Resources

Namespace BelneRex_Core
    Partial Public Class Tower

        ''' <summary>
        ''' Appends the drawing text for one dimension between two corner points: either full
        ''' geometry (extension lines, dimension line, two arrowheads and a text record) or a single
        ''' compact record built from lineOffset and textOffset.
        ''' </summary>
        Private Shared Sub WritePanelLabels(pointBuilder As LineWriter, PntLeftUpX_m As Decimal, PntLeftUpY_m As Decimal, PntRightDownX_m As Decimal, PntRightDownY_m As Decimal, offset As Decimal, lineOffset As Decimal, textOffset As Decimal, Optional mem_elev_scale As Integer = 1, Optional isHorzCaretLeftToRight As Boolean = True, Optional forceDisplay As Boolean = False, Optional dimPrecission As String = "200")
            ' The ^ operator works in Double, so the distance is rounded to a whole number before
            ' it becomes Decimal; corners (0,0) and (3000,4000) give 5000.
            Dim PntLength_m As Decimal = System.Math.Round(System.Math.Sqrt(((PntLeftUpX_m - PntRightDownX_m) ^ 2) + ((PntLeftUpY_m - PntRightDownY_m) ^ 2)))
            ' Coincident corners produce no output at all, not even the header string appended
            ' below.
            If PntLength_m = 0 Then Exit Sub
            pointBuilder.Append(StringTable.GetCachedString920())
            ' ExportOptions.Op selects full geometry; otherwise only one templated record per
            ' dimension is written.
            If ExportOptions.Op = True Then
                ' Vertical dimension drawn at X = PntLeftUpX_m; PntRightDownX_m is not used for
                ' placement here, although it still enters PntLength_m, which is the value shown.
                If isHorzCaretLeftToRight = True Then 'left to right
                    ' Extension line from the shifted X (by offset) back to the measured point,
                    ' once at the top Y and once at the bottom Y.
                    pointBuilder.Append(String.Format(StringTable.GetCachedString768(), PntLeftUpX_m + offset, PntLeftUpY_m, PntLeftUpX_m, PntLeftUpY_m))
                    pointBuilder.Append(String.Format(StringTable.GetCachedString768(), PntLeftUpX_m + offset, PntRightDownY_m, PntLeftUpX_m, PntRightDownY_m))
                    ' The dimension line is shortened by 200 at both ends so the arrowheads drawn
                    ' next fill the gap.
                    pointBuilder.Append(String.Format(StringTable.GetCachedString768(), PntLeftUpX_m, PntLeftUpY_m + 200D, PntLeftUpX_m, PntRightDownY_m - 200D))
                    ' Each arrowhead is a closed triangle: tip at the end point, base 200 back
                    ' along the line and 90 wide (±45), with the tip repeated as the last point to
                    ' close the outline.
                    pointBuilder.Append(String.Format(StringTable.GetCachedString921(), PntLeftUpX_m, PntLeftUpY_m, PntLeftUpX_m + 45D, PntLeftUpY_m + 200D, PntLeftUpX_m - 45D, PntLeftUpY_m + 200D, PntLeftUpX_m, PntLeftUpY_m))
                    pointBuilder.Append(String.Format(StringTable.GetCachedString921(), PntLeftUpX_m, PntRightDownY_m, PntLeftUpX_m + 45D, PntRightDownY_m - 200D, PntLeftUpX_m - 45D, PntRightDownY_m - 200D, PntLeftUpX_m, PntRightDownY_m))
                    ' Text sits at the midpoint of the vertical span; the angle passed in has zero
                    ' X difference, and the result is multiplied by mem_elev_scale before
                    ' formatting.
                    pointBuilder.Append(String.Format(StringTable.GetCachedString922(), ((PntLeftUpX_m + PntLeftUpX_m) / 2), ((PntLeftUpY_m + PntRightDownY_m) / 2), dimPrecission, mem_elev_scale * Pat_Math.GetSlopeAngleDegrees(PntRightDownY_m - PntLeftUpY_m, PntLeftUpX_m - PntLeftUpX_m), PntLength_m))
                Else
                    ' Horizontal dimension at Y = PntLeftUpY_m; extension lines run from Y +
                    ' offset to each end point.
                    pointBuilder.Append(String.Format(StringTable.GetCachedString768(), PntLeftUpX_m, PntLeftUpY_m + offset, PntLeftUpX_m, PntLeftUpY_m))
                    pointBuilder.Append(String.Format(StringTable.GetCachedString768(), PntRightDownX_m, PntLeftUpY_m + offset, PntRightDownX_m, PntLeftUpY_m))
                    ' As in the vertical case, the line stops 200 short of each end for the
                    ' arrowheads.
                    pointBuilder.Append(String.Format(StringTable.GetCachedString768(), PntLeftUpX_m + 200D, PntLeftUpY_m, PntRightDownX_m - 200D, PntLeftUpY_m))

                    pointBuilder.Append(String.Format(StringTable.GetCachedString921(), PntLeftUpX_m, PntLeftUpY_m, PntLeftUpX_m + 200D, PntLeftUpY_m + 45D, PntLeftUpX_m + 200D, PntLeftUpY_m - 45D, PntLeftUpX_m, PntLeftUpY_m))
                    pointBuilder.Append(String.Format(StringTable.GetCachedString921(), PntRightDownX_m, PntLeftUpY_m, PntRightDownX_m - 200D, PntLeftUpY_m + 45D, PntRightDownX_m - 200D, PntLeftUpY_m - 45D, PntRightDownX_m, PntLeftUpY_m))
                    ' A negative offset or forceDisplay keeps the text on the dimension line with
                    ' template 922; otherwise template 923 places it 80 below.
                    If offset < 0 Or forceDisplay Then
                        ' The value shown here is recomputed from the X difference alone, so
                        ' corners (0,0) and (3000,4000) display 3000.
                        pointBuilder.Append(String.Format(StringTable.GetCachedString922(), ((PntLeftUpX_m + PntRightDownX_m) / 2), ((PntLeftUpY_m + PntLeftUpY_m) / 2), dimPrecission, mem_elev_scale * Pat_Math.GetSlopeAngleDegrees(PntLeftUpY_m - PntLeftUpY_m, PntRightDownX_m - PntLeftUpX_m), System.Math.Round(System.Math.Sqrt(((PntLeftUpX_m - PntRightDownX_m) ^ 2) + ((PntLeftUpY_m - PntLeftUpY_m) ^ 2)))))
                    Else 'bottom
                        ' This branch shows PntLength_m instead, the full corner distance, so the
                        ' same corners display 5000.
                        pointBuilder.Append(String.Format(StringTable.GetCachedString923(), ((PntLeftUpX_m + PntRightDownX_m) / 2), ((PntLeftUpY_m + PntLeftUpY_m) / 2 - 80D), dimPrecission, mem_elev_scale * Pat_Math.GetSlopeAngleDegrees(PntLeftUpY_m - PntLeftUpY_m, PntRightDownX_m - PntLeftUpX_m), PntLength_m))
                    End If
                End If
            Else
                If isHorzCaretLeftToRight = True Then 'left to right
                    ' Compact vertical record: lineOffset and textOffset stand in the X positions,
                    ' followed by the two Y values and the upper-left point.
                    pointBuilder.Append(String.Format(StringTable.GetCachedString924(), lineOffset, PntLeftUpY_m, textOffset, PntRightDownY_m, PntLeftUpX_m, PntLeftUpY_m))
                Else
                    ' Compact horizontal record: lineOffset and textOffset stand in the Y
                    ' positions, with both X values and the upper-left point.
                    pointBuilder.Append(String.Format(StringTable.GetCachedString925(), PntLeftUpX_m, lineOffset, PntRightDownX_m, textOffset, PntLeftUpX_m, PntLeftUpY_m))
                End If
            End If
        End Sub
        ''' <summary>
        ''' Returns the next running number for a member class, using one of six instance counters
        ''' that are never reset here, so numbering continues across calls; three calls with a class
        ''' matching the first test return 1, 2, 3.
        ''' </summary>
        Private Function CountLabelMatch(MClass As String) As Integer
            ' The first three tests are substring matches checked in order, so a class containing
            ' more than one of these texts always counts under the first it contains.
            If MClass.Contains(StringTable.GetText360()) Then
                _lowLoadLimit += 1
                Return _lowLoadLimit
            ElseIf MClass.Contains(StringTable.GetText361()) Then
                _midLoadLimit += 1
                Return _midLoadLimit
            ElseIf MClass.Contains(StringTable.GetText362()) Then
                _highLoadLimit += 1
                Return _highLoadLimit
            ElseIf MClass = StringTable.GetCachedString926() Then
                _extremeLoadLimit += 1
                Return _extremeLoadLimit
            ElseIf MClass = StringTable.GetCachedString927() Then
                _tallyFifth += 1
                Return _tallyFifth
            ElseIf MClass = StringTable.GetText363() Then
                _maxLoadLimit += 1
                Return _maxLoadLimit
            Else
                Return 0
            End If
        End Function
        ''' <summary>
        ''' Decides whether two slope/panel pairs have the same structure: same slope name, panel
        ''' type and pattern, matching sizes, the same body-slope settings, and members matching one
        ''' by one.
        ''' </summary>
        Private Shared Function SlopesMatch(lhsSlope As Slope, lhsPanel As Panel, rhsSlope As Slope, rhsPanel As Panel) As Boolean
            ' Any missing argument counts as a mismatch instead of raising an error.
            If lhsSlope Is Nothing OrElse lhsPanel Is Nothing OrElse rhsSlope Is Nothing OrElse rhsPanel Is Nothing Then Return False

            If lhsSlope.slopeName <> rhsSlope.slopeName Then Return False

            If lhsPanel.PanelType <> rhsPanel.PanelType OrElse lhsPanel.PanelPattern <> rhsPanel.PanelPattern Then Return False

            ' All size comparisons allow a difference of up to 0.00002, so values that differ only
            ' by rounding still match.
            If Not Pat_Math.EqualApprox(lhsPanel.TopHeightZ, rhsPanel.TopHeightZ, 0.00002D) _
                    OrElse Not Pat_Math.EqualApprox(lhsPanel.BaseHeightZ, rhsPanel.BaseHeightZ, 0.00002D) Then Return False

            If Not Pat_Math.EqualApprox(lhsPanel.TopWidthX, rhsPanel.TopWidthX, 0.00002D) _
                   OrElse Not Pat_Math.EqualApprox(lhsPanel.BaseWidthX, rhsPanel.BaseWidthX, 0.00002D) Then Return False

            If Not Pat_Math.EqualApprox(lhsPanel.TopWidthY, rhsPanel.TopWidthY, 0.00002D) _
                     OrElse Not Pat_Math.EqualApprox(lhsPanel.BaseWidthY, rhsPanel.BaseWidthY, 0.00002D) Then Return False

            If Not Pat_Math.EqualApprox(lhsPanel.WidthOfGirderTran, rhsPanel.WidthOfGirderTran, 0.00002D) _
                       OrElse Not Pat_Math.EqualApprox(lhsPanel.WidthOfGirderLong, rhsPanel.WidthOfGirderLong, 0.00002D) Then Return False

            ' The body-slope flag and node must be exactly equal before its widths and heights are
            ' compared with tolerance.
            If lhsPanel.IsBodySlopeAdded <> rhsPanel.IsBodySlopeAdded OrElse lhsPanel.BodySlopeNode <> rhsPanel.BodySlopeNode Then Return False
            If Not Pat_Math.EqualApprox(lhsPanel.BodySlopeWidTran, rhsPanel.BodySlopeWidTran, 0.00002D) _
                  OrElse Not Pat_Math.EqualApprox(lhsPanel.BodySlopeHgtTran, rhsPanel.BodySlopeHgtTran, 0.00002D) Then Return False

            If Not Pat_Math.EqualApprox(lhsPanel.BodySlopeWidLong, rhsPanel.BodySlopeWidLong, 0.00002D) _
                   OrElse Not Pat_Math.EqualApprox(lhsPanel.BodySlopeHgtLong, rhsPanel.BodySlopeHgtLong, 0.00002D) Then Return False

            ' Equal member counts are checked first so the indexed loop below stays in range on
            ' both panels.
            If lhsPanel.Members.Count <> rhsPanel.Members.Count Then Return False

            ' Members are paired by position, so the same members in a different order do not
            ' match; only the counts of sub-members are compared, not their contents.
            For mem = 0 To lhsPanel.Members.Count - 1
                If lhsPanel.Members(mem).MClass <> rhsPanel.Members(mem).MClass Then Return False
                If lhsPanel.Members(mem).MemDirection <> rhsPanel.Members(mem).MemDirection Then Return False
                If lhsPanel.Members(mem).CreationType <> rhsPanel.Members(mem).CreationType Then Return False
                If lhsPanel.Members(mem).SubMembers.Count <> rhsPanel.Members(mem).SubMembers.Count Then Return False
            Next

            Return True
        End Function
        ''' <summary>
        ''' For each member of rhsPanel that TryGetIndex accepts, copies naming and grouping from
        ''' the member at the same index in lhsPanel and pushes the name and group to the related
        ''' member lists; lhsPanel must have at least as many members as rhsPanel.
        ''' </summary>
        Private Sub ExportMemberRows(lhsPanel As Panel, rhsPanel As Panel, ByRef angleRow As Integer, kl_r_Sheet As SheetBuffer)
            For i = 0 To rhsPanel.Members.Count - 1
                Dim currentAction As Pat_Member = rhsPanel.Members(i)
                Dim slopeNum As Integer
                If TryGetIndex(currentAction.MClass, slopeNum) Then
                    currentAction.MNameFormula = lhsPanel.Members(i).MNameFormula
                    currentAction.Name = lhsPanel.Members(i).Name
                    ' The IFC member with the same MemberNum takes the copied name; a missing one
                    ' is skipped.
                    Dim fem_m As Pat_IFC_Member = FindMember(Of Pat_IFC_Member)(rhsPanel.IFC_Members, currentAction.MemberNum, False)
                    If fem_m IsNot Nothing Then
                        fem_m.Name = currentAction.Name
                    End If
                    currentAction.GroupNameFormula = lhsPanel.Members(i).GroupNameFormula
                    currentAction.GroupName = lhsPanel.Members(i).GroupName
                    currentAction.GroupDesc = lhsPanel.Members(i).GroupDesc
                    ' Diagonal-symmetry and quad copies found by MemberNum receive the same group
                    ' name so all copies of a member stay grouped together.
                    Dim app_dsm As Pat_Member = FindMember(Of Pat_Member)(rhsPanel.DSymmMembers, currentAction.MemberNum, False)
                    If app_dsm IsNot Nothing Then
                        app_dsm.GroupName = currentAction.GroupName
                    End If
                    Dim app_qm As Pat_Member = FindMember(Of Pat_Member)(rhsPanel.QuadMembers, currentAction.MemberNum, False)
                    If app_qm IsNot Nothing Then
                        app_qm.GroupName = currentAction.GroupName
                    End If
                    ' Quad sub-members are matched by each sub-member's own MemberNum, not the
                    ' parent's.
                    If rhsPanel.QuadSubMembers.Any Then
                        For submem = 0 To currentAction.SubMembers.Count - 1
                            Dim s As Integer = submem
                            Dim app_qsm As Pat_Member = FindMember(Of Pat_Member)(rhsPanel.QuadSubMembers, currentAction.SubMembers(s).MemberNum, False)
                            If app_qsm IsNot Nothing Then
                                app_qsm.GroupName = currentAction.GroupName
                            End If
                        Next
                    End If

                    ' Only members not flagged as part of a continuous group get a sheet row;
                    ' angleRow advances only when a row is written, and ByRef passes the next free
                    ' row back to the caller.
                    If lhsPanel.Members(i).IsContinuosGroup = False Then
                        ' Skipped members never reach CountLabelMatch, so their counter does not
                        ' advance and the numbering in column 14 has no gaps.
                        If (ExportOptions.WithoutRed = True) And (currentAction.MClass = StringTable.GetText363()) Then Continue For

                        kl_r_Sheet.GetCell(angleRow, 1).FormulaA1 = currentAction.GroupNameFormula
                        kl_r_Sheet.GetCell(angleRow, 2).FormulaA1 = currentAction.GroupDesc
                        kl_r_Sheet.GetCell(angleRow, 14).Value = CountLabelMatch(currentAction.MClass)
                        ' With ExportOptions.Os the angle type and size are written as values from
                        ' the member's profile; otherwise they are formulas that refer to
                        ' MaterialSheet by name.
                        If ExportOptions.Os = True Then
                            kl_r_Sheet.GetCell(angleRow, 3).Value = currentAction.KL_R_Profile.AngleType
                            kl_r_Sheet.GetCell(angleRow, 4).Value = currentAction.KL_R_Profile.AngleSize
                        Else
                            kl_r_Sheet.GetCell(angleRow, 3).FormulaA1 = StringTable.GetText365() & MaterialSheet.Name & StringTable.GetText366()
                            kl_r_Sheet.GetCell(angleRow, 4).FormulaA1 = StringTable.GetText365() & MaterialSheet.Name & StringTable.GetText367()
                        End If
                        ' Columns 5 and 7 are formulas into MainSheet whose reference ends with
                        ' the index from TryGetIndex.
                        kl_r_Sheet.GetCell(angleRow, 5).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.GetText368() & CInt(slopeNum)
                        kl_r_Sheet.GetCell(angleRow, 6).Value = currentAction.DesignType
                        kl_r_Sheet.GetCell(angleRow, 7).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.GetText369() & CInt(slopeNum)
                        kl_r_Sheet.GetCell(angleRow, 8).Value = StringTable.GetText370()
                        kl_r_Sheet.GetCell(angleRow, 9).Value = 100
                        angleRow += 1
                    End If
                    currentAction = Nothing
                End If
            Next
        End Sub
        ''' <summary>
        ''' Reads columns 1 to 23 of one row as text and passes them in the same order to the
        ''' AngleMembers constructor, so the column order must match the constructor's parameter
        ''' order.
        ''' </summary>
        Private Shared Function ReadAngleMembers(ByVal aWrksht As IXLWorksheet, ByVal aRow As Integer) As ExternalApp.AngleMembers
            Dim paramList As New List(Of String)

            With aWrksht
                paramList.Add(CStr(.Cell(aRow, 1).Value)) 'Name
                paramList.Add(CStr(.Cell(aRow, 2).Value)) 'Type
                paramList.Add(CStr(.Cell(aRow, 3).Value)) 'Angle1Type
                paramList.Add(CStr(.Cell(aRow, 4).Value)) 'Angle1Size
                paramList.Add(CStr(.Cell(aRow, 5).Value)) 'AngleListNum
                paramList.Add(CStr(.Cell(aRow, 6).Value)) 'DesignType
                paramList.Add(CStr(.Cell(aRow, 7).Value)) 'SteelListNum
                paramList.Add(CStr(.Cell(aRow, 8).Value)) 'GrpName
                paramList.Add(CStr(.Cell(aRow, 9).Value)) 'Temprature
                paramList.Add(CStr(.Cell(aRow, 10).Value)) 'AllowLoads
                paramList.Add(CStr(.Cell(aRow, 11).Value)) 'MaterialName
                paramList.Add(CStr(.Cell(aRow, 12).Value)) 'Bmin
                paramList.Add(CStr(.Cell(aRow, 13).Value)) 'Bmax
                paramList.Add(CStr(.Cell(aRow, 14).Value)) 'MinPLSOrder
                paramList.Add(CStr(.Cell(aRow, 15).Value)) 'MaxPLSOrder
                paramList.Add(CStr(.Cell(aRow, 16).Value)) 'Description
                paramList.Add(CStr(.Cell(aRow, 17).Value)) 'Standard
                paramList.Add(CStr(.Cell(aRow, 18).Value)) 'Angle2Type
                paramList.Add(CStr(.Cell(aRow, 19).Value)) 'Angle2Size
                paramList.Add(CStr(.Cell(aRow, 20).Value)) 'DYThreadNum
                paramList.Add(CStr(.Cell(aRow, 21).Value)) 'DZThreadNum
                paramList.Add(CStr(.Cell(aRow, 22).Value)) 'I4SpecifyMem
                paramList.Add(CStr(.Cell(aRow, 23).Value)) 'I5SpecifyMirr
            End With

            Return New ExternalApp.AngleMembers(paramList(0), paramList(1), paramList(2), paramList(3), paramList(4), paramList(5), paramList(6), paramList(7), paramList(8), _
                                paramList(9), paramList(10), paramList(11), paramList(12), paramList(13), paramList(14), paramList(15), paramList(16), paramList(17), _
                                paramList(18), paramList(19), paramList(20), paramList(21), paramList(22))
        End Function
        ''' <summary>
        ''' Writes at most one leg-node row, shared between LeftCalculator and RightCalculator, for
        ''' a slope at index SlopeCount or above that is a non-terminal leg combination;
        ''' writtenNames is shared across calls so each name is written only once.
        ''' </summary>
        Private Sub WriteBasicNodeRows(ByVal slopeIndex As Integer, ByRef row As Integer, ByVal elevationIndex As Integer, ByVal baseHeight As Double, ByVal writtenNames As List(Of String))
            If slopeIndex < SlopeCount OrElse slopeIndex >= _slopes.Count OrElse Not _slopes(slopeIndex).IsLegCombination OrElse _slopes(slopeIndex).IsTerminalLegCombination OrElse _slopes(slopeIndex).panels.Count = 0 Then Exit Sub

            ' A slope with more than one panel takes its second panel as the source of the name
            ' and node.
            Dim panelIndex = If(_slopes(slopeIndex).panels.Count > 1, 1, 0)
            Dim panel As Panel = _slopes(slopeIndex).panels(panelIndex)
            ' Without basic nodes, or without a value under the GetText253 key that differs from
            ' GetText0, nothing is written.
            If panel.BasicNodes.Count = 0 OrElse Not panel.dict.ContainsKey(StringTable.GetText253()) OrElse panel.dict(StringTable.GetText253()) = StringTable.GetText0() Then Exit Sub

            Dim plsName As String = panel.dict(StringTable.GetText253())
            ' Names are assigned to every panel of the slope before the prefix and duplicate
            ' checks, so nodes are named even when no row is written.
            For j = 0 To _slopes(slopeIndex).panels.Count - 1
                AssignPlsNames(_slopes(slopeIndex).panels(j), j)
            Next

            ' Only names starting with the GetText3 text get a row, and a name already in
            ' writtenNames is skipped.
            If Not plsName.StartsWith(StringTable.GetText3()) OrElse writtenNames.Contains(plsName) Then Exit Sub

            Dim upperLabel = StringTable.GetText334()
            Dim lowerLabel = StringTable.GetText335()

            ' For ExtnPrimPoint slopes both labels are looked up in _elevationLabels, and the
            ' defaults apply only when no label is found.
            If _slopes(slopeIndex).ExtnPrimPoint Then
                upperLabel = StringTable.GetText0()
                lowerLabel = StringTable.GetText0()

                For i = elevationIndex To 0 Step +1
                    ' A label counts only when it starts with the GetText2 text, and the text is
                    ' appended again to the label that is used.
                    If _elevationLabels.ContainsKey(i) AndAlso _elevationLabels(i).StartsWith(StringTable.GetText2()) Then
                        upperLabel = _elevationLabels(i) & StringTable.GetText2()
                        Exit For
                    End If
                Next

                ' The lower search counts down toward the last key in the dictionary's enumeration
                ' order; an empty _elevationLabels makes keys(keys.Count - 1) throw.
                Dim keys As List(Of Integer) = _elevationLabels.Keys.ToList()
                For j = elevationIndex To keys(keys.Count - 1) Step -1
                    If _elevationLabels.ContainsKey(j) AndAlso _elevationLabels(j).StartsWith(StringTable.GetText2()) Then
                        lowerLabel = _elevationLabels(j) & StringTable.GetText2()
                        Exit For
                    End If
                Next

                If upperLabel = StringTable.GetText0() Then upperLabel = StringTable.GetText334()
                If lowerLabel = StringTable.GetText0() Then lowerLabel = StringTable.GetText335()
            End If

            Dim baseNode = panel.BasicNodes(0)

            With LeftCalculator
                .GetCell(row, 1).Value = plsName
                .GetCell(row, 2).Value = StringTable.GetText34()
                .GetCell(row, 3).Value = upperLabel
                .GetCell(row, 4).Value = lowerLabel
                .GetCell(row, 5).Value = 0
                ' Column 6 holds the height at the top of the panel: the base height passed in
                ' plus the panel height.
                .GetCell(row, 6).Value = CDbl(baseHeight) + CDbl(panel.PanelHeight)
                .GetCell(row, 7).Value = StringTable.GetText33()
                .GetCell(row, 8).Value = StringTable.GetText33()
                .GetCell(row, 9).Value = StringTable.GetText33()
                .GetCell(row, 10).Value = StringTable.GetText33()
                .GetCell(row, 11).Value = StringTable.GetText33()
                .GetCell(row, 12).Value = StringTable.GetText33()
            End With

            With RightCalculator
                ' Coordinates are reordered into columns 16 to 18: negated Y first, then X, then
                ' Z.
                .GetCell(row, 16).Value = -(baseNode.y)
                .GetCell(row, 17).Value = baseNode.x
                .GetCell(row, 18).Value = baseNode.z
            End With

            ' The name is recorded and row advanced only after both halves of the row are written;
            ' row is ByRef, so the caller sees the next free row.
            writtenNames.Add(plsName)
            row += 1
        End Sub
        ''' <summary>
        ''' Gives a panel's first basic node its short name from the GetText253 entry and its full
        ''' name with the suffix for index; index 1 also sets Symmetry to the GetText34 text and
        ''' lets the panel rebuild the full name.
        ''' </summary>
        Private Shared Sub AssignPlsNames(ByVal panel As Panel, ByVal index As Integer)
            If panel Is Nothing OrElse panel.BasicNodes.Count = 0 OrElse Not panel.dict.ContainsKey(StringTable.GetText253()) OrElse panel.dict(StringTable.GetText253()) = StringTable.GetText0() Then Exit Sub

            panel.BasicNodes(0).PLSName = panel.dict(StringTable.GetText253())
            panel.BasicNodes(0).FullPLSName = AppendSuffix(panel.dict(StringTable.GetText253()), index)
            If index = 1 Then
                panel.BasicNodes(0).Symmetry = StringTable.GetText34()
                panel.SetFullPLSName(panel.BasicNodes(0), Nothing, Nothing)
            End If
        End Sub
        ''' <summary>
        ''' Resolves a node name in a fixed order: a leg-combination shortcut, then the name
        ''' TowerDesigner supplies, then a name built from the panel dictionary with its suffix
        ''' adjusted.
        ''' </summary>
        Private Function ResolvePlsName(ByVal slope As Slope, ByVal panel As Panel, ByVal formula As String, ByVal index As Integer) As String
            If slope IsNot Nothing AndAlso panel IsNot Nothing Then

                ' The shortcut applies only to non-terminal leg-combination panels of type
                ' GetText319 with formula GetText188 and a usable GetText253 entry; it adds the
                ' common-node marking before the index suffix.
                If slope.IsLegCombination AndAlso Not slope.IsTerminalLegCombination AndAlso panel.PanelType = StringTable.GetText319() AndAlso formula = StringTable.GetText188() AndAlso panel.dict.ContainsKey(StringTable.GetText253()) AndAlso panel.dict(StringTable.GetText253()) <> StringTable.GetText0() Then
                    Return AppendSuffix(CreatePLS.AddCommonNode(index, panel.IsCommonNode, panel.dict(StringTable.GetText253())), index)
                End If
            End If

            Dim fullName As String = StringTable.GetText0()
            ' A full name supplied by TowerDesigner is returned as is, with no suffix adjustment.
            If TowerDesigner IsNot Nothing AndAlso TowerDesigner.TryGetFullName(panel, formula, fullName) Then Return fullName

            Dim plsName = BuildPlsName(panel, formula, index)
            Return ApplyPanelSuffix(panel, plsName, index)
        End Function
        ''' <summary>
        ''' For panels of type GetText319, swaps the trailing suffix for the one that matches index,
        ''' but only when the base name's column-2 value is GetText34, the value WriteBasicNodeRows
        ''' writes for its names; anything else returns plsName unchanged.
        ''' </summary>
        Private Function ApplyPanelSuffix(ByVal panel As Panel, ByVal plsName As String, ByVal index As Integer) As String
            If panel IsNot Nothing Then
                If panel.PanelType = StringTable.GetText319() Then
                    Dim anglePlane = StringTable.GetText0()
                    If TryStripSuffix(plsName, anglePlane) Then
                        Dim formulaValue = LookupFormulaValue(anglePlane)
                        If formulaValue = StringTable.GetText34() Then Return String.Concat(anglePlane, SuffixForIndex(anglePlane, index))
                    End If
                End If
            End If

            Return plsName
        End Function
        ''' <summary>
        ''' Splits a known trailing suffix off a name that starts with the GetText3 text; anglePlane
        ''' is reset first, so a false result always leaves it at GetText0.
        ''' </summary>
        Private Shared Function TryStripSuffix(ByVal source As String, ByRef anglePlane As String) As Boolean
            anglePlane = StringTable.GetText0()
            If String.IsNullOrWhiteSpace(source) OrElse Not source.StartsWith(StringTable.GetText3(), StringComparison.Ordinal) Then Return False

            ' A GetText11 ending drops the last two characters, and the other accepted endings
            ' drop one.
            If source.EndsWith(StringTable.GetText11(), StringComparison.Ordinal) Then
                anglePlane = source.Substring(0, source.Length - 2)
            ElseIf source.EndsWith(StringTable.GetText12(), StringComparison.Ordinal) OrElse source.EndsWith(StringTable.GetText13(), StringComparison.Ordinal) OrElse source.EndsWith(StringTable.GetText3(), StringComparison.Ordinal) Then
                anglePlane = source.Substring(0, source.Length - 1)
            End If

            Return (anglePlane <> StringTable.GetText0())
        End Function
        ''' <summary>
        ''' Returns the column-2 value stored for a name in column 1, taken from LeftCalculator when
        ''' present and otherwise from Worksheet2; Worksheet2 must be set even when LeftCalculator
        ''' is used.
        ''' </summary>
        Private Function LookupFormulaValue(anglePLSName As String) As String
            If String.IsNullOrWhiteSpace(anglePLSName) OrElse Worksheet2 Is Nothing Then Return StringTable.GetText0()
            If LeftCalculator IsNot Nothing Then
                Dim rowMaxCnt = LeftCalculator.StartRow + LeftCalculator.RowCount - 1
                ' Only rows after _lastSyncedRow are read into _formulaByName; with StartRow 5 and
                ' RowCount 10, rows 5 to 14 are read and later calls begin at row 15.
                Dim startRowInFormula = Math.Max(_lastSyncedRow + 1, LeftCalculator.StartRow)
                For row = startRowInFormula To rowMaxCnt
                    Dim anglePLS = TryCast(LeftCalculator.GetValue(row, 1), String)
                    ' The first row for each name wins; later duplicates, and edits to rows
                    ' already read, are not seen by later lookups.
                    If Not String.IsNullOrEmpty(anglePLS) AndAlso Not _formulaByName.ContainsKey(anglePLS) Then
                        ' A column-2 cell that is not a string is stored as GetText0.
                        _formulaByName.Add(anglePLS, If(TryCast(LeftCalculator.GetValue(row, 2), String), StringTable.GetText0()))
                    End If
                Next
                ' Math.Max stops _lastSyncedRow from moving backwards if the buffer later reports
                ' fewer rows.
                _lastSyncedRow = Math.Max(_lastSyncedRow, rowMaxCnt)
                Dim plsName As String = StringTable.GetText0()
                If _formulaByName.TryGetValue(anglePLSName, plsName) Then
                    Return plsName
                Else
                    Return StringTable.GetText0()
                End If
            End If
            Dim maxRow As IXLRow = Worksheet2.LastRowUsed
            If maxRow Is Nothing Then Return StringTable.GetText0()

            Dim maxRowCount As Integer = maxRow.RowNumber
            ' Without LeftCalculator, Worksheet2 is searched from row 1 to its last used row and
            ' the first match returns.
            For Row = 1 To maxRowCount
                If ((Worksheet2.Cell(Row, 1).GetString = anglePLSName)) Then
                    Return Worksheet2.Cell(Row, 2).GetString
                End If
            Next
            Return StringTable.GetText0()
        End Function
        Private Shared Function AppendSuffix(ByVal name As String, ByVal index As Integer) As String
            Return (name & SuffixForIndex(name, index))
        End Function
        Private Shared Function SuffixForIndex(ByVal name As String, ByVal index As Integer) As String
            ' Index 0, 2 and 3 map to fixed suffixes; any other index, including 1, repeats the
            ' name's first character, so name ABC with index 1 becomes ABCA, and a name equal to
            ' GetText0 gets the GetText0 suffix.
            If index = 0 Then Return StringTable.GetText12() Else If index = 2 Then Return StringTable.GetText13() Else If index = 3 Then Return StringTable.GetText11() Else If name <> StringTable.GetText0() Then Return name.Substring(0, 1)
            Return StringTable.GetText0()
        End Function
        ''' <summary>
        ''' Builds a node name from the panel dictionary value found under the formula without its
        ''' last character, then adds a one-character suffix chosen by the formula's last character,
        ''' the panel type, girder presence and index.
        ''' </summary>
        Private Shared Function BuildPlsName(ByVal panel As Panel, ByVal formula As String, ByVal index As Integer) As String
            Dim fsbRowData As String

            ' Formulas not ending in the GetText2 character must contain GetText11, GetText12 or
            ' GetText13; the first found in that order splits the key and becomes the suffix, and
            ' finding none yields GetText0.
            If (formula.Chars(formula.Length - 1) <> StringTable.GetText2()) Then
                For Each item In New List(Of String) From {StringTable.GetText11(), StringTable.GetText12(), StringTable.GetText13()}
                    If formula.Contains(item) Then
                        ' The common-node marking applies only when the formula minus its last
                        ' character is the GetText253 key and the panel is a common node.
                        Return CreatePLS.AddCommonNode(index, (Split(formula, formula.Last)(0) = StringTable.GetText253()) And panel.IsCommonNode, panel.dict(Split(formula, item)(0))) & item
                    End If
                Next
                Return StringTable.GetText0()
            ElseIf (InStr(panel.PanelType, StringTable.GetText319()) And (index = 0 Or index = 2 Or index = 3)) Then
                fsbRowData = panel.dict(Split(formula, formula.Chars(formula.Length - 1))(0)).Chars(0)
                ' With a girder, formulas GetText189, GetText208 and GetText345 all follow the
                ' index mapping used in SuffixForIndex; without one, each index reacts only to
                ' some formulas, and index 3 gives a different suffix for each.
                If panel.HasGirder Then
                    If (formula = StringTable.GetText189()) Or (formula = StringTable.GetText208()) Or (formula = StringTable.GetText345()) Then
                        If index = 0 Then
                            fsbRowData = StringTable.GetText12()
                        ElseIf index = 2 Then
                            fsbRowData = StringTable.GetText13()
                        ElseIf index = 3 Then
                            fsbRowData = StringTable.GetText11()
                        End If
                    End If
                Else
                    If (index = 0 And (formula = StringTable.GetText189() Or formula = StringTable.GetText345())) Then
                        fsbRowData = StringTable.GetText12()
                    ElseIf (index = 2 And (formula = StringTable.GetText189() Or formula = StringTable.GetText208())) Then
                        fsbRowData = StringTable.GetText13()
                    ElseIf (index = 3) Then
                        If (formula = StringTable.GetText189()) Then
                            fsbRowData = StringTable.GetText11()
                        ElseIf (formula = StringTable.GetText208()) Then
                            fsbRowData = StringTable.GetText13()
                        ElseIf (formula = StringTable.GetText345()) Then
                            fsbRowData = StringTable.GetText12()
                        End If
                    End If
                End If
                ' This branch runs only when the last character is the GetText2 character, so
                ' splitting on GetText2 yields the same key as splitting on formula.Last.
                Return CreatePLS.AddCommonNode(index, (Split(formula, formula.Last)(0) = StringTable.GetText253()) And panel.IsCommonNode, panel.dict(Split(formula, StringTable.GetText2())(0))) & fsbRowData
            Else
                fsbRowData = panel.dict(Split(formula, formula.Last)(0)).Chars(0)
                ' The InStr positions are combined with Or, so the test is nonzero when the
                ' formula or its dictionary value contains GetText340 or GetText341, and the
                ' suffix becomes GetText3.
                If (InStr(formula, StringTable.GetText340()) Or InStr(formula, StringTable.GetText341()) Or InStr(panel.dict(Split(formula, StringTable.GetText2())(0)), StringTable.GetText340()) Or InStr(panel.dict(Split(formula, StringTable.GetText2())(0)), StringTable.GetText341())) <> 0 Then
                    fsbRowData = StringTable.GetText3()
                End If
                ' A suffix equal to GetText177 is written as the GetText2 character instead.
                If fsbRowData = StringTable.GetText177() Then
                    fsbRowData = StringTable.GetText2()
                End If
                Return CreatePLS.AddCommonNode(index, (Split(formula, formula.Last)(0) = StringTable.GetText253()) And panel.IsCommonNode, panel.dict(Split(formula, StringTable.GetText2())(0))) & fsbRowData
            End If
        End Function

    End Class
End Namespace
