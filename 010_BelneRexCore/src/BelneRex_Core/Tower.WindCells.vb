' Writes wind-load node names for a tower panel into ClosedXML worksheets and builds clearance
' drawing data for conductor arms. WriteWindCells lays names across one row and returns the next
' free column, while WriteWindRows appends rows to ReportSheet whose formulas point back at the
' source sheet and row. Both derive the same four names, from an override or from the node name's
' stem, and the same left/right flags from each arm's WindLoadAtTip, flipped by invert.
' AddArmOrigin fills _armLayouts, which ResolveArmOrigins later reads, so origins must be recorded
' before resolving. TryBuildConductorPlan validates one clearance entry and builds an ArmDrawing,
' attaching the GroundShield from BuildGroundShield.
Imports System.IO
Imports AlreTor
Imports ClosedXML.Excel
Imports DecimalPoints
Imports Resources

Namespace BelneRex_Core
Partial Public Class Tower

    ''' <summary>
    ''' Writes the node name and its derived names into consecutive cells starting at (row, column),
    ''' optionally copying each to nameSheet through WriteNameRow. Returns the column after the last
    ''' cell written, or the column unchanged when no side is flagged or spec selects nothing.
    ''' </summary>
    Private Function WriteWindCells(towerPanel As Panel, nodeName As String, row As Integer, column As Integer, spec As String, sheet As IXLWorksheet, nameSheet As IXLWorksheet, writeNames As Boolean, Optional firstOverride As String = "", Optional secondOverride As String = "", Optional invert As Boolean = False) As Integer
        Dim rightName1, rightName2, leftName As String
        ' firstOverride wins over secondOverride. An override is split on the GetText1 separator
        ' into node, first right, second right and left names; fewer than four fields throws
        ' IndexOutOfRangeException.
        If firstOverride <> StringTable.GetText0() Then
            nodeName = Split(firstOverride, StringTable.GetText1())(0)
            rightName1 = Split(firstOverride, StringTable.GetText1())(1)
            rightName2 = Split(firstOverride, StringTable.GetText1())(2)
            leftName = Split(firstOverride, StringTable.GetText1())(3)
        ElseIf secondOverride <> StringTable.GetText0() Then
            nodeName = Split(secondOverride, StringTable.GetText1())(0)
            rightName1 = Split(secondOverride, StringTable.GetText1())(1)
            rightName2 = Split(secondOverride, StringTable.GetText1())(2)
            leftName = Split(secondOverride, StringTable.GetText1())(3)
        Else
            ' Without an override, each name is the node name minus its last character plus a
            ' suffix, so for "N12A" every name starts with "N12". An empty nodeName throws here,
            ' because Substring is asked for length -1.
            rightName1 = String.Concat(nodeName.Substring(0, nodeName.Length - 1), StringTable.GetText11())
            rightName2 = String.Concat(nodeName.Substring(0, nodeName.Length - 1), StringTable.GetText12())
            leftName = String.Concat(nodeName.Substring(0, nodeName.Length - 1), StringTable.GetText13())
        End If
        Dim anyLeft, anyRight As Boolean
        ' VB's And binds tighter than Or, so each flag is (invert And Not x) Or (Not invert And
        ' x), which is invert Xor x. A missing arm reads as x = False, so it counts as flagged
        ' only when invert is True.
        Dim leftIpArm As Boolean = invert And Not If(towerPanel.LeftIP_Arm?.WindLoadAtTip, False) Or Not invert And If(towerPanel.LeftIP_Arm?.WindLoadAtTip, False)
        Dim leftIp, leftArm As Boolean
        Dim rightIpArm As Boolean = invert And Not If(towerPanel.RightIP_Arm?.WindLoadAtTip, False) Or Not invert And If(towerPanel.RightIP_Arm?.WindLoadAtTip, False)
        leftIp = invert And Not If(towerPanel.LeftIP?.WindLoadAtTip, False) Or Not invert And If(towerPanel.LeftIP?.WindLoadAtTip, False)
        Dim rightIp As Boolean = invert And Not If(towerPanel.RightIP?.WindLoadAtTip, False) Or Not invert And If(towerPanel.RightIP?.WindLoadAtTip, False)
        leftArm = invert And Not If(towerPanel.LeftArm?.WindLoadAtTip, False) Or Not invert And If(towerPanel.LeftArm?.WindLoadAtTip, False)
        Dim rightArm As Boolean = invert And Not If(towerPanel.RightArm?.WindLoadAtTip, False) Or Not invert And If(towerPanel.RightArm?.WindLoadAtTip, False)
        ' One flagged member on a side is enough to write that side's names below.
        anyLeft = leftIpArm Or leftIp Or leftArm
        anyRight = rightIpArm Or rightIp Or rightArm

        ' The node name itself is written only when at least one side is flagged.
        If anyLeft Or anyRight Then
            sheet.Cell(row, column).Value = nodeName
            column += 1
            If writeNames Then WriteNameRow(nameSheet, nodeName)
        End If

        ' InStr returns a position, and 0 means not found. Here Or mixes that Integer with
        ' Booleans (True is -1), and any nonzero result enters the branch. Setting either override
        ' also selects this full branch, whatever spec holds.
        If InStr(spec, StringTable.GetText11()) Or firstOverride <> StringTable.GetText0() Or secondOverride <> StringTable.GetText0() Then
            If anyRight Then
                ' Both right names go to the sheet as first then second, but WriteNameRow receives
                ' them in the reverse order.
                sheet.Cell(row, column).Value = rightName1
                column += 1
                sheet.Cell(row, column).Value = rightName2
                column += 1
                If writeNames Then
                    WriteNameRow(nameSheet, rightName2)
                    WriteNameRow(nameSheet, rightName1)
                End If
            End If
            If anyLeft Then
                sheet.Cell(row, column).Value = leftName
                column += 1
                If writeNames Then WriteNameRow(nameSheet, leftName)
            End If
        ElseIf InStr(spec, StringTable.GetText12()) And anyRight Then
            sheet.Cell(row, column).Value = rightName2
            column += 1
            If writeNames Then WriteNameRow(nameSheet, rightName2)
        ElseIf InStr(spec, StringTable.GetText13()) And anyLeft Then
            sheet.Cell(row, column).Value = leftName
            column += 1
            If writeNames Then WriteNameRow(nameSheet, leftName)
        End If
        ' The caller continues writing from this column, so cells are never overwritten within one
        ' row.
        Return column
    End Function


    ''' <summary>
    ''' Appends rows to ReportSheet inside a five-column block chosen by _gridRowsB: the name at
    ''' (_gridRowsB-1)*5+3, two formulas in the next two columns, and 0 in the fourth. For example,
    ''' _gridRowsB = 2 uses columns 8 to 11. Columns 1 and 2 hold a label and a case value only for
    ''' the sheet named by GetText98.
    ''' </summary>
    Private Sub WriteWindRows(towerPanel As Panel, nodeName As String, row As Integer, spec As String, sheet As IXLWorksheet, primaryFlag As Boolean, secondaryFlag As Boolean, Optional firstOverride As String = "", Optional secondOverride As String = "", Optional caseCode As String = "", Optional invert As Boolean = False)
        Dim rightName1, rightName2, leftName As String
        Dim targetRow As Integer
        Dim firstFormula, secondFormula, caseValue, caseLabel As String
        ' caseLabel is built from the _gridColsA/_gridColsB state. When both are 0, only the first
        ' call uses "0" and sets _firstLabelUsed; nothing here clears it, so every later call gets
        ' the GetText244 text.
        If _gridColsB <> 0 Then
            caseLabel = _gridColsA.ToString & StringTable.GetText160() & _gridColsB.ToString
        ElseIf Not _firstLabelUsed And _gridColsA = 0 And _gridColsB = 0 Then
            _firstLabelUsed = True
            caseLabel = _gridColsA.ToString
        ElseIf _firstLabelUsed And _gridColsA = 0 And _gridColsB = 0 Then
            caseLabel = StringTable.GetText244()
        Else
            caseLabel = _gridColsA.ToString
        End If
        ' Both formula prefixes embed the source sheet name and its row. Each is completed per
        ' written row by appending GetCachedString929 and the target row number.
        firstFormula = StringTable.GetText365() + sheet.Name + StringTable.GetCachedString928() + row.ToString
        secondFormula = StringTable.GetText365() + sheet.Name + StringTable.CachedText436() + row.ToString
        ' Writing starts below the last used cell of the block's name column. ClosedXML returns
        ' Nothing from LastCellUsed for an empty column, so that column must already hold a used
        ' cell.
        targetRow = ReportSheet.Column((_gridRowsB - 1) * 5 + 3).LastCellUsed.Address.RowNumber + 1
        ' Name derivation matches WriteWindCells: the same override precedence, the same
        ' four-field split and the same stem-plus-suffix fallback, including the failure on an
        ' empty nodeName.
        If firstOverride <> StringTable.GetText0() Then
            nodeName = Split(firstOverride, StringTable.GetText1())(0)
            rightName1 = Split(firstOverride, StringTable.GetText1())(1)
            rightName2 = Split(firstOverride, StringTable.GetText1())(2)
            leftName = Split(firstOverride, StringTable.GetText1())(3)
        ElseIf secondOverride <> StringTable.GetText0() Then
            nodeName = Split(secondOverride, StringTable.GetText1())(0)
            rightName1 = Split(secondOverride, StringTable.GetText1())(1)
            rightName2 = Split(secondOverride, StringTable.GetText1())(2)
            leftName = Split(secondOverride, StringTable.GetText1())(3)
        Else
            rightName1 = String.Concat(nodeName.Substring(0, nodeName.Length - 1), StringTable.GetText11())
            rightName2 = String.Concat(nodeName.Substring(0, nodeName.Length - 1), StringTable.GetText12())
            leftName = String.Concat(nodeName.Substring(0, nodeName.Length - 1), StringTable.GetText13())
        End If
        Dim anyLeft, anyRight As Boolean
        ' These flags are computed exactly as in WriteWindCells, so both methods agree on which
        ' sides are written for the same panel and invert value.
        Dim leftIpArm As Boolean = invert And Not If(towerPanel.LeftIP_Arm?.WindLoadAtTip, False) Or Not invert And If(towerPanel.LeftIP_Arm?.WindLoadAtTip, False)
        Dim leftIp, leftArm As Boolean
        Dim rightIpArm As Boolean = invert And Not If(towerPanel.RightIP_Arm?.WindLoadAtTip, False) Or Not invert And If(towerPanel.RightIP_Arm?.WindLoadAtTip, False)
        leftIp = invert And Not If(towerPanel.LeftIP?.WindLoadAtTip, False) Or Not invert And If(towerPanel.LeftIP?.WindLoadAtTip, False)
        Dim rightIp As Boolean = invert And Not If(towerPanel.RightIP?.WindLoadAtTip, False) Or Not invert And If(towerPanel.RightIP?.WindLoadAtTip, False)
        leftArm = invert And Not If(towerPanel.LeftArm?.WindLoadAtTip, False) Or Not invert And If(towerPanel.LeftArm?.WindLoadAtTip, False)
        Dim rightArm As Boolean = invert And Not If(towerPanel.RightArm?.WindLoadAtTip, False) Or Not invert And If(towerPanel.RightArm?.WindLoadAtTip, False)
        anyLeft = leftIpArm Or leftIp Or leftArm
        anyRight = rightIpArm Or rightIp Or rightArm
        ' The default case value depends on both flags being set, and caseCode equal to GetText207
        ' forces the GetText284 text regardless of them. The branches below may replace it.
        If primaryFlag And secondaryFlag Then
            caseValue = StringTable.GetText284()
        Else
            caseValue = StringTable.GetText253()
        End If
        If caseCode = StringTable.GetText207() Then caseValue = StringTable.GetText284()

        With ReportSheet
            ' targetRow is not advanced after this row, so the branches below start on this same
            ' row and rewrite it.
            If anyLeft Or anyRight Then
                If sheet.Name = StringTable.GetText98() Then
                    .Cell(targetRow, 1).Value = StringTable.CachedText667() & caseLabel
                    .Cell(targetRow, 2).Value = caseValue
                End If
                .Cell(targetRow, (_gridRowsB - 1) * 5 + 3).Value = nodeName
                .Cell(targetRow, (_gridRowsB - 1) * 5 + 4).FormulaA1 = firstFormula & StringTable.GetCachedString929() & targetRow.ToString
                .Cell(targetRow, (_gridRowsB - 1) * 5 + 5).FormulaA1 = secondFormula & StringTable.GetCachedString929() & targetRow.ToString
                .Cell(targetRow, (_gridRowsB - 1) * 5 + 6).Value = 0
            End If

            If InStr(spec, StringTable.GetText11()) Or firstOverride <> StringTable.GetText0() Or secondOverride <> StringTable.GetText0() Then
                ' Left comes before right. Trace with targetRow = 10 and both sides flagged: row
                ' 10 gets the node name, 11 the left name, 12 the second right name and 13 the
                ' first right name, all with case value "4". With only the left side flagged, rows
                ' 10 and 11 get case value "2".
                If anyLeft Then
                    If Not anyRight Then
                        caseValue = 2.ToString
                    Else
                        caseValue = 4.ToString
                    End If

                    If sheet.Name = StringTable.GetText98() Then
                        .Cell(targetRow, 1).Value = StringTable.CachedText667() & caseLabel
                        .Cell(targetRow, 2).Value = caseValue
                    End If
                    .Cell(targetRow, (_gridRowsB - 1) * 5 + 3).Value = nodeName
                    .Cell(targetRow, (_gridRowsB - 1) * 5 + 4).FormulaA1 = firstFormula & StringTable.GetCachedString929() & targetRow.ToString
                    .Cell(targetRow, (_gridRowsB - 1) * 5 + 5).FormulaA1 = secondFormula & StringTable.GetCachedString929() & targetRow.ToString
                    .Cell(targetRow, (_gridRowsB - 1) * 5 + 6).Value = 0

                    targetRow += 1
                    If sheet.Name = StringTable.GetText98() Then
                        .Cell(targetRow, 1).Value = StringTable.CachedText667() & caseLabel
                        .Cell(targetRow, 2).Value = caseValue
                    End If
                    .Cell(targetRow, (_gridRowsB - 1) * 5 + 3).Value = leftName
                    .Cell(targetRow, (_gridRowsB - 1) * 5 + 4).FormulaA1 = firstFormula & StringTable.GetCachedString929() & targetRow.ToString
                    .Cell(targetRow, (_gridRowsB - 1) * 5 + 5).FormulaA1 = secondFormula & StringTable.GetCachedString929() & targetRow.ToString
                    .Cell(targetRow, (_gridRowsB - 1) * 5 + 6).Value = 0
                    targetRow += 1
                End If

                If anyRight Then
                    If Not anyLeft Then
                        caseValue = 2.ToString
                        If sheet.Name = StringTable.GetText98() Then .Cell(targetRow, 2).Value = caseValue
                        targetRow += 1
                    Else
                        caseValue = 4.ToString
                    End If
                    If sheet.Name = StringTable.GetText98() Then
                        .Cell(targetRow, 1).Value = StringTable.CachedText667() & caseLabel
                        .Cell(targetRow, 2).Value = caseValue
                    End If
                    .Cell(targetRow, (_gridRowsB - 1) * 5 + 3).Value = rightName2
                    .Cell(targetRow, (_gridRowsB - 1) * 5 + 4).FormulaA1 = firstFormula & StringTable.GetCachedString929() & targetRow.ToString
                    .Cell(targetRow, (_gridRowsB - 1) * 5 + 5).FormulaA1 = secondFormula & StringTable.GetCachedString929() & targetRow.ToString
                    .Cell(targetRow, (_gridRowsB - 1) * 5 + 6).Value = 0

                    targetRow += 1
                    If sheet.Name = StringTable.GetText98() Then
                        .Cell(targetRow, 1).Value = StringTable.CachedText667() & caseLabel
                        .Cell(targetRow, 2).Value = caseValue
                    End If
                    .Cell(targetRow, (_gridRowsB - 1) * 5 + 3).Value = rightName1
                    .Cell(targetRow, (_gridRowsB - 1) * 5 + 4).FormulaA1 = firstFormula & StringTable.GetCachedString929() & targetRow.ToString
                    .Cell(targetRow, (_gridRowsB - 1) * 5 + 5).FormulaA1 = secondFormula & StringTable.GetCachedString929() & targetRow.ToString
                    .Cell(targetRow, (_gridRowsB - 1) * 5 + 6).Value = 0
                End If
            ElseIf InStr(spec, StringTable.GetText12()) And anyRight Then
                If sheet.Name = StringTable.GetText98() Then
                    .Cell(targetRow, 1).Value = StringTable.CachedText667() & caseLabel
                    .Cell(targetRow, 2).Value = 2
                End If
                .Cell(targetRow, (_gridRowsB - 1) * 5 + 3).Value = nodeName
                .Cell(targetRow, (_gridRowsB - 1) * 5 + 4).FormulaA1 = firstFormula & StringTable.GetCachedString929() & targetRow.ToString
                .Cell(targetRow, (_gridRowsB - 1) * 5 + 5).FormulaA1 = secondFormula & StringTable.GetCachedString929() & targetRow.ToString
                .Cell(targetRow, (_gridRowsB - 1) * 5 + 6).Value = 0

                targetRow += 1
                If sheet.Name = StringTable.GetText98() Then
                    .Cell(targetRow, 1).Value = StringTable.CachedText667() & caseLabel
                    .Cell(targetRow, 2).Value = 2
                End If
                .Cell(targetRow, (_gridRowsB - 1) * 5 + 3).Value = rightName2
                .Cell(targetRow, (_gridRowsB - 1) * 5 + 4).FormulaA1 = firstFormula & StringTable.GetCachedString929() & targetRow.ToString
                .Cell(targetRow, (_gridRowsB - 1) * 5 + 5).FormulaA1 = secondFormula & StringTable.GetCachedString929() & targetRow.ToString
                .Cell(targetRow, (_gridRowsB - 1) * 5 + 6).Value = 0
            ElseIf InStr(spec, StringTable.GetText13()) And anyLeft Then
                If primaryFlag And secondaryFlag Then
                    caseValue = StringTable.GetText279()
                Else
                    caseValue = StringTable.GetText284()
                End If

                If sheet.Name = StringTable.GetText98() Then
                    .Cell(targetRow, 1).Value = StringTable.CachedText667() & caseLabel
                    .Cell(targetRow, 2).Value = caseValue
                End If
                .Cell(targetRow, (_gridRowsB - 1) * 5 + 3).Value = nodeName
                .Cell(targetRow, (_gridRowsB - 1) * 5 + 4).FormulaA1 = firstFormula & StringTable.GetCachedString929() & targetRow.ToString
                .Cell(targetRow, (_gridRowsB - 1) * 5 + 5).FormulaA1 = secondFormula & StringTable.GetCachedString929() & targetRow.ToString
                .Cell(targetRow, (_gridRowsB - 1) * 5 + 6).Value = 0

                targetRow += 1
                If sheet.Name = StringTable.GetText98() Then
                    .Cell(targetRow, 1).Value = StringTable.CachedText667() & caseLabel
                    .Cell(targetRow, 2).Value = caseValue
                End If
                .Cell(targetRow, (_gridRowsB - 1) * 5 + 3).Value = leftName
                .Cell(targetRow, (_gridRowsB - 1) * 5 + 4).FormulaA1 = firstFormula & StringTable.GetCachedString929() & targetRow.ToString
                .Cell(targetRow, (_gridRowsB - 1) * 5 + 5).FormulaA1 = secondFormula & StringTable.GetCachedString929() & targetRow.ToString
                .Cell(targetRow, (_gridRowsB - 1) * 5 + 6).Value = 0
            End If
        End With
    End Sub


    ''' <summary>
    ''' Maps indexes 1 to 53 to fixed texts. Any other index, including 0 and negatives, yields the
    ''' GetText0 text, so callers cannot tell an unknown index from that text.
    ''' </summary>
    Private Shared Function GetCaseLabel(index As Integer) As String
        Dim label As String
        Select Case index
            Case 1
                label = StringTable.GetText162()
            Case 2
                label = StringTable.GetText169()
            Case 3
                label = StringTable.GetText170()
            Case 4
                label = StringTable.GetCachedString930()
            Case 5
                label = StringTable.GetCachedString931()
            Case 6
                label = StringTable.GetText172()
            Case 7
                label = StringTable.GetText10()
            Case 8
                label = StringTable.GetText174()
            Case 9
                label = StringTable.GetText175()
            Case 10
                label = StringTable.GetText176()
            Case 11
                label = StringTable.GetText177()
            Case 12
                label = StringTable.GetText178()
            Case 13
                label = StringTable.GetText179()
            Case 14
                label = StringTable.GetText180()
            Case 15
                label = StringTable.GetText181()
            Case 16
                label = StringTable.GetText2()
            Case 17
                label = StringTable.GetCachedString932()
            Case 18
                label = StringTable.GetText364()
            Case 19
                label = StringTable.GetText3()
            Case 20
                label = StringTable.GetText339()
            Case 21
                label = StringTable.GetCachedString933()
            Case 22
                label = StringTable.GetText163()
            Case 23
                label = StringTable.GetCachedString934()
            Case 24
                label = StringTable.GetText12()
            Case 25
                label = StringTable.GetText13()
            Case 26
                label = StringTable.GetCachedString935()
            Case 27
                label = StringTable.GetCachedString936()
            Case 28
                label = StringTable.GetCachedString937()
            Case 29
                label = StringTable.GetCachedString938()
            Case 30
                label = StringTable.GetCachedString939()
            Case 31
                label = StringTable.GetCachedString940()
            Case 32
                label = StringTable.GetCachedString941()
            Case 33
                label = StringTable.GetCachedString942()
            Case 34
                label = StringTable.GetCachedString943()
            Case 35
                label = StringTable.GetCachedString944()
            Case 36
                label = StringTable.GetCachedString945()
            Case 37
                label = StringTable.GetCachedString946()
            Case 38
                label = StringTable.GetCachedString947()
            Case 39
                label = StringTable.GetCachedString948()
            Case 40
                label = StringTable.GetCachedString949()
            Case 41
                label = StringTable.GetCachedString950()
            Case 42
                label = StringTable.GetCachedString951()
            Case 43
                label = StringTable.GetCachedString952()
            Case 44
                label = StringTable.GetCachedString953()
            Case 45
                label = StringTable.GetCachedString954()
            Case 46
                label = StringTable.GetCachedString955()
            Case 47
                label = StringTable.GetCachedString956()
            Case 48
                label = StringTable.GetCachedString957()
            Case 49
                label = StringTable.GetCachedString958()
            Case 50
                label = StringTable.GetCachedString959()
            Case 51
                label = StringTable.GetCachedString960()
            Case 52
                label = StringTable.GetCachedString961()
            Case 53
                label = StringTable.GetCachedString962()
            Case Else
                label = StringTable.GetText0()
        End Select
        Return label
    End Function


    ''' <summary>
    ''' Records the plan origin for an arm once. A Nothing arm is ignored, and the first origin
    ''' recorded for an arm wins, so later calls with other coordinates for the same arm have no
    ''' effect.
    ''' </summary>
    Private Sub AddArmOrigin(arm As AlreTor.Pat_Arm, x As Decimal, y As Decimal)
        If arm Is Nothing Then Return
        If _armLayouts.ContainsKey(arm) Then Return
        _armLayouts.Add(arm, New DecimalPoint(x, y))
    End Sub


    ''' <summary>
    ''' Copies each recorded origin onto its ArmDrawing. Drawings whose arm has no origin are
    ''' reported through ReportClearanceError and removed. ToList takes a snapshot first, because
    ''' removing from results while enumerating it directly would throw InvalidOperationException.
    ''' </summary>
    Private Sub ResolveArmOrigins(results As List(Of ClearanceResult))
        For Each drawing As ArmDrawing In results.OfType(Of ArmDrawing)().ToList()
            Dim origin As DecimalPoint = Nothing
            If _armLayouts.TryGetValue(drawing.SourceArm, origin) Then
                drawing.PlanOrigin = origin
            Else
                ReportClearanceError(drawing.SourcePanel, drawing.Side, drawing.SourcePlacement, StringTable.GetCachedString963())
                results.Remove(drawing)
            End If
        Next
    End Sub


    ''' <summary>
    ''' Collects every validation problem before giving up, so the caller receives them all joined
    ''' into one errorText. On failure, drawing stays Nothing and the result is False. On success,
    ''' errorText is Nothing and the drawing is fully populated.
    ''' </summary>
    Private Function TryBuildConductorPlan(entry As ClearanceEntry, datum As Decimal, ByRef drawing As ArmDrawing, ByRef errorText As String) As Boolean
        drawing = Nothing
        Dim errors As New List(Of String)
        Dim placement As AlreTor.Pat_Arm.ClearanceData = entry.ClearanceData
        Dim arm As AlreTor.Pat_Arm = entry.Arm
        Dim pilotNode As AlreTor.Pat_Node = Nothing
        Dim mirrorNode As AlreTor.Pat_Node = Nothing

        ' Only the two side values GetText183 and GetText184 are accepted. GetText183 later gives
        ' the positive side sign and the positive shield offset.
        If entry.Side <> StringTable.GetText183() AndAlso entry.Side <> StringTable.GetText184() Then
            errors.Add(StringTable.GetCachedString964())
        End If

        ' At least three basic nodes are required, because BasicNodes(2) anchors ArmBottomPlane
        ' below. The mirror node is looked up at the pilot's (x, -y, z). Lookup failures arrive as
        ' InvalidDataException and are collected; other exceptions propagate.
        If arm Is Nothing OrElse arm.BasicNodes Is Nothing OrElse arm.BasicNodes.Count < 3 Then
            errors.Add(StringTable.GetCachedString965())
        ElseIf placement IsNot Nothing Then
            Try
                Dim context = String.Format(StringTable.CachedText454(), entry.Panel?.PanelID, entry.Side)
                pilotNode = FindNodeByNameAndIndex(arm.BasicNodes, arm.AllNodes, placement.Clearance1P, context, placement.ClrID, StringTable.CachedText497())
                mirrorNode = FindNodeByCoordinates(arm.BasicNodes, arm.AllNodes, pilotNode.x, -pilotNode.y, pilotNode.z, context, placement.ClrID, StringTable.GetCachedString966())
            Catch ex As InvalidDataException
                errors.Add(ex.Message)
            End Try
        End If

        Dim clearance As AlreTor.Pat_Arm.Clearance = placement?.ConductorClearance
        Dim bundleType As String = Nothing
        Dim spacing, widthSpacing As Decimal?
        Dim swings As List(Of SwingPoint) = Nothing
        If clearance Is Nothing Then
            errors.Add(StringTable.GetCachedString967())
        Else
            ' ValidateClearance errors and a failed swing-data read are added to the same list. On
            ' success, TryReadSwingData fills bundleType, spacing, widthSpacing and swings for the
            ' drawing.
            errors.AddRange(ValidateClearance(clearance, placement.UsePilot))
            Dim readError As String = Nothing
            If Not TryReadSwingData(clearance, bundleType, spacing, widthSpacing, swings, readError, False) Then
                errors.Add(readError)
            End If
        End If

        ' Nothing past this point runs with missing nodes or clearance, so the dereferences below
        ' rely on this check.
        If errors.Count > 0 Then
            errorText = String.Join(StringTable.GetCachedString968(), errors)
            Return False
        End If

        ' The node with the greater y becomes the front node, and a tie keeps the pilot in front.
        ' With pilot y = 1.2 the mirror has y = -1.2, so the pilot is the front node.
        Dim frontNode As AlreTor.Pat_Node = If(pilotNode.y >= mirrorNode.y, pilotNode, mirrorNode)
        Dim backNode As AlreTor.Pat_Node = If(pilotNode.y >= mirrorNode.y, mirrorNode, pilotNode)
        Dim insulator As AlreTor.Pat_Arm.Clearance.Insulator = clearance.TensionFrontInsulator
        Dim upperArm As AlreTor.Pat_Arm = FindNearestArm(CollectArmsForSide(entry.Side), arm)
        Dim towerPanel As Panel = FindNearestPanel(CollectPanels(), entry.Panel, arm, entry.Side)

        ' Doubles the insulator's deviation angle and converts it from degrees to radians: 15
        ' gives 30·π/180 ≈ 0.5236. Inside takes the side's sign and Outside the opposite sign, so
        ' GetText183 with Outside gives -0.5236. Any other direction keeps the value unsigned.
        Dim deviation As Decimal = insulator.DeviationAngle * 2D * CDec(Math.PI) / 180D
        Dim sideSign As Decimal = If(entry.Side = StringTable.GetText183(), 1D, -1D)

        If clearance.DeviationDirection = AlreTor.Pat_Enums.DeviationEnum.Inside Then
            deviation = sideSign * Math.Abs(deviation)
        End If

        If clearance.DeviationDirection = AlreTor.Pat_Enums.DeviationEnum.Outside Then
            deviation = -sideSign * Math.Abs(deviation)
        End If

        ' The drawing name combines the tower combination ID, panel ID, side and clearance ID. All
        ' insulator and jumper lengths are scaled by 1000, and ArmTopPlane is Nothing when no
        ' nearest upper arm is found.
        drawing = New ArmDrawing(String.Format(StringTable.CachedText457(), Me.PLSData.TowerCombID, entry.Panel?.PanelID, entry.Side, placement.ClrID)) With {
            .SourceArm = arm,
            .SourcePanel = entry.Panel,
            .SourcePlacement = placement,
            .Side = entry.Side,
            .FrontPlanPoint = ToScaledNode(frontNode),
            .BackPlanPoint = ToScaledNode(backNode),
            .PilotPlanPoint = ToScaledNode(pilotNode),
            .ElevationPoint = ToPlanPoint(pilotNode, datum, False),
            .FrontPlanPlane = BuildInsulatorLine(arm, True),
            .BackPlanPlane = BuildInsulatorLine(arm, False),
            .TowerPlane = PanelSegment(towerPanel, entry.Side, datum),
            .ArmBottomPlane = MakeSegment(arm.BasicNodes(2), GetArmEndNode(arm, False), datum),
            .ArmTopPlane = If(upperArm Is Nothing, Nothing, MakeSegment(upperArm.BasicNodes(2), GetArmEndNode(upperArm, True), datum)),
            .StrainPlateWidth = insulator.StrainPlateWidth * 1000,
            .DeviationRadians = deviation,
            .InsulatorLength = insulator.MaxInsulatorLength * 1000,
            .DownDrop = insulator.DownDropDistance * 1000,
            .JumperDepth = clearance.JumperDepth * 1000,
            .BundleType = bundleType,
            .Spacing = spacing,
            .WidthSpacing = widthSpacing,
            .Swings = swings
        }

        ' Pilot count, hanger and length are set only when the clearance has a pilot and the
        ' placement uses it; otherwise they keep ArmDrawing's defaults.
        If clearance.HasPilot AndAlso placement.UsePilot Then
            drawing.PilotCount = If(clearance.IsOnePilot, 1, 2)
            drawing.PilotHanger = clearance.PilotInsulator.HangarLength * 1000
            drawing.PilotLength = clearance.PilotInsulator.MaxInsulatorLength * 1000
        End If

        errorText = Nothing
        ' The shield may be Nothing when the arm has no conductor circuit, so consumers of the
        ' drawing must allow for that.
        drawing.GroundShield = BuildGroundShield(entry, datum)

        Return True

    End Function


    ''' <summary>
    ''' Returns Nothing when the arm or its conductor circuit is missing. Otherwise it always
    ''' returns a shield with its ground and sag values, scaled by 1000, but sets ShieldPoint only
    ''' when the arm point is found and ShieldingAngle is positive.
    ''' </summary>
    Private Function BuildGroundShield(entry As ClearanceEntry, datum As Decimal) As GroundShield
        Dim circuit As AlreTor.Pat_Arm.Circuit = entry.Arm?.ConductorCircuit
        If circuit Is Nothing Then Return Nothing
        Dim armPoint As DecimalPoint = GergindekiPlN(CollectPanels(), entry.Arm, entry.Side, datum)
        Dim shieldPoint As DecimalPoint = Nothing
        If armPoint IsNot Nothing AndAlso circuit.ShieldingAngle > 0D Then
            ' The shield point is offset from the arm point by LimitSpan toward the entry's side
            ' and lowered by MidSpan, both scaled by 1000. With LimitSpan 2 and side GetText183, X
            ' grows by 2000; on the other side it shrinks by 2000.
            shieldPoint = New DecimalPoint(armPoint.X + If(entry.Side = StringTable.GetText183(), LimitSpan, -LimitSpan) * 1000, armPoint.Y - MidSpan * 1000)
        End If
        ' GroundY lies below the datum by the extension height plus the base span, scaled by 1000.
        ' ExtnHeight 3 and BaseSpan 30 give -33000.
        Return New GroundShield With {
            .ShieldPoint = shieldPoint,
            .GroundY = (ExtnHeight + BaseSpan) * -1000D,
            .RequiredGroundClearance = circuit.GroundClear * 1000D,
            .MaximumSag = circuit.MaxCondSag * 1000D,
            .SagError = circuit.SagError * 1000D
        }
    End Function


End Class
End Namespace
