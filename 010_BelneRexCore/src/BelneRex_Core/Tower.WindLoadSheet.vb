' Builds one worksheet's table of tower panels and wind-load rows, and registers the sheet as a
' five-column header group in ReportSheet. Rows go down from row 3. Panel rows fill columns 18 to
' 27. WriteWindLoadRows adds extra rows at wind-level boundaries. Columns 28 and 29 are merged per
' segment once a segment closes. Two passes share the row cursor, segment flags, level indices and
' the grid-position fields read around each WriteWindLoadRows call. The first pass walks the extra
' slopes beyond SlopeCount from the top wind level down, and the second walks the main slopes from
' level 0 up. Option Strict Off lets InStr's integer result act directly as an If condition.
Option Strict Off
Imports ClosedXML.Excel
Imports AlreTor
Imports Resources

Namespace BelneRex_Core
Partial Public Class Tower

    ''' <summary>
    ''' Writes the whole table into p. pt1 is placed in the title cell and in every column-24
    ''' formula. Each call advances _gridRowsB, so calls on successive sheets take successive column
    ''' groups in ReportSheet.
    ''' </summary>
    Private Sub WriteTowerSheet(ByVal p As IXLWorksheet, ByVal pt1 As Integer)
        Dim i, J As Integer
        ' kt is the next row to write. It starts at 3, just below the header row 2. Every panel
        ' row and every boundary row moves it on by one or more.
        Dim kt As Integer = 3
        ' First row of the current segment. It is the top of the merged ranges in columns 28 and
        ' 29 and the lower bound in each segment-end formula in column 30.
        Dim LastPanelCategoryStartRow As Integer = 3
        ' These collect one reference per panel row of the current segment. They are written into
        ' the merged cells and reset when the segment closes.
        Dim SupPList, InfPList As String
        SupPList = StringTable.CachedText385()
        InfPList = StringTable.CachedText385()

        ' StartT is set once and never cleared, so each "segment start" branch below fires at most
        ' once per call, across both passes. EndT is cleared after every segment closes.
        Dim StartT, EndT, IsHeading As Boolean
        Dim lT, LP As Integer
        ' cs indexes SortedWindLevels. The WRow values of entries cs and cs+1 bound the rows that
        ' columns 26 and 27 refer to. It advances once per closed segment, so entry cs+1 has to
        ' exist for every panel row written.
        Dim cs As Integer = 0
        ' Neighbour panels handed to WriteWindLoadRows. In the first pass they keep these
        ' placeholder panels unless PP3 is replaced below. In the second pass they are recomputed
        ' for each panel.
        Dim PP2 As New Panel(Decimal.Zero, StringTable.GetText173())
        Dim PP3 As New Panel(Decimal.Zero, StringTable.GetText173())
        ' -1 means no 246-type panel is pending. When one is met, its slope and panel index are
        ' held here until the next label is written, which then carries its label too, and the
        ' pair is reset.
        Dim PatiFound As Integer = (-1)
        Dim EpiFound As Integer

        ' Index into WindLevels. The first pass starts at the last entry and counts down, and the
        ' second pass restarts at 0 and counts up.
        Dim CSLabels As Integer = WindLevels.Count - 1

        StartT = False
        EndT = False

        ' Each call gets a five-column block in ReportSheet starting at column (_gridRowsB-1)*5+3.
        ' The first call uses columns 3 to 6, and the second starts at column 8.
        _gridRowsB += 1
        ReportSheet.Cell(1, (_gridRowsB - 1) * 5 + 3).Value = StringTable.CachedText720() & _gridRowsB
        ReportSheet.Cell(2, (_gridRowsB - 1) * 5 + 3).Value = p.Name
        ReportSheet.Cell(3, (_gridRowsB - 1) * 5 + 3).Value = StringTable.CachedText721()
        ReportSheet.Cell(3, (_gridRowsB - 1) * 5 + 4).Value = String.Format(StringTable.CachedText722(), Label)
        ReportSheet.Cell(3, (_gridRowsB - 1) * 5 + 5).Value = String.Format(StringTable.CachedText723(), Label)
        ReportSheet.Cell(3, (_gridRowsB - 1) * 5 + 6).Value = String.Format(StringTable.CachedText724(), Label)

        ' Only the first call clears the front sheet and reloads used names from it. IsHeading
        ' carries that first-call state into every WriteWindLoadRows call.
        If _gridRowsB = 1 Then
            IsHeading = True
            _frontIPSheet.Cells().Clear(XLClearOptions.All)
            LoadUsedNames(_frontIPSheet)
        Else
            IsHeading = False
        End If

        ' Row 2 holds the headers for columns 18 to 30 and 32, which the data rows below fill in
        ' the same order.
        p.Range(StringTable.CachedText725()).Merge()
        p.Cell(StringTable.CachedText726()).Value = StringTable.CachedText727() & pt1 & StringTable.CachedText671()

        p.Cell(2, 18).Value = String.Format(StringTable.CachedText728(), Grade)
        ' The same ExportOptions.OP flag picks the header texts here and in column 25. Below, it
        ' also picks between a plain LongCG value and a formula in column 19.
        p.Cell(2, 19).Value = If(App.ExportOptions.OP, String.Format(StringTable.CachedText677(), TowerName), String.Format(StringTable.CachedText676(), TowerName))
        p.Cell(2, 20).Value = StringTable.CachedText678()
        p.Cell(2, 21).Value = StringTable.CachedText679()
        p.Cell(2, 22).Value = StringTable.CachedText680()
        p.Cell(2, 23).Value = String.Format(StringTable.CachedText681(), Tag)
        p.Cell(2, 24).Value = String.Format(StringTable.CachedText682(), Label)
        p.Cell(2, 25).Value = If(App.ExportOptions.OP, String.Format(StringTable.CachedText684(), TowerName), String.Format(StringTable.CachedText683(), TowerName))
        p.Cell(2, 26).Value = String.Format(StringTable.CachedText685(), Label)
        p.Cell(2, 27).Value = String.Format(StringTable.CachedText686(), Label)
        p.Cell(2, 28).Value = String.Format(StringTable.CachedText687(), Label)
        p.Cell(2, 29).Value = String.Format(StringTable.CachedText688(), Label)
        p.Cell(2, 30).Value = String.Format(StringTable.CachedText689(), Label)
        p.Cell(2, 32).Value = StringTable.CachedText729()

        Dim SupNodes, InfNodes As String
        Dim curPanel, wpi As Panel
        Dim cursor As PanelCursor = Nothing

        '-------------------------------------------------------------------
        '   Ανάγνωση όλων των πάνελ και καταγραφή στο υπό επεξεργασία sheet
        '-------------------------------------------------------------------
        If _slopes.Count <> SlopeCount Then
            ' Runs only when _slopes holds more slopes than SlopeCount, and visits just those
            ' extra slopes, from the last one back down to index SlopeCount.
            For i = _slopes.Count - 1 To SlopeCount Step -1
                ' Gives each extra slope a negative column position. With six slopes and
                ' SlopeCount 4, slope 5 gets -2 and slope 4 gets -1.
                _gridColsA = 0 - (i + 1 - SlopeCount)
                For J = 0 To _slopes(i).panels.Count - 1
                    curPanel = _slopes(i).panels(J)
                    ' A 246-type panel gets no row of its own. Only its position is kept so that
                    ' the next written label can include it.
                    If curPanel.PanelType = StringTable.GetText246() Then
                        PatiFound = i
                        EpiFound = J
                    Else
                        If curPanel.PanelType = StringTable.GetText319() Then
                            ' For a 319-type panel, the node strings come from Node1P and Node2P
                            ' of panels 0 to 3 of the same slope, whatever J is, so such a slope
                            ' needs at least four panels. The strings go to the next
                            ' WriteWindLoadRows call and are then cleared.
                            SupNodes = String.Format(StringTable.CachedText730(), _slopes(i).panels(0).Node1P, _slopes(i).panels(1).Node1P, _slopes(i).panels(2).Node1P, _slopes(i).panels(3).Node1P)
                            InfNodes = String.Format(StringTable.CachedText730(), _slopes(i).panels(0).Node2P, _slopes(i).panels(1).Node2P, _slopes(i).panels(2).Node2P, _slopes(i).panels(3).Node2P)
                        Else
                            SupNodes = StringTable.GetText0()
                            InfNodes = StringTable.GetText0()
                        End If

                        ' A 319-type panel without a wind level is skipped entirely: no rows are
                        ' written and kt does not move.
                        If Not (curPanel.PanelType = StringTable.GetText319() And Not curPanel.HasWindLevel) Then
                            ' Segment start at a panel's base height, within 0.00002. The boundary
                            ' row is written at kt before the panel row. On the first write, the
                            ' boundary goes to row 3, the panel to row 4, and
                            ' LastPanelCategoryStartRow moves from 3 to 4.
                            If Pat_Math.EqualApprox(curPanel.BaseHeightZ, CDec(WindLevels(CSLabels).ELev), 0.00002D) And StartT = False Then
                                StartT = True
                                LastPanelCategoryStartRow += 1
                                p.Cell(kt, 30).FormulaA1 = StringTable.CachedText731() & kt + 1
                                WriteWindLoadRows(_slopes(i).panels(J), kt, p, _frontIPSheet, IsHeading, PP2, PP3, SupNodes, InfNodes)
                                SupNodes = StringTable.GetText0()
                                InfNodes = StringTable.GetText0()
                                kt += 1
                            End If
                            ' At SpecialLevelIndex, the segment ends at WindLevels(0). Otherwise
                            ' it ends one level below CSLabels, matching this pass's downward
                            ' walk.
                            If CSLabels = SpecialLevelIndex Then
                                If Pat_Math.EqualApprox(curPanel.BaseHeightZ, CDec(WindLevels(0).ELev), 0.00002D) Then
                                    EndT = True
                                    p.Cell(kt, 30).FormulaA1 = StringTable.CachedText731() & kt + 1 & StringTable.CachedText732() & LastPanelCategoryStartRow
                                    ' This writes the row for slope 0's first non-246 panel, not
                                    ' the current panel.
                                    If _slopes(0).panels(0).PanelType <> StringTable.GetText246() Then
                                        WriteWindLoadRows(_slopes(0).panels(0), kt, p, _frontIPSheet, IsHeading, PP2, PP3, SupNodes, InfNodes)
                                    ElseIf _slopes(0).panels.Count > 1 Then
                                        WriteWindLoadRows(_slopes(0).panels(1), kt, p, _frontIPSheet, IsHeading, PP2, PP3, SupNodes, InfNodes)
                                    End If
                                    SupNodes = StringTable.GetText0()
                                    InfNodes = StringTable.GetText0()
                                    ' kt advances even when neither branch above wrote a boundary
                                    ' row, which leaves a row holding only the column-30 formula.
                                    kt += 1
                                End If
                            Else
                                ' Base-height segment end. The boundary row again goes above the
                                ' panel row, so the panel row lands at kt+1.
                                If Pat_Math.EqualApprox(curPanel.BaseHeightZ, CDec(WindLevels(CSLabels - 1).ELev), 0.00002D) Then
                                    EndT = True
                                    p.Cell(kt, 30).FormulaA1 = StringTable.CachedText731() & kt + 1 & StringTable.CachedText732() & LastPanelCategoryStartRow
                                    WriteWindLoadRows(_slopes(i).panels(J), kt, p, _frontIPSheet, IsHeading, PP2, PP3, SupNodes, InfNodes)
                                    SupNodes = StringTable.GetText0()
                                    InfNodes = StringTable.GetText0()
                                    kt += 1
                                End If
                            End If

                            ' Column 18 label. If a 246-type panel is pending, its label minus its
                            ' first character is appended through CachedText694, and the pending
                            ' indices are cleared.
                            If PatiFound = -1 Then
                                ' A 319-type panel is labelled from PanelLabels(i, 2) and
                                ' PanelLabels(i, 3), dropping the first character of the latter.
                                ' Other panels use their own PanelLabels entry.
                                p.Cell(kt, 18).FormulaA1 = If(curPanel.PanelType = StringTable.GetText319(), String.Format(StringTable.CachedText693(), PanelLabels(i, 2), PanelLabels(i, 3).Remove(0, 1)), String.Format(StringTable.CachedText692(), PanelLabels(i, J)))
                            Else
                                p.Cell(kt, 18).FormulaA1 = If(curPanel.PanelType = StringTable.GetText319(), String.Format(StringTable.CachedText693(), PanelLabels(i, 2), PanelLabels(i, 3).Remove(0, 1)), String.Format(StringTable.CachedText692(), PanelLabels(i, J))) & String.Format(StringTable.CachedText694(), PanelLabels(PatiFound, EpiFound).Remove(0, 1))
                                PatiFound = -1
                                EpiFound = -1
                            End If

                            ' With OP set, the panel's LongCG is stored as a plain value.
                            ' Otherwise a formula on the same row computes the cell.
                            If App.ExportOptions.OP Then
                                p.Cell(kt, 19).Value = curPanel.LongCG
                            Else
                                p.Cell(kt, 19).FormulaA1 = String.Format(StringTable.CachedText695(), kt)
                            End If
                            ' Column 20 refers to ArmSheet. A 319-type panel refers to the indices
                            ' of panels 2 and 3 of its slope, and other panels refer to their own
                            ' index.
                            p.Cell(kt, 20).FormulaA1 = If(curPanel.PanelType = StringTable.GetText319(), String.Format(StringTable.CachedText734(), kt, ArmSheet.Name, PanelIndices(i, 2), ArmSheet.Name, PanelIndices(i, 3)), String.Format(StringTable.CachedText733(), kt, ArmSheet.Name, PanelIndices(i, J)))
                            ' The column-21 formula repeats one MainSheet range many times:
                            ' AltColumnIndex+2 through AltColumnIndex+2+AltSpanOffset-1, plus
                            ' column AltColumnIndex. For example, AltColumnIndex 5 and
                            ' AltSpanOffset 3 give columns 7 to 9 and column 5. The argument order
                            ' has to match the placeholders in CachedText735.
                            p.Cell(kt, 21).FormulaA1 = String.Format(StringTable.CachedText735(), kt, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                                     MainSheet.Name, AltColumnIndex, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                                     MainSheet.Name, AltColumnIndex, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                                     kt, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                                     kt, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                                     kt, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                                     MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1, kt, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                                     MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1, kt, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                                     MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1, kt, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                                     MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1, kt, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                                     MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1, kt, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1)
                            ' On sheets whose name contains CachedText699, the computed column-21
                            ' formula is replaced by the constant 1.
                            If InStr(p.Name, StringTable.CachedText699()) Then p.Cell(kt, 21).Value = 1
                            ' Same construction as column 21, but using ColumnIndex and SpanOffset
                            ' with the CachedText736 pattern.
                            p.Cell(kt, 22).FormulaA1 = String.Format(StringTable.CachedText736(), kt, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                                     MainSheet.Name, ColumnIndex, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                                     MainSheet.Name, ColumnIndex, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                                     kt, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                                     kt, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                                     kt, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                                     MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1, kt, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                                     MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1, kt, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                                     MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1, kt, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                                     MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1, kt, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                                     MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1, kt, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1)
                            ' Column 23 points at MaxLoad on MainSheet. The next line switches it
                            ' to AltMaxLoad on the same sheets that get the constant in column 21.
                            p.Cell(kt, 23).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText389() & MaxLoad

                            If InStr(p.Name, StringTable.CachedText699()) Then p.Cell(kt, 23).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText389() & AltMaxLoad
                            p.Cell(kt, 24).FormulaA1 = StringTable.CachedText737() & kt & StringTable.CachedText702() & pt1 & StringTable.CachedText738() & kt & StringTable.CachedText739() & kt & StringTable.CachedText740() & pt1 & StringTable.CachedText741() & kt
                            ' Column 25 chains row to row. At row 4 it uses only its own row. Any
                            ' later row refers to the row above as well, so inserting or moving
                            ' rows breaks the chain unless this is rebuilt.
                            p.Cell(kt, 25).FormulaA1 = If(kt = 4, String.Format(StringTable.CachedText743(), kt), String.Format(StringTable.CachedText742(), kt - 1, kt))
                            ' lT and LP are the rows strictly between two consecutive sorted wind
                            ' levels. WRow 10 and 20 give rows 11 to 19 for the column 26 and 27
                            ' formulas.
                            lT = SortedWindLevels(cs).WRow + 1
                            LP = SortedWindLevels(cs + 1).WRow - 1
                            p.Cell(kt, 26).FormulaA1 = String.Format(StringTable.CachedText744(), kt, LP, kt, lT, LP)
                            ' From the second segment on, column 27 also brings in the row just
                            ' above the current level's WRow. For cs 0 that part is GetText0.
                            p.Cell(kt, 27).FormulaA1 = String.Format(StringTable.CachedText745(), kt, kt, If(cs = 0, StringTable.GetText0(), String.Format(StringTable.CachedText711(), SortedWindLevels(cs).WRow - 1)), lT, LP)
                            ' Records this row for the merged columns 28 and 29 of the segment it
                            ' belongs to.
                            SupPList += StringTable.CachedText746() & kt
                            InfPList += StringTable.CachedText747() & kt

                            ' Segment start at the panel's top height. The boundary row goes below
                            ' the panel row, and the segment is set to begin on the row after it.
                            ' The lists are reset so the panel just written is not counted in the
                            ' new segment.
                            If Pat_Math.EqualApprox(curPanel.TopHeightZ, CDec(WindLevels(CSLabels).ELev), 0.00002D) And StartT = False Then
                                StartT = True
                                kt += 1
                                LastPanelCategoryStartRow = kt + 1
                                SupPList = StringTable.CachedText385()
                                InfPList = StringTable.CachedText385()
                                p.Cell(kt, 30).FormulaA1 = StringTable.CachedText731() & kt + 1
                                WriteWindLoadRows(_slopes(i).panels(J), kt, p, _frontIPSheet, IsHeading, PP2, PP3, SupNodes, InfNodes)
                                SupNodes = StringTable.GetText0()
                                InfNodes = StringTable.GetText0()
                            End If
                            ' Top-height segment end. The boundary row is written one row below
                            ' the panel row, with the same level choice as in the base-height
                            ' check.
                            If CSLabels = SpecialLevelIndex Then
                                If Pat_Math.EqualApprox(curPanel.TopHeightZ, CDec(WindLevels(0).ELev), 0.00002D) Then
                                    EndT = True
                                    kt += 1
                                    p.Cell(kt, 30).FormulaA1 = StringTable.CachedText731() & kt + 1 & StringTable.CachedText732() & LastPanelCategoryStartRow
                                    ' Resets the column position before writing slope 0's row, so
                                    ' that row is not placed as one of the extra slopes.
                                    _gridColsA = 0
                                    If _slopes(0).panels(0).PanelType <> StringTable.GetText246() Then
                                        WriteWindLoadRows(_slopes(0).panels(0), kt, p, _frontIPSheet, IsHeading, PP2, PP3, SupNodes, InfNodes)
                                    ElseIf _slopes(0).panels.Count > 1 Then
                                        WriteWindLoadRows(_slopes(0).panels(1), kt, p, _frontIPSheet, IsHeading, PP2, PP3, SupNodes, InfNodes)
                                    End If
                                End If
                            Else
                                If Pat_Math.EqualApprox(curPanel.TopHeightZ, CDec(WindLevels(CSLabels - 1).ELev), 0.00002D) Then
                                    EndT = True
                                    kt += 1
                                    p.Cell(kt, 30).FormulaA1 = StringTable.CachedText731() & kt + 1 & StringTable.CachedText732() & LastPanelCategoryStartRow
                                    ' A panel whose WindLoadLevel equals GetText244 gets its own
                                    ' boundary row. Otherwise the row is written for the panel
                                    ' FindAdjacentPanel returns, with the current panel passed as
                                    ' PP3 and _gridColsA advanced first. If no adjacent panel is
                                    ' found, the row is left without that content.
                                    If curPanel.WindLoadLevel = StringTable.GetText244() Then
                                        WriteWindLoadRows(_slopes(i).panels(J), kt, p, _frontIPSheet, IsHeading, PP2, PP3, SupNodes, InfNodes)
                                    Else
                                        PP3 = _slopes(i).panels(J)
                                        _gridColsA += 1
                                        wpi = FindAdjacentPanel(i, J, True)
                                        If Not (wpi Is Nothing) Then
                                            WriteWindLoadRows(wpi, kt, p, _frontIPSheet, IsHeading, PP2, PP3, SupNodes, InfNodes)
                                        End If
                                    End If
                                End If
                            End If
                            ' Moves past the panel row, or past the boundary row when one was
                            ' written after it.
                            kt += 1
                            ' Closes the segment. In the top-end case, the panel is at row r, the
                            ' boundary at r+1 and kt at r+2, so the merge covers
                            ' LastPanelCategoryStartRow to r and leaves the boundary row out.
                            If StartT And EndT Then
                                EndT = False
                                ' Merging of Connection Station Cells and Labels for the segment
                                p.Range(p.Cell(LastPanelCategoryStartRow, 28), p.Cell(kt - 2, 28)).Merge()
                                ' Mid(..., 3) drops the first two characters of the accumulated
                                ' list, and the result is prefixed with CachedText385 again.
                                p.Cell(LastPanelCategoryStartRow, 28).FormulaA1 = StringTable.CachedText385() & Mid(SupPList, 3)

                                p.Range(p.Cell(LastPanelCategoryStartRow, 29), p.Cell(kt - 2, 29)).Merge()
                                p.Cell(LastPanelCategoryStartRow, 29).FormulaA1 = StringTable.CachedText385() & Mid(InfPList, 3)

                                ' The next segment begins at kt. This pass moves one wind level
                                ' down and one sorted level on.
                                LastPanelCategoryStartRow = kt
                                SupPList = StringTable.CachedText385()
                                InfPList = StringTable.CachedText385()
                                CSLabels -= 1
                                cs += 1
                            End If
                            curPanel = Nothing
                        End If '(δεν έχει πεδίο πλάγιου αέρα)
                    End If ' PanelPati
                Next
            Next
        End If

        ' Second pass. The level index and grid counters restart at 0, while kt, StartT, cs, the
        ' lists and LastPanelCategoryStartRow carry over from the first pass.
        CSLabels = 0
        _gridColsA = 0
        _gridColsB = 0

        ' Walks the main slopes forward, each slope's panels in order.
        For i = 0 To SlopeCount - 1
            For J = 0 To _slopes(i).panels.Count - 1

                ' Each cursor is chained to the previous one, which is Nothing for the first. Its
                ' MatchesPanelId and MatchesSamePanelId methods serve as the predicates for
                ' finding this panel in TowerPanels.
                cursor = New PanelCursor(cursor)
                cursor.ReferencePanel = _slopes(i).panels(J)
                ' A 246-type panel at the start of a slope is held for the next label. A later one
                ' is appended to the label one row up, or two rows up if that cell equals
                ' GetText0. If both equal GetText0, its label is dropped.
                If cursor.ReferencePanel.PanelType = StringTable.GetText246() Then
                    If J = 0 Then
                        PatiFound = i
                        EpiFound = J
                    Else
                        If p.Cell(kt - 1, 18).GetString() <> StringTable.GetText0() Then
                            p.Cell(kt - 1, 18).FormulaA1 &= String.Format(StringTable.CachedText714(), PanelLabels(i, J).Remove(0, 1))
                        ElseIf p.Cell(kt - 2, 18).GetString() <> StringTable.GetText0() Then
                            p.Cell(kt - 2, 18).FormulaA1 &= String.Format(StringTable.CachedText714(), PanelLabels(i, J).Remove(0, 1))
                        End If
                    End If
                Else
                    ' A Node3P seen for the first time opens a new column group: _gridColsA goes
                    ' up and _gridColsB restarts. The left arm is checked first, so a panel with
                    ' both arms registers only its left arm's Node3P here.
                    If cursor.ReferencePanel.WithLeftCrossArm Then
                        If Not _seenNames.Contains(cursor.ReferencePanel.LeftArm.Node3P) Then
                            _seenNames.Add(cursor.ReferencePanel.LeftArm.Node3P)
                            _gridColsA += 1
                            _gridColsB = 0
                        End If
                    ElseIf cursor.ReferencePanel.WithRightCrossArm Then
                        If Not _seenNames.Contains(cursor.ReferencePanel.RightArm.Node3P) Then
                            _seenNames.Add(cursor.ReferencePanel.RightArm.Node3P)
                            _gridColsA += 1
                            _gridColsB = 0
                        End If
                    End If

                    ' PP2 is the next panel in TowerPanels and PP3 the previous one, each skipping
                    ' a single 246-type neighbour. In [A, X(246), B], B is A's PP2. At either end
                    ' of the list, the value is Nothing.
                    Dim jj As Integer = TowerPanels.FindIndex(New Predicate(Of Panel)(AddressOf cursor.MatchesPanelId))
                    PP2 = If(jj < TowerPanels.Count - 1, If(TowerPanels(jj + 1).PanelType = StringTable.GetText246(), If(jj < TowerPanels.Count - 2, TowerPanels(jj + 2), Nothing), TowerPanels(jj + 1)), Nothing)
                    PP3 = If(jj > 0, If(TowerPanels(jj - 1).PanelType = StringTable.GetText246(), If(jj > 1, TowerPanels(jj - 2), Nothing), TowerPanels(jj - 1)), Nothing)
                    ' Segment start against WindLevels(CSLabels), which counts up from 0 in this
                    ' pass.
                    If Pat_Math.EqualApprox(cursor.ReferencePanel.BaseHeightZ, CDec(WindLevels(CSLabels).ELev), 0.00002D) And StartT = False Then
                        StartT = True
                        LastPanelCategoryStartRow += 1
                        p.Cell(kt, 30).FormulaA1 = StringTable.CachedText731() & kt + 1
                        ' _gridColsB advances unless the panel has both side cross arms, or is
                        ' slope 0's first panel, or its second panel after a leading 246-type
                        ' panel.
                        If Not (cursor.ReferencePanel.WithLeftCrossArm And cursor.ReferencePanel.WithRightCrossArm) Then
                            If Not ((i = 0) And ((J = 0) Or (J = 1 And _slopes(i).panels(0).PanelType = StringTable.GetText246()))) Then
                                _gridColsB += 1
                            End If
                        End If
                        ' The last panel of the last slope writes with both grid counters at 0.
                        If i = (SlopeCount - 1) And J = (_slopes(i).panels.Count - 1) Then
                            _gridColsA = 0
                            _gridColsB = 0
                        End If
                        WriteWindLoadRows(_slopes(i).panels(J), kt, p, _frontIPSheet, IsHeading, PP2, PP3, StringTable.GetText0(), StringTable.GetText0())
                        kt += 1
                    End If

                    ' Segment end one level above CSLabels. WindLevels therefore needs an entry at
                    ' CSLabels+1 for as long as panels remain.
                    If Pat_Math.EqualApprox(cursor.ReferencePanel.BaseHeightZ, CDec(WindLevels(CSLabels + 1).ELev), 0.00002D) Then
                        EndT = True
                        p.Cell(kt, 30).FormulaA1 = StringTable.CachedText731() & kt + 1 & StringTable.CachedText732() & LastPanelCategoryStartRow
                        ' Here _gridColsB is held back only when both side cross arms are present
                        ' on slope 0's very first panel.
                        If Not (cursor.ReferencePanel.WithLeftCrossArm And cursor.ReferencePanel.WithRightCrossArm And i = 0 And J = 0) Then
                            _gridColsB += 1
                        End If
                        If i = (SlopeCount - 1) And J = (_slopes(i).panels.Count - 1) Then
                            _gridColsA = 0
                            _gridColsB = 0
                        End If
                        WriteWindLoadRows(_slopes(i).panels(J), kt, p, _frontIPSheet, IsHeading, PP2, PP3, StringTable.GetText0(), StringTable.GetText0())
                        kt += 1
                    End If

                    ' Column 18 label. A pending 246-type label is merged in through
                    ' CachedText715, minus its first character, and the pending indices are
                    ' cleared.
                    If PatiFound = -1 Then
                        p.Cell(kt, 18).FormulaA1 = PanelLabels(i, J)
                    Else
                        p.Cell(kt, 18).FormulaA1 = String.Format(StringTable.CachedText715(), PanelLabels(i, J), PanelLabels(PatiFound, EpiFound).Remove(0, 1))
                        PatiFound = -1
                        EpiFound = -1
                    End If

                    If App.ExportOptions.OP Then
                        p.Cell(kt, 19).Value = cursor.ReferencePanel.LongCG
                    Else
                        p.Cell(kt, 19).FormulaA1 = String.Format(StringTable.CachedText695(), kt)
                    End If
                    p.Cell(kt, 20).FormulaA1 = String.Format(StringTable.CachedText733(), kt, ArmSheet.Name, PanelIndices(i, J))

                    ' npt is the next consecutive ArmSheet index after the panel's own. Column 20
                    ' is rebuilt from the panel index, and each attachment present adds the next
                    ' index in the fixed order of the checks below. With index 10, a LeftIP and a
                    ' right cross arm, the references are 10, 11 and 12.
                    Dim npt As Integer = PanelIndices(i, J) + 1
                    p.Cell(kt, 20).FormulaA1 = StringTable.CachedText748() & kt & StringTable.CachedText717() & ArmSheet.Name & StringTable.CachedText434() & PanelIndices(i, J)
                    If cursor.ReferencePanel.LeftIP IsNot Nothing Then
                        p.Cell(kt, 20).FormulaA1 &= StringTable.CachedText718() & ArmSheet.Name & StringTable.CachedText434() & npt
                        npt += 1
                    End If

                    If cursor.ReferencePanel.RightIP IsNot Nothing Then
                        p.Cell(kt, 20).FormulaA1 &= StringTable.CachedText718() & ArmSheet.Name & StringTable.CachedText434() & npt
                        npt += 1
                    End If
                    If cursor.ReferencePanel.WithLeftCrossArm Then
                        p.Cell(kt, 20).FormulaA1 &= StringTable.CachedText718() & ArmSheet.Name & StringTable.CachedText434() & npt
                        npt += 1
                    End If
                    If cursor.ReferencePanel.WithRightCrossArm Then
                        p.Cell(kt, 20).FormulaA1 &= StringTable.CachedText718() & ArmSheet.Name & StringTable.CachedText434() & npt
                        npt += 1
                    End If
                    If cursor.ReferencePanel.WithBackCrossArm Then
                        p.Cell(kt, 20).FormulaA1 &= StringTable.CachedText718() & ArmSheet.Name & StringTable.CachedText434() & npt
                        npt += 1
                    End If
                    If cursor.ReferencePanel.WithFrontCrossArm Then
                        p.Cell(kt, 20).FormulaA1 &= StringTable.CachedText718() & ArmSheet.Name & StringTable.CachedText434() & npt
                        npt += 1
                    End If
                    If cursor.ReferencePanel.LeftIP_Arm IsNot Nothing Then
                        p.Cell(kt, 20).FormulaA1 &= StringTable.CachedText718() & ArmSheet.Name & StringTable.CachedText434() & npt
                        npt += 1
                    End If
                    If cursor.ReferencePanel.RightIP_Arm IsNot Nothing Then
                        p.Cell(kt, 20).FormulaA1 &= StringTable.CachedText718() & ArmSheet.Name & StringTable.CachedText434() & npt
                        npt += 1
                    End If
                    If cursor.ReferencePanel.BackIP_Arm IsNot Nothing Then
                        p.Cell(kt, 20).FormulaA1 &= StringTable.CachedText718() & ArmSheet.Name & StringTable.CachedText434() & npt
                        npt += 1
                    End If
                    If cursor.ReferencePanel.FrontIP_Arm IsNot Nothing Then
                        p.Cell(kt, 20).FormulaA1 &= StringTable.CachedText718() & ArmSheet.Name & StringTable.CachedText434() & npt
                    End If
                    ' Closes the reference list built above.
                    p.Cell(kt, 20).FormulaA1 &= StringTable.CachedText578()

                    ' Columns 21 to 27 repeat the first pass's formulas for this row. When one of
                    ' them changes, both passes have to change together to keep the sheet
                    ' consistent.
                    p.Cell(kt, 21).FormulaA1 = String.Format(StringTable.CachedText735(), kt, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                             MainSheet.Name, AltColumnIndex, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                             MainSheet.Name, AltColumnIndex, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                             kt, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                             kt, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                             kt, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                             MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1, kt, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                             MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1, kt, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                             MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1, kt, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                             MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1, kt, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                             MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1, kt, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1)
                    If InStr(p.Name, StringTable.CachedText699()) Then p.Cell(kt, 21).Value = 1
                    p.Cell(kt, 22).FormulaA1 = String.Format(StringTable.CachedText736(), kt, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                             MainSheet.Name, ColumnIndex, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                             MainSheet.Name, ColumnIndex, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                             kt, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                             kt, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                             kt, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                             MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1, kt, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                             MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1, kt, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                             MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1, kt, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                             MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1, kt, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                             MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1, kt, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1)

                    p.Cell(kt, 23).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText389() & MaxLoad
                    If InStr(p.Name, StringTable.CachedText699()) Then p.Cell(kt, 23).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText389() & AltMaxLoad
                    p.Cell(kt, 24).FormulaA1 = StringTable.CachedText737() & kt & StringTable.CachedText702() & pt1 & StringTable.CachedText738() & kt & StringTable.CachedText739() & kt & StringTable.CachedText740() & pt1 & StringTable.CachedText741() & kt
                    p.Cell(kt, 25).FormulaA1 = If(kt = 4, String.Format(StringTable.CachedText743(), kt), String.Format(StringTable.CachedText742(), kt - 1, kt))
                    ' Same level-bounded row range as in the first pass, taken from the current
                    ' cs.
                    lT = SortedWindLevels(cs).WRow + 1
                    LP = SortedWindLevels(cs + 1).WRow - 1
                    p.Cell(kt, 26).FormulaA1 = String.Format(StringTable.CachedText744(), kt, LP, kt, lT, LP)
                    p.Cell(kt, 27).FormulaA1 = String.Format(StringTable.CachedText745(), kt, kt, If(cs = 0, StringTable.GetText0(), String.Format(StringTable.CachedText711(), SortedWindLevels(cs).WRow - 1)), lT, LP)
                    SupPList += StringTable.CachedText746() & kt
                    InfPList += StringTable.CachedText747() & kt

                    ' Segment start at the top height. The boundary row follows the panel row, the
                    ' segment is set to begin after it, and the lists are reset.
                    If Pat_Math.EqualApprox(cursor.ReferencePanel.TopHeightZ, CDec(WindLevels(CSLabels).ELev), 0.00002D) And StartT = False Then
                        StartT = True
                        kt += 1
                        LastPanelCategoryStartRow = kt + 1
                        SupPList = StringTable.CachedText385()
                        InfPList = StringTable.CachedText385()
                        p.Cell(kt, 30).FormulaA1 = StringTable.CachedText731() & kt + 1

                        If Not (cursor.ReferencePanel.WithLeftCrossArm And cursor.ReferencePanel.WithRightCrossArm And i = 0 And J = 0) Then
                            _gridColsB += 1
                        End If
                        If i = (SlopeCount - 1) And J = (_slopes(i).panels.Count - 1) Then
                            _gridColsA = 0
                            _gridColsB = 0
                        End If
                        WriteWindLoadRows(_slopes(i).panels(J), kt, p, _frontIPSheet, IsHeading, PP2, PP3, StringTable.GetText0(), StringTable.GetText0())
                    End If

                    ' Segment end at the top height, one level above CSLabels. The boundary row
                    ' goes directly below the panel row.
                    If Pat_Math.EqualApprox(cursor.ReferencePanel.TopHeightZ, CDec(WindLevels(CSLabels + 1).ELev), 0.00002D) Then
                        EndT = True
                        kt += 1
                        p.Cell(kt, 30).FormulaA1 = StringTable.CachedText731() & kt + 1 & StringTable.CachedText732() & LastPanelCategoryStartRow

                        If Not (cursor.ReferencePanel.WithLeftCrossArm And cursor.ReferencePanel.WithRightCrossArm And i = 0 And J = 0) Then
                            _gridColsB += 1
                        End If
                        ' A panel whose WindLoadLevel equals GetText244 writes its own boundary
                        ' row, with the counters reset when it is the last panel of all. Otherwise
                        ' the next panel in TowerPanels is written.
                        If cursor.ReferencePanel.WindLoadLevel = StringTable.GetText244() Then
                            If i = (SlopeCount - 1) And J = (_slopes(i).panels.Count - 1) Then
                                _gridColsA = 0
                                _gridColsB = 0
                            End If
                            WriteWindLoadRows(_slopes(i).panels(J), kt, p, _frontIPSheet, IsHeading, PP2, PP3, StringTable.GetText0(), StringTable.GetText0())
                        Else
                            ' The current panel becomes PP3 for the row written for its successor.
                            PP3 = _slopes(i).panels(J)
                            ' This uses the panel after the matched one in TowerPanels, skipping
                            ' one 246-type panel. Nothing is written when no such panel exists.
                            jj = TowerPanels.FindIndex(New Predicate(Of Panel)(AddressOf cursor.MatchesSamePanelId))
                            wpi = If(jj < TowerPanels.Count - 1, If(TowerPanels(jj + 1).PanelType <> StringTable.GetText246(), TowerPanels(jj + 1), If(jj < TowerPanels.Count - 2, TowerPanels(jj + 2), Nothing)), Nothing)
                            If wpi IsNot Nothing Then
                                WriteWindLoadRows(wpi, kt, p, _frontIPSheet, IsHeading, PP2, PP3, StringTable.GetText0(), StringTable.GetText0())
                            End If
                        End If
                    End If

                    ' Moves past the panel row, or past the boundary row written after it.
                    kt += 1
                    ' Closes the segment exactly as in the first pass: the merge stops two rows
                    ' above kt and the lists are reset.
                    If StartT And EndT Then
                        EndT = False
                        ' Merging of Connection Station Cells and Labels for the segment
                        p.Range(p.Cell(LastPanelCategoryStartRow, 28), p.Cell(kt - 2, 28)).Merge()
                        p.Cell(LastPanelCategoryStartRow, 28).FormulaA1 = StringTable.CachedText385() & Mid(SupPList, 3)
                        p.Range(p.Cell(LastPanelCategoryStartRow, 29), p.Cell(kt - 2, 29)).Merge()
                        p.Cell(LastPanelCategoryStartRow, 29).FormulaA1 = StringTable.CachedText385() & Mid(InfPList, 3)
                        LastPanelCategoryStartRow = kt
                        SupPList = StringTable.CachedText385()
                        InfPList = StringTable.CachedText385()
                        ' In this pass the level index moves up, matching the CSLabels+1 end
                        ' checks.
                        CSLabels += 1
                        cs += 1
                    End If
                End If
            Next
        Next
    End Sub

End Class
End Namespace
