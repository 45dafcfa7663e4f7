' Fills the _platformDetailSheet worksheet with a caption row, one row per member grouped by
' panel, a subtotal row after each group and a grand total row below a blank row. FillPanelSheet
' walks each slope and panel and emits groups in a fixed order: body panel, LeftIP, RightIP, left
' arm and LeftIP_Arm, right arm and RightIP_Arm, back arm and BackIP_Arm, front arm and
' FrontIP_Arm. Most member cells are formulas into MainSheet, PrimarySheet or SecondarySheet and
' MaterialSheet, so those sheets and their row fields must be set first. Along the way it picks
' note texts by largest z and fills the Section label collections and Heights.
Imports ClosedXML.Excel
Imports DecimalPoints
Imports AlreTor
Imports AlreTor.Pat_Enums
Imports Resources

Namespace BelneRex_Core

    Partial Public Class Tower

        ''' <summary>
        ''' Rebuilds the sheet in one pass. currentRow only ever increases, so each block writes at
        ''' the row where the previous block stopped, and the order of the blocks is the order of
        ''' the groups on the sheet. Its effects reach past the sheet: FirstNote, SecondNote,
        ''' _headerText, _footerText and _sheetWidth are overwritten. SectionOneLabels to
        ''' SectionFourLabels and Heights receive new entries and are not cleared here.
        ''' </summary>
        Private Sub FillPanelSheet()

            ' Clears values, formulas and formatting from every used cell first. This way nothing
            ' from earlier content of this sheet survives below the new last row, or in cells such
            ' as column 12 that the writes below never set.
            _platformDetailSheet.Cells().Clear(XLClearOptions.All)
            ' Columns 13 to 17 receive per-row, subtotal and grand total formulas below. Hiding
            ' them keeps those cells in the workbook and calculating while leaving them out of
            ' view.
            _platformDetailSheet.Columns(13, 17).Hide()

            ' currentRow is the next free sheet row. groupCount is one more than the number of
            ' member rows written in the current group, which the subtotal range arithmetic
            ' depends on. itemNumber numbers member rows only and continues across all groups.
            ' classRow is the MainSheet row returned by FindRowIndex. multiplier and
            ' symmetryFactor are recomputed for every member.
            Dim slopeIndex, panelIndex, groupCount, memberIndex, classRow, currentRow, itemNumber, multiplier, symmetryFactor As Integer

            ' Each running total starts from the same StringTable text and grows by one fragment
            ' per subtotal row, and each fragment carries that row's number. After the loops its
            ' last character is dropped and it becomes a grand total formula. The letters K, N, O
            ' and P match columns 11, 14, 15 and 16, where those formulas are written.
            Dim totalK As String = StringTable.CachedText385()
            Dim totalN As String = StringTable.CachedText385()
            Dim totalO As String = StringTable.CachedText385()
            Dim totalP As String = StringTable.CachedText385()

            ' These four are Tower members, not locals, so whatever the loops pick stays readable
            ' after the method returns. Each starts from StringTable.GetText0 and changes only
            ' when a qualifying node is found. A tower with no qualifying node keeps that starting
            ' text.
            FirstNote = StringTable.GetText0()
            SecondNote = StringTable.GetText0()
            _headerText = StringTable.GetText0()
            _footerText = StringTable.GetText0()

            ' Row 1 holds the captions. Columns 1 to 11 and 13 to 16 get text. Column 12 is never
            ' written, here or in any later row. Column 17 gets no caption, only the grand total
            ' formula at the end.
            _platformDetailSheet.Cell(1, 1).Value = StringTable.CachedText505()
            _platformDetailSheet.Cell(1, 2).Value = StringTable.CachedText506()
            _platformDetailSheet.Cell(1, 3).Value = StringTable.CachedText508()
            _platformDetailSheet.Cell(1, 4).Value = StringTable.GetText153()
            _platformDetailSheet.Cell(1, 5).Value = StringTable.CachedText510()
            ' Three captions are format strings filled at build time with TowerName, _reportTitle
            ' and _inputFolder. Later changes to those values do not reach the sheet until it is
            ' filled again.
            _platformDetailSheet.Cell(1, 6).Value = String.Format(StringTable.CachedText581(), TowerName)
            _platformDetailSheet.Cell(1, 7).Value = StringTable.CachedText557()
            _platformDetailSheet.Cell(1, 8).Value = StringTable.CachedText582()
            _platformDetailSheet.Cell(1, 9).Value = StringTable.CachedText583()
            _platformDetailSheet.Cell(1, 10).Value = String.Format(StringTable.CachedText584(), _reportTitle)
            _platformDetailSheet.Cell(1, 11).Value = String.Format(StringTable.CachedText585(), _inputFolder)
            ' These captions go into columns that were hidden above, so they exist in the workbook
            ' but are not visible.
            _platformDetailSheet.Cell(1, 13).Value = StringTable.CachedText586()
            _platformDetailSheet.Cell(1, 14).Value = StringTable.CachedText587()
            _platformDetailSheet.Cell(1, 15).Value = StringTable.CachedText588()
            _platformDetailSheet.Cell(1, 16).Value = StringTable.CachedText589()

            ' Data starts at row 2, directly under the captions. groupCount starts at 1 rather
            ' than 0, so after n member rows it equals n + 1, which is the offset the subtotal
            ' formulas subtract.
            currentRow = 2
            groupCount = 1
            itemNumber = 1

            ' The Decimal locals start at 0, and every update below uses <=. A node therefore
            ' qualifies only when its z is at least the best seen so far and at least 0. A node
            ' with a negative z is never picked, and on a tie the node visited later wins.
            ' firstNoteZ and secondNoteZ drive FirstNote and SecondNote, while headerZ and footerZ
            ' drive _headerText and _footerText. The two pairs share no z value.
            Dim firstNoteZ, secondNoteZ, headerZ, footerZ As Decimal

            ' The counters run from 1 and are turned into zero-based list indices with - 1, and
            ' labelKey encodes those zero-based values. An empty _slopes, or slopes with no
            ' panels, writes no data rows. _sheetWidth then becomes 2, and the grand total row
            ' lands in row 3.
            For slopeIndex = 1 To _slopes.Count
                For panelIndex = 1 To _slopes(slopeIndex - 1).panels.Count

                    ' currentPanel is the same object as _slopes(slopeIndex - 1).panels(panelIndex
                    ' - 1). The later blocks compare that object by reference, with Is, against
                    ' the last match of a TowerPanels predicate.
                    Dim currentPanel As Panel = _slopes(slopeIndex - 1).panels(panelIndex - 1)

                    ' InStr returns the 1-based position of the StringTable text inside PanelType,
                    ' or 0 when it is absent, so <> 0 means the text is contained. DirectCast
                    ' needs currentPanel to be a PanelsInfo at run time and throws
                    ' InvalidCastException otherwise. Only body panels that pass this test can
                    ' move FirstNote or SecondNote. The member rows further down are written for
                    ' every panel regardless.
                    If InStr(DirectCast(currentPanel, PanelsInfo).PanelType, StringTable.CachedText490()) <> 0 Then
                        ' The body panel competes through BasicNodes(1) but stores Node2P as the
                        ' note text, not that node's own name. Both comparisons in this block use
                        ' the same node.
                        If firstNoteZ <= currentPanel.BasicNodes(1).z Then
                            firstNoteZ = currentPanel.BasicNodes(1).z
                            FirstNote = currentPanel.Node2P
                        End If
                        ' This runs after the FirstNote update so that the branches which derive
                        ' SecondNote from FirstNote see the text just chosen. The two z checks are
                        ' independent. secondNoteZ can rise here while firstNoteZ does not, for
                        ' example after an arm raised firstNoteZ earlier. In that case SecondNote
                        ' is built from that older FirstNote.
                        If secondNoteZ <= currentPanel.BasicNodes(1).z Then
                            secondNoteZ = currentPanel.BasicNodes(1).z
                            ' The three checks are tried in order, and the first text found in
                            ' PanelType wins. If none matches, secondNoteZ has already risen on
                            ' the line above while SecondNote keeps its earlier value.
                            If InStr(DirectCast(currentPanel, PanelsInfo).PanelType, StringTable.GetText205()) <> 0 Then
                                SecondNote = StringTable.GetText0()
                            ElseIf InStr(DirectCast(currentPanel, PanelsInfo).PanelType, StringTable.GetText207()) <> 0 Then
                                ' Split on GetText313 and takes element 1, the text after the
                                ' first occurrence of that delimiter. If FirstNote does not
                                ' contain the delimiter, Split returns a one-element array and
                                ' index 1 throws IndexOutOfRangeException.
                                SecondNote = StringTable.GetText314() & Split(FirstNote, StringTable.GetText313())(1)
                            ElseIf InStr(DirectCast(currentPanel, PanelsInfo).PanelType, StringTable.GetText342()) <> 0 Then
                                ' Keeps all characters of FirstNote except the last and appends
                                ' GetText12 when IsLongDirection is true, else GetText13. For
                                ' example, a FirstNote of five characters keeps its first four.
                                SecondNote = FirstNote.Substring(0, FirstNote.Length - 1) & If(currentPanel.IsLongDirection, StringTable.GetText12(), StringTable.GetText13())
                            End If
                        End If
                    End If

                    ' body panel members
                    For memberIndex = 0 To currentPanel.Members.Count - 1
                        ' symmetryFactor is 2 when the member's Symm equals GetText164, and 1 for
                        ' any other value. It doubles the count written to column 5.
                        symmetryFactor = If(currentPanel.Members(memberIndex).Symm = StringTable.GetText164(), 2, 1)
                        ' MultFactor 3 is mapped to 2, and every other value passes through
                        ' unchanged: 1 stays 1, 2 stays 2, 4 stays 4. Every block repeats this
                        ' mapping, including where a paired member's MultFactor replaces the row's
                        ' own.
                        multiplier = If(currentPanel.Members(memberIndex).MultFactor = 3, 2, currentPanel.Members(memberIndex).MultFactor)
                        ' FindRowIndex maps the member's MClass to a MainSheet row. classRow is
                        ' used only to read MainSheet column 4 two lines below and never appears
                        ' inside a formula.
                        classRow = FindRowIndex(currentPanel.Members(memberIndex).MClass)
                        ' Subtotal and grand total rows get no item number. The last item number
                        ' therefore equals the count of member rows across all panels, IP panels
                        ' and arms.
                        _platformDetailSheet.Cell(currentRow, 1).Value = itemNumber
                        itemNumber += 1
                        _platformDetailSheet.Cell(currentRow, 2).Value = currentPanel.PanelID
                        ' GroupNameFormula is stored as a formula, not as text, so the cell shows
                        ' whatever it evaluates to when the workbook calculates.
                        _platformDetailSheet.Cell(currentRow, 3).FormulaA1 = currentPanel.Members(memberIndex).GroupNameFormula
                        ' This uses Value, not FormulaA1: column 4 receives a copy of MainSheet
                        ' column 4 at build time. Unlike the formula columns, it does not follow
                        ' later edits to MainSheet.
                        _platformDetailSheet.Cell(currentRow, 4).Value = MainSheet.Cell(classRow, 4).Value
                        ' Column 5 holds multiplier times symmetryFactor. For example, MultFactor
                        ' 3 with Symm equal to GetText164 gives 2 * 2 = 4, and MultFactor 1 with
                        ' any other Symm gives 1 * 1 = 1. Body panel rows never divide this. The
                        ' IP and arm blocks halve it for shared panels.
                        _platformDetailSheet.Cell(currentRow, 5).Value = multiplier * symmetryFactor
                        _platformDetailSheet.Cell(currentRow, 6).Value = currentPanel.Members(memberIndex).Length3D
                        ' With WithoutRed on, rows whose class equals GetText363 take columns 7 to 9 from
                        ' PrimarySheet up to PrimaryLastRow. All other rows read SecondarySheet at
                        ' SecondaryRow, and their column 9 formula also refers to MainSheet.
                        If ExportOptions.WithoutRed And currentPanel.Members(memberIndex).MClass = StringTable.GetText363() Then
                            ' All three formulas embed currentRow, PrimarySheet.Name and
                            ' PrimaryLastRow and differ only in their final fragment
                            ' (CachedText593, 594 and 595). And is not short-circuiting, so the
                            ' MClass comparison runs even when WithoutRed is off.
                            _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText593()
                            _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText594()
                            _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText595()
                        Else
                            ' Columns 7 and 8 reuse the tail fragments 594 and 595, which the
                            ' other branch puts in columns 8 and 9. Here they point at
                            ' SecondarySheet with the single SecondaryRow instead of
                            ' PrimaryLastRow.
                            _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText594()
                            _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText595()
                            ' Column 9 in this branch starts from a different head fragment
                            ' (CachedText597) and names MainSheet twice around the SecondarySheet
                            ' reference. The cell therefore depends on both sheets, while columns
                            ' 7 and 8 depend only on SecondarySheet.
                            _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText597() & MainSheet.Name & StringTable.CachedText598() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText599() & MainSheet.Name & StringTable.CachedText600()
                        End If
                        ' String.Format fills placeholders 0 to 5 in CachedText601 with
                        ' MaterialSheet.Name, MaterialRow, currentRow, currentRow,
                        ' MaterialSheet.Name and MaterialRow, in that order. Reordering the
                        ' arguments changes which reference lands in which place of the formula.
                        _platformDetailSheet.Cell(currentRow, 10).FormulaA1 = String.Format(StringTable.CachedText601(), MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                        ' Column 11 refers only to its own row, passing currentRow three times. It
                        ' is one of the four columns that the subtotal row and the grand total row
                        ' carry formulas for.
                        _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText602(), currentRow, currentRow, currentRow)
                        ' Column 13 is per-row only. Unlike columns 11, 14, 15 and 16, it gets no
                        ' subtotal or grand total formula.
                        _platformDetailSheet.Cell(currentRow, 13).FormulaA1 = String.Format(StringTable.CachedText603(), currentRow)
                        ' Columns 14 to 16 share one argument list and differ only in their
                        ' template (CachedText604, 606 and 607). Placeholder 1 is CachedText605
                        ' when UnitSystem is Imperial and GetText0 otherwise. The unit choice is
                        ' fixed into the formula text when the sheet is built, so changing
                        ' UnitSystem afterwards needs a refill.
                        _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText604(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                        _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText606(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                        _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText607(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                        ' Both counters advance together, which keeps groupCount - 1 equal to the
                        ' number of member rows in the current group.
                        groupCount += 1
                        currentRow += 1
                    Next
                    ' The subtotal row sits directly under the group's last member row. It holds a
                    ' caption in column 9 and formulas only in columns 11, 14, 15 and 16.
                    _platformDetailSheet.Cell(currentRow, 9).Value = StringTable.CachedText608()
                    ' The range runs from row currentRow - groupCount + 1 to row currentRow - 1.
                    ' Example: a group starting at row 2 with 3 members fills rows 2 to 4, leaving
                    ' currentRow at 5 and groupCount at 4, so the range is 5 - 4 + 1 = 2 to 4. A
                    ' panel with no members still gets a subtotal row, and its range arguments are
                    ' currentRow and currentRow - 1.
                    _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText609(), currentRow - groupCount + 1, currentRow - 1)
                    _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText610(), currentRow - groupCount + 1, currentRow - 1)
                    _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText611(), currentRow - groupCount + 1, currentRow - 1)
                    _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText612(), currentRow - groupCount + 1, currentRow - 1)
                    ' Each subtotal row appends one fragment to each running total, in row order.
                    ' In the example above, 5 is the number formatted into each of the four
                    ' fragments.
                    totalK &= String.Format(StringTable.CachedText613(), currentRow)
                    totalN &= String.Format(StringTable.CachedText614(), currentRow)
                    totalO &= String.Format(StringTable.CachedText615(), currentRow)
                    totalP &= String.Format(StringTable.CachedText616(), currentRow)
                    ' Steps past the subtotal row and restarts groupCount at 1. Every following
                    ' block relies on this reset to compute its own range.
                    currentRow += 1
                    groupCount = 1

                    ' left insulator panel
                    If currentPanel.LeftIP IsNot Nothing Then
                        ' This LeftIP may move the notes only when this panel is the last element
                        ' of TowerPanels matching PanelTypeDiffersOne; Is compares object
                        ' references. The Where and Last run for each panel that has a LeftIP.
                        ' Last throws InvalidOperationException when no element matches.
                        If _slopes(slopeIndex - 1).panels(panelIndex - 1) Is TowerPanels.Where(AddressOf PredicateCache.Instance.PanelTypeDiffersOne).Last() Then
                            If firstNoteZ <= currentPanel.LeftIP.BasicNodes(1).z Then
                                firstNoteZ = currentPanel.LeftIP.BasicNodes(1).z
                                FirstNote = currentPanel.LeftIP.Node2P
                            End If
                            ' With SameIP, SecondNote becomes FirstNote without its last
                            ' character, followed by GetText12. This runs after the FirstNote
                            ' update above, so the two notes can come from the same node.
                            If currentPanel.LeftIP.SameIP AndAlso secondNoteZ <= currentPanel.LeftIP.BasicNodes(1).z Then
                                secondNoteZ = currentPanel.LeftIP.BasicNodes(1).z
                                SecondNote = FirstNote.Substring(0, FirstNote.Length - 1) & StringTable.GetText12()
                            End If
                        End If
                        For memberIndex = 0 To currentPanel.LeftIP.Members.Count - 1
                            classRow = FindRowIndex(currentPanel.LeftIP.Members(memberIndex).MClass)
                            symmetryFactor = If(currentPanel.LeftIP.Members(memberIndex).Symm = StringTable.GetText164(), 2, 1)
                            multiplier = If(currentPanel.LeftIP.Members(memberIndex).MultFactor = 3, 2, currentPanel.LeftIP.Members(memberIndex).MultFactor)
                            _platformDetailSheet.Cell(currentRow, 1).Value = itemNumber
                            itemNumber += 1
                            ' LeftIP rows put PanelID in column 2, as body panel rows do. The arm
                            ' blocks use PanelName instead.
                            _platformDetailSheet.Cell(currentRow, 2).Value = currentPanel.LeftIP.PanelID
                            _platformDetailSheet.Cell(currentRow, 3).FormulaA1 = currentPanel.LeftIP.Members(memberIndex).GroupNameFormula
                            _platformDetailSheet.Cell(currentRow, 4).Value = MainSheet.Cell(classRow, 4).Value
                            ' With SameIP the count is halved, and the RightIP block writes the
                            ' other half using LeftIP members. The / operator returns a Double, so
                            ' odd products become halves: 1 * 1 / 2 = 0.5.
                            _platformDetailSheet.Cell(currentRow, 5).Value = multiplier * symmetryFactor / If(currentPanel.LeftIP.SameIP, 2, 1)
                            _platformDetailSheet.Cell(currentRow, 6).Value = currentPanel.LeftIP.Members(memberIndex).Length3D
                            If ExportOptions.WithoutRed And currentPanel.LeftIP.Members(memberIndex).MClass = StringTable.GetText363() Then
                                _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText593()
                                _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText594()
                                _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText595()
                            Else
                                _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText594()
                                _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText595()
                                _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText597() & MainSheet.Name & StringTable.CachedText598() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText599() & MainSheet.Name & StringTable.CachedText600()
                            End If
                            _platformDetailSheet.Cell(currentRow, 10).FormulaA1 = String.Format(StringTable.CachedText601(), MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText602(), currentRow, currentRow, currentRow)
                            _platformDetailSheet.Cell(currentRow, 13).FormulaA1 = String.Format(StringTable.CachedText603(), currentRow)
                            _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText604(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText606(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText607(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            groupCount += 1
                            currentRow += 1
                        Next
                        ' The LeftIP subtotal range starts after the body panel's subtotal row,
                        ' because currentRow was advanced and groupCount reset there.
                        _platformDetailSheet.Cell(currentRow, 9).Value = StringTable.CachedText608()
                        _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText609(), currentRow - groupCount + 1, currentRow - 1)
                        _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText610(), currentRow - groupCount + 1, currentRow - 1)
                        _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText611(), currentRow - groupCount + 1, currentRow - 1)
                        _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText612(), currentRow - groupCount + 1, currentRow - 1)
                        totalK &= String.Format(StringTable.CachedText613(), currentRow)
                        totalN &= String.Format(StringTable.CachedText614(), currentRow)
                        totalO &= String.Format(StringTable.CachedText615(), currentRow)
                        totalP &= String.Format(StringTable.CachedText616(), currentRow)
                        currentRow += 1
                        groupCount = 1
                    End If

                    ' right insulator panel
                    If currentPanel.RightIP IsNot Nothing Then
                        ' Not binds tighter than And, so the test reads: LeftIP is not shared, And
                        ' this panel is the last PanelTypeDiffersTwo match, AndAlso z reaches
                        ' secondNoteZ. And evaluates both sides, so Where and Last run even when
                        ' LeftIP is shared. AndAlso skips the z check when that part is false.
                        ' If(LeftIP?.SameIP, False) turns a missing LeftIP into False. With a
                        ' shared LeftIP, only the LeftIP block can set SecondNote.
                        If (Not If(currentPanel.LeftIP?.SameIP, False) And _slopes(slopeIndex - 1).panels(panelIndex - 1) Is TowerPanels.Where(AddressOf PredicateCache.Instance.PanelTypeDiffersTwo).Last()) AndAlso secondNoteZ <= currentPanel.RightIP.BasicNodes(1).z Then
                            secondNoteZ = currentPanel.RightIP.BasicNodes(1).z
                            ' In the unshared case, SecondNote takes the RightIP's own Node2P, not
                            ' a variant of FirstNote.
                            SecondNote = currentPanel.RightIP.Node2P
                        End If
                        For memberIndex = 0 To currentPanel.RightIP.Members.Count - 1
                            classRow = FindRowIndex(currentPanel.RightIP.Members(memberIndex).MClass)
                            symmetryFactor = If(currentPanel.RightIP.Members(memberIndex).Symm = StringTable.GetText164(), 2, 1)
                            multiplier = If(currentPanel.RightIP.Members(memberIndex).MultFactor = 3, 2, currentPanel.RightIP.Members(memberIndex).MultFactor)
                            _platformDetailSheet.Cell(currentRow, 1).Value = itemNumber
                            itemNumber += 1
                            _platformDetailSheet.Cell(currentRow, 2).Value = currentPanel.RightIP.PanelID
                            _platformDetailSheet.Cell(currentRow, 3).FormulaA1 = currentPanel.RightIP.Members(memberIndex).GroupNameFormula
                            _platformDetailSheet.Cell(currentRow, 4).Value = MainSheet.Cell(classRow, 4).Value
                            _platformDetailSheet.Cell(currentRow, 5).Value = multiplier * symmetryFactor
                            _platformDetailSheet.Cell(currentRow, 6).Value = currentPanel.RightIP.Members(memberIndex).Length3D
                            ' With a shared LeftIP, each RightIP row is overwritten with the group
                            ' formula, length and mapped MultFactor of the LeftIP member at the
                            ' same index, and the count is halved. symmetryFactor, column 4 and
                            ' the red test still come from the RightIP member. LeftIP.Members is
                            ' indexed with memberIndex, so it needs at least as many members as
                            ' RightIP.Members.
                            If currentPanel.LeftIP IsNot Nothing AndAlso currentPanel.LeftIP.SameIP Then
                                multiplier = If(currentPanel.LeftIP.Members(memberIndex).MultFactor = 3, 2, currentPanel.LeftIP.Members(memberIndex).MultFactor)
                                _platformDetailSheet.Cell(currentRow, 3).FormulaA1 = currentPanel.LeftIP.Members(memberIndex).GroupNameFormula
                                ' This halving pairs with the one in the LeftIP block. With
                                ' MultFactor 1 and a matching Symm, each side writes 1 * 2 / 2 =
                                ' 1, so the two groups together show 2.
                                _platformDetailSheet.Cell(currentRow, 5).Value = multiplier * symmetryFactor / 2
                                _platformDetailSheet.Cell(currentRow, 6).Value = currentPanel.LeftIP.Members(memberIndex).Length3D
                            End If
                            ' The red test uses the RightIP member's MClass even when columns 3, 5
                            ' and 6 were taken from the LeftIP member.
                            If ExportOptions.WithoutRed And currentPanel.RightIP.Members(memberIndex).MClass = StringTable.GetText363() Then
                                _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText593()
                                _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText594()
                                _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText595()
                            Else
                                _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText594()
                                _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText595()
                                _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText597() & MainSheet.Name & StringTable.CachedText598() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText599() & MainSheet.Name & StringTable.CachedText600()
                            End If
                            _platformDetailSheet.Cell(currentRow, 10).FormulaA1 = String.Format(StringTable.CachedText601(), MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText602(), currentRow, currentRow, currentRow)
                            _platformDetailSheet.Cell(currentRow, 13).FormulaA1 = String.Format(StringTable.CachedText603(), currentRow)
                            _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText604(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText606(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText607(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            groupCount += 1
                            currentRow += 1
                        Next
                        _platformDetailSheet.Cell(currentRow, 9).Value = StringTable.CachedText608()
                        _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText609(), currentRow - groupCount + 1, currentRow - 1)
                        _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText610(), currentRow - groupCount + 1, currentRow - 1)
                        _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText611(), currentRow - groupCount + 1, currentRow - 1)
                        _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText612(), currentRow - groupCount + 1, currentRow - 1)
                        totalK &= String.Format(StringTable.CachedText613(), currentRow)
                        totalN &= String.Format(StringTable.CachedText614(), currentRow)
                        totalO &= String.Format(StringTable.CachedText615(), currentRow)
                        totalP &= String.Format(StringTable.CachedText616(), currentRow)
                        currentRow += 1
                        groupCount = 1
                    End If

                    ' left cross-arm
                    If currentPanel.WithLeftCrossArm Then
                        ' Left arm notes compete through BasicNodes(2) and store Node3P, where the
                        ' IP blocks use BasicNodes(1) and Node2P. Only the last TowerPanels match
                        ' of PanelTypeDiffersThree qualifies.
                        If _slopes(slopeIndex - 1).panels(panelIndex - 1) Is TowerPanels.Where(AddressOf PredicateCache.Instance.PanelTypeDiffersThree).Last() Then
                            If firstNoteZ <= currentPanel.LeftArm.BasicNodes(2).z Then
                                firstNoteZ = currentPanel.LeftArm.BasicNodes(2).z
                                FirstNote = currentPanel.LeftArm.Node3P
                            End If
                            If currentPanel.LeftArm.SameArm AndAlso secondNoteZ <= currentPanel.LeftArm.BasicNodes(2).z Then
                                secondNoteZ = currentPanel.LeftArm.BasicNodes(2).z
                                SecondNote = FirstNote.Substring(0, FirstNote.Length - 1) & StringTable.GetText12()
                            End If
                            ' When WithDoubleSlope is set and OArmSlope.IsAutoSlopeHeight is off,
                            ' BasicNodes(3) and then BasicNodes(4) also compete, storing their
                            ' Name instead of Node3P. Because node 4 is checked last, it wins a
                            ' tie. And evaluates both operands, so OArmSlope is read even when
                            ' WithDoubleSlope is false.
                            If currentPanel.LeftArm.WithDoubleSlope And Not currentPanel.LeftArm.OArmSlope.IsAutoSlopeHeight Then
                                If firstNoteZ <= currentPanel.LeftArm.BasicNodes(3).z Then
                                    firstNoteZ = currentPanel.LeftArm.BasicNodes(3).z
                                    FirstNote = currentPanel.LeftArm.BasicNodes(3).Name
                                End If
                                If firstNoteZ <= currentPanel.LeftArm.BasicNodes(4).z Then
                                    firstNoteZ = currentPanel.LeftArm.BasicNodes(4).z
                                    FirstNote = currentPanel.LeftArm.BasicNodes(4).Name
                                End If
                                ' Both SecondNote updates here are built from FirstNote after both
                                ' node updates to FirstNote above have run. If node 3 raises
                                ' secondNoteZ but node 4 replaced FirstNote, SecondNote is derived
                                ' from node 4's name.
                                If currentPanel.LeftArm.SameArm Then
                                    If secondNoteZ <= currentPanel.LeftArm.BasicNodes(3).z Then
                                        secondNoteZ = currentPanel.LeftArm.BasicNodes(3).z
                                        SecondNote = FirstNote.Substring(0, FirstNote.Length - 1) & StringTable.GetText12()
                                    End If
                                    If secondNoteZ <= currentPanel.LeftArm.BasicNodes(4).z Then
                                        secondNoteZ = currentPanel.LeftArm.BasicNodes(4).z
                                        SecondNote = FirstNote.Substring(0, FirstNote.Length - 1) & StringTable.GetText12()
                                    End If
                                End If
                            End If
                        End If
                        ' labelKey is built from the zero-based slope and panel positions, each
                        ' preceded by the GetText173 text when below 10 and joined by
                        ' CachedText617, then read as a number with CDbl. CDbl throws
                        ' InvalidCastException if the joined text does not parse. Every arm of one
                        ' panel computes this same key, and each arm writes under it into its own
                        ' Section collection.
                        Dim labelKey As String = If(slopeIndex - 1 < 10, StringTable.GetText173() & (slopeIndex - 1), slopeIndex - 1) & StringTable.CachedText617() & If(panelIndex - 1 < 10, StringTable.GetText173() & (panelIndex - 1), panelIndex - 1)
                        ' And evaluates both sides, so UI_ClearanceList.Any() runs even when OS is
                        ' off. This path reads LeftArm.ClearanceList(0), a different list from the
                        ' one checked, so that list needs at least one entry. In this path the
                        ' left arm never fills SectionTwoLabels, even when SameArm is set.
                        If ExportOptions.OS And UI_ClearanceList.Any() Then
                            ' The label is the clearance entry's Insl_TipLabel_1_PLSName unless
                            ' that is Nothing, empty or only whitespace, in which case Node3P is
                            ' used.
                            SectionOneLabels.Add(CDbl(labelKey), If(String.IsNullOrWhiteSpace(currentPanel.LeftArm.ClearanceList(0).Insl_TipLabel_1_PLSName), currentPanel.LeftArm.Node3P, currentPanel.LeftArm.ClearanceList(0).Insl_TipLabel_1_PLSName))
                            ' GetText1 and Insl_TipLabel_1T_PLSName are appended only when both
                            ' Clearance2P and that label differ from GetText0. And evaluates both
                            ' comparisons.
                            If currentPanel.LeftArm.ClearanceList(0).Clearance2P <> StringTable.GetText0() And currentPanel.LeftArm.ClearanceList(0).Insl_TipLabel_1T_PLSName <> StringTable.GetText0() Then
                                SectionOneLabels(CDbl(labelKey)) = SectionOneLabels(CDbl(labelKey)) & StringTable.GetText1() & currentPanel.LeftArm.ClearanceList(0).Insl_TipLabel_1T_PLSName
                            End If
                            ' Heights gets one Add for each label entry created. In the other
                            ' path, a SameArm left arm therefore adds the same key twice.
                            Heights.Add(CDbl(labelKey))
                        Else
                            SectionOneLabels.Add(CDbl(labelKey), currentPanel.LeftArm.Node3P)
                            ' For PanelType containing CachedText618, this appends GetText1, the
                            ' part of Node3P before the first GetText2, and then GetText13. When
                            ' GetText2 is absent, Split returns the whole Node3P as element 0.
                            If currentPanel.LeftArm.PanelType.Contains(StringTable.CachedText618()) Then
                                SectionOneLabels(CDbl(labelKey)) = SectionOneLabels(CDbl(labelKey)) & StringTable.GetText1() & Split(currentPanel.LeftArm.Node3P, StringTable.GetText2())(0) & StringTable.GetText13()
                            End If
                            Heights.Add(CDbl(labelKey))
                            ' With SameArm, the left arm also fills SectionTwoLabels under the
                            ' same key, using the GetText12 suffix, plus a second part ending in
                            ' GetText11 for CachedText618 types. The right arm block then skips
                            ' its own non-OS SectionTwoLabels entry for this key.
                            If currentPanel.LeftArm.SameArm Then
                                SectionTwoLabels.Add(CDbl(labelKey), Split(currentPanel.LeftArm.Node3P, StringTable.GetText2())(0) & StringTable.GetText12())
                                If currentPanel.LeftArm.PanelType.Contains(StringTable.CachedText618()) Then
                                    SectionTwoLabels(CDbl(labelKey)) = SectionTwoLabels(CDbl(labelKey)) & StringTable.GetText1() & Split(currentPanel.LeftArm.Node3P, StringTable.GetText2())(0) & StringTable.GetText11()
                                End If
                                Heights.Add(CDbl(labelKey))
                            End If
                        End If
                        ' Arm rows put PanelName in column 2, where body and IP rows use PanelID.
                        For memberIndex = 0 To currentPanel.LeftArm.Members.Count - 1
                            classRow = FindRowIndex(currentPanel.LeftArm.Members(memberIndex).MClass)
                            symmetryFactor = If(currentPanel.LeftArm.Members(memberIndex).Symm = StringTable.GetText164(), 2, 1)
                            multiplier = If(currentPanel.LeftArm.Members(memberIndex).MultFactor = 3, 2, currentPanel.LeftArm.Members(memberIndex).MultFactor)
                            _platformDetailSheet.Cell(currentRow, 1).Value = itemNumber
                            itemNumber += 1
                            _platformDetailSheet.Cell(currentRow, 2).Value = currentPanel.LeftArm.PanelName
                            _platformDetailSheet.Cell(currentRow, 3).FormulaA1 = currentPanel.LeftArm.Members(memberIndex).GroupNameFormula
                            _platformDetailSheet.Cell(currentRow, 4).Value = MainSheet.Cell(classRow, 4).Value
                            ' The count is halved when SameArm is set. The right arm block writes
                            ' the matching half using LeftArm members at the same index.
                            _platformDetailSheet.Cell(currentRow, 5).Value = multiplier * symmetryFactor / If(currentPanel.LeftArm.SameArm, 2, 1)
                            _platformDetailSheet.Cell(currentRow, 6).Value = currentPanel.LeftArm.Members(memberIndex).Length3D
                            If ExportOptions.WithoutRed And currentPanel.LeftArm.Members(memberIndex).MClass = StringTable.GetText363() Then
                                _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText593()
                                _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText594()
                                _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText595()
                            Else
                                _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText594()
                                _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText595()
                                _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText597() & MainSheet.Name & StringTable.CachedText598() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText599() & MainSheet.Name & StringTable.CachedText600()
                            End If
                            _platformDetailSheet.Cell(currentRow, 10).FormulaA1 = String.Format(StringTable.CachedText601(), MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText602(), currentRow, currentRow, currentRow)
                            _platformDetailSheet.Cell(currentRow, 13).FormulaA1 = String.Format(StringTable.CachedText603(), currentRow)
                            _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText604(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText606(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText607(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            groupCount += 1
                            currentRow += 1
                        Next
                        ' The left arm subtotal is written before the LeftIP_Arm group. That group
                        ' is nested inside the WithLeftCrossArm test, so it never appears without
                        ' a left arm.
                        _platformDetailSheet.Cell(currentRow, 9).Value = StringTable.CachedText608()
                        _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText609(), currentRow - groupCount + 1, currentRow - 1)
                        _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText610(), currentRow - groupCount + 1, currentRow - 1)
                        _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText611(), currentRow - groupCount + 1, currentRow - 1)
                        _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText612(), currentRow - groupCount + 1, currentRow - 1)
                        totalK &= String.Format(StringTable.CachedText613(), currentRow)
                        totalN &= String.Format(StringTable.CachedText614(), currentRow)
                        totalO &= String.Format(StringTable.CachedText615(), currentRow)
                        totalP &= String.Format(StringTable.CachedText616(), currentRow)
                        currentRow += 1
                        groupCount = 1

                        ' left arm insulator panel
                        If currentPanel.LeftIP_Arm IsNot Nothing Then
                            ' LeftIP_Arm notes follow the LeftIP rules, with SameIP_Arm in place
                            ' of SameIP and PanelTypeDiffersFour as the predicate whose last match
                            ' qualifies.
                            If _slopes(slopeIndex - 1).panels(panelIndex - 1) Is TowerPanels.Where(AddressOf PredicateCache.Instance.PanelTypeDiffersFour).Last() Then
                                If firstNoteZ <= currentPanel.LeftIP_Arm.BasicNodes(1).z Then
                                    firstNoteZ = currentPanel.LeftIP_Arm.BasicNodes(1).z
                                    FirstNote = currentPanel.LeftIP_Arm.Node2P
                                End If
                                If currentPanel.LeftIP_Arm.SameIP_Arm AndAlso secondNoteZ <= currentPanel.LeftIP_Arm.BasicNodes(1).z Then
                                    secondNoteZ = currentPanel.LeftIP_Arm.BasicNodes(1).z
                                    SecondNote = FirstNote.Substring(0, FirstNote.Length - 1) & StringTable.GetText12()
                                End If
                            End If
                            For memberIndex = 0 To currentPanel.LeftIP_Arm.Members.Count - 1
                                classRow = FindRowIndex(currentPanel.LeftIP_Arm.Members(memberIndex).MClass)
                                symmetryFactor = If(currentPanel.LeftIP_Arm.Members(memberIndex).Symm = StringTable.GetText164(), 2, 1)
                                multiplier = If(currentPanel.LeftIP_Arm.Members(memberIndex).MultFactor = 3, 2, currentPanel.LeftIP_Arm.Members(memberIndex).MultFactor)
                                _platformDetailSheet.Cell(currentRow, 1).Value = itemNumber
                                itemNumber += 1
                                _platformDetailSheet.Cell(currentRow, 2).Value = currentPanel.LeftIP_Arm.PanelID
                                _platformDetailSheet.Cell(currentRow, 3).FormulaA1 = currentPanel.LeftIP_Arm.Members(memberIndex).GroupNameFormula
                                _platformDetailSheet.Cell(currentRow, 4).Value = MainSheet.Cell(classRow, 4).Value
                                ' Halved when SameIP_Arm is set. The RightIP_Arm block writes the
                                ' paired half from LeftIP_Arm members.
                                _platformDetailSheet.Cell(currentRow, 5).Value = multiplier * symmetryFactor / If(currentPanel.LeftIP_Arm.SameIP_Arm, 2, 1)
                                _platformDetailSheet.Cell(currentRow, 6).Value = currentPanel.LeftIP_Arm.Members(memberIndex).Length3D
                                If ExportOptions.WithoutRed And currentPanel.LeftIP_Arm.Members(memberIndex).MClass = StringTable.GetText363() Then
                                    _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText593()
                                    _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText594()
                                    _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText595()
                                Else
                                    _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText594()
                                    _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText595()
                                    _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText597() & MainSheet.Name & StringTable.CachedText598() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText599() & MainSheet.Name & StringTable.CachedText600()
                                End If
                                _platformDetailSheet.Cell(currentRow, 10).FormulaA1 = String.Format(StringTable.CachedText601(), MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                                _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText602(), currentRow, currentRow, currentRow)
                                _platformDetailSheet.Cell(currentRow, 13).FormulaA1 = String.Format(StringTable.CachedText603(), currentRow)
                                _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText604(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                                _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText606(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                                _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText607(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                                groupCount += 1
                                currentRow += 1
                            Next
                            _platformDetailSheet.Cell(currentRow, 9).Value = StringTable.CachedText608()
                            _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText609(), currentRow - groupCount + 1, currentRow - 1)
                            _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText610(), currentRow - groupCount + 1, currentRow - 1)
                            _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText611(), currentRow - groupCount + 1, currentRow - 1)
                            _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText612(), currentRow - groupCount + 1, currentRow - 1)
                            totalK &= String.Format(StringTable.CachedText613(), currentRow)
                            totalN &= String.Format(StringTable.CachedText614(), currentRow)
                            totalO &= String.Format(StringTable.CachedText615(), currentRow)
                            totalP &= String.Format(StringTable.CachedText616(), currentRow)
                            currentRow += 1
                            groupCount = 1
                        End If
                    End If

                    ' right cross-arm
                    If currentPanel.WithRightCrossArm Then
                        ' The right arm moves only SecondNote, and only when the left arm is not
                        ' shared and this panel is the last PanelTypeDiffersFive match. The If
                        ' with ?. turns a missing LeftArm into False, so a right arm without a
                        ' left arm can still qualify. And evaluates both sides, so Where and Last
                        ' always run here.
                        If Not If(currentPanel.LeftArm?.SameArm, False) And _slopes(slopeIndex - 1).panels(panelIndex - 1) Is TowerPanels.Where(AddressOf PredicateCache.Instance.PanelTypeDiffersFive).Last() Then
                            If secondNoteZ <= currentPanel.RightArm.BasicNodes(2).z Then
                                secondNoteZ = currentPanel.RightArm.BasicNodes(2).z
                                SecondNote = currentPanel.RightArm.Node3P
                            End If
                            ' The double-slope rule matches the left arm's, applied to SecondNote
                            ' with each node's own Name. Node 4, checked last, wins a tie.
                            If currentPanel.RightArm.WithDoubleSlope And Not currentPanel.RightArm.OArmSlope.IsAutoSlopeHeight Then
                                If secondNoteZ <= currentPanel.RightArm.BasicNodes(3).z Then
                                    secondNoteZ = currentPanel.RightArm.BasicNodes(3).z
                                    SecondNote = currentPanel.RightArm.BasicNodes(3).Name
                                End If
                                If secondNoteZ <= currentPanel.RightArm.BasicNodes(4).z Then
                                    secondNoteZ = currentPanel.RightArm.BasicNodes(4).z
                                    SecondNote = currentPanel.RightArm.BasicNodes(4).Name
                                End If
                            End If
                        End If
                        ' Recomputed from the same positions, so it equals the key the left arm
                        ' used for this panel.
                        Dim labelKey As String = If(slopeIndex - 1 < 10, StringTable.GetText173() & (slopeIndex - 1), slopeIndex - 1) & StringTable.CachedText617() & If(panelIndex - 1 < 10, StringTable.GetText173() & (panelIndex - 1), panelIndex - 1)
                        If ExportOptions.OS And UI_ClearanceList.Any() Then
                            ' Uses the tip label only when Clearance1P differs from GetText0 and
                            ' the label is not blank, otherwise Node3P. The left arm checks only
                            ' the label.
                            SectionTwoLabels.Add(CDbl(labelKey), If(currentPanel.RightArm.ClearanceList(0).Clearance1P <> StringTable.GetText0() AndAlso Not String.IsNullOrWhiteSpace(currentPanel.RightArm.ClearanceList(0).Insl_TipLabel_1_PLSName), currentPanel.RightArm.ClearanceList(0).Insl_TipLabel_1_PLSName, currentPanel.RightArm.Node3P))
                            If currentPanel.RightArm.ClearanceList(0).Clearance2P <> StringTable.GetText0() And currentPanel.RightArm.ClearanceList(0).Insl_TipLabel_1T_PLSName <> StringTable.GetText0() Then
                                SectionTwoLabels(CDbl(labelKey)) = SectionTwoLabels(CDbl(labelKey)) & StringTable.GetText1() & currentPanel.RightArm.ClearanceList(0).Insl_TipLabel_1T_PLSName
                            End If
                            Heights.Add(CDbl(labelKey))
                        ElseIf Not currentPanel.WithLeftCrossArm OrElse Not currentPanel.LeftArm.SameArm Then
                            SectionTwoLabels.Add(CDbl(labelKey), currentPanel.RightArm.Node3P)
                            ' InStr <> 0 is the same containment test that PanelType.Contains
                            ' performs in the left arm block. The suffix here is GetText13.
                            If InStr(currentPanel.RightArm.PanelType, StringTable.CachedText618()) <> 0 Then
                                SectionTwoLabels(CDbl(labelKey)) = SectionTwoLabels(CDbl(labelKey)) & StringTable.GetText1() & Split(currentPanel.RightArm.Node3P, StringTable.GetText2())(0) & StringTable.GetText13()
                            End If
                            Heights.Add(CDbl(labelKey))
                        End If
                        For memberIndex = 0 To currentPanel.RightArm.Members.Count - 1
                            classRow = FindRowIndex(currentPanel.RightArm.Members(memberIndex).MClass)
                            symmetryFactor = If(currentPanel.RightArm.Members(memberIndex).Symm = StringTable.GetText164(), 2, 1)
                            multiplier = If(currentPanel.RightArm.Members(memberIndex).MultFactor = 3, 2, currentPanel.RightArm.Members(memberIndex).MultFactor)
                            _platformDetailSheet.Cell(currentRow, 1).Value = itemNumber
                            itemNumber += 1
                            _platformDetailSheet.Cell(currentRow, 2).Value = currentPanel.RightArm.PanelName
                            _platformDetailSheet.Cell(currentRow, 3).FormulaA1 = currentPanel.RightArm.Members(memberIndex).GroupNameFormula
                            _platformDetailSheet.Cell(currentRow, 4).Value = MainSheet.Cell(classRow, 4).Value
                            _platformDetailSheet.Cell(currentRow, 5).Value = multiplier * symmetryFactor
                            _platformDetailSheet.Cell(currentRow, 6).Value = currentPanel.RightArm.Members(memberIndex).Length3D
                            ' With a shared left arm, columns 3, 5 and 6 come from the LeftArm
                            ' member at the same index with the count halved, as in the IP case.
                            ' LeftArm.Members therefore needs at least as many entries as
                            ' RightArm.Members.
                            If currentPanel.WithLeftCrossArm AndAlso currentPanel.LeftArm.SameArm Then
                                multiplier = If(currentPanel.LeftArm.Members(memberIndex).MultFactor = 3, 2, currentPanel.LeftArm.Members(memberIndex).MultFactor)
                                _platformDetailSheet.Cell(currentRow, 3).FormulaA1 = currentPanel.LeftArm.Members(memberIndex).GroupNameFormula
                                _platformDetailSheet.Cell(currentRow, 5).Value = multiplier * symmetryFactor / 2
                                _platformDetailSheet.Cell(currentRow, 6).Value = currentPanel.LeftArm.Members(memberIndex).Length3D
                            End If
                            If ExportOptions.WithoutRed And currentPanel.RightArm.Members(memberIndex).MClass = StringTable.GetText363() Then
                                _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText593()
                                _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText594()
                                _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText595()
                            Else
                                _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText594()
                                _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText595()
                                _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText597() & MainSheet.Name & StringTable.CachedText598() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText599() & MainSheet.Name & StringTable.CachedText600()
                            End If
                            _platformDetailSheet.Cell(currentRow, 10).FormulaA1 = String.Format(StringTable.CachedText601(), MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText602(), currentRow, currentRow, currentRow)
                            _platformDetailSheet.Cell(currentRow, 13).FormulaA1 = String.Format(StringTable.CachedText603(), currentRow)
                            _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText604(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText606(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText607(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            groupCount += 1
                            currentRow += 1
                        Next
                        ' The right arm subtotal comes before the RightIP_Arm group, which only
                        ' exists inside the WithRightCrossArm test.
                        _platformDetailSheet.Cell(currentRow, 9).Value = StringTable.CachedText608()
                        _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText609(), currentRow - groupCount + 1, currentRow - 1)
                        _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText610(), currentRow - groupCount + 1, currentRow - 1)
                        _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText611(), currentRow - groupCount + 1, currentRow - 1)
                        _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText612(), currentRow - groupCount + 1, currentRow - 1)
                        totalK &= String.Format(StringTable.CachedText613(), currentRow)
                        totalN &= String.Format(StringTable.CachedText614(), currentRow)
                        totalO &= String.Format(StringTable.CachedText615(), currentRow)
                        totalP &= String.Format(StringTable.CachedText616(), currentRow)
                        currentRow += 1
                        groupCount = 1

                        ' right arm insulator panel
                        If currentPanel.RightIP_Arm IsNot Nothing Then
                            ' Follows the RightIP pattern: a shared LeftIP_Arm suppresses the
                            ' note, And runs Where and Last regardless, and AndAlso guards the z
                            ' comparison. The note taken is RightIP_Arm.Node2P, and the last match
                            ' of PanelTypeDiffersSix qualifies.
                            If (Not If(currentPanel.LeftIP_Arm?.SameIP_Arm, False) And _slopes(slopeIndex - 1).panels(panelIndex - 1) Is TowerPanels.Where(AddressOf PredicateCache.Instance.PanelTypeDiffersSix).Last()) AndAlso secondNoteZ <= currentPanel.RightIP_Arm.BasicNodes(1).z Then
                                secondNoteZ = currentPanel.RightIP_Arm.BasicNodes(1).z
                                SecondNote = currentPanel.RightIP_Arm.Node2P
                            End If
                            For memberIndex = 0 To currentPanel.RightIP_Arm.Members.Count - 1
                                classRow = FindRowIndex(currentPanel.RightIP_Arm.Members(memberIndex).MClass)
                                symmetryFactor = If(currentPanel.RightIP_Arm.Members(memberIndex).Symm = StringTable.GetText164(), 2, 1)
                                multiplier = If(currentPanel.RightIP_Arm.Members(memberIndex).MultFactor = 3, 2, currentPanel.RightIP_Arm.Members(memberIndex).MultFactor)
                                _platformDetailSheet.Cell(currentRow, 1).Value = itemNumber
                                itemNumber += 1
                                _platformDetailSheet.Cell(currentRow, 2).Value = currentPanel.RightIP_Arm.PanelID
                                _platformDetailSheet.Cell(currentRow, 3).FormulaA1 = currentPanel.RightIP_Arm.Members(memberIndex).GroupNameFormula
                                _platformDetailSheet.Cell(currentRow, 4).Value = MainSheet.Cell(classRow, 4).Value
                                _platformDetailSheet.Cell(currentRow, 5).Value = multiplier * symmetryFactor
                                _platformDetailSheet.Cell(currentRow, 6).Value = currentPanel.RightIP_Arm.Members(memberIndex).Length3D
                                ' With a shared LeftIP_Arm, columns 3, 5 and 6 are overridden from
                                ' the LeftIP_Arm member at the same index and the count is halved.
                                ' symmetryFactor stays the RightIP_Arm member's.
                                If currentPanel.LeftIP_Arm IsNot Nothing AndAlso currentPanel.LeftIP_Arm.SameIP_Arm Then
                                    multiplier = If(currentPanel.LeftIP_Arm.Members(memberIndex).MultFactor = 3, 2, currentPanel.LeftIP_Arm.Members(memberIndex).MultFactor)
                                    _platformDetailSheet.Cell(currentRow, 3).FormulaA1 = currentPanel.LeftIP_Arm.Members(memberIndex).GroupNameFormula
                                    _platformDetailSheet.Cell(currentRow, 5).Value = multiplier * symmetryFactor / 2
                                    _platformDetailSheet.Cell(currentRow, 6).Value = currentPanel.LeftIP_Arm.Members(memberIndex).Length3D
                                End If
                                If ExportOptions.WithoutRed And currentPanel.RightIP_Arm.Members(memberIndex).MClass = StringTable.GetText363() Then
                                    _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText593()
                                    _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText594()
                                    _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText595()
                                Else
                                    _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText594()
                                    _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText595()
                                    _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText597() & MainSheet.Name & StringTable.CachedText598() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText599() & MainSheet.Name & StringTable.CachedText600()
                                End If
                                _platformDetailSheet.Cell(currentRow, 10).FormulaA1 = String.Format(StringTable.CachedText601(), MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                                _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText602(), currentRow, currentRow, currentRow)
                                _platformDetailSheet.Cell(currentRow, 13).FormulaA1 = String.Format(StringTable.CachedText603(), currentRow)
                                _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText604(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                                _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText606(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                                _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText607(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                                groupCount += 1
                                currentRow += 1
                            Next
                            _platformDetailSheet.Cell(currentRow, 9).Value = StringTable.CachedText608()
                            _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText609(), currentRow - groupCount + 1, currentRow - 1)
                            _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText610(), currentRow - groupCount + 1, currentRow - 1)
                            _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText611(), currentRow - groupCount + 1, currentRow - 1)
                            _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText612(), currentRow - groupCount + 1, currentRow - 1)
                            totalK &= String.Format(StringTable.CachedText613(), currentRow)
                            totalN &= String.Format(StringTable.CachedText614(), currentRow)
                            totalO &= String.Format(StringTable.CachedText615(), currentRow)
                            totalP &= String.Format(StringTable.CachedText616(), currentRow)
                            currentRow += 1
                            groupCount = 1
                        End If
                    End If

                    ' back cross-arm
                    If currentPanel.WithBackCrossArm Then
                        ' Back and front arms track their own pair, headerZ with _headerText and
                        ' footerZ with _footerText, and never touch FirstNote or SecondNote. The
                        ' back arm competes through BasicNodes(2) and Node3P, gated by the last
                        ' PanelTypeDiffersSeven match.
                        If _slopes(slopeIndex - 1).panels(panelIndex - 1) Is TowerPanels.Where(AddressOf PredicateCache.Instance.PanelTypeDiffersSeven).Last() Then
                            If headerZ <= currentPanel.BackArm.BasicNodes(2).z Then
                                headerZ = currentPanel.BackArm.BasicNodes(2).z
                                _headerText = currentPanel.BackArm.Node3P
                            End If
                            ' A shared back arm derives _footerText from _headerText without its
                            ' last character plus GetText13. The left-side derivations append
                            ' GetText12 instead.
                            If currentPanel.BackArm.SameArm AndAlso footerZ <= currentPanel.BackArm.BasicNodes(2).z Then
                                footerZ = currentPanel.BackArm.BasicNodes(2).z
                                _footerText = _headerText.Substring(0, _headerText.Length - 1) & StringTable.GetText13()
                            End If
                            ' Under the double-slope rule, nodes 3 and 4 compete for _headerText
                            ' by Name. With SameArm, the footer is rebuilt from _headerText after
                            ' both header updates, as on the left arm.
                            If currentPanel.BackArm.WithDoubleSlope And Not currentPanel.BackArm.OArmSlope.IsAutoSlopeHeight Then
                                If headerZ <= currentPanel.BackArm.BasicNodes(3).z Then
                                    headerZ = currentPanel.BackArm.BasicNodes(3).z
                                    _headerText = currentPanel.BackArm.BasicNodes(3).Name
                                End If
                                If headerZ <= currentPanel.BackArm.BasicNodes(4).z Then
                                    headerZ = currentPanel.BackArm.BasicNodes(4).z
                                    _headerText = currentPanel.BackArm.BasicNodes(4).Name
                                End If
                                If currentPanel.BackArm.SameArm Then
                                    If footerZ <= currentPanel.BackArm.BasicNodes(3).z Then
                                        footerZ = currentPanel.BackArm.BasicNodes(3).z
                                        _footerText = _headerText.Substring(0, _headerText.Length - 1) & StringTable.GetText13()
                                    End If
                                    If footerZ <= currentPanel.BackArm.BasicNodes(4).z Then
                                        footerZ = currentPanel.BackArm.BasicNodes(4).z
                                        _footerText = _headerText.Substring(0, _headerText.Length - 1) & StringTable.GetText13()
                                    End If
                                End If
                            End If
                        End If
                        ' This is the same numeric key as the other arms of the panel. The back
                        ' arm writes under it into SectionThreeLabels.
                        Dim labelKey As String = If(slopeIndex - 1 < 10, StringTable.GetText173() & (slopeIndex - 1), slopeIndex - 1) & StringTable.CachedText617() & If(panelIndex - 1 < 10, StringTable.GetText173() & (panelIndex - 1), panelIndex - 1)
                        If ExportOptions.OS And UI_ClearanceList.Any() Then
                            ' Takes Insl_TipLabel_1_PLSName whenever Clearance1P differs from
                            ' GetText0, with no blank check, unlike the left and right arms.
                            ' Otherwise it takes Node3P.
                            SectionThreeLabels.Add(CDbl(labelKey), If(currentPanel.BackArm.ClearanceList(0).Clearance1P <> StringTable.GetText0(), currentPanel.BackArm.ClearanceList(0).Insl_TipLabel_1_PLSName, currentPanel.BackArm.Node3P))
                            If currentPanel.BackArm.ClearanceList(0).Clearance2P <> StringTable.GetText0() And currentPanel.BackArm.ClearanceList(0).Insl_TipLabel_1T_PLSName <> StringTable.GetText0() Then
                                SectionThreeLabels(CDbl(labelKey)) = SectionThreeLabels(CDbl(labelKey)) & StringTable.GetText1() & currentPanel.BackArm.ClearanceList(0).Insl_TipLabel_1T_PLSName
                            End If
                            Heights.Add(CDbl(labelKey))
                        Else
                            SectionThreeLabels.Add(CDbl(labelKey), currentPanel.BackArm.Node3P)
                            ' For CachedText618 types the suffix here is GetText12. The SameArm
                            ' entry below uses GetText13 and GetText11, the reverse of the left
                            ' arm's arrangement.
                            If currentPanel.BackArm.PanelType.Contains(StringTable.CachedText618()) Then
                                SectionThreeLabels(CDbl(labelKey)) = SectionThreeLabels(CDbl(labelKey)) & StringTable.GetText1() & Split(currentPanel.BackArm.Node3P, StringTable.GetText2())(0) & StringTable.GetText12()
                            End If
                            Heights.Add(CDbl(labelKey))
                            ' A shared back arm fills SectionFourLabels under this key. The front
                            ' arm then skips its own non-OS SectionFourLabels entry.
                            If currentPanel.BackArm.SameArm Then
                                SectionFourLabels.Add(CDbl(labelKey), Split(currentPanel.BackArm.Node3P, StringTable.GetText2())(0) & StringTable.GetText13())
                                If currentPanel.BackArm.PanelType.Contains(StringTable.CachedText618()) Then
                                    SectionFourLabels(CDbl(labelKey)) = SectionFourLabels(CDbl(labelKey)) & StringTable.GetText1() & Split(currentPanel.BackArm.Node3P, StringTable.GetText2())(0) & StringTable.GetText11()
                                End If
                                Heights.Add(CDbl(labelKey))
                            End If
                        End If
                        For memberIndex = 0 To currentPanel.BackArm.Members.Count - 1
                            classRow = FindRowIndex(currentPanel.BackArm.Members(memberIndex).MClass)
                            symmetryFactor = If(currentPanel.BackArm.Members(memberIndex).Symm = StringTable.GetText164(), 2, 1)
                            multiplier = If(currentPanel.BackArm.Members(memberIndex).MultFactor = 3, 2, currentPanel.BackArm.Members(memberIndex).MultFactor)
                            _platformDetailSheet.Cell(currentRow, 1).Value = itemNumber
                            itemNumber += 1
                            _platformDetailSheet.Cell(currentRow, 2).Value = currentPanel.BackArm.PanelName
                            _platformDetailSheet.Cell(currentRow, 3).FormulaA1 = currentPanel.BackArm.Members(memberIndex).GroupNameFormula
                            _platformDetailSheet.Cell(currentRow, 4).Value = MainSheet.Cell(classRow, 4).Value
                            ' Halved when SameArm is set. The front arm block writes the paired
                            ' half from BackArm members at the same index.
                            _platformDetailSheet.Cell(currentRow, 5).Value = multiplier * symmetryFactor / If(currentPanel.BackArm.SameArm, 2, 1)
                            _platformDetailSheet.Cell(currentRow, 6).Value = currentPanel.BackArm.Members(memberIndex).Length3D
                            If ExportOptions.WithoutRed And currentPanel.BackArm.Members(memberIndex).MClass = StringTable.GetText363() Then
                                _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText593()
                                _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText594()
                                _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText595()
                            Else
                                _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText594()
                                _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText595()
                                _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText597() & MainSheet.Name & StringTable.CachedText598() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText599() & MainSheet.Name & StringTable.CachedText600()
                            End If
                            _platformDetailSheet.Cell(currentRow, 10).FormulaA1 = String.Format(StringTable.CachedText601(), MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText602(), currentRow, currentRow, currentRow)
                            _platformDetailSheet.Cell(currentRow, 13).FormulaA1 = String.Format(StringTable.CachedText603(), currentRow)
                            _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText604(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText606(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText607(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            groupCount += 1
                            currentRow += 1
                        Next
                        ' The back arm subtotal precedes the BackIP_Arm group, which is nested
                        ' inside the WithBackCrossArm test.
                        _platformDetailSheet.Cell(currentRow, 9).Value = StringTable.CachedText608()
                        _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText609(), currentRow - groupCount + 1, currentRow - 1)
                        _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText610(), currentRow - groupCount + 1, currentRow - 1)
                        _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText611(), currentRow - groupCount + 1, currentRow - 1)
                        _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText612(), currentRow - groupCount + 1, currentRow - 1)
                        totalK &= String.Format(StringTable.CachedText613(), currentRow)
                        totalN &= String.Format(StringTable.CachedText614(), currentRow)
                        totalO &= String.Format(StringTable.CachedText615(), currentRow)
                        totalP &= String.Format(StringTable.CachedText616(), currentRow)
                        currentRow += 1
                        groupCount = 1

                        ' back arm insulator panel
                        If currentPanel.BackIP_Arm IsNot Nothing Then
                            ' BackIP_Arm moves _headerText through BasicNodes(1) and Node2P, and
                            ' with SameIP_Arm also moves _footerText using the GetText13 suffix.
                            ' It is gated by the last PanelTypeDiffersEight match.
                            If _slopes(slopeIndex - 1).panels(panelIndex - 1) Is TowerPanels.Where(AddressOf PredicateCache.Instance.PanelTypeDiffersEight).Last() Then
                                If headerZ <= currentPanel.BackIP_Arm.BasicNodes(1).z Then
                                    headerZ = currentPanel.BackIP_Arm.BasicNodes(1).z
                                    _headerText = currentPanel.BackIP_Arm.Node2P
                                End If
                                If currentPanel.BackIP_Arm.SameIP_Arm AndAlso footerZ <= currentPanel.BackIP_Arm.BasicNodes(1).z Then
                                    footerZ = currentPanel.BackIP_Arm.BasicNodes(1).z
                                    _footerText = _headerText.Substring(0, _headerText.Length - 1) & StringTable.GetText13()
                                End If
                            End If
                            For memberIndex = 0 To currentPanel.BackIP_Arm.Members.Count - 1
                                classRow = FindRowIndex(currentPanel.BackIP_Arm.Members(memberIndex).MClass)
                                symmetryFactor = If(currentPanel.BackIP_Arm.Members(memberIndex).Symm = StringTable.GetText164(), 2, 1)
                                multiplier = If(currentPanel.BackIP_Arm.Members(memberIndex).MultFactor = 3, 2, currentPanel.BackIP_Arm.Members(memberIndex).MultFactor)
                                _platformDetailSheet.Cell(currentRow, 1).Value = itemNumber
                                itemNumber += 1
                                _platformDetailSheet.Cell(currentRow, 2).Value = currentPanel.BackIP_Arm.PanelID
                                _platformDetailSheet.Cell(currentRow, 3).FormulaA1 = currentPanel.BackIP_Arm.Members(memberIndex).GroupNameFormula
                                _platformDetailSheet.Cell(currentRow, 4).Value = MainSheet.Cell(classRow, 4).Value
                                ' Halved for SameIP_Arm. The FrontIP_Arm block supplies the other
                                ' half from BackIP_Arm members.
                                _platformDetailSheet.Cell(currentRow, 5).Value = multiplier * symmetryFactor / If(currentPanel.BackIP_Arm.SameIP_Arm, 2, 1)
                                _platformDetailSheet.Cell(currentRow, 6).Value = currentPanel.BackIP_Arm.Members(memberIndex).Length3D
                                If ExportOptions.WithoutRed And currentPanel.BackIP_Arm.Members(memberIndex).MClass = StringTable.GetText363() Then
                                    _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText593()
                                    _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText594()
                                    _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText595()
                                Else
                                    _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText594()
                                    _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText595()
                                    _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText597() & MainSheet.Name & StringTable.CachedText598() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText599() & MainSheet.Name & StringTable.CachedText600()
                                End If
                                _platformDetailSheet.Cell(currentRow, 10).FormulaA1 = String.Format(StringTable.CachedText601(), MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                                _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText602(), currentRow, currentRow, currentRow)
                                _platformDetailSheet.Cell(currentRow, 13).FormulaA1 = String.Format(StringTable.CachedText603(), currentRow)
                                _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText604(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                                _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText606(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                                _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText607(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                                groupCount += 1
                                currentRow += 1
                            Next
                            _platformDetailSheet.Cell(currentRow, 9).Value = StringTable.CachedText608()
                            _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText609(), currentRow - groupCount + 1, currentRow - 1)
                            _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText610(), currentRow - groupCount + 1, currentRow - 1)
                            _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText611(), currentRow - groupCount + 1, currentRow - 1)
                            _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText612(), currentRow - groupCount + 1, currentRow - 1)
                            totalK &= String.Format(StringTable.CachedText613(), currentRow)
                            totalN &= String.Format(StringTable.CachedText614(), currentRow)
                            totalO &= String.Format(StringTable.CachedText615(), currentRow)
                            totalP &= String.Format(StringTable.CachedText616(), currentRow)
                            currentRow += 1
                            groupCount = 1
                        End If
                    End If

                    ' front cross-arm
                    If currentPanel.WithFrontCrossArm Then
                        ' The front arm moves only _footerText, and only when the back arm is not
                        ' shared and this panel is the last PanelTypeDiffersNine match. And
                        ' evaluates both sides, so Where and Last run for every front arm.
                        If Not If(currentPanel.BackArm?.SameArm, False) And _slopes(slopeIndex - 1).panels(panelIndex - 1) Is TowerPanels.Where(AddressOf PredicateCache.Instance.PanelTypeDiffersNine).Last() Then
                            If footerZ <= currentPanel.FrontArm.BasicNodes(2).z Then
                                footerZ = currentPanel.FrontArm.BasicNodes(2).z
                                _footerText = currentPanel.FrontArm.Node3P
                            End If
                            ' Nodes 3 and 4 compete for _footerText by Name under the double-slope
                            ' rule, and node 4 wins ties.
                            If currentPanel.FrontArm.WithDoubleSlope And Not currentPanel.FrontArm.OArmSlope.IsAutoSlopeHeight Then
                                If footerZ <= currentPanel.FrontArm.BasicNodes(3).z Then
                                    footerZ = currentPanel.FrontArm.BasicNodes(3).z
                                    _footerText = currentPanel.FrontArm.BasicNodes(3).Name
                                End If
                                If footerZ <= currentPanel.FrontArm.BasicNodes(4).z Then
                                    footerZ = currentPanel.FrontArm.BasicNodes(4).z
                                    _footerText = currentPanel.FrontArm.BasicNodes(4).Name
                                End If
                            End If
                        End If
                        Dim labelKey As String = If(slopeIndex - 1 < 10, StringTable.GetText173() & (slopeIndex - 1), slopeIndex - 1) & StringTable.CachedText617() & If(panelIndex - 1 < 10, StringTable.GetText173() & (panelIndex - 1), panelIndex - 1)
                        If ExportOptions.OS And UI_ClearanceList.Any() Then
                            ' Follows the back arm rule: the tip label is used whenever
                            ' Clearance1P differs from GetText0, without a blank check.
                            SectionFourLabels.Add(CDbl(labelKey), If(currentPanel.FrontArm.ClearanceList(0).Clearance1P <> StringTable.GetText0(), currentPanel.FrontArm.ClearanceList(0).Insl_TipLabel_1_PLSName, currentPanel.FrontArm.Node3P))
                            If currentPanel.FrontArm.ClearanceList(0).Clearance2P <> StringTable.GetText0() And currentPanel.FrontArm.ClearanceList(0).Insl_TipLabel_1T_PLSName <> StringTable.GetText0() Then
                                SectionFourLabels(CDbl(labelKey)) = SectionFourLabels(CDbl(labelKey)) & StringTable.GetText1() & currentPanel.FrontArm.ClearanceList(0).Insl_TipLabel_1T_PLSName
                            End If
                            Heights.Add(CDbl(labelKey))
                        ElseIf Not currentPanel.WithBackCrossArm OrElse Not currentPanel.BackArm.SameArm Then
                            SectionFourLabels.Add(CDbl(labelKey), currentPanel.FrontArm.Node3P)
                            If InStr(currentPanel.FrontArm.PanelType, StringTable.CachedText618()) <> 0 Then
                                SectionFourLabels(CDbl(labelKey)) = SectionFourLabels(CDbl(labelKey)) & StringTable.GetText1() & Split(currentPanel.FrontArm.Node3P, StringTable.GetText2())(0) & StringTable.GetText12()
                            End If
                            Heights.Add(CDbl(labelKey))
                        End If
                        For memberIndex = 0 To currentPanel.FrontArm.Members.Count - 1
                            classRow = FindRowIndex(currentPanel.FrontArm.Members(memberIndex).MClass)
                            symmetryFactor = If(currentPanel.FrontArm.Members(memberIndex).Symm = StringTable.GetText164(), 2, 1)
                            multiplier = If(currentPanel.FrontArm.Members(memberIndex).MultFactor = 3, 2, currentPanel.FrontArm.Members(memberIndex).MultFactor)
                            _platformDetailSheet.Cell(currentRow, 1).Value = itemNumber
                            itemNumber += 1
                            _platformDetailSheet.Cell(currentRow, 2).Value = currentPanel.FrontArm.PanelName
                            _platformDetailSheet.Cell(currentRow, 3).FormulaA1 = currentPanel.FrontArm.Members(memberIndex).GroupNameFormula
                            _platformDetailSheet.Cell(currentRow, 4).Value = MainSheet.Cell(classRow, 4).Value
                            _platformDetailSheet.Cell(currentRow, 5).Value = multiplier * symmetryFactor
                            _platformDetailSheet.Cell(currentRow, 6).Value = currentPanel.FrontArm.Members(memberIndex).Length3D
                            ' With a shared back arm, columns 3, 5 and 6 come from the BackArm
                            ' member at the same index with the count halved. BackArm.Members
                            ' needs at least as many entries as FrontArm.Members.
                            If currentPanel.WithBackCrossArm AndAlso currentPanel.BackArm.SameArm Then
                                multiplier = If(currentPanel.BackArm.Members(memberIndex).MultFactor = 3, 2, currentPanel.BackArm.Members(memberIndex).MultFactor)
                                _platformDetailSheet.Cell(currentRow, 3).FormulaA1 = currentPanel.BackArm.Members(memberIndex).GroupNameFormula
                                _platformDetailSheet.Cell(currentRow, 5).Value = multiplier * symmetryFactor / 2
                                _platformDetailSheet.Cell(currentRow, 6).Value = currentPanel.BackArm.Members(memberIndex).Length3D
                            End If
                            If ExportOptions.WithoutRed And currentPanel.FrontArm.Members(memberIndex).MClass = StringTable.GetText363() Then
                                _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText593()
                                _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText594()
                                _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText595()
                            Else
                                _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText594()
                                _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText595()
                                _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText597() & MainSheet.Name & StringTable.CachedText598() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText599() & MainSheet.Name & StringTable.CachedText600()
                            End If
                            _platformDetailSheet.Cell(currentRow, 10).FormulaA1 = String.Format(StringTable.CachedText601(), MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText602(), currentRow, currentRow, currentRow)
                            _platformDetailSheet.Cell(currentRow, 13).FormulaA1 = String.Format(StringTable.CachedText603(), currentRow)
                            _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText604(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText606(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText607(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                            groupCount += 1
                            currentRow += 1
                        Next
                        _platformDetailSheet.Cell(currentRow, 9).Value = StringTable.CachedText608()
                        _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText609(), currentRow - groupCount + 1, currentRow - 1)
                        _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText610(), currentRow - groupCount + 1, currentRow - 1)
                        _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText611(), currentRow - groupCount + 1, currentRow - 1)
                        _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText612(), currentRow - groupCount + 1, currentRow - 1)
                        totalK &= String.Format(StringTable.CachedText613(), currentRow)
                        totalN &= String.Format(StringTable.CachedText614(), currentRow)
                        totalO &= String.Format(StringTable.CachedText615(), currentRow)
                        totalP &= String.Format(StringTable.CachedText616(), currentRow)
                        currentRow += 1
                        groupCount = 1

                        ' front arm insulator panel
                        If currentPanel.FrontIP_Arm IsNot Nothing Then
                            ' A shared BackIP_Arm suppresses this note. Otherwise the last
                            ' PanelTypeDiffersTen match with z at least footerZ sets _footerText
                            ' to FrontIP_Arm.Node2P.
                            If (Not If(currentPanel.BackIP_Arm?.SameIP_Arm, False) And _slopes(slopeIndex - 1).panels(panelIndex - 1) Is TowerPanels.Where(AddressOf PredicateCache.Instance.PanelTypeDiffersTen).Last()) AndAlso footerZ <= currentPanel.FrontIP_Arm.BasicNodes(1).z Then
                                footerZ = currentPanel.FrontIP_Arm.BasicNodes(1).z
                                _footerText = currentPanel.FrontIP_Arm.Node2P
                            End If
                            For memberIndex = 0 To currentPanel.FrontIP_Arm.Members.Count - 1
                                classRow = FindRowIndex(currentPanel.FrontIP_Arm.Members(memberIndex).MClass)
                                symmetryFactor = If(currentPanel.FrontIP_Arm.Members(memberIndex).Symm = StringTable.GetText164(), 2, 1)
                                multiplier = If(currentPanel.FrontIP_Arm.Members(memberIndex).MultFactor = 3, 2, currentPanel.FrontIP_Arm.Members(memberIndex).MultFactor)
                                _platformDetailSheet.Cell(currentRow, 1).Value = itemNumber
                                itemNumber += 1
                                _platformDetailSheet.Cell(currentRow, 2).Value = currentPanel.FrontIP_Arm.PanelID
                                _platformDetailSheet.Cell(currentRow, 3).FormulaA1 = currentPanel.FrontIP_Arm.Members(memberIndex).GroupNameFormula
                                _platformDetailSheet.Cell(currentRow, 4).Value = MainSheet.Cell(classRow, 4).Value
                                _platformDetailSheet.Cell(currentRow, 5).Value = multiplier * symmetryFactor
                                _platformDetailSheet.Cell(currentRow, 6).Value = currentPanel.FrontIP_Arm.Members(memberIndex).Length3D
                                ' With a shared BackIP_Arm, columns 3, 5 and 6 are taken from the
                                ' BackIP_Arm member at the same index and the count is halved.
                                If currentPanel.BackIP_Arm IsNot Nothing AndAlso currentPanel.BackIP_Arm.SameIP_Arm Then
                                    multiplier = If(currentPanel.BackIP_Arm.Members(memberIndex).MultFactor = 3, 2, currentPanel.BackIP_Arm.Members(memberIndex).MultFactor)
                                    _platformDetailSheet.Cell(currentRow, 3).FormulaA1 = currentPanel.BackIP_Arm.Members(memberIndex).GroupNameFormula
                                    _platformDetailSheet.Cell(currentRow, 5).Value = multiplier * symmetryFactor / 2
                                    _platformDetailSheet.Cell(currentRow, 6).Value = currentPanel.BackIP_Arm.Members(memberIndex).Length3D
                                End If
                                If ExportOptions.WithoutRed And currentPanel.FrontIP_Arm.Members(memberIndex).MClass = StringTable.GetText363() Then
                                    _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText593()
                                    _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText594()
                                    _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & PrimarySheet.Name & StringTable.CachedText592() & PrimaryLastRow & StringTable.CachedText595()
                                Else
                                    _platformDetailSheet.Cell(currentRow, 7).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText594()
                                    _platformDetailSheet.Cell(currentRow, 8).FormulaA1 = StringTable.CachedText590() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText595()
                                    _platformDetailSheet.Cell(currentRow, 9).FormulaA1 = StringTable.CachedText597() & MainSheet.Name & StringTable.CachedText598() & currentRow & StringTable.CachedText591() & SecondarySheet.Name & StringTable.CachedText596() & SecondaryRow & StringTable.CachedText599() & MainSheet.Name & StringTable.CachedText600()
                                End If
                                _platformDetailSheet.Cell(currentRow, 10).FormulaA1 = String.Format(StringTable.CachedText601(), MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                                _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText602(), currentRow, currentRow, currentRow)
                                _platformDetailSheet.Cell(currentRow, 13).FormulaA1 = String.Format(StringTable.CachedText603(), currentRow)
                                _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText604(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                                _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText606(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                                _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText607(), currentRow, If(UnitSystem = UnitSystemEnum.Imperial, StringTable.CachedText605(), StringTable.GetText0()), currentRow, MaterialSheet.Name, MaterialRow, currentRow, currentRow, MaterialSheet.Name, MaterialRow)
                                groupCount += 1
                                currentRow += 1
                            Next
                            ' The FrontIP_Arm subtotal closes the last group a panel can produce,
                            ' after which the loops move to the next panel.
                            _platformDetailSheet.Cell(currentRow, 9).Value = StringTable.CachedText608()
                            _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = String.Format(StringTable.CachedText609(), currentRow - groupCount + 1, currentRow - 1)
                            _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = String.Format(StringTable.CachedText610(), currentRow - groupCount + 1, currentRow - 1)
                            _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = String.Format(StringTable.CachedText611(), currentRow - groupCount + 1, currentRow - 1)
                            _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = String.Format(StringTable.CachedText612(), currentRow - groupCount + 1, currentRow - 1)
                            totalK &= String.Format(StringTable.CachedText613(), currentRow)
                            totalN &= String.Format(StringTable.CachedText614(), currentRow)
                            totalO &= String.Format(StringTable.CachedText615(), currentRow)
                            totalP &= String.Format(StringTable.CachedText616(), currentRow)
                            currentRow += 1
                            groupCount = 1
                        End If
                    End If

                Next
            Next

            ' _sheetWidth receives the row just after the last subtotal row, or 2 when no data
            ' rows were written, before the blank row is added.
            _sheetWidth = currentRow

            ' Drops the final character of each running total, which removes whatever the last
            ' appended fragment ends with. With no groups, this trims the starting StringTable
            ' text instead.
            totalK = Left(totalK, Len(totalK) - 1)
            totalN = Left(totalN, Len(totalN) - 1)
            totalO = Left(totalO, Len(totalO) - 1)
            totalP = Left(totalP, Len(totalP) - 1)

            ' Skips one row so the grand total sits below a blank row. With the last subtotal at
            ' row 20, currentRow is 21 after the loops and the totals go in row 22.
            currentRow += 1
            ' On the grand total row, column 9 gets the caption, and columns 11, 14, 15 and 16 get
            ' the trimmed running totals as formulas, which refer to every subtotal row by number.
            _platformDetailSheet.Cell(currentRow, 9).Value = StringTable.CachedText619()
            _platformDetailSheet.Cell(currentRow, 11).FormulaA1 = totalK
            _platformDetailSheet.Cell(currentRow, 14).FormulaA1 = totalN
            _platformDetailSheet.Cell(currentRow, 15).FormulaA1 = totalO
            _platformDetailSheet.Cell(currentRow, 16).FormulaA1 = totalP
            ' The column 17 formula refers to cells of this same row, passing currentRow twice. It
            ' lies in the hidden columns and is the only cell written in column 17.
            _platformDetailSheet.Cell(currentRow, 17).FormulaA1 = String.Format(StringTable.CachedText620(), currentRow, currentRow)

        End Sub

    End Class

End Namespace
