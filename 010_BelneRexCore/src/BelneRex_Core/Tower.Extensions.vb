' Reads tower slope rows and the chosen tower combination's leg and extension entries from a
' ClosedXML worksheet, and turns them into panels, extension slopes and wind levels.
' BuildTowerPanels first reads the slope block at _rowCursor. It then finds three named header
' rows and collects the combination's entries from column 4 rightward. Each valid entry becomes
' either a set of up to four corner panels or a single panel. An ExtensionPlacementState carries
' the running width, elevation and a pending girder from one entry to the next, so entries must be
' handled in sheet order. The lookup helpers at the end walk the resulting _slopes list by stack
' index.
Imports ClosedXML.Excel
Imports ExternalApp
Imports Resources

Namespace BelneRex_Core
    Partial Public Class Tower

        ''' <summary>
        ''' Builds extension slopes and panels for PLSData.TowerCombID, appending slopes to _slopes,
        ''' panels to the front of TowerPanels and wind levels to WindLevels, then stores the final
        ''' running widths and elevation as ExtensionData on that combination's family manager
        ''' entry.
        ''' </summary>
        Private Sub BuildTowerPanels()

            '1. Get Leg Comb Name and determine Row range
            '2. create slope based on Leg Pnts
            '3. Iterate through rows, create Initial Slopes
            '4. Initial slopes determine panels
            '5. Define panels (symmetric/non-symmetric) & assign slope Corners
            '6. Link panels with slopes
            '7. Create and link Panels with Initial Slopes
            '8. Some rows are like extension rows - those will be distributed differently.
            Dim currentWindLevelRowNumber As Integer = -1
            ' Parent slopes read from the sheet block, looked up by name from each entry's first
            ' token; kept apart from _slopes, which only receives the new extension slopes here.
            Dim tempSlopeList As New List(Of Slope)
            ' These wind flags, together with the row counter starting at -1, are passed ByRef to
            ' ProcessWindLevel, so their state carries from one entry to the next.
            Dim isFirstWindLevel As Boolean
            Dim lastWindLevelName As String = StringTable.GetText0()
            ' A non-positive count builds nothing, leaving TowerPanels, WindLevels and the family
            ' manager unchanged.
            If _endElevation <= 0 Then Exit Sub

            For i = 1 To _endElevation
                ' Each row holds a name in column 1 and base/top widths and height in columns 2 to
                ' 6; _rowCursor moves one row per slope, so it ends just past the block.
                Dim NewSlope1 As New Slope With {.slopeName = Worksheet.Cell(_rowCursor, 1).GetString}
                With NewSlope1
                    ' A column 2 matching GetText161 copies all geometry from _slopes(0), so
                    ' _slopes must already hold a slope before this runs.
                    If Worksheet.Cell(_rowCursor, 2).GetString = StringTable.GetText161() Then
                        .ExtnPrimPoint = False
                        .BaseWidthX = _slopes(0).BaseWidthX
                        .TopWidthX = _slopes(0).TopWidthX
                        .BaseWidthY = _slopes(0).BaseWidthY
                        .TopWidthY = _slopes(0).TopWidthY
                        .SlopeHt = _slopes(0).SlopeHt
                    Else
                        .ExtnPrimPoint = True
                        ' CDbl on the cell value throws if a geometry cell is not numeric.
                        .BaseWidthX = CDbl(Worksheet.Cell(_rowCursor, 2).Value)
                        .TopWidthX = CDbl(Worksheet.Cell(_rowCursor, 3).Value)
                        .BaseWidthY = CDbl(Worksheet.Cell(_rowCursor, 4).Value)
                        .TopWidthY = CDbl(Worksheet.Cell(_rowCursor, 5).Value)
                        .SlopeHt = CDbl(Worksheet.Cell(_rowCursor, 6).Value)
                    End If
                End With
                tempSlopeList.Add(NewSlope1)
                _rowCursor += 1
            Next
            ' FindRowByName throws when a header is missing; column 6 of the first header and
            ' column 7 of the second give the number of rows below each header that the row
            ' searches scan.
            Dim Row1 As Integer = FindRowByName(StringTable.GetText247())
            Dim nColumn1 As Integer = CInt(Worksheet.Cell(Row1, 6).Value)
            Dim Row2 As Integer = FindRowByName(StringTable.GetText248())
            Dim nColumn2 As Integer = CInt(Worksheet.Cell(Row2, 7).Value)
            ' The combination's row is the header row offset by the 1-based TowerCombID, e.g. a
            ' header at row 40 with ID 3 reads row 43.
            Dim row_TowerComb As Integer = FindRowByName(StringTable.GetText249()) + PLSData.TowerCombID

            Dim LegComb As New List(Of String)
            Dim c As Integer = 4
            ' Collects entries left to right until a cell's text matches GetText0(); entries that
            ' fail IsPanelSpec are kept here and skipped later.
            Do Until Worksheet.Cell(row_TowerComb, c).GetString = StringTable.GetText0()
                LegComb.Add(Worksheet.Cell(row_TowerComb, c).GetString)
                c += 1
            Loop

            ' The placement state starts from the first slope's base widths as decimals and is
            ' advanced after each entry, so each entry's structures depend on the ones built
            ' before it.
            Dim extensionPlacementState As New AlreTor.ExtensionPlacementState(CDec(_slopes(0).BaseWidthX), CDec(_slopes(0).BaseWidthY))

            ' Base widths are captured once for ExtensionData; the current values below change
            ' only when an entry counts as body extension output.
            Dim baseWidthTran As Double = _slopes(0).BaseWidthX
            Dim baseWidthLong As Double = _slopes(0).BaseWidthY
            Dim currentWidthTran As Double = 0
            Dim currentWidthLong As Double = 0
            Dim currentElevation As Double = 0
            Dim extensionSlopeCount As Integer = 0

            For r = 0 To LegComb.Count - 1
                Dim currentToeRow As String = LegComb(r)

                ' Skipping an invalid entry also drops any pending girder, so a girder only
                ' reaches the next valid entry when no invalid entry lies between them.
                If Not IsPanelSpec(currentToeRow) Then
                    extensionPlacementState.ClearPendingGirder()
                    Continue For
                End If

                ' Entry tokens: the first names a parent slope, the second an extension or leg
                ' name, and an optional third names a wind level for ProcessWindLevel.
                Dim extLegPoints() As String = Split(currentToeRow, StringTable.GetText1())
                Dim parentSlope As Slope = tempSlopeList.FirstOrDefault(Function(z) z.slopeName = extLegPoints(0))
                If parentSlope Is Nothing Then
                    Throw New InvalidOperationException(String.Format(StringTable.GetText250(), extLegPoints(0), PLSData.TowerCombID))
                End If

                ' Counts only valid entries, 1-based; it feeds panel IDs, ExtensionRowIndex and
                ' the first-entry flag passed to ProcessWindLevel.
                extensionSlopeCount += 1
                Dim hasWindLevel As Boolean = extLegPoints(1).Contains(StringTable.GetText251())
                Dim hasMoreExtensionRows As Boolean = HasValidEntryAfter(LegComb, r)
                ' A marked entry is terminal only when no valid entry follows it, and
                ' treatAsBodyExtensionOutput works out to the inverse of that; e.g. with two
                ' marked entries, the first is non-terminal body output and the second is terminal
                ' leg output.
                Dim isTerminalLegCombination As Boolean = hasWindLevel AndAlso Not hasMoreExtensionRows
                Dim treatAsBodyExtensionOutput As Boolean = Not hasWindLevel OrElse Not isTerminalLegCombination
                If hasWindLevel = True Then

                    ' The marked name is looked up below the second header; columns 3 to 6 of that
                    ' row name four corner rows, each looked up below the first header, where 0
                    ' means the corner is absent.
                    Dim firstUnderRow As Integer = FindRowInRange(extLegPoints(1), Row2, nColumn2)
                    If firstUnderRow = 0 Then Throw New InvalidOperationException(String.Format(StringTable.GetText252(), extLegPoints(1), PLSData.TowerCombID))
                    Dim origRow As New List(Of Integer)
                    For i = 1 To 4
                        origRow.Add(FindRowForName(CStr(Worksheet.Cell(firstUnderRow, 2 + i).Value), Row1, nColumn1))
                    Next
                    ' Non-terminal entries need all four corners at the same positive extension; a
                    ' terminal entry may skip corners, which are left out by the check on
                    ' prevRowNum.
                    If Not isTerminalLegCombination Then
                        ValidateGirderRows(extLegPoints(1), origRow, extensionSlopeCount)
                    End If
                    Dim leg_slope As Slope = CreateExtensionSlope(parentSlope, extensionSlopeCount, True, isTerminalLegCombination, treatAsBodyExtensionOutput)
                    ' WindCorner takes the second part of column 7 split by GetText254, or
                    ' GetText253 when column 7 matches GetText0; it is later parsed with CInt.
                    leg_slope.WindCorner = If(Worksheet.Cell(firstUnderRow, 7).GetString <> StringTable.GetText0(), Split(Worksheet.Cell(firstUnderRow, 7).GetString, StringTable.GetText254())(1), StringTable.GetText253())

                    ' Girder widths are half the running widths; the flag from
                    ' ConsumePendingGirder is set on every corner panel built for this entry.
                    Dim currentWidthOfGirderTran As Decimal = extensionPlacementState.CurrentWidthTran / 2
                    Dim currentWidthOfGirderLong As Decimal = extensionPlacementState.CurrentWidthLong / 2
                    Dim hasPendingGirder As Boolean = extensionPlacementState.ConsumePendingGirder(currentWidthOfGirderTran, currentWidthOfGirderLong)
                    Dim firstEntryStructure As AlreTor.Pat_Structure = Nothing
                    Dim lowestEntryStructure As AlreTor.Pat_Structure = Nothing
                    Dim currentPanel As Panel
                    Dim currentStructure As AlreTor.Pat_Structure
                    For i = 1 To 4
                        ' Loop index i is the 1-based corner number stored as LegCorner, while
                        ' origRow is 0-based.
                        Dim prevRowNum As Integer = origRow(i - 1)
                        If prevRowNum <> 0 Then
                            Dim extnElev As Double = CDbl(Worksheet.Cell(prevRowNum, 3).Value)
                            ' Each corner uses the parent slope geometry plus its own column 3
                            ' extension, which also gives the panel its negated elevation below.
                            currentStructure = extensionPlacementState.CreateStructure(CDec(parentSlope.BaseWidthX), CDec(parentSlope.BaseWidthY), CDec(parentSlope.TopWidthX), CDec(parentSlope.TopWidthY), CDec(parentSlope.SlopeHt), CDec(extnElev))

                            currentPanel = New Panel(-1 * CDec(extnElev), CStr(Worksheet.Cell(prevRowNum, 4).Value))

                            With currentPanel
                                .ExtnName = CStr(Worksheet.Cell(prevRowNum, 2).Value)
                                .LegCorner = i
                                .PanelID = String.Format(StringTable.GetText255(), -(tempSlopeList.IndexOf(parentSlope) + 1), extensionSlopeCount, .LegCorner)
                                .ExtensionRowIndex = extensionSlopeCount
                                .IsTerminalLegCombination = isTerminalLegCombination
                                .TreatAsBodyExtensionOutput = treatAsBodyExtensionOutput
                                .WidthOfGirderTran = currentWidthOfGirderTran
                                .WidthOfGirderLong = currentWidthOfGirderLong
                                .HasGirder = hasPendingGirder
                                ' Order matters: ApplyBodySlope reads the structure's geometry,
                                ' BuildPanelGeometry follows once widths and body slope are set,
                                ' and ComputeCG runs last on the built geometry.
                                ApplyStructureToPanel(currentPanel, currentStructure)
                                ' use this function to add slope face and body slope info
                                ApplyBodySlope(currentPanel, prevRowNum, currentStructure)
                                BuildPanelGeometry(currentPanel, StringTable.GetText0())
                                .ComputeCG()
                            End With

                            ' Both the first corner and the lowest corner by base elevation are
                            ' kept; one of them advances the placement state after the loop.
                            If firstEntryStructure Is Nothing Then firstEntryStructure = currentStructure
                            If lowestEntryStructure Is Nothing OrElse currentStructure.BElev < lowestEntryStructure.BElev Then lowestEntryStructure = currentStructure

                            ' Inserting at index 0 leaves TowerPanels ordered newest first, ahead
                            ' of any panels already in it.
                            TowerPanels.Insert(0, currentPanel)
                            leg_slope.panels.Add(currentPanel)
                            If isTerminalLegCombination Then
                                SetLegCorner(i, currentPanel)
                            End If
                        End If
                    Next
                    ' When more entries follow, all four corners must share one base height,
                    ' because the state then advances from the first corner alone.
                    If hasMoreExtensionRows AndAlso Not HasUniformPanelBase(leg_slope) Then Throw New InvalidOperationException(String.Format(StringTable.GetText256(), extLegPoints(1), extensionSlopeCount, PLSData.TowerCombID))
                    If leg_slope.panels.Count = 0 Then Throw New InvalidOperationException(String.Format(StringTable.GetText257(), extLegPoints(1), PLSData.TowerCombID))
                    ' A continuing entry takes the first panel's height, since all corners match;
                    ' a terminal entry takes the smallest corner height.
                    leg_slope.SlopeHt = CDbl(If(hasMoreExtensionRows, leg_slope.panels(0).PanelHeight, leg_slope.panels.Min(Function(z) z.PanelHeight)))
                    ' True only for exactly four panels at one base height; the common bottom
                    ' values below always come from the first panel, even when bases differ.
                    leg_slope.HasCommonLegCombinationBottom = HasUniformPanelBase(leg_slope)

                    leg_slope.CommonBottomElevation = CDbl(leg_slope.panels(0).BaseHeightZ)
                    leg_slope.CommonBottomWidthX = CDbl(leg_slope.panels(0).BaseWidthX)
                    leg_slope.CommonBottomWidthY = CDbl(leg_slope.panels(0).BaseWidthY)
                    leg_slope.nPanels = leg_slope.panels.Count
                    _slopes.Add(leg_slope)

                    ' modify current comb table value - sequentially change them in every iteration. ONLY UPDATE THE LAST VALUE OF THE EXTENSION ROW
                    Dim lastpanel As Panel = leg_slope.panels(Math.Max(0, Math.Min(leg_slope.panels.Count - 1, CInt(leg_slope.WindCorner) - 1)))
                    ' if there is no wind level, then also add w-level
                    ProcessWindLevel(currentToeRow, lastpanel, extensionSlopeCount = 1, currentWindLevelRowNumber, isFirstWindLevel, lastWindLevelName)

                    ' A continuing entry advances from the first corner, matching the uniform base
                    ' checked above; otherwise the lowest corner is used.
                    If hasMoreExtensionRows AndAlso firstEntryStructure IsNot Nothing Then
                        extensionPlacementState.AdvanceToBottom(firstEntryStructure)
                    ElseIf lowestEntryStructure IsNot Nothing Then
                        extensionPlacementState.AdvanceToBottom(lowestEntryStructure)
                    End If
                    ' Only body output updates the running totals for ExtensionData; a terminal
                    ' leg entry marks the family manager entry at TowerCombID - 1 as having a leg
                    ' panel.
                    If treatAsBodyExtensionOutput Then
                        currentWidthTran = CDbl(extensionPlacementState.CurrentWidthTran)
                        currentWidthLong = CDbl(extensionPlacementState.CurrentWidthLong)
                        currentElevation = CDbl(extensionPlacementState.CurrentElevation)
                    Else
                        GlobalProperties.G_FamilyManagerList(PLSData.TowerCombID - 1).HasLegPanel = True
                    End If
                Else
                    ' single panel leg should not revise panel name
                    Dim firstUnderRow As Integer = FindRowForName(extLegPoints(1), Row1, nColumn1)
                    ' Single-panel entries look up the second token directly below the first
                    ' header, without the corner indirection.
                    If firstUnderRow = 0 Then Throw New InvalidOperationException(String.Format(StringTable.GetText258(), extLegPoints(1), PLSData.TowerCombID))
                    ' Single-panel slopes are never leg combinations or terminal, and always count
                    ' as body extension output.
                    Dim leg_slope As Slope = CreateExtensionSlope(parentSlope, extensionSlopeCount, False, False, True)
                    Dim leg_slope_ext_elev As Double = CDbl(Worksheet.Cell(firstUnderRow, 3).Value)
                    Dim leg_slope_structure As AlreTor.Pat_Structure = extensionPlacementState.CreateStructure(CDec(parentSlope.BaseWidthX), CDec(parentSlope.BaseWidthY), CDec(parentSlope.TopWidthX), CDec(parentSlope.TopWidthY), CDec(parentSlope.SlopeHt), CDec(leg_slope_ext_elev))
                    Dim leg_slope_panel As New Panel(-1 * CDec(leg_slope_ext_elev), CStr(Worksheet.Cell(firstUnderRow, 4).Value))

                    With leg_slope_panel
                        .ExtnName = CStr(Worksheet.Cell(firstUnderRow, 2).Value)
                        ' The parent's 1-based position is negated in the ID, e.g. the third slope
                        ' in tempSlopeList gives -3.
                        .PanelID = String.Format(StringTable.GetText259(), -(tempSlopeList.IndexOf(parentSlope) + 1), extensionSlopeCount)
                        .ExtensionRowIndex = extensionSlopeCount
                        .TreatAsBodyExtensionOutput = True
                    End With
                    ApplyStructureToPanel(leg_slope_panel, leg_slope_structure)
                    ' Girder widths are read only for single-panel entries; four-corner panels
                    ' take theirs from the placement state.
                    ReadGirderWidths(leg_slope_panel, firstUnderRow)
                    ApplyBodySlope(leg_slope_panel, firstUnderRow, leg_slope_structure)
                    BuildPanelGeometry(leg_slope_panel, StringTable.GetText0())
                    leg_slope_panel.ComputeCG()
                    ' The state advances before wind handling, which only reads this panel's own
                    ' heights and type.
                    extensionPlacementState.AdvanceToBottom(leg_slope_structure)
                    ' if there is no wind level, then also add w-level
                    ProcessWindLevel(currentToeRow, leg_slope_panel, extensionSlopeCount = 1, currentWindLevelRowNumber, isFirstWindLevel, lastWindLevelName)
                    ' Only a GetText260 panel with both girder widths positive leaves a pending
                    ' girder for the next entry; every other case clears it.
                    If leg_slope_panel.PanelType = StringTable.GetText260() Then
                        If leg_slope_panel.WidthOfGirderTran > 0 AndAlso leg_slope_panel.WidthOfGirderLong > 0 Then
                            extensionPlacementState.SetPendingGirder(leg_slope_panel.WidthOfGirderTran, leg_slope_panel.WidthOfGirderLong)
                        Else
                            extensionPlacementState.ClearPendingGirder()
                        End If
                    Else
                        extensionPlacementState.ClearPendingGirder()
                    End If
                    ' Single-panel entries always update the running totals, unlike terminal leg
                    ' entries.
                    currentWidthTran = CDbl(extensionPlacementState.CurrentWidthTran)
                    currentWidthLong = CDbl(extensionPlacementState.CurrentWidthLong)
                    currentElevation = CDbl(extensionPlacementState.CurrentElevation)

                    TowerPanels.Insert(0, leg_slope_panel)
                    leg_slope.panels.Add(leg_slope_panel)
                    ' The slope height becomes this single panel's height, replacing the copied
                    ' parent height.
                    leg_slope.SlopeHt = CDbl(leg_slope_panel.PanelHeight)
                    leg_slope.nPanels = leg_slope.panels.Count
                    _slopes.Add(leg_slope)

                End If
            Next
            ' due to extension panels, wind level might shift.
            If WindLevels.Any(Function(p) p.WRow < 0) Then
                ' Negative rows are shifted to start at 3, e.g. rows -1, -3, -5 give extraRow 8
                ' and become 7, 5, 3, while a row 0 moves to 5, just after them.
                Dim extraRow As Integer = 3 + Math.Abs(WindLevels.Where(Function(p) p.WRow < 0).Min(Function(p) p.WRow))
                For Each TempWind As WindLevel In WindLevels
                    TempWind.WRow += If(TempWind.WRow < 0, extraRow, extraRow - 3)
                Next
            End If
            ' ExtensionData is written only when the final running elevation is nonzero, named
            ' from GetText2 plus the combination ID.
            If Math.Abs(currentElevation) > 0 Then
                GlobalProperties.G_FamilyManagerList(PLSData.TowerCombID - 1).Panel = New ExtensionData(StringTable.GetText2() & CStr(PLSData.TowerCombID), baseWidthTran, baseWidthLong, 0, currentWidthTran, currentWidthLong, currentElevation)
            End If

        End Sub

        ''' <summary>
        ''' Returns the first row from 1 to RowCount whose column 1 contains the text, so a shorter
        ''' name can match a longer header first; throws when none matches.
        ''' </summary>
        Private Function FindRowByName(ByVal p As String) As Integer
            For r = 1 To RowCount
                If InStr(CStr(Worksheet.Cell(r, 1).Value), p) <> 0 Then
                    Return r
                End If
            Next
            Throw New InvalidOperationException(String.Format(StringTable.GetText261(), p))
        End Function

        ''' <summary>
        ''' A valid entry splits on GetText1 into at least two parts, the first two non-blank; a
        ''' third part is allowed and read by ProcessWindLevel.
        ''' </summary>
        Private Shared Function IsPanelSpec(ByVal p As String) As Boolean
            If String.IsNullOrWhiteSpace(p) Then Return False
            Dim parts() As String = Split(p, StringTable.GetText1())
            Return parts.Length >= 2 AndAlso Not String.IsNullOrWhiteSpace(parts(0)) AndAlso Not String.IsNullOrWhiteSpace(parts(1))
        End Function

        ''' <summary>
        ''' Looks ahead for any later valid entry; this decides whether the current marked entry is
        ''' terminal.
        ''' </summary>
        Private Shared Function HasValidEntryAfter(ByVal legComb As List(Of String), ByVal currentIndex As Integer) As Boolean
            For r = currentIndex + 1 To legComb.Count - 1
                If IsPanelSpec(legComb(r)) Then Return True
            Next
            Return False
        End Function

        ''' <summary>
        ''' Copies the parent's name, widths, height and ExtnPrimPoint into a new slope flagged as
        ''' an extension row at the given stack index.
        ''' </summary>
        Private Shared Function CreateExtensionSlope(ByVal parentSlope As Slope, ByVal sloopStack As Integer, ByVal islegcomb As Boolean, ByVal isTerminalLegCombination As Boolean, ByVal treatAsBodyExtensionOutput As Boolean) As Slope
            Return New Slope With {
            .slopeName = parentSlope.slopeName,
            .BaseWidthX = parentSlope.BaseWidthX,
            .TopWidthX = parentSlope.TopWidthX,
            .BaseWidthY = parentSlope.BaseWidthY,
            .TopWidthY = parentSlope.TopWidthY,
            .SlopeHt = parentSlope.SlopeHt,
            .ExtnPrimPoint = parentSlope.ExtnPrimPoint,
            .IsExtensionRow = True,
            .ExtensionRowIndex = sloopStack,
            .IsLegCombination = islegcomb,
            .IsTerminalLegCombination = isTerminalLegCombination,
            .TreatAsBodyExtensionOutput = treatAsBodyExtensionOutput
        }
        End Function

        ''' <summary>
        ''' Exact match on column 2 in the rows just below the header, e.g. q = 50 and r = 4 scans
        ''' rows 51 to 54; returns 0 when not found.
        ''' </summary>
        Private Function FindRowInRange(ByVal p As String, ByVal q As Integer, ByVal r As Integer) As Integer
            For s = q + 1 To q + r
                If CStr(Worksheet.Cell(s, 2).Value) = p Then
                    Return s
                End If
            Next
            Return 0
        End Function

        ''' <summary>
        ''' Same scan as FindRowInRange; callers treat 0 as an absent corner or an error.
        ''' </summary>
        Private Function FindRowForName(ByVal panName As String, ByVal Row As Integer, ByVal nColumn As Integer) As Integer
            For j = Row + 1 To Row + nColumn
                If CStr(Worksheet.Cell(j, 2).Value) = panName Then
                    Return j
                End If
            Next
            Return 0 ' Return 0 if there is no toe panel
        End Function

        ''' <summary>
        ''' Throws when any corner row is missing, has column 4 matching GetText0, has a
        ''' non-positive extension, or differs in extension from the first corner.
        ''' </summary>
        Private Sub ValidateGirderRows(ByVal legCombName As String, ByVal originalRowNum As List(Of Integer), ByVal sloopStack As Integer)

            If originalRowNum.Any(Function(p) p = 0) Then
                Throw New InvalidOperationException(String.Format(StringTable.GetText262(), legCombName, sloopStack, PLSData.TowerCombID))
            End If

            Dim firstExtension As Double = CDbl(Worksheet.Cell(originalRowNum(0), 3).Value)

            For Each dummyRow As Integer In originalRowNum
                If Worksheet.Cell(dummyRow, 4).GetString = StringTable.GetText0() OrElse CDbl(Worksheet.Cell(dummyRow, 3).Value) <= 0 Then
                    Throw New InvalidOperationException(String.Format(StringTable.GetText262(), legCombName, sloopStack, PLSData.TowerCombID))
                End If
                ' Corners count as equal within 0.00002, so small rounding differences between
                ' corner rows are accepted.
                If Not AlreTor.Pat_Math.EqualApprox(CDec(firstExtension), CDec(CDbl(Worksheet.Cell(dummyRow, 3).Value)), 0.00002D) Then
                    Throw New InvalidOperationException(String.Format(StringTable.GetText263(), legCombName, sloopStack, PLSData.TowerCombID))
                End If
            Next
        End Sub

        ''' <summary>
        ''' Copies the structure's top and base widths and elevations onto the panel's X/Y/Z fields.
        ''' </summary>
        Private Shared Sub ApplyStructureToPanel(ByVal currentPanel As Panel, ByVal extensionStructure As AlreTor.Pat_Structure)
            currentPanel.TopWidthX = CDec(extensionStructure.TWT)
            currentPanel.TopWidthY = CDec(extensionStructure.TWL)
            currentPanel.TopHeightZ = CDec(extensionStructure.TElev)
            currentPanel.BaseWidthX = CDec(extensionStructure.BWT)
            currentPanel.BaseWidthY = CDec(extensionStructure.BWL)
            currentPanel.BaseHeightZ = CDec(extensionStructure.BElev)
        End Sub

        Private Sub ReadGirderWidths(ByVal currentPanel As Panel, ByVal panelRow As Integer)
            'all have to be updated for all combs
            If Worksheet.Cell(panelRow, 5).GetString <> StringTable.GetText0() Then
                ' Column 5 is either two parts split by GetText1 for transverse and longitudinal,
                ' e.g. 1.2 and 0.8, or one value used for both; more than two parts falls to the
                ' single-value path.
                Dim extGirderWidth As String = CStr(Worksheet.Cell(panelRow, 5).Value)
                Dim parts() As String = Split(extGirderWidth, StringTable.GetText1())
                If parts.Count = 2 Then
                    currentPanel.WidthOfGirderTran = CDec(Split(extGirderWidth, StringTable.GetText1())(0))
                    currentPanel.WidthOfGirderLong = CDec(Split(extGirderWidth, StringTable.GetText1())(1))
                Else
                    currentPanel.WidthOfGirderTran = CDec(extGirderWidth)
                    currentPanel.WidthOfGirderLong = CDec(extGirderWidth)
                End If
            End If
        End Sub

        Private Sub ApplyBodySlope(ByVal ExtensionPanel As Panel, ByVal prevRowNum As Integer, ByVal structure0 As AlreTor.Pat_Structure)
            ' for extesion, add body slope if it has - important for body tapered leg
            If Not (Worksheet.Cell(prevRowNum, 7).Value <> StringTable.GetText164()) Then
                ExtensionPanel.IsBodySlopeAdded = True
                ' once assigned add the slope properties to the extension panel that way we can avoid addditional looping of the towerpanels
                ExtensionPanel.BodySlopeNode = CStr(Worksheet.Cell(prevRowNum, 8).Value)
                ExtensionPanel.BodySlopeFaceNode = StringTable.GetText0() ' no need for face calculation for extension
                ' Columns 9, 10 and 12 become 0 when they match GetText161 or GetText0; the
                ' longitudinal width is computed from the structure and the transverse width, so
                ' column 11 is not read.
                ExtensionPanel.BodySlopeWidTran = CDec(If(Worksheet.Cell(prevRowNum, 9).GetString = StringTable.GetText161() Or Worksheet.Cell(prevRowNum, 9).GetString = StringTable.GetText0(), 0, Worksheet.Cell(prevRowNum, 9).Value))
                ExtensionPanel.BodySlopeHgtTran = CDec(If(Worksheet.Cell(prevRowNum, 10).GetString = StringTable.GetText161() Or Worksheet.Cell(prevRowNum, 10).GetString = StringTable.GetText0(), 0, Worksheet.Cell(prevRowNum, 10).Value))
                ' rules for slope wid long and height
                ExtensionPanel.BodySlopeWidLong = AlreTor.Pat_Math.GetSlopeLongWidth(structure0, ExtensionPanel.BodySlopeWidTran)
                ExtensionPanel.BodySlopeHgtLong = CDec(If(Worksheet.Cell(prevRowNum, 12).GetString = StringTable.GetText161() Or Worksheet.Cell(prevRowNum, 12).GetString = StringTable.GetText0(), 0, Worksheet.Cell(prevRowNum, 12).Value))
            End If
        End Sub

        ''' <summary>
        ''' Adds a wind level for a panel and moves the shared row counter down, so each call
        ''' consumes one or two negative rows that BuildTowerPanels shifts later.
        ''' </summary>
        Private Sub ProcessWindLevel(ByVal currentToeRow As String, ByVal currentPanel As Panel,
                                ByVal isFirstExtensionRow As Boolean,
                                ByRef currentWindLevelRowNumber As Integer,
                                ByRef isFirstWindLevel As Boolean,
                                ByRef lastWindLevelName As String)

            Dim parts() As String = Split(currentToeRow, StringTable.GetText1())
            ' Only three-part entries name a wind level; shorter entries fall through to the plain
            ' row step below.
            If parts.Length = 3 Then
                Dim currentWindLevelName As String = parts(2)
                ' A GetText244 level directly following a GetText245 level, whether tracked from
                ' the previous entry or from _activeWindLevel on the first entry, adds no level,
                ' resets tracking and consumes one row.
                If (isFirstExtensionRow AndAlso _activeWindLevel = StringTable.GetText245() AndAlso currentWindLevelName = StringTable.GetText244()) OrElse
                    (isFirstWindLevel AndAlso lastWindLevelName = StringTable.GetText245() AndAlso
                    currentWindLevelName = StringTable.GetText244()) Then
                    isFirstWindLevel = False
                    lastWindLevelName = StringTable.GetText0()
                    currentWindLevelRowNumber -= 1
                    Return
                End If

                currentPanel.HasWindLevel = True
                currentPanel.WindLoadLevel = currentWindLevelName
                isFirstWindLevel = True
                lastWindLevelName = currentWindLevelName
                Dim CurrentWind As New WindLevel
                ' A GetText245 level uses the panel base and leaves a row on each side, e.g.
                ' counter -1 gives WRow -2 and leaves -3; other levels use the panel top, so -1
                ' gives WRow -1 and also leaves -3.
                If currentWindLevelName = StringTable.GetText245() Then
                    CurrentWind.ELev = CDbl(currentPanel.BaseHeightZ)
                    currentWindLevelRowNumber -= 1
                    CurrentWind.WRow = currentWindLevelRowNumber
                    currentWindLevelRowNumber -= 1
                Else
                    CurrentWind.ELev = CDbl(currentPanel.TopHeightZ)
                    CurrentWind.WRow = currentWindLevelRowNumber
                    currentWindLevelRowNumber -= 2
                End If
                WindLevels.Add(CurrentWind)
                Return
            End If

            ' Without a wind level name, a panel of type other than GetText246 resets tracking and
            ' consumes one row; a GetText246 panel consumes none.
            If currentPanel.PanelType <> StringTable.GetText246() Then
                isFirstWindLevel = False
                lastWindLevelName = StringTable.GetText0()
                currentWindLevelRowNumber -= 1
            End If

        End Sub

        ''' <summary>
        ''' False for null or any panel count other than four, so a partial corner set never counts
        ''' as uniform.
        ''' </summary>
        Private Shared Function HasUniformPanelBase(ByVal leg_slope As Slope) As Boolean
            Dim baseHeight As Decimal
            If leg_slope Is Nothing OrElse leg_slope.panels.Count <> 4 Then Return False
            baseHeight = leg_slope.panels(0).BaseHeightZ
            Return leg_slope.panels.All(Function(p) p.BaseHeightZ = baseHeight)
        End Function

        ''' <summary>
        ''' Steps one slope at a time from the given stack index, down when isLower, skipping empty
        ''' slopes and those whose panels are all GetText246; any index below SlopeCount returns
        ''' from _slopes(0).
        ''' </summary>
        Private Function FindAdjacentPanel(ByVal currentSlopeStack As Integer,
                                        ByVal windLoadSlopeCornerIndex As Integer,
                                        ByVal isLower As Boolean) As Panel

            Dim SlopeCorner As Integer = windLoadSlopeCornerIndex
            Dim StepDirection As Integer = If(isLower, -1, 1)
            Dim SlopeStack As Integer = currentSlopeStack + StepDirection
            Do While SlopeStack >= 0 AndAlso SlopeStack < _slopes.Count
                If SlopeStack < SlopeCount Then
                    Return _slopes(0).panels.FirstOrDefault(Function(p) p.PanelType <> StringTable.GetText246())
                End If
                If _slopes(SlopeStack).panels.Count > 0 Then
                    If _slopes(SlopeStack).panels.All(Function(p) p.PanelType = StringTable.GetText246()) Then
                        SlopeStack += StepDirection
                        Continue Do
                    Else
                        If _slopes(SlopeStack).IsLegCombination Then
                            ' Leg combinations return the corner at the clamped 0-based index;
                            ' other slopes return their first panel not of type GetText246.
                            Return _slopes(SlopeStack).panels(Math.Min(Math.Max(SlopeCorner, 0), _slopes(SlopeStack).panels.Count - 1))
                        Else
                            Return _slopes(SlopeStack).panels.FirstOrDefault(Function(p) p.PanelType <> StringTable.GetText246())
                        End If
                    End If
                End If
                SlopeStack += StepDirection
            Loop
            Return Nothing
        End Function

        ''' <summary>
        ''' Same walk as FindAdjacentPanel, but without the type filter, so the first non-empty
        ''' slope in the direction is used.
        ''' </summary>
        Private Function FindNearestPanel(ByVal currentSlopeStack As Integer,
        ByVal windLoadSlopeCornerIndex As Integer,
        ByVal isLower As Boolean) As Panel
            Dim SlopeCorner As Integer = windLoadSlopeCornerIndex
            Dim StepDirection As Integer = If(isLower, -1, 1)
            Dim SlopeStack As Integer = currentSlopeStack + StepDirection

            Do While SlopeStack >= 0 AndAlso SlopeStack < _slopes.Count
                If SlopeStack < SlopeCount Then
                    Return _slopes(0).panels.FirstOrDefault
                End If
                If _slopes(SlopeStack).panels.Count > 0 Then
                    If _slopes(SlopeStack).IsLegCombination Then
                        Return _slopes(SlopeStack).panels(Math.Min(Math.Max(SlopeCorner, 0), _slopes(SlopeStack).panels.Count - 1))
                    Else
                        Return _slopes(SlopeStack).panels(0)
                    End If
                End If
                SlopeStack += StepDirection
            Loop
            Return Nothing
        End Function

        ''' <summary>
        ''' Returns the resolved name, or GetText0() when TryResolveNodeName fails.
        ''' </summary>
        Private Function ResolveNodeName(ByVal lowerPanel As Panel, ByVal lowerPanelLinkNode As AlreTor.Pat_Node) As String
            Dim nodeName As String = StringTable.GetText0()
            TryResolveNodeName(lowerPanel, lowerPanelLinkNode, nodeName)
            Return nodeName
        End Function

        ''' <summary>
        ''' Resolves a name for the lower panel's node that equals the link node, ignoring redundant
        ''' basic nodes, and returns False on null input or no match.
        ''' </summary>
        Private Function TryResolveNodeName(ByVal lowerPanel As Panel, ByVal lowerPanelLinkNode As AlreTor.Pat_Node, ByRef nodeName As String) As Boolean
            nodeName = StringTable.GetText0()
            If lowerPanel Is Nothing OrElse lowerPanelLinkNode Is Nothing Then Return False
            If IsRedundantNode(lowerPanel.BasicNodes, lowerPanelLinkNode) Then Return False

            Dim lowerPanelTopNode As AlreTor.Pat_Node = lowerPanel.AllNodes.FirstOrDefault(Function(n) Not IsRedundantNode(lowerPanel.BasicNodes, n) AndAlso n.Equals(lowerPanelLinkNode))
            If lowerPanelTopNode Is Nothing OrElse lowerPanelTopNode.Name = StringTable.GetText0() Then Return False

            Dim actualPanelToeNodeName As String = StringTable.GetText0()
            Dim actualPanelPlsBaseName As String = StringTable.GetText0()
            ' SplitFirstToken fills the toe name and a base part from the node name; these drive
            ' the first and third checks below.
            SplitFirstToken(lowerPanelTopNode.Name, actualPanelToeNodeName, actualPanelPlsBaseName)

            ' Priority: a non-blank mapping for the toe name in dict, then PLSName, then
            ' FullPLSName with the base part removed from its end, e.g. "AB12" with base "12"
            ' gives "AB".
            If actualPanelToeNodeName <> StringTable.GetText0() AndAlso lowerPanel.dict.ContainsKey(actualPanelToeNodeName) AndAlso
                lowerPanel.dict(actualPanelToeNodeName) <> StringTable.GetText0() Then
                nodeName = lowerPanel.dict(actualPanelToeNodeName)
                Return True
            ElseIf lowerPanelTopNode.PLSName <> StringTable.GetText0() Then
                nodeName = lowerPanelTopNode.PLSName
                Return True
            ElseIf lowerPanelTopNode.FullPLSName <> StringTable.GetText0() AndAlso actualPanelPlsBaseName <> StringTable.GetText0() AndAlso lowerPanelTopNode.FullPLSName.EndsWith(actualPanelPlsBaseName) Then
                nodeName = lowerPanelTopNode.FullPLSName.Substring(0, lowerPanelTopNode.FullPLSName.Length - actualPanelPlsBaseName.Length)
                Return True
            End If
            Return False
        End Function
    End Class
End Namespace
