' Builds the circuit detail worksheet for a tower. It clears the sheet and writes a title row,
' then walks every slope and every panel in it, writing one row per selected member and closing
' each panel with a subtotal row. Each panel is visited in a fixed order: its own members, its
' left and right IP panels, the left cross arm and its IP, the right cross arm and its IP, and
' then the front cross arm and its IP. Member rows carry formulas that point into other sheets
' held by the Tower (primary or secondary BOM sheet, ReportSheet3, MaterialSheet, MainSheet), so
' those sheets and their row fields must be set before FillOutputSheet runs. One running row
' counter is shared by all blocks, and PanelFormulas(i, j) receives a reference to each panel's
' subtotal cell.
Imports ClosedXML.Excel
Imports DecimalPoints
Imports AlreTor
Imports Resources

Namespace BelneRex_Core
Partial Public Class Tower

    ''' <summary>
    ''' Rows are written from row 2 downward with no gaps. A panel that adds no member rows still
    ''' gets a subtotal row, holding 0. The column layout is fixed: 1 is the panel ID or name, 2 the
    ''' group name formula, 3 and 4 the BOM lookups, 5 and 6 the report and material formulas, 7 the
    ''' multiplier, and 8 a formula built from this row's own number.
    ''' </summary>
    Private Sub FillOutputSheet()
        ' n is one more than the number of member rows written so far for the current panel.
        ' startRow is the next free sheet row across the whole loop. bChk marks a front arm member
        ' that matched one of the views.
        Dim n, j, i, startRow As Integer
        Dim bChk As Boolean

        'Clear Range
        _circuitDetailSheet.Cells().Clear(XLClearOptions.All)

        'Copy titles
        _circuitDetailSheet.Cell(1, 1).Value = StringTable.CachedText556()
        _circuitDetailSheet.Cell(1, 2).Value = StringTable.CachedText508()
        _circuitDetailSheet.Cell(1, 3).Value = StringTable.CachedText557()
        _circuitDetailSheet.Cell(1, 4).Value = StringTable.CachedText558()
        ' TowerName, TowerNumber and Grade are formatted into their title templates, so these
        ' headers change with the tower while the other titles stay fixed text.
        _circuitDetailSheet.Cell(1, 5).Value = String.Format(StringTable.CachedText559(), TowerName)
        _circuitDetailSheet.Cell(1, 6).Value = String.Format(StringTable.CachedText560(), TowerNumber)
        _circuitDetailSheet.Cell(1, 7).Value = StringTable.CachedText510()
        _circuitDetailSheet.Cell(1, 8).Value = String.Format(StringTable.CachedText561(), Grade)

        'Find the last row in the BOM table
        If ExportOptions.ResizeBOM Then PrimaryLastRow = PrimarySheet.LastRowUsed.RowNumber

        'Main Loop that writes the whole shared geometry list of items
        startRow = 2
        ' PanelFormulas is indexed by slope and panel, so it must already be sized for the largest
        ' i and j reached in these loops.
        For i = 0 To _slopes.Count - 1
            ' Panel order within a slope sets the row order on the sheet. The pair (i, j) names
            ' the panel's slot in PanelFormulas.
            For j = 0 To _slopes(i).panels.Count - 1
                ' Resetting n for each panel lets the subtotal row work out its range from
                ' startRow alone.
                n = 1
                ' Rows follow member-list order. Only members that pass the filter take a row, so
                ' a panel whose members all fail leaves n at 1.
                For k = 0 To _slopes(i).panels(j).Members.Count - 1
                    'This loop control allows only shared members to be considered
                    If Not _slopes(i).panels(j).Members(k).MemDirection.Contains(StringTable.CachedText383()) And _slopes(i).panels(j).Members(k).Surface.Contains(StringTable.CachedText442()) Then
                        ' Rows from the panel itself and from its IP panels are labeled with a
                        ' PanelID. Cross arm rows use PanelName instead.
                        _circuitDetailSheet.Cell(startRow, 1).Value = _slopes(i).panels(j).PanelID
                        ' Column 2 receives the member's GroupNameFormula as an A1 formula, not as
                        ' a plain value.
                        _circuitDetailSheet.Cell(startRow, 2).FormulaA1 = _slopes(i).panels(j).Members(k).GroupNameFormula
                        'Entry in BOM cell---------------------------------------
                        If ExportOptions.ResizeBOM And _slopes(i).panels(j).Members(k).MClass = StringTable.GetText363() Then
                            ' When resizing is enabled, members whose MClass equals GetText363
                            ' look up the primary BOM sheet down to PrimaryLastRow. All other
                            ' members, and every member when resizing is off, look up the
                            ' secondary sheet. VB's And evaluates both operands, so MClass is
                            ' compared even when ResizeBOM is False.
                            _circuitDetailSheet.Cell(startRow, 3).FormulaA1 = String.Format(StringTable.CachedText562(), startRow, PrimarySheet.Name, PrimaryLastRow)
                            _circuitDetailSheet.Cell(startRow, 4).FormulaA1 = String.Format(StringTable.CachedText563(), startRow, PrimarySheet.Name, PrimaryLastRow)
                        Else
                            ' The secondary lookup points at one fixed row, SecondaryRow, whatever
                            ' the member.
                            _circuitDetailSheet.Cell(startRow, 3).FormulaA1 = String.Format(StringTable.CachedText564(), startRow, SecondarySheet.Name, SecondaryRow)
                            _circuitDetailSheet.Cell(startRow, 4).FormulaA1 = String.Format(StringTable.CachedText565(), startRow, SecondarySheet.Name, SecondaryRow)
                        End If
                        ' Column 5 ties this row to ReportSheet3 at ExportedCount. The same
                        ' template is used in every block except the front arm blocks, which use
                        ' CachedText574.
                        _circuitDetailSheet.Cell(startRow, 5).FormulaA1 = String.Format(StringTable.CachedText566(), ReportSheet3.Name, ExportedCount, startRow, ReportSheet3.Name, ExportedCount)
                        ' Column 6 combines MaterialSheet at MaterialRow, cells of this same row
                        ' on this sheet, and MainSheet at BaseFactor. Its result therefore depends
                        ' on the other cells written in this row.
                        _circuitDetailSheet.Cell(startRow, 6).FormulaA1 = String.Format(StringTable.CachedText567(), MaterialSheet.Name, MaterialRow, _circuitDetailSheet.Name, startRow, _circuitDetailSheet.Name, startRow, MaterialSheet.Name, MaterialRow, MainSheet.Name, BaseFactor)
                        ' A member whose Symmetry equals CachedText443 counts once. Any other
                        ' member uses its own MultFactor; for example, MultFactor 4 puts 4 in
                        ' column 7.
                        _circuitDetailSheet.Cell(startRow, 7).Value = If(_slopes(i).panels(j).Members(k).Symmetry = StringTable.CachedText443(), 1, _slopes(i).panels(j).Members(k).MultFactor)
                        ' The unit system picks the last argument: CachedText570 for Metric and
                        ' CachedText569 otherwise. The row number is passed three times, so the
                        ' formula refers only to this row.
                        _circuitDetailSheet.Cell(startRow, 8).FormulaA1 = String.Format(StringTable.CachedText568(), startRow, startRow, startRow, If(UnitSystem = Pat_Enums.UnitSystemEnum.Metric, StringTable.CachedText570(), StringTable.CachedText569()))
                        ' Both counters rise together, so startRow - n + 1 always equals the first
                        ' row of the current panel.
                        n += 1
                        startRow += 1
                    End If
                Next
                ' IP panels are optional and are checked for Nothing. Their members pass the same
                ' direction and surface filter as the panel's own members, written here with
                ' InStr, where a position of 0 means the text is absent.
                If _slopes(i).panels(j).LeftIP IsNot Nothing Then
                    For k = 0 To _slopes(i).panels(j).LeftIP.Members.Count - 1
                        If InStr(_slopes(i).panels(j).LeftIP.Members(k).MemDirection, StringTable.CachedText383()) = 0 And InStr(_slopes(i).panels(j).LeftIP.Members(k).Surface, StringTable.CachedText442()) <> 0 Then
                            ' IP rows carry the IP panel's PanelID but fall inside the host
                            ' panel's subtotal range, because n and startRow keep counting.
                            _circuitDetailSheet.Cell(startRow, 1).Value = _slopes(i).panels(j).LeftIP.PanelID
                            _circuitDetailSheet.Cell(startRow, 2).FormulaA1 = _slopes(i).panels(j).LeftIP.Members(k).GroupNameFormula
                            'Entry in BOM cell---------------------------------------
                            If ExportOptions.ResizeBOM And _slopes(i).panels(j).LeftIP.Members(k).MClass = StringTable.GetText363() Then
                                _circuitDetailSheet.Cell(startRow, 3).FormulaA1 = String.Format(StringTable.CachedText562(), startRow, PrimarySheet.Name, PrimaryLastRow)
                                _circuitDetailSheet.Cell(startRow, 4).FormulaA1 = String.Format(StringTable.CachedText563(), startRow, PrimarySheet.Name, PrimaryLastRow)
                            Else
                                _circuitDetailSheet.Cell(startRow, 3).FormulaA1 = String.Format(StringTable.CachedText564(), startRow, SecondarySheet.Name, SecondaryRow)
                                _circuitDetailSheet.Cell(startRow, 4).FormulaA1 = String.Format(StringTable.CachedText565(), startRow, SecondarySheet.Name, SecondaryRow)
                            End If
                            _circuitDetailSheet.Cell(startRow, 5).FormulaA1 = String.Format(StringTable.CachedText566(), ReportSheet3.Name, ExportedCount, startRow, ReportSheet3.Name, ExportedCount)
                            _circuitDetailSheet.Cell(startRow, 6).FormulaA1 = String.Format(StringTable.CachedText567(), MaterialSheet.Name, MaterialRow, _circuitDetailSheet.Name, startRow, _circuitDetailSheet.Name, startRow, MaterialSheet.Name, MaterialRow, MainSheet.Name, BaseFactor)
                            _circuitDetailSheet.Cell(startRow, 7).Value = _slopes(i).panels(j).LeftIP.Members(k).MultFactor
                            ' When SameIP is set, the multiplier written just above is replaced by
                            ' half of it; for example, MultFactor 4 becomes 2. The / operator
                            ' always yields a Double in VB, so an odd factor gives a fraction such
                            ' as 1.5.
                            If _slopes(i).panels(j).LeftIP.SameIP Then _circuitDetailSheet.Cell(startRow, 7).Value = _slopes(i).panels(j).LeftIP.Members(k).MultFactor / 2
                            _circuitDetailSheet.Cell(startRow, 8).FormulaA1 = String.Format(StringTable.CachedText568(), startRow, startRow, startRow, If(UnitSystem = Pat_Enums.UnitSystemEnum.Metric, StringTable.CachedText570(), StringTable.CachedText569()))
                            n += 1
                            startRow += 1
                        End If
                    Next
                End If
                ' The right IP block runs after the left one, so its rows follow the left IP rows
                ' within the same panel range.
                If _slopes(i).panels(j).RightIP IsNot Nothing Then
                    For k = 0 To _slopes(i).panels(j).RightIP.Members.Count - 1
                        If InStr(_slopes(i).panels(j).RightIP.Members(k).MemDirection, StringTable.CachedText383()) = 0 And InStr(_slopes(i).panels(j).RightIP.Members(k).Surface, StringTable.CachedText442()) <> 0 Then
                            _circuitDetailSheet.Cell(startRow, 1).Value = _slopes(i).panels(j).RightIP.PanelID
                            _circuitDetailSheet.Cell(startRow, 2).FormulaA1 = _slopes(i).panels(j).RightIP.Members(k).GroupNameFormula
                            ' Column 7 is filled before the SameIP check so that the override
                            ' below can replace both the group formula and the multiplier.
                            _circuitDetailSheet.Cell(startRow, 7).Value = _slopes(i).panels(j).RightIP.Members(k).MultFactor
                            ' If LeftIP is marked SameIP, the right IP row takes the left IP
                            ' member's group formula and half its multiplier, matched by the same
                            ' index k. LeftIP must therefore hold at least as many members as
                            ' RightIP. The BOM choice below still follows the RightIP member's
                            ' MClass.
                            If _slopes(i).panels(j).LeftIP IsNot Nothing Then
                                If _slopes(i).panels(j).LeftIP.SameIP Then
                                    _circuitDetailSheet.Cell(startRow, 2).FormulaA1 = _slopes(i).panels(j).LeftIP.Members(k).GroupNameFormula
                                    _circuitDetailSheet.Cell(startRow, 7).Value = _slopes(i).panels(j).LeftIP.Members(k).MultFactor / 2
                                End If
                            End If
                            'Entry in BOM cell---------------------------------------
                            If ExportOptions.ResizeBOM And _slopes(i).panels(j).RightIP.Members(k).MClass = StringTable.GetText363() Then
                                _circuitDetailSheet.Cell(startRow, 3).FormulaA1 = String.Format(StringTable.CachedText562(), startRow, PrimarySheet.Name, PrimaryLastRow)
                                _circuitDetailSheet.Cell(startRow, 4).FormulaA1 = String.Format(StringTable.CachedText563(), startRow, PrimarySheet.Name, PrimaryLastRow)
                            Else
                                _circuitDetailSheet.Cell(startRow, 3).FormulaA1 = String.Format(StringTable.CachedText564(), startRow, SecondarySheet.Name, SecondaryRow)
                                _circuitDetailSheet.Cell(startRow, 4).FormulaA1 = String.Format(StringTable.CachedText565(), startRow, SecondarySheet.Name, SecondaryRow)
                            End If
                            _circuitDetailSheet.Cell(startRow, 5).FormulaA1 = String.Format(StringTable.CachedText566(), ReportSheet3.Name, ExportedCount, startRow, ReportSheet3.Name, ExportedCount)
                            _circuitDetailSheet.Cell(startRow, 6).FormulaA1 = String.Format(StringTable.CachedText567(), MaterialSheet.Name, MaterialRow, _circuitDetailSheet.Name, startRow, _circuitDetailSheet.Name, startRow, MaterialSheet.Name, MaterialRow, MainSheet.Name, BaseFactor)
                            _circuitDetailSheet.Cell(startRow, 8).FormulaA1 = String.Format(StringTable.CachedText568(), startRow, startRow, startRow, If(UnitSystem = Pat_Enums.UnitSystemEnum.Metric, StringTable.CachedText570(), StringTable.CachedText569()))
                            n += 1
                            startRow += 1
                        End If
                    Next
                End If
                ' Cross arm members are filtered on Surface only, with no direction test. InStr's
                ' position is converted to Boolean, so any non-zero position counts as True.
                If _slopes(i).panels(j).WithLeftCrossArm Then
                    ' WithLeftCrossArm is the only guard before LeftArm is used, so LeftArm must
                    ' be set whenever that flag is True.
                    For k = 0 To _slopes(i).panels(j).LeftArm.Members.Count - 1
                        If InStr(_slopes(i).panels(j).LeftArm.Members(k).Surface, StringTable.CachedText442()) Then
                            ' Arm rows are labeled with the arm's PanelName rather than a PanelID.
                            _circuitDetailSheet.Cell(startRow, 1).Value = _slopes(i).panels(j).LeftArm.PanelName
                            _circuitDetailSheet.Cell(startRow, 2).FormulaA1 = _slopes(i).panels(j).LeftArm.Members(k).GroupNameFormula
                            'Entry in BOM cell---------------------------------------
                            If ExportOptions.ResizeBOM And _slopes(i).panels(j).LeftArm.Members(k).MClass = StringTable.GetText363() Then
                                _circuitDetailSheet.Cell(startRow, 3).FormulaA1 = String.Format(StringTable.CachedText562(), startRow, PrimarySheet.Name, PrimaryLastRow)
                                _circuitDetailSheet.Cell(startRow, 4).FormulaA1 = String.Format(StringTable.CachedText563(), startRow, PrimarySheet.Name, PrimaryLastRow)
                            Else
                                _circuitDetailSheet.Cell(startRow, 3).FormulaA1 = String.Format(StringTable.CachedText564(), startRow, SecondarySheet.Name, SecondaryRow)
                                _circuitDetailSheet.Cell(startRow, 4).FormulaA1 = String.Format(StringTable.CachedText565(), startRow, SecondarySheet.Name, SecondaryRow)
                            End If
                            _circuitDetailSheet.Cell(startRow, 5).FormulaA1 = String.Format(StringTable.CachedText566(), ReportSheet3.Name, ExportedCount, startRow, ReportSheet3.Name, ExportedCount)
                            _circuitDetailSheet.Cell(startRow, 6).FormulaA1 = String.Format(StringTable.CachedText567(), MaterialSheet.Name, MaterialRow, _circuitDetailSheet.Name, startRow, _circuitDetailSheet.Name, startRow, MaterialSheet.Name, MaterialRow, MainSheet.Name, BaseFactor)
                            _circuitDetailSheet.Cell(startRow, 7).Value = _slopes(i).panels(j).LeftArm.Members(k).MultFactor
                            ' SameArm halves the multiplier, as SameIP does for IP panels. For
                            ' example, 6 becomes 3.
                            If _slopes(i).panels(j).LeftArm.SameArm Then _circuitDetailSheet.Cell(startRow, 7).Value = _slopes(i).panels(j).LeftArm.Members(k).MultFactor / 2
                            _circuitDetailSheet.Cell(startRow, 8).FormulaA1 = String.Format(StringTable.CachedText568(), startRow, startRow, startRow, If(UnitSystem = Pat_Enums.UnitSystemEnum.Metric, StringTable.CachedText570(), StringTable.CachedText569()))
                            n += 1
                            startRow += 1
                        End If
                    Next
                    'Controllo se ho definito gli IP del Braccio Sinistro
                    If _slopes(i).panels(j).LeftIP_Arm IsNot Nothing Then
                        ' The left arm IP sits inside the left arm block. It is skipped whenever
                        ' WithLeftCrossArm is False, even if LeftIP_Arm is set.
                        For k = 0 To _slopes(i).panels(j).LeftIP_Arm.Members.Count - 1
                            If InStr(_slopes(i).panels(j).LeftIP_Arm.Members(k).MemDirection, StringTable.CachedText383()) = 0 And InStr(_slopes(i).panels(j).LeftIP_Arm.Members(k).Surface, StringTable.CachedText442()) <> 0 Then
                                _circuitDetailSheet.Cell(startRow, 1).Value = _slopes(i).panels(j).LeftIP_Arm.PanelID
                                _circuitDetailSheet.Cell(startRow, 2).FormulaA1 = _slopes(i).panels(j).LeftIP_Arm.Members(k).GroupNameFormula
                                'Entry in BOM cell---------------------------------------
                                If ExportOptions.ResizeBOM And _slopes(i).panels(j).LeftIP_Arm.Members(k).MClass = StringTable.GetText363() Then
                                    _circuitDetailSheet.Cell(startRow, 3).FormulaA1 = String.Format(StringTable.CachedText562(), startRow, PrimarySheet.Name, PrimaryLastRow)
                                    _circuitDetailSheet.Cell(startRow, 4).FormulaA1 = String.Format(StringTable.CachedText563(), startRow, PrimarySheet.Name, PrimaryLastRow)
                                Else
                                    _circuitDetailSheet.Cell(startRow, 3).FormulaA1 = String.Format(StringTable.CachedText564(), startRow, SecondarySheet.Name, SecondaryRow)
                                    _circuitDetailSheet.Cell(startRow, 4).FormulaA1 = String.Format(StringTable.CachedText565(), startRow, SecondarySheet.Name, SecondaryRow)
                                End If
                                _circuitDetailSheet.Cell(startRow, 5).FormulaA1 = String.Format(StringTable.CachedText566(), ReportSheet3.Name, ExportedCount, startRow, ReportSheet3.Name, ExportedCount)
                                _circuitDetailSheet.Cell(startRow, 6).FormulaA1 = String.Format(StringTable.CachedText567(), MaterialSheet.Name, MaterialRow, _circuitDetailSheet.Name, startRow, _circuitDetailSheet.Name, startRow, MaterialSheet.Name, MaterialRow, MainSheet.Name, BaseFactor)
                                _circuitDetailSheet.Cell(startRow, 7).Value = _slopes(i).panels(j).LeftIP_Arm.Members(k).MultFactor
                                ' SameIP_Arm halves the multiplier after the full value was
                                ' written.
                                If _slopes(i).panels(j).LeftIP_Arm.SameIP_Arm Then
                                    _circuitDetailSheet.Cell(startRow, 7).Value = _slopes(i).panels(j).LeftIP_Arm.Members(k).MultFactor / 2
                                End If
                                _circuitDetailSheet.Cell(startRow, 8).FormulaA1 = String.Format(StringTable.CachedText568(), startRow, startRow, startRow, If(UnitSystem = Pat_Enums.UnitSystemEnum.Metric, StringTable.CachedText570(), StringTable.CachedText569()))
                                n += 1
                                startRow += 1
                            End If
                        Next
                    End If
                End If
                If _slopes(i).panels(j).WithRightCrossArm Then
                    ' As for the left arm, WithRightCrossArm must only be True when RightArm is
                    ' set.
                    For k = 0 To _slopes(i).panels(j).RightArm.Members.Count - 1
                        If InStr(_slopes(i).panels(j).RightArm.Members(k).Surface, StringTable.CachedText442()) Then
                            _circuitDetailSheet.Cell(startRow, 1).Value = _slopes(i).panels(j).RightArm.PanelName
                            _circuitDetailSheet.Cell(startRow, 2).FormulaA1 = _slopes(i).panels(j).RightArm.Members(k).GroupNameFormula
                            _circuitDetailSheet.Cell(startRow, 7).Value = _slopes(i).panels(j).RightArm.Members(k).MultFactor
                            ' With a left arm marked SameArm, right arm rows reuse the left arm
                            ' member at the same index k for the group formula and half its
                            ' multiplier. This needs LeftArm to hold at least as many members as
                            ' RightArm.
                            If _slopes(i).panels(j).WithLeftCrossArm Then
                                If _slopes(i).panels(j).LeftArm.SameArm Then
                                    _circuitDetailSheet.Cell(startRow, 2).FormulaA1 = _slopes(i).panels(j).LeftArm.Members(k).GroupNameFormula
                                    _circuitDetailSheet.Cell(startRow, 7).Value = _slopes(i).panels(j).LeftArm.Members(k).MultFactor / 2
                                End If
                            End If
                            'Entry in BOM cell---------------------------------------
                            If ExportOptions.ResizeBOM And _slopes(i).panels(j).RightArm.Members(k).MClass = StringTable.GetText363() Then
                                _circuitDetailSheet.Cell(startRow, 3).FormulaA1 = String.Format(StringTable.CachedText562(), startRow, PrimarySheet.Name, PrimaryLastRow)
                                _circuitDetailSheet.Cell(startRow, 4).FormulaA1 = String.Format(StringTable.CachedText563(), startRow, PrimarySheet.Name, PrimaryLastRow)
                            Else
                                _circuitDetailSheet.Cell(startRow, 3).FormulaA1 = String.Format(StringTable.CachedText564(), startRow, SecondarySheet.Name, SecondaryRow)
                                _circuitDetailSheet.Cell(startRow, 4).FormulaA1 = String.Format(StringTable.CachedText565(), startRow, SecondarySheet.Name, SecondaryRow)
                            End If
                            _circuitDetailSheet.Cell(startRow, 5).FormulaA1 = String.Format(StringTable.CachedText566(), ReportSheet3.Name, ExportedCount, startRow, ReportSheet3.Name, ExportedCount)
                            _circuitDetailSheet.Cell(startRow, 6).FormulaA1 = String.Format(StringTable.CachedText567(), MaterialSheet.Name, MaterialRow, _circuitDetailSheet.Name, startRow, _circuitDetailSheet.Name, startRow, MaterialSheet.Name, MaterialRow, MainSheet.Name, BaseFactor)
                            _circuitDetailSheet.Cell(startRow, 8).FormulaA1 = String.Format(StringTable.CachedText568(), startRow, startRow, startRow, If(UnitSystem = Pat_Enums.UnitSystemEnum.Metric, StringTable.CachedText570(), StringTable.CachedText569()))
                            n += 1
                            startRow += 1
                        End If
                    Next
                    ' The right arm IP follows the right IP pattern: its rows borrow from
                    ' LeftIP_Arm by shared index k when that panel exists and is marked
                    ' SameIP_Arm.
                    If _slopes(i).panels(j).RightIP_Arm IsNot Nothing Then
                        For k = 0 To _slopes(i).panels(j).RightIP_Arm.Members.Count - 1
                            If InStr(_slopes(i).panels(j).RightIP_Arm.Members(k).MemDirection, StringTable.CachedText383()) = 0 And InStr(_slopes(i).panels(j).RightIP_Arm.Members(k).Surface, StringTable.CachedText442()) <> 0 Then
                                _circuitDetailSheet.Cell(startRow, 1).Value = _slopes(i).panels(j).RightIP_Arm.PanelID
                                _circuitDetailSheet.Cell(startRow, 2).FormulaA1 = _slopes(i).panels(j).RightIP_Arm.Members(k).GroupNameFormula
                                _circuitDetailSheet.Cell(startRow, 7).Value = _slopes(i).panels(j).RightIP_Arm.Members(k).MultFactor
                                If _slopes(i).panels(j).LeftIP_Arm IsNot Nothing Then
                                    If _slopes(i).panels(j).LeftIP_Arm.SameIP_Arm Then
                                        _circuitDetailSheet.Cell(startRow, 2).FormulaA1 = _slopes(i).panels(j).LeftIP_Arm.Members(k).GroupNameFormula
                                        _circuitDetailSheet.Cell(startRow, 7).Value = _slopes(i).panels(j).LeftIP_Arm.Members(k).MultFactor / 2
                                    End If
                                End If
                                'Entry in BOM cell---------------------------------------
                                If ExportOptions.ResizeBOM And _slopes(i).panels(j).RightIP_Arm.Members(k).MClass = StringTable.GetText363() Then
                                    _circuitDetailSheet.Cell(startRow, 3).FormulaA1 = String.Format(StringTable.CachedText562(), startRow, PrimarySheet.Name, PrimaryLastRow)
                                    _circuitDetailSheet.Cell(startRow, 4).FormulaA1 = String.Format(StringTable.CachedText563(), startRow, PrimarySheet.Name, PrimaryLastRow)
                                Else
                                    _circuitDetailSheet.Cell(startRow, 3).FormulaA1 = String.Format(StringTable.CachedText564(), startRow, SecondarySheet.Name, SecondaryRow)
                                    _circuitDetailSheet.Cell(startRow, 4).FormulaA1 = String.Format(StringTable.CachedText565(), startRow, SecondarySheet.Name, SecondaryRow)
                                End If
                                _circuitDetailSheet.Cell(startRow, 5).FormulaA1 = String.Format(StringTable.CachedText566(), ReportSheet3.Name, ExportedCount, startRow, ReportSheet3.Name, ExportedCount)
                                _circuitDetailSheet.Cell(startRow, 6).FormulaA1 = String.Format(StringTable.CachedText567(), MaterialSheet.Name, MaterialRow, _circuitDetailSheet.Name, startRow, _circuitDetailSheet.Name, startRow, MaterialSheet.Name, MaterialRow, MainSheet.Name, BaseFactor)
                                _circuitDetailSheet.Cell(startRow, 8).FormulaA1 = String.Format(StringTable.CachedText568(), startRow, startRow, startRow, If(UnitSystem = Pat_Enums.UnitSystemEnum.Metric, StringTable.CachedText570(), StringTable.CachedText569()))
                                n += 1
                                startRow += 1
                            End If
                        Next
                    End If
                End If
                ' Front arm members are chosen by geometry rather than by the direction text. They
                ' are tested against views built from the arm's nodes, and surface members are
                ' added only for a second panel.
                If _slopes(i).panels(j).WithFrontCrossArm Then
                    With _slopes(i).panels(j)
                        ' secondPanel is True when the Y value the slope returns for basic node
                        ' 2's z differs from the front arm's EndWidth. Only then are members on
                        ' the CachedText442 surface listed.
                        Dim secondPanel As Boolean = _slopes(i).GetYValue(.FrontArm.BasicNodes(2).z) <> .FrontArm.EndWidth
                        'Check if I'm considering a screen Arm
                        Dim myMems As New List(Of Pat_View)
                        ' A PanelType containing CachedText571 yields up to four candidate views
                        ' and needs BasicNodes 0 to 4. Other types yield up to two and use
                        ' BasicNodes 0 to 2. A segment at zero angle to the horizontal adds no
                        ' view, so it can match no member.
                        If InStr(.FrontArm.PanelType, StringTable.CachedText571()) Then
                            If Pat_Math.GetAngleWithHorizontal(.FrontArm.BasicNodes(0), .FrontArm.BasicNodes(3)) <> 0 Then myMems.Add(New Pat_View(.FrontArm.BasicNodes(0), .FrontArm.BasicNodes(3), .FrontArm.AllNodes(1), 0, True))
                            If Pat_Math.GetAngleWithHorizontal(.FrontArm.BasicNodes(3), .FrontArm.BasicNodes(2)) <> 0 Then myMems.Add(New Pat_View(.FrontArm.BasicNodes(3), .FrontArm.BasicNodes(2), .FrontArm.FindNode(StringTable.CachedText572(), Pat_Enums.NodeNameEnum.DefaultName, False), 0, True))
                            If Pat_Math.GetAngleWithHorizontal(.FrontArm.BasicNodes(1), .FrontArm.BasicNodes(4)) <> 0 Then myMems.Add(New Pat_View(.FrontArm.BasicNodes(1), .FrontArm.BasicNodes(4), .FrontArm.AllNodes(3), 0, True))
                            If Pat_Math.GetAngleWithHorizontal(.FrontArm.BasicNodes(4), .FrontArm.BasicNodes(2)) <> 0 Then myMems.Add(New Pat_View(.FrontArm.BasicNodes(4), .FrontArm.BasicNodes(2), .FrontArm.FindNode(StringTable.CachedText573(), Pat_Enums.NodeNameEnum.DefaultName, False), 0, True))
                        Else
                            If Pat_Math.GetAngleWithHorizontal(.FrontArm.BasicNodes(0), .FrontArm.BasicNodes(2)) <> 0 Then myMems.Add(New Pat_View(.FrontArm.BasicNodes(0), .FrontArm.BasicNodes(2), .FrontArm.AllNodes(1), 0, True))
                            If Pat_Math.GetAngleWithHorizontal(.FrontArm.BasicNodes(1), .FrontArm.BasicNodes(2)) <> 0 Then myMems.Add(New Pat_View(.FrontArm.BasicNodes(1), .FrontArm.BasicNodes(2), .FrontArm.AllNodes(3), 0, True))
                        End If
                        ' Each front arm member is tested on its own. bChk is reset, and only
                        ' members whose Surface lacks CachedText442 are compared with the views.
                        For k = 0 To .FrontArm.Members.Count - 1
                            bChk = False
                            If Not .FrontArm.Members(k).Surface.Contains(StringTable.CachedText442()) Then
                                ' Exit For stops at the first view that MemberViewCheck accepts
                                ' for the member's start and end nodes, and leaves only this inner
                                ' loop.
                                For Each w As Pat_View In myMems
                                    If w.MemberViewCheck(.FrontArm.Members(k).StartNode, .FrontArm.Members(k).EndNode) Then
                                        bChk = True
                                        Exit For
                                    End If
                                Next
                            End If
                            ' And binds tighter than Or, so a row is written when a view matched,
                            ' or when secondPanel holds and Surface contains CachedText442. True
                            ' is -1 in a bitwise And, so InStr's position passes through
                            ' unchanged: bChk False, secondPanel True and the text at position 3
                            ' gives -1 And 3 = 3, which is taken as True.
                            If bChk Or secondPanel And InStr(.FrontArm.Members(k).Surface, StringTable.CachedText442()) Then
                                _circuitDetailSheet.Cell(startRow, 1).Value = .FrontArm.PanelName
                                ' BackArm is optional. ?. yields Nothing when it is absent, and If
                                ' treats Nothing as False, so the front arm's own formula is used.
                                ' With SameArm, the back arm member at index k supplies the
                                ' formula, so BackArm needs at least as many members as FrontArm.
                                If .BackArm?.SameArm Then
                                    _circuitDetailSheet.Cell(startRow, 2).FormulaA1 = .BackArm.Members(k).GroupNameFormula
                                Else
                                    _circuitDetailSheet.Cell(startRow, 2).FormulaA1 = .FrontArm.Members(k).GroupNameFormula
                                End If
                                'Entry in BOM cell---------------------------------------
                                If ExportOptions.ResizeBOM And .FrontArm.Members(k).MClass = StringTable.GetText363() Then
                                    _circuitDetailSheet.Cell(startRow, 3).FormulaA1 = String.Format(StringTable.CachedText562(), startRow, PrimarySheet.Name, PrimaryLastRow)
                                    _circuitDetailSheet.Cell(startRow, 4).FormulaA1 = String.Format(StringTable.CachedText563(), startRow, PrimarySheet.Name, PrimaryLastRow)
                                Else
                                    _circuitDetailSheet.Cell(startRow, 3).FormulaA1 = String.Format(StringTable.CachedText564(), startRow, SecondarySheet.Name, SecondaryRow)
                                    _circuitDetailSheet.Cell(startRow, 4).FormulaA1 = String.Format(StringTable.CachedText565(), startRow, SecondarySheet.Name, SecondaryRow)
                                End If
                                ' Front arm rows use template CachedText574 for column 5, where
                                ' the other panel kinds use CachedText566.
                                _circuitDetailSheet.Cell(startRow, 5).FormulaA1 = String.Format(StringTable.CachedText574(), ReportSheet3.Name, ExportedCount, startRow, ReportSheet3.Name, ExportedCount)
                                _circuitDetailSheet.Cell(startRow, 6).FormulaA1 = String.Format(StringTable.CachedText567(), MaterialSheet.Name, MaterialRow, _circuitDetailSheet.Name, startRow, _circuitDetailSheet.Name, startRow, MaterialSheet.Name, MaterialRow, MainSheet.Name, BaseFactor)
                                ' This multiplier ignores MultFactor: a Symm equal to GetText164
                                ' gives 2, and anything else gives 1.
                                _circuitDetailSheet.Cell(startRow, 7).Value = If(.FrontArm.Members(k).Symm = StringTable.GetText164(), 2, 1)
                                _circuitDetailSheet.Cell(startRow, 8).FormulaA1 = String.Format(StringTable.CachedText568(), startRow, startRow, startRow, If(UnitSystem = Pat_Enums.UnitSystemEnum.Metric, StringTable.CachedText570(), StringTable.CachedText569()))
                                n += 1
                                startRow += 1
                            End If
                        Next
                    End With
                    ' Front arm IP rows use the direction and surface filter of the other IP
                    ' panels. They take the front arm's column 5 template and its Symm-based
                    ' multiplier.
                    If _slopes(i).panels(j).FrontIP_Arm IsNot Nothing Then
                        For k = 0 To _slopes(i).panels(j).FrontIP_Arm.Members.Count - 1
                            If InStr(_slopes(i).panels(j).FrontIP_Arm.Members(k).MemDirection, StringTable.CachedText383()) = 0 And InStr(_slopes(i).panels(j).FrontIP_Arm.Members(k).Surface, StringTable.CachedText442()) <> 0 Then
                                _circuitDetailSheet.Cell(startRow, 1).Value = _slopes(i).panels(j).FrontIP_Arm.PanelID
                                _circuitDetailSheet.Cell(startRow, 2).FormulaA1 = _slopes(i).panels(j).FrontIP_Arm.Members(k).GroupNameFormula
                                'Entry in BOM cell---------------------------------------
                                If ExportOptions.ResizeBOM And _slopes(i).panels(j).FrontIP_Arm.Members(k).MClass = StringTable.GetText363() Then
                                    _circuitDetailSheet.Cell(startRow, 3).FormulaA1 = String.Format(StringTable.CachedText562(), startRow, PrimarySheet.Name, PrimaryLastRow)
                                    _circuitDetailSheet.Cell(startRow, 4).FormulaA1 = String.Format(StringTable.CachedText563(), startRow, PrimarySheet.Name, PrimaryLastRow)
                                Else
                                    _circuitDetailSheet.Cell(startRow, 3).FormulaA1 = String.Format(StringTable.CachedText564(), startRow, SecondarySheet.Name, SecondaryRow)
                                    _circuitDetailSheet.Cell(startRow, 4).FormulaA1 = String.Format(StringTable.CachedText565(), startRow, SecondarySheet.Name, SecondaryRow)
                                End If
                                _circuitDetailSheet.Cell(startRow, 5).FormulaA1 = String.Format(StringTable.CachedText574(), ReportSheet3.Name, ExportedCount, startRow, ReportSheet3.Name, ExportedCount)
                                _circuitDetailSheet.Cell(startRow, 6).FormulaA1 = String.Format(StringTable.CachedText567(), MaterialSheet.Name, MaterialRow, _circuitDetailSheet.Name, startRow, _circuitDetailSheet.Name, startRow, MaterialSheet.Name, MaterialRow, MainSheet.Name, BaseFactor)
                                _circuitDetailSheet.Cell(startRow, 7).Value = If(_slopes(i).panels(j).FrontIP_Arm.Members(k).Symm = StringTable.GetText164(), 2, 1)
                                _circuitDetailSheet.Cell(startRow, 8).FormulaA1 = String.Format(StringTable.CachedText568(), startRow, startRow, startRow, If(UnitSystem = Pat_Enums.UnitSystemEnum.Metric, StringTable.CachedText570(), StringTable.CachedText569()))
                                n += 1
                                startRow += 1
                            End If
                        Next
                    End If
                End If
                ' The subtotal row always follows the panel's rows, even when none were written.
                ' Its column 7 holds a label text.
                _circuitDetailSheet.Cell(startRow, 7).Value = StringTable.CachedText575()
                ' n = 1 means no member rows, so 0 is written instead of a range formula.
                ' Otherwise the range runs from startRow - n + 1 to startRow - 1. For example, a
                ' panel starting at row 2 with three rows leaves startRow at 5 and n at 4, giving
                ' rows 2 to 4.
                _circuitDetailSheet.Cell(startRow, 8).FormulaA1 = If(n = 1, 0, StringTable.CachedText576() & startRow - n + 1 & StringTable.CachedText577() & startRow - 1 & StringTable.CachedText578())
                ' The stored reference joins GetText365, this sheet's name, CachedText579 and the
                ' subtotal row number, so each panel's entry points at its own subtotal cell.
                PanelFormulas(i, j) = StringTable.GetText365() & _circuitDetailSheet.Name & StringTable.CachedText579() & startRow
                ' Stepping past the subtotal row makes the next panel start directly below it,
                ' with no blank row between panels.
                startRow += 1
            Next
        Next
    End Sub
End Class
End Namespace
