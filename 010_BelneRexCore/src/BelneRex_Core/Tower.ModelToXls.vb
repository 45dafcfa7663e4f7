' Flattens the tower model into ArmSheet as one table: a header row, then one row per main panel,
' each followed by rows for whichever inner panels, cross arms and under-arm inner panels that
' panel carries. WritePanelReport walks _slopes and each slope's panels in index order. One
' SheetRow counter is shared across the whole walk, so every item lands on the next free row and
' the serial number in column 1 stays continuous. Plain geometry goes in as rounded values.
' Columns 10 to 12 are formulas naming _platformDetailSheet and _sheetWidth, so those must be set
' before the call. The row of each main panel is stored in PanelIndices by slope and panel
' position.
Imports ClosedXML.Excel
Imports AlreTor
Imports Resources

Namespace BelneRex_Core

    Partial Public Class Tower


#Region "STEP 3: GENERATE MODEL TO XLS"


        ''' <summary>
        ''' Rebuilds the whole sheet on each call. Everything is cleared first, so a shorter model
        ''' never leaves stale rows from an earlier, longer run. After each main panel the child
        ''' rows come in this fixed order: left inner panel, right inner panel, left arm with its
        ''' under-arm panel, right arm with its under-arm panel, back arm with its under-arm panel,
        ''' then front arm with its under-arm panel. An absent item takes no row, and the rows after
        ''' it move up.
        ''' </summary>
        Private Sub WritePanelReport()
            'to output all panel data to sheet
            ArmSheet.Cells().Clear(XLClearOptions.All)

            'row 1
            ArmSheet.Cell(1, 1).Value = StringTable.CachedText505()
            ' Header labels come from StringTable. The first four columns take fixed labels, and
            ' the later ones are format strings filled with model values, so their placeholders
            ' must match the arguments passed.
            ArmSheet.Cell(1, 2).Value = StringTable.CachedText506()
            ArmSheet.Cell(1, 3).Value = StringTable.CachedText507()
            ArmSheet.Cell(1, 4).Value = StringTable.CachedText621()
            ' TowerName is passed twice here and in column 7 but only once in columns 6, 8 and 9.
            ' A format string that refers to more arguments than it is given throws
            ' FormatException.
            ArmSheet.Cell(1, 5).Value = String.Format(StringTable.CachedText622(), TowerName, TowerName)
            ArmSheet.Cell(1, 6).Value = String.Format(StringTable.CachedText623(), TowerName)
            ArmSheet.Cell(1, 7).Value = String.Format(StringTable.CachedText624(), TowerName, TowerName)
            ArmSheet.Cell(1, 8).Value = String.Format(StringTable.CachedText625(), TowerName)
            ArmSheet.Cell(1, 9).Value = String.Format(StringTable.CachedText626(), TowerName)
            ' Columns 10 to 12 head the per-row formula columns, and each label has _inputFolder
            ' formatted into it.
            ArmSheet.Cell(1, 10).Value = String.Format(StringTable.CachedText627(), _inputFolder)
            ArmSheet.Cell(1, 11).Value = String.Format(StringTable.CachedText628(), _inputFolder)
            ArmSheet.Cell(1, 12).Value = String.Format(StringTable.CachedText629(), _inputFolder)
            ' Column 13 gets no header and no data row ever writes it, so it stays an empty gap
            ' between the formula columns and columns 14 and 15, whose labels take Grade.
            ArmSheet.Cell(1, 14).Value = String.Format(StringTable.CachedText630(), Grade)
            ArmSheet.Cell(1, 15).Value = String.Format(StringTable.CachedText631(), Grade)

            ' Row 1 is the header, so data starts at row 2. SheetRow always points at the next
            ' empty row and is advanced only after a row is complete.
            Dim SheetRow As Integer = 2
            ' With no slopes, or only slopes without panels, the sheet ends up holding just the
            ' header row.
            For Sec = 0 To _slopes.Count - 1
                ' Pan is the panel's position within its slope, and the same position becomes the
                ' second index of PanelIndices below.
                For Pan = 0 To _slopes(Sec).panels.Count - 1
                    Dim CurrentPanel As Panel = _slopes(Sec).panels(Pan)
                    ' Column 1 is a running serial number, SheetRow - 1, shared by panels, inner
                    ' panels and arms alike. The first main panel at row 2 gets 1, and if it has a
                    ' left inner panel, that row 3 gets 2, so the numbers stay gapless across item
                    ' kinds.
                    With CurrentPanel
                        'Main panel data
                        ArmSheet.Cell(SheetRow, 1).Value = (SheetRow - 1)
                        ArmSheet.Cell(SheetRow, 2).Value = .PanelID
                        ' DirectCast requires the Panel to really be a PanelsInfo at run time. Any
                        ' other type stops the report with InvalidCastException.
                        ArmSheet.Cell(SheetRow, 3).Value = DirectCast(CurrentPanel, PanelsInfo).PanelPattern
                        ArmSheet.Cell(SheetRow, 4).Value = DirectCast(CurrentPanel, PanelsInfo).PanelType
                        ' Columns 5 to 9 are rounded to four decimals for the sheet only, so
                        ' 1.23456 becomes 1.2346 while the model value itself is left untouched.
                        ArmSheet.Cell(SheetRow, 5).Value = Math.Round(.BaseWidthX, 4)
                        ArmSheet.Cell(SheetRow, 6).Value = Math.Round(.BaseWidthY, 4)
                        ArmSheet.Cell(SheetRow, 7).Value = Math.Round(.TopWidthX, 4)
                        ArmSheet.Cell(SheetRow, 8).Value = Math.Round(.TopWidthY, 4)
                        ArmSheet.Cell(SheetRow, 9).Value = Math.Round(.PanelHeight, 4)

                        ' The formula is assembled from StringTable pieces, with the detail
                        ' sheet's name, _sheetWidth and this row's own number spliced in. With
                        ' SheetRow 5 and _sheetWidth 20, the texts 20 and 5 are inserted at those
                        ' points, so each row's formula carries its own row number. The same
                        ' expression is repeated for every row kind below, so any change here has
                        ' to be made in every copy.
                        ArmSheet.Cell(SheetRow, 10).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText638() 'tính vol từng thanh
                        ' Column 11 is built from exactly the same pieces as column 10 except the
                        ' final one, so the two formulas differ only in how they close.
                        ArmSheet.Cell(SheetRow, 11).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText639()
                        ' Column 12 opens with its own piece and puts the 635 width part before
                        ' the row number and the 633 width part after it. That is the reverse of
                        ' columns 10 and 11, and it has no 637 part.
                        ArmSheet.Cell(SheetRow, 12).FormulaA1 = StringTable.CachedText640() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText578()

                        'Main panel Nodes info
                        ArmSheet.Cell(SheetRow, 14).FormulaA1 = String.Format(StringTable.CachedText641(), SheetRow, SheetRow, If(.PanelHeight < 0, StringTable.CachedText412(), StringTable.GetText0()), SheetRow, If(DirectCast(CurrentPanel, PanelsInfo).PanelType = StringTable.GetText319(), StringTable.CachedText642(), StringTable.GetText0()))
                        ' Both node-info columns of a main panel are String.Format formulas, with
                        ' the arguments SheetRow, SheetRow, a height piece, SheetRow and a type
                        ' piece. CachedText412 is inserted only when PanelHeight is negative, and
                        ' CachedText642 only when PanelType equals GetText319; otherwise GetText0
                        ' fills each of those places. Columns 14 and 15 differ only in their
                        ' format string.
                        ArmSheet.Cell(SheetRow, 15).FormulaA1 = String.Format(StringTable.CachedText643(), SheetRow, SheetRow, If(.PanelHeight < 0, StringTable.CachedText412(), StringTable.GetText0()), SheetRow, If(DirectCast(CurrentPanel, PanelsInfo).PanelType = StringTable.GetText319(), StringTable.CachedText642(), StringTable.GetText0()))

                        ' Only the main panel's row is recorded here; inner-panel and arm rows get
                        ' no entry. PanelIndices must already cover every slope index and panel
                        ' index reached by the loops.
                        PanelIndices(Sec, Pan) = SheetRow

                        ' Advancing here, once the main row is finished, lets the optional rows
                        ' below start directly under their main panel.
                        SheetRow += 1
                        'Left IP Panel
                        If .LeftIP IsNot Nothing Then
                            ' A left inner panel is written as a full panel row, with the same
                            ' columns 1 to 12 as a main panel. It is tested before the right one,
                            ' which fixes their order.
                            Dim CurrentPan_LeftIP As Panel = .LeftIP
                            With CurrentPan_LeftIP
                                ArmSheet.Cell(SheetRow, 1).Value = (SheetRow - 1)
                                ArmSheet.Cell(SheetRow, 2).Value = .PanelID
                                ArmSheet.Cell(SheetRow, 3).Value = DirectCast(CurrentPan_LeftIP, PanelsInfo).PanelPattern
                                ArmSheet.Cell(SheetRow, 4).Value = DirectCast(CurrentPan_LeftIP, PanelsInfo).PanelType
                                ArmSheet.Cell(SheetRow, 5).Value = Math.Round(.BaseWidthX, 4)
                                ArmSheet.Cell(SheetRow, 6).Value = Math.Round(.BaseWidthY, 4)
                                ArmSheet.Cell(SheetRow, 7).Value = Math.Round(.TopWidthX, 4)
                                ArmSheet.Cell(SheetRow, 8).Value = Math.Round(.TopWidthY, 4)
                                ArmSheet.Cell(SheetRow, 9).Value = Math.Round(.PanelHeight, 4)
                                '
                                ArmSheet.Cell(SheetRow, 10).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText638() 'tính vol từng thanh
                                ArmSheet.Cell(SheetRow, 11).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText639()
                                ArmSheet.Cell(SheetRow, 12).FormulaA1 = StringTable.CachedText640() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText578()
                                'Left IP Panel Nodes Info
                                ArmSheet.Cell(SheetRow, 14).Value = Math.Abs(CurrentPan_LeftIP.BasicNodes(0).x * (CurrentPan_LeftIP.BasicNodes(1).z - CurrentPan_LeftIP.BasicNodes(2).z) + CurrentPan_LeftIP.BasicNodes(1).x * (CurrentPan_LeftIP.BasicNodes(2).z - CurrentPan_LeftIP.BasicNodes(0).z) + CurrentPan_LeftIP.BasicNodes(2).x * (CurrentPan_LeftIP.BasicNodes(0).z - CurrentPan_LeftIP.BasicNodes(1).z)) / 2
                                ' Column 14 above is the area of the triangle formed by the first
                                ' three BasicNodes projected onto the x-z plane, using the
                                ' shoelace formula. For nodes at (x, z) = (0, 0), (2, 0) and (0,
                                ' 3): 0×(0−3) + 2×(3−0) + 0×(0−0) = 6, halved to 3. Math.Abs makes
                                ' the result independent of node order, nodes beyond the third are
                                ' ignored, and column 15 is zero for this item.
                                ArmSheet.Cell(SheetRow, 15).Value = 0
                            End With
                            ' SheetRow is advanced only inside the If, so an absent inner panel
                            ' leaves no blank row.
                            SheetRow += 1
                        End If

                        'Right IP Panel
                        If .RightIP IsNot Nothing Then
                            ' The right inner panel gets the same row layout as the left one,
                            ' including the x-z triangle area in column 14.
                            Dim CurrentPan_RightIP As Panel = .RightIP
                            With CurrentPan_RightIP
                                ArmSheet.Cell(SheetRow, 1).Value = (SheetRow - 1)
                                ArmSheet.Cell(SheetRow, 2).Value = .PanelID
                                ArmSheet.Cell(SheetRow, 3).Value = DirectCast(CurrentPan_RightIP, PanelsInfo).PanelPattern
                                ArmSheet.Cell(SheetRow, 4).Value = DirectCast(CurrentPan_RightIP, PanelsInfo).PanelType
                                ArmSheet.Cell(SheetRow, 5).Value = Math.Round(.BaseWidthX, 4)
                                ArmSheet.Cell(SheetRow, 6).Value = Math.Round(.BaseWidthY, 4)
                                ArmSheet.Cell(SheetRow, 7).Value = Math.Round(.TopWidthX, 4)
                                ArmSheet.Cell(SheetRow, 8).Value = Math.Round(.TopWidthY, 4)
                                ArmSheet.Cell(SheetRow, 9).Value = Math.Round(.PanelHeight, 4)
                                '
                                ArmSheet.Cell(SheetRow, 10).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText638() 'tính vol từng thanh
                                ArmSheet.Cell(SheetRow, 11).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText639()
                                ArmSheet.Cell(SheetRow, 12).FormulaA1 = StringTable.CachedText640() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText578()
                                'Right IP Panel Nodes Info
                                ArmSheet.Cell(SheetRow, 14).Value = Math.Abs(CurrentPan_RightIP.BasicNodes(0).x * (CurrentPan_RightIP.BasicNodes(1).z - CurrentPan_RightIP.BasicNodes(2).z) + CurrentPan_RightIP.BasicNodes(1).x * (CurrentPan_RightIP.BasicNodes(2).z - CurrentPan_RightIP.BasicNodes(0).z) + CurrentPan_RightIP.BasicNodes(2).x * (CurrentPan_RightIP.BasicNodes(0).z - CurrentPan_RightIP.BasicNodes(1).z)) / 2
                                ' Column 15 is again zero; side inner panels fill only the x-z
                                ' area column.
                                ArmSheet.Cell(SheetRow, 15).Value = 0
                            End With
                            SheetRow += 1
                        End If

                        'Left Arm
                        If .WithLeftCrossArm = True Then
                            ' Arm rows are read from the panel's Pat_Arm objects rather than from
                            ' a Panel. Only the WithLeftCrossArm flag is tested, so whenever it is
                            ' set, LeftArm must not be Nothing, because its members are read
                            ' directly.
                            Dim CurrentLeftArm As Pat_Arm = .LeftArm
                            With CurrentLeftArm
                                ArmSheet.Cell(SheetRow, 1).Value = (SheetRow - 1)
                                ' Arms are labelled by PanelName while panel rows use PanelID, so
                                ' column 2 mixes both kinds of label.
                                ArmSheet.Cell(SheetRow, 2).Value = .PanelName
                                ArmSheet.Cell(SheetRow, 3).Value = .PanelPattern
                                ArmSheet.Cell(SheetRow, 4).Value = .PanelType
                                ' An arm fills only columns 5, 7 and 9, with Projection, EndWidth
                                ' and a height, each rounded to four decimals. Columns 6 and 8
                                ' stay empty after the clear.
                                ArmSheet.Cell(SheetRow, 5).Value = Math.Round(.Projection, 4)
                                ArmSheet.Cell(SheetRow, 7).Value = Math.Round(.EndWidth, 4)
                                ' Column 9 takes the height of the main panel that carries the
                                ' arm, not a value read from the arm.
                                ArmSheet.Cell(SheetRow, 9).Value = Math.Round(CurrentPanel.PanelHeight, 4)
                                '
                                ArmSheet.Cell(SheetRow, 10).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText638() 'tính vol từng thanh
                                ArmSheet.Cell(SheetRow, 11).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText639()
                                ArmSheet.Cell(SheetRow, 12).FormulaA1 = StringTable.CachedText640() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText578()
                                'Left Arm Nodes Info
                                ArmSheet.Cell(SheetRow, 14).Value = CalculateArmArea(CurrentLeftArm, False)
                                ' The left arm passes False to CalculateArmArea and puts the
                                ' result in column 14, with column 15 zero. Back and front arms
                                ' pass True and use column 15 instead. This is the same column
                                ' split as the x-z areas of side inner panels and the y-z areas of
                                ' the back and front under-arm panels.
                                ArmSheet.Cell(SheetRow, 15).Value = 0
                                ' The arm row is finished and SheetRow advanced before the
                                ' under-arm check, so that panel lands on the row just below its
                                ' arm.
                                SheetRow += 1

                                'Left IP Panel under Arm
                                If CurrentPanel.LeftIP_Arm IsNot Nothing Then
                                    ' LeftIP_Arm is looked at only inside the left-arm branch. If
                                    ' WithLeftCrossArm is False, an existing LeftIP_Arm is not
                                    ' written at all.
                                    Dim PanInfo_LeftIP_Arm As Panel = CurrentPanel.LeftIP_Arm
                                    With PanInfo_LeftIP_Arm
                                        ArmSheet.Cell(SheetRow, 1).Value = (SheetRow - 1)
                                        ArmSheet.Cell(SheetRow, 2).Value = .PanelID
                                        ArmSheet.Cell(SheetRow, 3).Value = DirectCast(PanInfo_LeftIP_Arm, PanelsInfo).PanelPattern
                                        ArmSheet.Cell(SheetRow, 4).Value = DirectCast(PanInfo_LeftIP_Arm, PanelsInfo).PanelType
                                        ArmSheet.Cell(SheetRow, 5).Value = Math.Round(.BaseWidthX, 4)
                                        ArmSheet.Cell(SheetRow, 6).Value = Math.Round(.BaseWidthY, 4)
                                        ArmSheet.Cell(SheetRow, 7).Value = Math.Round(.TopWidthX, 4)
                                        ArmSheet.Cell(SheetRow, 8).Value = Math.Round(.TopWidthY, 4)
                                        ArmSheet.Cell(SheetRow, 9).Value = Math.Round(.PanelHeight, 4)

                                        '
                                        ArmSheet.Cell(SheetRow, 10).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText638() 'tính vol từng thanh
                                        ArmSheet.Cell(SheetRow, 11).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText639()
                                        ArmSheet.Cell(SheetRow, 12).FormulaA1 = StringTable.CachedText640() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText578()
                                        'Left IP Panel Nodes Info
                                        ArmSheet.Cell(SheetRow, 14).Value = Math.Abs(PanInfo_LeftIP_Arm.BasicNodes(0).x * (PanInfo_LeftIP_Arm.BasicNodes(1).z - PanInfo_LeftIP_Arm.BasicNodes(2).z) + PanInfo_LeftIP_Arm.BasicNodes(1).x * (PanInfo_LeftIP_Arm.BasicNodes(2).z - PanInfo_LeftIP_Arm.BasicNodes(0).z) + PanInfo_LeftIP_Arm.BasicNodes(2).x * (PanInfo_LeftIP_Arm.BasicNodes(0).z - PanInfo_LeftIP_Arm.BasicNodes(1).z)) / 2
                                        ' The under-arm panel gets the same x-z triangle area in
                                        ' column 14 as a side inner panel, with column 15 zero.
                                        ArmSheet.Cell(SheetRow, 15).Value = 0
                                        ' Here SheetRow advances inside the With block rather than
                                        ' after it; the effect is the same, one increment per
                                        ' written row.
                                        SheetRow += 1
                                    End With
                                End If
                            End With
                        End If

                        'Right Arm
                        If .WithRightCrossArm Then
                            ' The right arm repeats the left-arm layout, including the parent's
                            ' height in column 9 and CalculateArmArea with False in column 14.
                            Dim CurrentRightArm As Pat_Arm = .RightArm
                            With CurrentRightArm
                                ArmSheet.Cell(SheetRow, 1).Value = (SheetRow - 1)
                                ArmSheet.Cell(SheetRow, 2).Value = .PanelName
                                ArmSheet.Cell(SheetRow, 3).Value = .PanelPattern
                                ArmSheet.Cell(SheetRow, 4).Value = .PanelType
                                ArmSheet.Cell(SheetRow, 5).Value = Math.Round(.Projection, 4)
                                ArmSheet.Cell(SheetRow, 7).Value = Math.Round(.EndWidth, 4)
                                ArmSheet.Cell(SheetRow, 9).Value = Math.Round(CurrentPanel.PanelHeight, 4)
                                '
                                ArmSheet.Cell(SheetRow, 10).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText638() 'tính vol từng thanh
                                ArmSheet.Cell(SheetRow, 11).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText639()
                                ArmSheet.Cell(SheetRow, 12).FormulaA1 = StringTable.CachedText640() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText578()
                                'Right Arm Nodes Info
                                ArmSheet.Cell(SheetRow, 14).Value = CalculateArmArea(CurrentRightArm, False)
                                ' Side arms leave column 15 at zero.
                                ArmSheet.Cell(SheetRow, 15).Value = 0
                                SheetRow += 1

                                'Right IP Panel under Arm
                                If CurrentPanel.RightIP_Arm IsNot Nothing Then
                                    ' As on the left, RightIP_Arm is written only when
                                    ' WithRightCrossArm is set, and it goes directly below the
                                    ' right arm row.
                                    Dim PanInfo_RightIP_Arm As Panel = CurrentPanel.RightIP_Arm
                                    With PanInfo_RightIP_Arm
                                        ArmSheet.Cell(SheetRow, 1).Value = (SheetRow - 1)
                                        ArmSheet.Cell(SheetRow, 2).Value = .PanelID
                                        ArmSheet.Cell(SheetRow, 3).Value = DirectCast(PanInfo_RightIP_Arm, PanelsInfo).PanelPattern
                                        ArmSheet.Cell(SheetRow, 4).Value = DirectCast(PanInfo_RightIP_Arm, PanelsInfo).PanelType
                                        ArmSheet.Cell(SheetRow, 5).Value = Math.Round(.BaseWidthX, 4)
                                        ArmSheet.Cell(SheetRow, 6).Value = Math.Round(.BaseWidthY, 4)
                                        ArmSheet.Cell(SheetRow, 7).Value = Math.Round(.TopWidthX, 4)
                                        ArmSheet.Cell(SheetRow, 8).Value = Math.Round(.TopWidthY, 4)
                                        ArmSheet.Cell(SheetRow, 9).Value = Math.Round(.PanelHeight, 4)

                                        ArmSheet.Cell(SheetRow, 10).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText638() 'tính vol từng thanh
                                        ArmSheet.Cell(SheetRow, 11).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText639()
                                        ArmSheet.Cell(SheetRow, 12).FormulaA1 = StringTable.CachedText640() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText578()
                                        'Right IP Panel Nodes Info
                                        ArmSheet.Cell(SheetRow, 14).Value = Math.Abs(PanInfo_RightIP_Arm.BasicNodes(0).x * (PanInfo_RightIP_Arm.BasicNodes(1).z - PanInfo_RightIP_Arm.BasicNodes(2).z) + PanInfo_RightIP_Arm.BasicNodes(1).x * (PanInfo_RightIP_Arm.BasicNodes(2).z - PanInfo_RightIP_Arm.BasicNodes(0).z) + PanInfo_RightIP_Arm.BasicNodes(2).x * (PanInfo_RightIP_Arm.BasicNodes(0).z - PanInfo_RightIP_Arm.BasicNodes(1).z)) / 2
                                        ArmSheet.Cell(SheetRow, 15).Value = 0
                                        SheetRow += 1
                                    End With
                                End If
                            End With
                        End If

                        'Back Arm
                        If .WithBackCrossArm Then
                            ' Back arms put a zero in column 14 and their value in column 15, the
                            ' reverse of the side arms.
                            Dim CurrentBackArm As Pat_Arm = .BackArm
                            With CurrentBackArm
                                ArmSheet.Cell(SheetRow, 1).Value = (SheetRow - 1)
                                ArmSheet.Cell(SheetRow, 2).Value = .PanelName
                                ArmSheet.Cell(SheetRow, 3).Value = .PanelPattern
                                ArmSheet.Cell(SheetRow, 4).Value = .PanelType
                                ArmSheet.Cell(SheetRow, 5).Value = Math.Round(.Projection, 4)
                                ArmSheet.Cell(SheetRow, 7).Value = Math.Round(.EndWidth, 4)
                                ArmSheet.Cell(SheetRow, 9).Value = Math.Round(CurrentPanel.PanelHeight, 4)
                                '
                                ArmSheet.Cell(SheetRow, 10).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText638() 'tính vol từng thanh
                                ArmSheet.Cell(SheetRow, 11).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText639()
                                ArmSheet.Cell(SheetRow, 12).FormulaA1 = StringTable.CachedText640() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText578()
                                'Back Arm Nodes Info
                                ArmSheet.Cell(SheetRow, 14).Value = 0
                                ' True is passed here, unlike for the side arms, and the result
                                ' fills column 15.
                                ArmSheet.Cell(SheetRow, 15).Value = CalculateArmArea(CurrentBackArm, True)
                                SheetRow += 1

                                'Back IP Panel under Arm
                                If CurrentPanel.BackIP_Arm IsNot Nothing Then
                                    ' BackIP_Arm gets a full panel row directly under the back
                                    ' arm, and only when WithBackCrossArm is set.
                                    Dim PanInfo_BackIP_Arm As Panel = CurrentPanel.BackIP_Arm
                                    With PanInfo_BackIP_Arm
                                        ArmSheet.Cell(SheetRow, 1).Value = (SheetRow - 1)
                                        ArmSheet.Cell(SheetRow, 2).Value = .PanelID
                                        ArmSheet.Cell(SheetRow, 3).Value = DirectCast(PanInfo_BackIP_Arm, PanelsInfo).PanelPattern
                                        ArmSheet.Cell(SheetRow, 4).Value = DirectCast(PanInfo_BackIP_Arm, PanelsInfo).PanelType
                                        ArmSheet.Cell(SheetRow, 5).Value = Math.Round(.BaseWidthX, 4)
                                        ArmSheet.Cell(SheetRow, 6).Value = Math.Round(.BaseWidthY, 4)
                                        ArmSheet.Cell(SheetRow, 7).Value = Math.Round(.TopWidthX, 4)
                                        ArmSheet.Cell(SheetRow, 8).Value = Math.Round(.TopWidthY, 4)
                                        ArmSheet.Cell(SheetRow, 9).Value = Math.Round(.PanelHeight, 4)

                                        ArmSheet.Cell(SheetRow, 10).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText638() 'tính vol từng thanh
                                        ArmSheet.Cell(SheetRow, 11).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText639()
                                        ArmSheet.Cell(SheetRow, 12).FormulaA1 = StringTable.CachedText640() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText578()
                                        'Back IP Panel Nodes Info
                                        ArmSheet.Cell(SheetRow, 14).Value = 0
                                        ' This area uses the y and z coordinates instead of x and
                                        ' z, so it is the triangle of the first three nodes
                                        ' projected onto the y-z plane, placed in column 15. For
                                        ' nodes at (y, z) = (1, 0), (1, 4) and (3, 0): 1×(4−0) +
                                        ' 1×(0−0) + 3×(0−4) = −8, which Math.Abs makes 8 and
                                        ' halving gives 4.
                                        ArmSheet.Cell(SheetRow, 15).Value = Math.Abs(PanInfo_BackIP_Arm.BasicNodes(0).y * (PanInfo_BackIP_Arm.BasicNodes(1).z - PanInfo_BackIP_Arm.BasicNodes(2).z) + PanInfo_BackIP_Arm.BasicNodes(1).y * (PanInfo_BackIP_Arm.BasicNodes(2).z - PanInfo_BackIP_Arm.BasicNodes(0).z) + PanInfo_BackIP_Arm.BasicNodes(2).y * (PanInfo_BackIP_Arm.BasicNodes(0).z - PanInfo_BackIP_Arm.BasicNodes(1).z)) / 2
                                        SheetRow += 1
                                    End With
                                End If
                            End With
                        End If

                        'Front Arm
                        If .WithFrontCrossArm Then
                            ' The front arm is the last optional item, so its rows close the group
                            ' for this main panel, and the next panel's main row follows them.
                            Dim CurrentFrontArm As Pat_Arm = .FrontArm
                            With CurrentFrontArm
                                ArmSheet.Cell(SheetRow, 1).Value = (SheetRow - 1)
                                ArmSheet.Cell(SheetRow, 2).Value = .PanelName
                                ArmSheet.Cell(SheetRow, 3).Value = .PanelPattern
                                ArmSheet.Cell(SheetRow, 4).Value = .PanelType
                                ArmSheet.Cell(SheetRow, 5).Value = Math.Round(.Projection, 4)
                                ArmSheet.Cell(SheetRow, 7).Value = Math.Round(.EndWidth, 4)
                                ArmSheet.Cell(SheetRow, 9).Value = Math.Round(CurrentPanel.PanelHeight, 4)
                                '
                                ArmSheet.Cell(SheetRow, 10).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText638() 'tính vol từng thanh
                                ArmSheet.Cell(SheetRow, 11).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText639()
                                ArmSheet.Cell(SheetRow, 12).FormulaA1 = StringTable.CachedText640() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText578()
                                'Front Arm Nodes Info
                                ArmSheet.Cell(SheetRow, 14).Value = 0
                                ' Like the back arm, the front arm passes True and fills column
                                ' 15.
                                ArmSheet.Cell(SheetRow, 15).Value = CalculateArmArea(CurrentFrontArm, True)
                                SheetRow += 1

                                'Front IP Panel under Arm
                                If CurrentPanel.FrontIP_Arm IsNot Nothing Then
                                    ' FrontIP_Arm follows its arm directly and is skipped whenever
                                    ' WithFrontCrossArm is False.
                                    Dim PanInfo_FrontIP_Arm As Panel = CurrentPanel.FrontIP_Arm
                                    With PanInfo_FrontIP_Arm
                                        ArmSheet.Cell(SheetRow, 1).Value = (SheetRow - 1)
                                        ArmSheet.Cell(SheetRow, 2).Value = .PanelID
                                        ArmSheet.Cell(SheetRow, 3).Value = DirectCast(PanInfo_FrontIP_Arm, PanelsInfo).PanelPattern
                                        ArmSheet.Cell(SheetRow, 4).Value = DirectCast(PanInfo_FrontIP_Arm, PanelsInfo).PanelType
                                        ArmSheet.Cell(SheetRow, 5).Value = Math.Round(.BaseWidthX, 4)
                                        ArmSheet.Cell(SheetRow, 6).Value = Math.Round(.BaseWidthY, 4)
                                        ArmSheet.Cell(SheetRow, 7).Value = Math.Round(.TopWidthX, 4)
                                        ArmSheet.Cell(SheetRow, 8).Value = Math.Round(.TopWidthY, 4)
                                        ArmSheet.Cell(SheetRow, 9).Value = Math.Round(.PanelHeight, 4)

                                        ArmSheet.Cell(SheetRow, 10).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText638() 'tính vol từng thanh
                                        ArmSheet.Cell(SheetRow, 11).FormulaA1 = StringTable.CachedText632() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText637() + CStr(_sheetWidth) + StringTable.CachedText639()
                                        ArmSheet.Cell(SheetRow, 12).FormulaA1 = StringTable.CachedText640() + _platformDetailSheet.Name + StringTable.CachedText635() + CStr(_sheetWidth) + StringTable.CachedText636() + CStr(SheetRow) + StringTable.CachedText634() + _platformDetailSheet.Name + StringTable.CachedText633() + CStr(_sheetWidth) + StringTable.CachedText578()
                                        'Front IP Panel Nodes Info
                                        ArmSheet.Cell(SheetRow, 14).Value = 0
                                        ' This is the same y-z triangle area as for the back
                                        ' under-arm panel. Swapping any two of the three nodes
                                        ' flips the sign inside Math.Abs but leaves the written
                                        ' value unchanged.
                                        ArmSheet.Cell(SheetRow, 15).Value = Math.Abs(PanInfo_FrontIP_Arm.BasicNodes(0).y * (PanInfo_FrontIP_Arm.BasicNodes(1).z - PanInfo_FrontIP_Arm.BasicNodes(2).z) + PanInfo_FrontIP_Arm.BasicNodes(1).y * (PanInfo_FrontIP_Arm.BasicNodes(2).z - PanInfo_FrontIP_Arm.BasicNodes(0).z) + PanInfo_FrontIP_Arm.BasicNodes(2).y * (PanInfo_FrontIP_Arm.BasicNodes(0).z - PanInfo_FrontIP_Arm.BasicNodes(1).z)) / 2

                                        ' This is the last increment for this main panel; SheetRow
                                        ' now points at the row where the next panel's main row
                                        ' will go, if there is one.
                                        SheetRow += 1
                                    End With
                                End If
                            End With
                        End If

                    End With
                Next
            Next

        End Sub


#End Region


    End Class

End Namespace
