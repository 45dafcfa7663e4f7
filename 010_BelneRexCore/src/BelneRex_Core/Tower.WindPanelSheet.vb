' Builds a per-panel table for the tower on the given worksheet. The sheet is cleared and given a
' title and a header row, then filled with one numbered row per panel of _slopes, with most cells
' holding formulas that point into MainSheet and ArmSheet. Panels are grouped into blocks by the
' elevations in WindLevels. A panel whose base or top matches a level gets a separator row that
' holds only a column 17 formula, and when a block closes, its rows are merged in columns 15 and
' 16 under accumulated references. Two passes run in order: first over slopes at index SlopeCount
' and above, from the last one down, then over slopes 0 to SlopeCount-1. Both passes share the row
' cursor, the numbering, the block start and the level flags, so the second pass continues where
' the first stops.
Imports System.Math
Imports ClosedXML.Excel
Imports AlreTor
Imports Resources
Imports DecimalPoints

Namespace BelneRex_Core
Partial Public Class Tower


    ''' <summary>
    ''' The parameter i is the sheet number, written into the title and into every column 11
    ''' formula; the method writes only to ws and otherwise reads tower state.
    ''' </summary>
    Private Sub FillPanelSheet(ws As IXLWorksheet, i As Integer)
        '--------------------------------------------------------------------------------------------------------------------
        ws.Cells.Clear(XLClearOptions.All)
        '--------------------------------------------------------------------------------------------------------------------
        Dim A1 As Integer = 1 ' 1, 2, 3, ... 座標
        ' First row of the block whose panel rows are merged in columns 15 and 16; it moves past a
        ' separator row and is reset to the next free row whenever a block closes.
        Dim B2 As Integer = 3
        ' Row cursor: data start at row 3 under the header in row 2, and every panel row and
        ' separator row advances it.
        Dim Row As Integer = 3
        ' These collect references to each panel row of the current block, joined with
        ' CachedText712 and CachedText713; Mid cuts off the first two characters when the merged
        ' cell is written.
        Dim C3sum As String = StringTable.CachedText385()
        Dim D4sum As String = StringTable.CachedText385()
        ' Once set it is never cleared again, so the separator for the first level tested appears
        ' at most once across both passes.
        Dim First As Boolean = False '確保主材只寫入一次獨立的主材橫隔
        ' Set when a panel touches the next level; together with First it triggers a block close,
        ' which clears it again.
        Dim First1 As Boolean = False '確保輔材只寫入一次獨立的輔材橫隔
        ' Index into SortedWindLevels for the current block; each block close advances it, and
        ' entries b and b+1 are read for every panel row.
        Dim b As Integer = 0
        ' SW = -1 means nothing is deferred; otherwise SW and cd hold the panel and slope index of
        ' a panel whose formula is folded into the next written row's column 5.
        Dim SW As Integer = -1
        ' Nothing assigned to an Integer gives 0; cd is only read while SW is not -1.
        Dim cd As Integer = Nothing
        ' j selects the WindLevels entry being tested; the first pass starts at the top index and
        ' counts down.
        Dim j As Integer = WindLevels.Count - 1

        First = False
        First1 = False

        ' The merged title cell shows the sheet number i between two fixed texts.
        ws.Range(StringTable.CachedText668()).Merge()
        ws.Cell(StringTable.CachedText669()).Value = StringTable.CachedText670() & i & StringTable.CachedText671()

        ' Row 2 holds seventeen captions, several formatted with TowerName, Grade, Tag or Label;
        ' the captions of columns 6 and 12 switch with ExportOptions.OP.
        ws.Cell(2, 1).Value = StringTable.CachedText672()
        ws.Cell(2, 2).Value = String.Format(StringTable.CachedText673(), TowerName)
        ws.Cell(2, 3).Value = String.Format(StringTable.CachedText674(), TowerName)
        ws.Cell(2, 4).Value = String.Format(StringTable.CachedText626(), TowerName)
        ws.Cell(2, 5).Value = String.Format(StringTable.CachedText675(), Grade)
        ws.Cell(2, 6).Value = If(ExportOptions.OP, String.Format(StringTable.CachedText677(), TowerName), String.Format(StringTable.CachedText676(), TowerName))
        ws.Cell(2, 7).Value = StringTable.CachedText678()
        ws.Cell(2, 8).Value = StringTable.CachedText679()
        ws.Cell(2, 9).Value = StringTable.CachedText680()
        ws.Cell(2, 10).Value = String.Format(StringTable.CachedText681(), Tag)
        ws.Cell(2, 11).Value = String.Format(StringTable.CachedText682(), Label)
        ws.Cell(2, 12).Value = If(ExportOptions.OP, String.Format(StringTable.CachedText684(), TowerName), String.Format(StringTable.CachedText683(), TowerName))
        ws.Cell(2, 13).Value = String.Format(StringTable.CachedText685(), Label)
        ws.Cell(2, 14).Value = String.Format(StringTable.CachedText686(), Label)
        ws.Cell(2, 15).Value = String.Format(StringTable.CachedText687(), Label)
        ws.Cell(2, 16).Value = String.Format(StringTable.CachedText688(), Label)
        ws.Cell(2, 17).Value = String.Format(StringTable.CachedText689(), Label)
        '----------------------------------------------

        If _slopes.Count <> SlopeCount Then
            ' Runs only when _slopes.Count differs from SlopeCount, and walks slopes from the last
            ' index down to SlopeCount; with fewer slopes than SlopeCount the Step -1 loop does
            ' nothing.
            For ee As Integer = _slopes.Count - 1 To SlopeCount Step -1
                For w As Integer = 0 To _slopes(ee).panels.Count - 1 ' 對每個段數輸入每個面

                    Dim pa As Panel = _slopes(ee).panels(w)

                    ' DirectCast throws InvalidCastException for a panel that is not a PanelsInfo.
                    ' A GetText246 panel is not written as its own row: it is remembered and
                    ' merged into the next written panel's column 5.
                    If DirectCast(pa, PanelsInfo).PanelType = StringTable.GetText246() Then
                        cd = ee ' 控制最後再寫入一片SF板
                        SW = w ' 控制最後再寫入一片SF板
                        Continue For
                    ElseIf DirectCast(pa, PanelsInfo).PanelType = StringTable.GetText319() And Not pa.HasWindLevel Then
                        Continue For
                    End If

                    '-------------------------------------------------------------------------------------------------------
                    If Pat_Math.EqualApprox(pa.BaseHeightZ, CDec(WindLevels(j).ELev), 0.00002D) And Not First Then
                        First = True
                        B2 = B2 + 1
                        ws.Cell(Row, 17).FormulaA1 = StringTable.CachedText690() & Row + 1
                        Row = Row + 1
                    End If

                    ' At SpecialLevelIndex the next level compared is WindLevels(0) rather than
                    ' WindLevels(j-1).
                    If j = SpecialLevelIndex Then
                        If Pat_Math.EqualApprox(pa.BaseHeightZ, CDec(WindLevels(0).ELev), 0.00002D) Then
                            First1 = True
                            ' The next-level separator references the row below it and B2, the
                            ' first row of the block.
                            ws.Cell(Row, 17).FormulaA1 = StringTable.CachedText690() & Row + 1 & StringTable.CachedText691() & B2
                            Row = Row + 1
                        End If

                    ElseIf Pat_Math.EqualApprox(pa.BaseHeightZ, CDec(WindLevels(j - 1).ELev), 0.00002D) Then
                        First1 = True
                        ws.Cell(Row, 17).FormulaA1 = StringTable.CachedText690() & Row + 1 & StringTable.CachedText691() & B2
                        Row = Row + 1
                    End If
                    '-------------------------------------------------------------------------------------------------------

                    ws.Cell(Row, 1).Value = A1
                    ws.Cell(Row, 2).Value = pa.BaseWidthX  '寬度
                    ws.Cell(Row, 3).Value = pa.TopWidthX  '寬度
                    ws.Cell(Row, 4).Value = Abs(pa.PanelHeightIncludingPeak)  '高度
                    ' With nothing deferred, column 5 is the panel's own formula, or for a
                    ' GetText319 panel the slope's first two formulas combined with its first
                    ' character dropped from the second.
                    If SW = -1 Then
                        ws.Cell(Row, 5).FormulaA1 = If(DirectCast(pa, PanelsInfo).PanelType = StringTable.GetText319(),
                        String.Format(StringTable.CachedText693(), PanelFormulas(ee, 0), PanelFormulas(ee, 1).Remove(0, 1)),
                        String.Format(StringTable.CachedText692(), PanelFormulas(ee, w)))
                    Else
                        ' A deferred panel's formula, with its first character dropped, is
                        ' appended through CachedText694, and the deferral is then cleared so it
                        ' is used only once.
                        ws.Cell(Row, 5).FormulaA1 = If(DirectCast(pa, PanelsInfo).PanelType = StringTable.GetText319(),
                        String.Format(StringTable.CachedText693(), PanelFormulas(ee, 0), PanelFormulas(ee, 1).Remove(0, 1)),
                        String.Format(StringTable.CachedText692(), PanelFormulas(ee, w))) &
                                      String.Format(StringTable.CachedText694(), PanelFormulas(cd, SW).Remove(0, 1))
                        cd = -1
                        SW = -1
                    End If
                    ' With ExportOptions.OP the value is written directly; otherwise it is a
                    ' formula over this row.
                    If ExportOptions.OP Then
                        ws.Cell(Row, 6).Value = pa.TranCG '主材共心
                    Else
                        ws.Cell(Row, 6).FormulaA1 = String.Format(StringTable.CachedText695(), Row) '主材共心
                    End If
                    ' A GetText319 panel references two ArmSheet entries, PanelIndices(ee,0) and
                    ' (ee,1); any other panel references PanelIndices(ee,w).
                    ws.Cell(Row, 7).FormulaA1 = If(DirectCast(pa, PanelsInfo).PanelType = StringTable.GetText319(),
                                                   String.Format(StringTable.CachedText697(), Row, ArmSheet.Name, PanelIndices(ee, 0), ArmSheet.Name, PanelIndices(ee, 1)),
                                                   String.Format(StringTable.CachedText696(), Row, ArmSheet.Name, PanelIndices(ee, w))) '腹材

                    ' The formula covers AltSpanOffset MainSheet columns starting at
                    ' AltColumnIndex+2, plus the AltColumnIndex column itself; for example,
                    ' AltColumnIndex = 5 and AltSpanOffset = 4 give columns 7 to 10 and column 5.
                    ws.Cell(Row, 8).FormulaA1 = String.Format(StringTable.CachedText698(),
                                                   Row, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                   MainSheet.Name, AltColumnIndex,
                                                   MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                   MainSheet.Name, AltColumnIndex,
                                                   MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                   Row, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                   Row, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                   Row, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                   MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                   Row, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                   MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                   Row, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                   MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                   Row, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                   MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                                   Row, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1) '計算有幾道
                    ' On a sheet whose name contains CachedText699, the formula is replaced by the
                    ' constant 1.
                    If InStr(ws.Name, StringTable.CachedText699()) <> 0 Then ws.Cell(Row, 8).Value = 1 '計算有幾道
                    ' Same shape for column 9, over SpanOffset columns from ColumnIndex+2 plus the
                    ' ColumnIndex column.
                    ws.Cell(Row, 9).FormulaA1 = String.Format(StringTable.CachedText700(),
                                                   Row, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                   MainSheet.Name, ColumnIndex,
                                                   MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                   MainSheet.Name, ColumnIndex,
                                                   MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                   Row, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                   Row, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                   Row, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                   MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                   Row, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                   MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                   Row, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                   MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                   Row, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                   MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                                   Row, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1) '計算有幾道

                    ' Column 10 references MaxLoad on MainSheet, or AltMaxLoad on sheets whose
                    ' name contains CachedText699, the same switch as column 8.
                    ws.Cell(Row, 10).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText389() & MaxLoad
                    If InStr(ws.Name, StringTable.CachedText699()) <> 0 Then ws.Cell(Row, 10).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText389() & AltMaxLoad
                    ' Column 11 ties this row's cells to sheet number i.
                    ws.Cell(Row, 11).FormulaA1 = StringTable.CachedText701() & Row & StringTable.CachedText702() & i & StringTable.CachedText703() & Row & StringTable.CachedText704() & Row & StringTable.CachedText705() & i & StringTable.CachedText706() & Row
                    ' Only row 4 gets the single-row form; every other row also references the row
                    ' above.
                    ws.Cell(Row, 12).FormulaA1 = If(Row = 4,
               String.Format(StringTable.CachedText708(), Row),
               String.Format(StringTable.CachedText707(), Row - 1, Row))
                    '-----------------------------------------------------
                    Dim RowStart_Want As Integer = SortedWindLevels(b).WRow + 1 '要抓的第一個
                    Dim RowEnd_Want As Integer = SortedWindLevels(b + 1).WRow - 1 '要抓的最後一個
                    ws.Cell(Row, 13).FormulaA1 = String.Format(StringTable.CachedText709(), Row, RowEnd_Want, Row, RowStart_Want, RowEnd_Want)
                    ' For b > 0 the formula also references the row just before level b's WRow;
                    ' the first block passes GetText0 in that slot.
                    ws.Cell(Row, 14).FormulaA1 = String.Format(StringTable.CachedText710(), Row, Row, If(b = 0, StringTable.GetText0(), String.Format(StringTable.CachedText711(), SortedWindLevels(b).WRow - 1)), RowStart_Want, RowEnd_Want)
                    '-----------------------------------------------------
                    C3sum = C3sum & StringTable.CachedText712() & Row
                    D4sum = D4sum & StringTable.CachedText713() & Row

                    A1 += 1 ' 1 ,2, 3 ,4 ,5 ,6 ,, 
                    ' If the top reaches the current level before any first separator, the
                    ' separator goes after the panel, references gathered so far are discarded,
                    ' and B2 points below the separator.
                    If Pat_Math.EqualApprox(pa.TopHeightZ, CDec(WindLevels(j).ELev), 0.00002D) And Not First Then
                        First = True
                        Row = Row + 1 '每確定有橫隔 才繼續往下寫
                        C3sum = StringTable.CachedText385()
                        D4sum = StringTable.CachedText385()
                        B2 = Row + 1
                        ws.Cell(Row, 17).FormulaA1 = StringTable.CachedText690() & Row + 1
                    End If

                    ' Same next-level test as before the panel, applied to the top: a separator
                    ' row is inserted after the panel.
                    If j = SpecialLevelIndex Then
                        If Pat_Math.EqualApprox(pa.TopHeightZ, CDec(WindLevels(0).ELev), 0.00002D) Then
                            First1 = True
                            Row = Row + 1
                            ws.Cell(Row, 17).FormulaA1 = StringTable.CachedText690() & Row + 1 & StringTable.CachedText691() & B2
                        End If

                    ElseIf Pat_Math.EqualApprox(pa.TopHeightZ, CDec(WindLevels(j - 1).ELev), 0.00002D) Then
                        First1 = True
                        Row = Row + 1
                        ws.Cell(Row, 17).FormulaA1 = StringTable.CachedText690() & Row + 1 & StringTable.CachedText691() & B2
                    End If

                    ' Moves to the next free row; after a separator the cursor is two rows past
                    ' the panel.
                    Row = Row + 1
                    ' Closing a block merges rows B2 to Row-2 in columns 15 and 16. For example, a
                    ' panel on row 8 whose top hits the next level puts a separator on row 9 and
                    ' moves Row to 10, so the merge ends at row 8.
                    If First And First1 Then
                        First1 = False
                        ws.Range(ws.Cell(B2, 15), ws.Cell(Row - 2, 15)).Merge() '建立一個大儲存格
                        ws.Cell(B2, 15).FormulaA1 = StringTable.CachedText385() & Mid(C3sum, 3)
                        ws.Range(ws.Cell(B2, 16), ws.Cell(Row - 2, 16)).Merge() '建立一個大儲存格
                        ws.Cell(B2, 16).FormulaA1 = StringTable.CachedText385() & Mid(D4sum, 3)
                        ' The next block starts at the next free row with empty references, and
                        ' the segment index moves up.
                        B2 = Row
                        C3sum = StringTable.CachedText385()
                        D4sum = StringTable.CachedText385()
                        j = j - 1 '讀下一級的高度
                        b += 1 '計算第幾個區段
                    End If
                    '-------------------------------------------------------------------------------------------------------
                    pa = Nothing
                Next
            Next
        End If

        '一般寫法
        j = 0
        ' The second pass walks slopes 0 to SlopeCount-1 in order, with j restarted at 0 and
        ' counting up; First, b, Row, A1, B2, the references and any deferral carry over from the
        ' first pass.
        For ee As Integer = 0 To SlopeCount - 1
            For w As Integer = 0 To _slopes(ee).panels.Count - 1 ' 對每個段數輸入每個面
                Dim pa As Panel = _slopes(ee).panels(w)

                ' A GetText246 panel that opens its slope is deferred to the next written row.
                ' Later ones are appended to column 5 of the row above, or of two rows above when
                ' the row above is a separator, since this method fills separators only in column
                ' 17.
                If DirectCast(pa, PanelsInfo).PanelType = StringTable.GetText246() Then
                    If w = 0 Then
                        cd = ee ' 控制最後再寫入一片SF板
                        SW = w ' 控制最後再寫入一片SF板
                    ElseIf ws.Cell(Row - 1, 5).GetString <> StringTable.GetText0() Then
                        ws.Cell(Row - 1, 5).FormulaA1 &= String.Format(StringTable.CachedText714(), PanelFormulas(ee, w).Remove(0, 1))
                    ElseIf ws.Cell(Row - 2, 5).GetString <> StringTable.GetText0() Then
                        ws.Cell(Row - 2, 5).FormulaA1 &= String.Format(StringTable.CachedText714(), PanelFormulas(ee, w).Remove(0, 1))
                    End If
                    Continue For
                End If
                '-------------------------------------------------------------------------------------------------------
                If Pat_Math.EqualApprox(pa.BaseHeightZ, CDec(WindLevels(j).ELev), 0.00002D) And Not First Then
                    First = True '判斷主材橫隔寫入與否
                    B2 = B2 + 1
                    ws.Cell(Row, 17).FormulaA1 = StringTable.CachedText690() & Row + 1
                    Row = Row + 1
                End If

                ' Because j counts upward here, the next level is WindLevels(j+1), so WindLevels
                ' needs an entry beyond j for every panel reached.
                If Pat_Math.EqualApprox(pa.BaseHeightZ, CDec(WindLevels(j + 1).ELev), 0.00002D) Then
                    First1 = True
                    ws.Cell(Row, 17).FormulaA1 = StringTable.CachedText690() & Row + 1 & StringTable.CachedText691() & B2
                    Row = Row + 1
                End If
                '-------------------------------------------------------------------------------------------------------

                ws.Cell(Row, 1).Value = A1
                ws.Cell(Row, 2).Value = pa.BaseWidthX  '寬度
                ws.Cell(Row, 3).Value = pa.TopWidthX  '寬度
                ws.Cell(Row, 4).Value = Abs(pa.PanelHeightIncludingPeak)  '高度
                ' Column 5 holds the panel's formula unchanged, or joined through CachedText715
                ' with the deferred panel's formula minus its first character; the deferral is
                ' then cleared.
                If SW = -1 Then
                    ws.Cell(Row, 5).FormulaA1 = PanelFormulas(ee, w) '主材型號
                Else
                    ws.Cell(Row, 5).FormulaA1 = String.Format(StringTable.CachedText715(), PanelFormulas(ee, w), PanelFormulas(cd, SW).Remove(0, 1))
                    cd = -1
                    SW = -1
                End If

                ' Same ExportOptions.OP switch for column 6 as in the first pass.
                If ExportOptions.OP Then
                    ws.Cell(Row, 6).Value = pa.TranCG '主材共心
                Else
                    ws.Cell(Row, 6).FormulaA1 = String.Format(StringTable.CachedText695(), Row) '主材共心
                End If

                ' tt is the ArmSheet index after the panel's own, and each attachment present
                ' takes the next consecutive index in the order checked below. For example, index
                ' 10 with RightIP and WithBackCrossArm yields references 10, 11 and 12.
                Dim tt As Integer = PanelIndices(ee, w) + 1
                ws.Cell(Row, 7).FormulaA1 = StringTable.CachedText716() & Row & StringTable.CachedText717() & ArmSheet.Name & StringTable.CachedText433() & PanelIndices(ee, w) '腹材
                If pa.LeftIP IsNot Nothing Then
                    ws.Cell(Row, 7).FormulaA1 &= StringTable.CachedText718() & ArmSheet.Name & StringTable.CachedText433() & tt
                    tt = tt + 1
                End If
                If pa.RightIP IsNot Nothing Then
                    ws.Cell(Row, 7).FormulaA1 &= StringTable.CachedText718() & ArmSheet.Name & StringTable.CachedText433() & tt
                    tt = tt + 1
                End If
                If pa.WithLeftCrossArm Then
                    ws.Cell(Row, 7).FormulaA1 &= StringTable.CachedText718() & ArmSheet.Name & StringTable.CachedText433() & tt
                    tt = tt + 1
                End If
                If pa.WithRightCrossArm Then
                    ws.Cell(Row, 7).FormulaA1 &= StringTable.CachedText718() & ArmSheet.Name & StringTable.CachedText433() & tt
                    tt = tt + 1
                End If
                If pa.WithBackCrossArm Then
                    ws.Cell(Row, 7).FormulaA1 &= StringTable.CachedText718() & ArmSheet.Name & StringTable.CachedText433() & tt
                    tt = tt + 1
                End If
                If pa.WithFrontCrossArm Then
                    ws.Cell(Row, 7).FormulaA1 &= StringTable.CachedText718() & ArmSheet.Name & StringTable.CachedText433() & tt
                    tt = tt + 1
                End If
                If pa.LeftIP_Arm IsNot Nothing Then
                    ws.Cell(Row, 7).FormulaA1 &= StringTable.CachedText718() & ArmSheet.Name & StringTable.CachedText433() & tt
                    tt = tt + 1
                End If
                If pa.RightIP_Arm IsNot Nothing Then
                    ws.Cell(Row, 7).FormulaA1 &= StringTable.CachedText718() & ArmSheet.Name & StringTable.CachedText433() & tt
                    tt = tt + 1
                End If
                If pa.BackIP_Arm IsNot Nothing Then
                    ws.Cell(Row, 7).FormulaA1 &= StringTable.CachedText718() & ArmSheet.Name & StringTable.CachedText433() & tt
                    tt = tt + 1
                End If
                If pa.FrontIP_Arm IsNot Nothing Then
                    ws.Cell(Row, 7).FormulaA1 &= StringTable.CachedText718() & ArmSheet.Name & StringTable.CachedText433() & tt
                End If
                ' Appended once, after all attachment references, to finish the column 7 formula.
                ws.Cell(Row, 7).FormulaA1 &= StringTable.CachedText578()

                ' Column 8 uses CachedText719 here, while the first pass uses CachedText698 with
                ' the same argument list.
                ws.Cell(Row, 8).FormulaA1 = String.Format(StringTable.CachedText719(),
                                               Row, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                               MainSheet.Name, AltColumnIndex,
                                               MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                               MainSheet.Name, AltColumnIndex,
                                               MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                               Row, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                               Row, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                               Row, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                               MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                               Row, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                               MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                               Row, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                               MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                               Row, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                               MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1,
                                               Row, MainSheet.Name, AltColumnIndex + 2, AltColumnIndex + 2 + AltSpanOffset - 1) '計算有幾道
                ' Sheets whose name contains CachedText699 again get the constant 1 in column 8.
                If InStr(ws.Name, StringTable.CachedText699()) <> 0 Then ws.Cell(Row, 8).Value = 1 '計算有幾道
                ' Column 9 uses the same formula and arguments as in the first pass.
                ws.Cell(Row, 9).FormulaA1 = String.Format(StringTable.CachedText700(),
                                               Row, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                               MainSheet.Name, ColumnIndex,
                                               MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                               MainSheet.Name, ColumnIndex,
                                               MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                               Row, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                               Row, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                               Row, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                               MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                               Row, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                               MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                               Row, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                               MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                               Row, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                               MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1,
                                               Row, MainSheet.Name, ColumnIndex + 2, ColumnIndex + 2 + SpanOffset - 1) '計算有幾道

                ' MaxLoad, or AltMaxLoad on sheets whose name contains CachedText699, as in the
                ' first pass.
                ws.Cell(Row, 10).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText389() & MaxLoad
                If InStr(ws.Name, StringTable.CachedText699()) <> 0 Then ws.Cell(Row, 10).FormulaA1 = StringTable.GetText365() & MainSheet.Name & StringTable.CachedText389() & AltMaxLoad
                ws.Cell(Row, 11).FormulaA1 = StringTable.CachedText701() & Row & StringTable.CachedText702() & i & StringTable.CachedText703() & Row & StringTable.CachedText704() & Row & StringTable.CachedText705() & i & StringTable.CachedText706() & Row
                ' Same rule as the first pass: the row-4 form, otherwise a reference to the row
                ' above as well.
                ws.Cell(Row, 12).FormulaA1 = If(Row = 4,
           String.Format(StringTable.CachedText708(), Row),
           String.Format(StringTable.CachedText707(), Row - 1, Row))
                '-----------------------------------------------------
                Dim RowStart_Want As Integer = SortedWindLevels(b).WRow + 1 '要抓的第一個
                Dim RowEnd_Want As Integer = SortedWindLevels(b + 1).WRow - 1 '要抓的最後一個
                ws.Cell(Row, 13).FormulaA1 = String.Format(StringTable.CachedText709(), Row, RowEnd_Want, Row, RowStart_Want, RowEnd_Want)
                ws.Cell(Row, 14).FormulaA1 = String.Format(StringTable.CachedText710(), Row, Row, If(b = 0, StringTable.GetText0(), String.Format(StringTable.CachedText711(), SortedWindLevels(b).WRow - 1)), RowStart_Want, RowEnd_Want)
                '-----------------------------------------------------
                C3sum = C3sum & StringTable.CachedText712() & Row
                D4sum = D4sum & StringTable.CachedText713() & Row

                A1 = A1 + 1 ' 1 ,2, 3 ,4 ,5 ,6 ,,
                ' If the top reaches the current level before any first separator, the separator
                ' follows the panel and the block restarts below it with empty references.
                If Pat_Math.EqualApprox(pa.TopHeightZ, CDec(WindLevels(j).ELev), 0.00002D) And Not First Then
                    First = True
                    Row = Row + 1 '每確定有橫隔 才繼續往下寫
                    C3sum = StringTable.CachedText385()
                    D4sum = StringTable.CachedText385()
                    B2 = Row + 1
                    ws.Cell(Row, 17).FormulaA1 = StringTable.CachedText690() & Row + 1
                End If

                ' If the top matches the next level, First1 is set and a separator referencing B2
                ' is added after the panel.
                If Pat_Math.EqualApprox(pa.TopHeightZ, CDec(WindLevels(j + 1).ELev), 0.00002D) Then
                    First1 = True
                    Row = Row + 1
                    ws.Cell(Row, 17).FormulaA1 = StringTable.CachedText690() & Row + 1 & StringTable.CachedText691() & B2
                End If

                ' Moves to the next free row, which is two rows down when a separator was just
                ' inserted.
                Row = Row + 1
                ' The block closes once both flags are set: columns 15 and 16 are merged from B2
                ' down to the last row before the cursor's previous position, then filled with the
                ' collected references.
                If First And First1 Then
                    First1 = False
                    ws.Range(ws.Cell(B2, 15), ws.Cell(Row - 2, 15)).Merge() '建立一個大儲存格
                    ws.Cell(B2, 15).FormulaA1 = StringTable.CachedText385() & Mid(C3sum, 3)
                    ws.Range(ws.Cell(B2, 16), ws.Cell(Row - 2, 16)).Merge() '建立一個大儲存格
                    ws.Cell(B2, 16).FormulaA1 = StringTable.CachedText385() & Mid(D4sum, 3)
                    ' The next block starts at the free row, the level index moves up, and the
                    ' segment index follows.
                    B2 = Row
                    C3sum = StringTable.CachedText385()
                    D4sum = StringTable.CachedText385()
                    j = j + 1 '讀下一級的高度
                    b += 1 '計算第幾個區段
                End If
                '-------------------------------------------------------------------------------------------------------
                pa = Nothing
            Next
        Next

    End Sub


End Class
End Namespace
