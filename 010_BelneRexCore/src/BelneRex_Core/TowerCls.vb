Option Explicit On

Imports AlreTor
Imports ClosedXML
Imports ClosedXML.Excel
Imports System.Math
Imports Serilog
Imports DecimalPoints
Imports Resources

Namespace BelneRex_Core
Partial Public Class Tower

#Region "for writing PLS"
    ''' <summary>
    ''' Fills NodeCoordSheet with one row per named node: column 1 holds the name, 2 the symmetry, 3
    ''' to 5 the coordinates, and 6 to 11 flag values. Body slopes 0 to SlopeCount - 1 are named
    ''' first using local counters, then the top of the last body slope, then every later slope. A
    ''' later slope reuses names from a matching entry of ExportOptions.UniquePatterns or takes new
    ''' ones from the ExportOptions counters. Each name is also stored on the panel dictionaries and
    ''' nodes.
    ''' </summary>
    Private Sub WritePlsRows()
        ' The cursor holds the 1-based row that every buffered write below uses, and every block
        ' moves it forward only after it finishes a row. It is also handed to AdvanceRowIndex as
        ' the second-to-last timed step at the end, so its RowIndex there is the row after the
        ' last one this method moved past. It is built with Nothing, and this tower is set as its
        ' Owner on the next line before any row is written.
        Dim cursor As New RowCursor(Nothing)
        cursor.Owner = Me

        ' Logs one Information entry through a logger built from GetText68, before the sheet is
        ' cleared or any buffer exists. The log therefore shows that the write began even when a
        ' later step throws part way through.
        LoggerHelper.CreateLogger(StringTable.GetText68()).Information(StringTable.GetText271())

        ' The whole sheet is cleared first, so a shorter export leaves no rows from an earlier,
        ' longer one.
        Dim worksheet As IXLRangeBase = CType(NodeCoordSheet, IXLRangeBase)

        'erase previous data of the worksheet 
        worksheet.Cells().Clear(XLClearOptions.All)

        ' Times the whole write; LogTimedSummary logs it before the flush.
        Dim st As Stopwatch = Stopwatch.StartNew

        ' All cell writes below go to this buffer, 11 columns wide and starting at row 1, column
        ' 1. They are handed to the sheet by Flush near the end, after which the buffer is
        ' released.
        _contextMapA = New SheetBuffer(NodeCoordSheet, 1, 1, 11, False)
        ' Row indexes are 1-based. Row 1 is the first node row; there is no header.
        cursor.RowIndex = 1

        ' Holds the names already written as rows in the later-slope pass; a name found here gets
        ' no second row. It is seeded with GetText272 on the first slope, so that name never gets
        ' a row of its own there. Names from the body-slope pass are not added.
        Dim PLSdictRow As New List(Of String)
        ' Each naming family has its own counter. indexCrossGirder2 starts at 2, so the first
        ' GetText168 panel numbers its nodes 2, 3, 4 and 5.
        Dim indexCrossGirder As Integer = 1, indexCrossGirder2 As Integer = 2
        ' Each arm family, and the IP arms that hang off it, keeps its own counter across all body
        ' slopes and all panels. The counters are local, so they restart at 1 on every call,
        ' unlike the ExportOptions counters used in the second pass. Left and right numbers are
        ' independent: a right arm that is the same as its left arm never touches indexRCracross,
        ' so the first right arm written on its own is numbered 1 however many shared arms came
        ' before it.
        Dim indexCracross As Integer = 1, indexLcraip As Integer = 1
        ' indexRcraip advances only when a right IP arm gets a row of its own. That happens in the
        ' shared-arm branch when the left IP arm is not marked SameIP_Arm, and in the separate-arm
        ' branch. A right IP arm that merges with the left one reuses indexLcraip - 1 and leaves
        ' this counter alone, so both paths draw on one right-IP sequence.
        Dim indexRCracross As Integer = 1, indexRcraip As Integer = 1
        ' The back and front counters mirror the left and right ones. indexBCracross and
        ' indexBCraip advance for every back arm and back IP arm. indexFCracross advances only for
        ' a front arm that differs from its back arm, and indexFCraip only for a front IP arm that
        ' gets its own row, in either front branch.
        Dim indexBCracross As Integer = 1, indexBCraip As Integer = 1, indexFCracross As Integer = 1, indexFCraip As Integer = 1

        ' Exist, ExtnFlag, Extnprimpointflag and auxNodeAdded carry over from one panel and slope
        ' to the next within the later-slope pass; they are not reset per slope.
        Dim Exist As Boolean, ExtnFlag As Boolean, Extnprimpointflag As Boolean, auxNodeAdded As Boolean

        ' Extn is set after the first pass to the index of the panel in the last body slope whose
        ' node 1 takes the top name. It is the second-to-last panel when the last panel is
        ' GetText246, otherwise the last panel. It is counted from nPanels rather than
        ' panels.Count.
        Dim Extn As Integer
        ' s is declared outside both loops because its value after the first For ends (SlopeCount)
        ' is stepped back to find the last body slope. The second loop then reuses the same
        ' variable from SlopeCount upward.
        Dim s As Integer

        'write data 
        Dim Assign As Integer
        ' First pass: body slopes only. SlopeCount must be at least 1, because the step after this
        ' loop reads _slopes(SlopeCount - 1).
        For s = 0 To SlopeCount - 1

            ' The seed is added once, before any other name enters the list. Every Contains test
            ' in the second pass therefore sees it from that pass's first panel on. With
            ' SlopeCount below 1 the loop does not run at all, and the read of _slopes(s) after
            ' the loop is the first thing to fail.
            If s = 0 Then
                PLSdictRow.Add(StringTable.GetText272())
            End If

            ' Each body slope's bottom node is numbered from 1: s = 0 gives GetText2 & 1 and s = 2
            ' gives GetText2 & 3. The top of the last body slope later continues with s + 2.
            _slopes(s).panels(0).dict(StringTable.GetText253()) = StringTable.GetText2() & s + 1

            ' The node's PLSName repeats the dictionary entry set just above, and column 1 below
            ' is written from that same entry. Dictionary, node and sheet therefore agree for this
            ' bottom node. Later code that looks up names by dictionary key, such as the Extn
            ' step, finds what the sheet shows.
            _slopes(s).panels(0).BasicNodes(0).PLSName = StringTable.GetText2() & s + 1
            ' The full name is the PLSName with GetText2 appended. In this method that suffix
            ' marks every node written under its own name. The other endings are GetText12 for a
            ' right arm that shares the left arm's names, GetText13 for a front arm that shares
            ' the back arm's names, and GetText3 for a face-point bottom node named when the next
            ' slope has the same name.
            _slopes(s).panels(0).BasicNodes(0).FullPLSName = StringTable.GetText2() & s + 1 & StringTable.GetText2()
            ' SetFullPLSName receives the node only after both PLSName and FullPLSName are set on
            ' it.
            _slopes(s).panels(0).SetFullPLSName(_slopes(s).panels(0).BasicNodes(0), Nothing, Nothing)

            ' A GetText246 first panel and the panel above it share one bottom name, so only one
            ' row is written for the pair.
            If _slopes(s).panels(0).PanelType = StringTable.GetText246() AndAlso _slopes(s).panels.Count > 1 Then
                ' Panel 1 takes panel 0's bottom name instead of a new one, so both panels point
                ' at one node and no number is used up. Example: in body slope 2, panel 0 is named
                ' GetText2 & 3, and panel 1's bottom becomes GetText2 & 3 too. The Count > 1 test
                ' ensures panel 1 exists before it is indexed.
                _slopes(s).panels(1).dict(StringTable.GetText253()) = _slopes(s).panels(0).dict(StringTable.GetText253())
                _slopes(s).panels(1).BasicNodes(0).PLSName = _slopes(s).panels(1).dict(StringTable.GetText253())
                _slopes(s).panels(1).BasicNodes(0).FullPLSName = _slopes(s).panels(1).dict(StringTable.GetText253()) & StringTable.GetText2()

                ' Both extra arguments are Nothing, as for every node named on its own. Only the
                ' shared cross-arm renames of nodes 2 to 4 pass a partner arm, RightArm second or
                ' FrontArm third. The shared IP-arm renames still pass Nothing for both.
                _slopes(s).panels(1).SetFullPLSName(_slopes(s).panels(1).BasicNodes(0), Nothing, Nothing)

            End If

            ' Column 1 takes panel 0's dictionary entry, so only panel 0's row is written for the
            ' bottom node. Panel 1, when it shares the name through the GetText246 branch, gets no
            ' row of its own. Later blocks write rows only for the nodes they name.
            _contextMapA.GetCell(cursor.RowIndex, 1).Value = _slopes(s).panels(0).dict(StringTable.GetText253())

            ' Symmetry is copied from the node as it stands. This pass never changes the symmetry
            ' of a panel's node 0. The same-arm and same-IP branches change symmetry only on arm
            ' and IP nodes.
            _contextMapA.GetCell(cursor.RowIndex, 2).Value = _slopes(s).panels(0).BasicNodes(0).Symmetry

            ' Column 3 holds the negated y and column 4 the x. A node at x = 2.5, y = 1.2, z = 30
            ' is written as -1.2, 2.5, 30. Every row below follows this layout.
            _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(_slopes(s).panels(0).BasicNodes(0).y)
            _contextMapA.GetCell(cursor.RowIndex, 4).Value = _slopes(s).panels(0).BasicNodes(0).x

            ' z goes to column 5 unchanged. Columns 3 to 5 of every row in both passes are filled
            ' the same way, from the node whose name is in column 1. The one exception is the Extn
            ' row, whose name is later replaced while its coordinates stay.
            _contextMapA.GetCell(cursor.RowIndex, 5).Value = _slopes(s).panels(0).BasicNodes(0).z

            ' Columns 6 to 8 are first set to GetText33 on every bottom-node row. The
            ' fixed-support test just below may overwrite them before the cursor moves. Writing
            ' the defaults first means a row that fails the test still has all 11 columns filled.
            _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
            _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
            _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()

            ' Only when there are no slopes after the body slopes does the first body slope's
            ' bottom row get GetText273 in columns 6 to 8 and go to GetFixedSupportNodes;
            ' otherwise the last slope's rows get it in the second pass. The arguments are read
            ' back from columns 1 and 2, so those must be written first.
            If s = 0 And _slopes.Count = SlopeCount Then
                ' In the first pass this is the only place GetText273 can appear. When later
                ' slopes exist, the first body slope's bottom stays GetText33, and the supports
                ' are taken from the last later slope instead.
                _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText273()
                _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText273()
                _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText273()

                ' GetFixedSupportNodes gets the row's name and symmetry as strings through CStr.
                ' It therefore sees exactly what the sheet will hold in columns 1 and 2 after
                ' Flush, not the node's fields directly.
                PLSData.GetFixedSupportNodes(CStr(_contextMapA.GetCell(cursor.RowIndex, 1).Value),
                                             CStr(_contextMapA.GetCell(cursor.RowIndex, 2).Value))
            End If

            ' Columns 9 to 11 are GetText33 on every row this method writes, in both passes. No
            ' branch puts anything else there, so a row showing another value in those columns was
            ' not completed by this method.
            _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
            _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
            _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()

            ' The cursor moves only after all 11 columns of a row are set. The blocks that rewrite
            ' an earlier row do so through cursor - 1 or a counted offset from the cursor. Because
            ' of that, inserting or dropping a row between a write and its later rewrite changes
            ' which row gets rewritten.
            cursor.RowIndex += 1

            ' Within one panel, rows come in a fixed order: the panel-type node or nodes, the left
            ' IP, the right IP, then left-arm, right-arm, back-arm and front-arm nodes with their
            ' IP arms. The left-IP, left-arm and back-arm rows may be rewritten in place by the
            ' blocks that follow them in the same panel. They are never rewritten by a later
            ' panel.
            For p = 0 To _slopes(s).panels.Count - 1

                ' pan stands for the current panel through every block of this iteration, and it
                ' is cleared at the end of the iteration. Blocks that name nodes on another panel,
                ' such as the GetText165 branch naming the slope's last panel, still go through
                ' _slopes(s) directly.
                Dim pan As Panel = _slopes(s).panels(p)

                ' PanelType is matched exactly here but by substring in the branches below (InStr,
                ' where non-zero means found). When a type contains several of the tested
                ' substrings, the first branch listed wins.
                If pan.PanelType = StringTable.GetText162() Or pan.PanelType = StringTable.GetText163() Then

                    'update bodyslope in first panel (Nodes in other panels will be updated while writing basenodes)
                    If pan.IsBodySlopeAdded Then

                        ' When BodySlopeNode equals GetText0, nothing is named. BodySlopeNodeCount
                        ' does not move either, because its increment sits inside this test and
                        ' inside the redundancy test below. A panel whose body-slope node is
                        ' redundant therefore uses no number.
                        If pan.BodySlopeNode <> StringTable.GetText0() Then

                            ' FindNode is called with the same arguments here and on the next
                            ' line: the BodySlopeNode name, kind 0 and False. The block runs only
                            ' when IsRedundantNode reports that node as not redundant among the
                            ' panel's BasicNodes.
                            If Not IsRedundantNode(pan.BasicNodes, pan.FindNode(pan.BodySlopeNode, CType(0, Pat_Enums.NodeNameEnum), False)) Then
                                Dim bsnode As Pat_Node = pan.FindNode(pan.BodySlopeNode, CType(0, Pat_Enums.NodeNameEnum), False)
                                ' The dictionary key is the node name up to the first GetText2; a
                                ' name without that separator is used whole.
                                Dim key As String = Split(bsnode.Name, StringTable.GetText2())(0)
                                ' The body-slope node and its face node take the same
                                ' BodySlopeNodeCount value with different prefixes. The counter
                                ' advances once per pair, even when the face node is skipped as
                                ' redundant.
                                pan.dict(key) = StringTable.GetText274() & ExportOptions.BodySlopeNodeCount
                                bsnode.PLSName = pan.dict(key)
                                bsnode.FullPLSName = pan.dict(key) & StringTable.GetText2()

                                pan.SetFullPLSName(bsnode, Nothing, Nothing)

                                'write in template
                                _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.dict(key)
                                _contextMapA.GetCell(cursor.RowIndex, 2).Value = bsnode.Symmetry
                                _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(bsnode.y)
                                _contextMapA.GetCell(cursor.RowIndex, 4).Value = bsnode.x
                                _contextMapA.GetCell(cursor.RowIndex, 5).Value = bsnode.z
                                _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()

                                ' The body-slope row is complete here. If the face node is
                                ' written, its row follows directly, so the pair always sits on
                                ' adjacent rows.
                                cursor.RowIndex += 1

                                ' The face node is found through the body-slope node's FacePoint.
                                ' It is reached only when the body-slope node was written, so a
                                ' redundant body-slope node skips its face node as well. The face
                                ' node has its own redundancy test below.
                                Dim facenode As Pat_Node = pan.FindNode(bsnode.FacePoint, CType(0, Pat_Enums.NodeNameEnum), False)

                                If Not IsRedundantNode(pan.BasicNodes, facenode) Then
                                    ' The face node's key is cut from its own name in the same way
                                    ' as the body-slope key. Each node therefore gets its own
                                    ' dictionary entry, and a face node whose name shares the
                                    ' prefix would overwrite the body-slope entry.
                                    Dim key2 As String = Split(facenode.Name, StringTable.GetText2())(0)
                                    ' Example: with BodySlopeNodeCount at 4 on entry, the
                                    ' body-slope node becomes GetText274 & 4 and the face node
                                    ' GetText275 & 4. The counter then moves to 5, ready for the
                                    ' next body-slope pair in this or the second pass.
                                    pan.dict(key2) = StringTable.GetText275() & ExportOptions.BodySlopeNodeCount
                                    facenode.PLSName = pan.dict(key2)
                                    facenode.FullPLSName = pan.dict(key2) & StringTable.GetText2()

                                    pan.SetFullPLSName(facenode, Nothing, Nothing)

                                    'write in template
                                    _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.dict(key2)
                                    _contextMapA.GetCell(cursor.RowIndex, 2).Value = facenode.Symmetry
                                    _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(facenode.y)
                                    _contextMapA.GetCell(cursor.RowIndex, 4).Value = facenode.x
                                    _contextMapA.GetCell(cursor.RowIndex, 5).Value = facenode.z
                                    _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                                    _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                                    _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                                    _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                                    _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                                    _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()

                                    cursor.RowIndex += 1

                                End If
                                ' The ExportOptions counters are read and advanced but never reset
                                ' in this method, so numbering continues from whatever values they
                                ' hold on entry.
                                ExportOptions.BodySlopeNodeCount += 1

                            End If
                        End If

                    End If

                ElseIf InStr(pan.PanelType, StringTable.GetText166()) Then

                    ' Node 2 of each GetText166 panel gets GetText277 followed by
                    ' indexCrossGirder. The first such panel in the body slopes gets 1, the next
                    ' 2, and so on. The counter is not reset per slope, and the row is always
                    ' written, with no duplicate test.
                    pan.dict(StringTable.GetText276()) = StringTable.GetText277() & indexCrossGirder
                    pan.BasicNodes(2).PLSName = pan.dict(StringTable.GetText276())
                    pan.BasicNodes(2).FullPLSName = pan.dict(StringTable.GetText276()) & StringTable.GetText2()
                    pan.SetFullPLSName(pan.BasicNodes(2), Nothing, Nothing)

                    'write in template
                    _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.dict(StringTable.GetText276())
                    _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.BasicNodes(2).Symmetry
                    _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.BasicNodes(2).y)
                    _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.BasicNodes(2).x
                    _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.BasicNodes(2).z
                    _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()

                    cursor.RowIndex += 1

                    ' Advances once per GetText166 panel, after its single row, so numbering
                    ' follows the order in which slopes and panels are visited.
                    indexCrossGirder += 1

                ElseIf InStr(pan.PanelType, StringTable.GetText167()) Then

                    ' Sets only the name. No row is written and indexCrossGirder2 does not
                    ' advance, so the next GetText168 panel gives its node 2 this same number.
                    pan.dict(StringTable.GetText276()) = StringTable.GetText278() & indexCrossGirder2

                ElseIf InStr(pan.PanelType, StringTable.GetText168()) Then

                    ' Nodes 2 to 5 take consecutive numbers. Starting at 2 they get 2, 3, 4 and 5,
                    ' and the counter ends at 6.
                    pan.dict(StringTable.GetText276()) = StringTable.GetText278() & indexCrossGirder2
                    ' Node 2 of the GetText168 panel gets the name just stored under key
                    ' GetText276. Nodes 3, 4 and 5 below follow under keys GetText279, GetText280
                    ' and GetText281, each using the next counter value.
                    pan.BasicNodes(2).PLSName = pan.dict(StringTable.GetText276())
                    pan.BasicNodes(2).FullPLSName = pan.dict(StringTable.GetText276()) & StringTable.GetText2()

                    pan.SetFullPLSName(pan.BasicNodes(2), Nothing, Nothing)

                    'write in template
                    _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.dict(StringTable.GetText276())
                    _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.BasicNodes(2).Symmetry
                    _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.BasicNodes(2).y)
                    _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.BasicNodes(2).x
                    _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.BasicNodes(2).z
                    _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()

                    cursor.RowIndex += 1

                    indexCrossGirder2 += 1

                    ' Node 3's name is stored under key GetText279. This is the entry the left-IP
                    ' and right-IP blocks of this panel copy into their own dictionaries under
                    ' GetText276.
                    pan.dict(StringTable.GetText279()) = StringTable.GetText278() & indexCrossGirder2

                    pan.BasicNodes(3).PLSName = pan.dict(StringTable.GetText279())
                    pan.BasicNodes(3).FullPLSName = pan.dict(StringTable.GetText279()) & StringTable.GetText2()
                    pan.SetFullPLSName(pan.BasicNodes(3), Nothing, Nothing)

                    'write in template
                    _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.dict(StringTable.GetText279())
                    _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.BasicNodes(3).Symmetry
                    _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.BasicNodes(3).y)
                    _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.BasicNodes(3).x
                    _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.BasicNodes(3).z
                    _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()

                    cursor.RowIndex += 1
                    indexCrossGirder2 += 1

                    pan.dict(StringTable.GetText280()) = StringTable.GetText278() & indexCrossGirder2

                    pan.BasicNodes(4).PLSName = pan.dict(StringTable.GetText280())
                    pan.BasicNodes(4).FullPLSName = pan.dict(StringTable.GetText280()) & StringTable.GetText2()
                    pan.SetFullPLSName(pan.BasicNodes(4), Nothing, Nothing)

                    'write in template
                    _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.dict(StringTable.GetText280())
                    _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.BasicNodes(4).Symmetry
                    _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.BasicNodes(4).y)
                    _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.BasicNodes(4).x
                    _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.BasicNodes(4).z
                    _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()

                    cursor.RowIndex += 1
                    indexCrossGirder2 += 1

                    pan.dict(StringTable.GetText281()) = StringTable.GetText278() & indexCrossGirder2

                    pan.BasicNodes(5).PLSName = pan.dict(StringTable.GetText281())
                    pan.BasicNodes(5).FullPLSName = pan.dict(StringTable.GetText281()) & StringTable.GetText2()
                    pan.SetFullPLSName(pan.BasicNodes(5), Nothing, Nothing)

                    'write in template
                    _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.dict(StringTable.GetText281())
                    _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.BasicNodes(5).Symmetry
                    _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.BasicNodes(5).y)
                    _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.BasicNodes(5).x
                    _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.BasicNodes(5).z
                    _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()

                    cursor.RowIndex += 1
                    ' After a GetText168 panel the counter has moved four places. A GetText167
                    ' panel that follows therefore names itself with the number after node 5's,
                    ' and a second GetText168 panel starts its node 2 from that same number.
                    indexCrossGirder2 += 1

                ElseIf InStr(pan.PanelType, StringTable.GetText165()) Then

                    ' Assign is 2 when the type contains GetText282, else 3, and the dictionary
                    ' key is Assign + 1 as text ("3" or "4"). The node named is in the slope's
                    ' last panel, not in pan.
                    Assign = If(InStr(pan.PanelType, StringTable.GetText282()) <> 0, 2, 3)

                    ' No counter is appended, so every such panel gets the same name.
                    pan.dict(CStr(Assign + 1)) = StringTable.GetText283()
                    ' The name goes onto node Assign of the slope's last panel, while the key is
                    ' stored in pan's dictionary. The last panel must have at least Assign + 1
                    ' BasicNodes, which is 3 or 4. The row's coordinates and symmetry come from
                    ' that last-panel node too.
                    _slopes(s).panels.Last.BasicNodes(Assign).PLSName = pan.dict(CStr(Assign + 1))
                    _slopes(s).panels.Last.BasicNodes(Assign).FullPLSName = pan.dict(CStr(Assign + 1)) & StringTable.GetText2()

                    _slopes(s).panels.Last.SetFullPLSName(_slopes(s).panels.Last.BasicNodes(Assign), Nothing, Nothing)

                    'write in template
                    _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.dict(CStr(Assign + 1))
                    _contextMapA.GetCell(cursor.RowIndex, 2).Value = _slopes(s).panels.Last.BasicNodes(Assign).Symmetry
                    _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(_slopes(s).panels.Last.BasicNodes(Assign).y)
                    _contextMapA.GetCell(cursor.RowIndex, 4).Value = _slopes(s).panels.Last.BasicNodes(Assign).x
                    _contextMapA.GetCell(cursor.RowIndex, 5).Value = _slopes(s).panels.Last.BasicNodes(Assign).z
                    _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()

                    cursor.RowIndex += 1

                End If

                ' A panel with a LeftIP always gets one row for it here, before the right-IP test
                ' runs. That row may be renamed in place just below when the right IP matches.
                If pan.LeftIP IsNot Nothing Then

                    ' Reads pan.dict key GetText279; in this pass only the GetText168 branch
                    ' writes that key.
                    pan.LIPDict(StringTable.GetText276()) = pan.dict(StringTable.GetText279())
                    ' The left IP always takes the fixed name GetText285 first. No counter is
                    ' involved, so every left IP in the body slopes carries that same name unless
                    ' the merge below renames it.
                    pan.LIPDict(StringTable.GetText284()) = StringTable.GetText285()

                    ' Node2P must carry the same text as BasicNodes(1).FullPLSName; keep the two
                    ' in step whenever the name changes.
                    pan.LeftIP.BasicNodes(1).PLSName = pan.LIPDict(StringTable.GetText284())
                    pan.LeftIP.BasicNodes(1).FullPLSName = pan.LIPDict(StringTable.GetText284()) & StringTable.GetText2()

                    'ugly hack
                    pan.LeftIP.Node2P = pan.LIPDict(StringTable.GetText284()) & StringTable.GetText2()

                    pan.LeftIP.SetFullPLSName(pan.LeftIP.BasicNodes(1), Nothing, Nothing)

                    'write in template
                    _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.LIPDict(StringTable.GetText284())
                    ' Coordinates and symmetry come from the left IP's own node 1, not from any of
                    ' pan's nodes, so the row shows where the IP itself sits.
                    _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.LeftIP.BasicNodes(1).Symmetry
                    _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.LeftIP.BasicNodes(1).y)
                    _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.LeftIP.BasicNodes(1).x
                    _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.LeftIP.BasicNodes(1).z
                    _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()

                    cursor.RowIndex += 1

                End If

                If pan.RightIP IsNot Nothing Then

                    ' assigning right ip values to left ip node
                    If pan.PanelType <> StringTable.GetText203() AndAlso pan.LeftIP IsNot Nothing AndAlso
                       (pan.LeftIP.PanelPattern = pan.RightIP.PanelPattern And
                       pan.LeftIP.P4Height = pan.RightIP.P4Height And pan.LeftIP.P4Length = pan.RightIP.P4Length And
                       pan.LeftIP.BaseWidthX = pan.RightIP.BaseWidthX And pan.LeftIP.TopWidthX = pan.RightIP.TopWidthX) Then

                        ' Matching left and right IPs collapse into one node. The row written by
                        ' the LeftIP block just above is renamed in place and given symmetry
                        ' GetText35, and no right IP row is added. The test uses exact equality on
                        ' pattern, P4 sizes and widths, and never applies to GetText203 panels.
                        pan.LeftIP.SameIP = True

                        ' The merged node takes GetText286 in place of GetText285. In this branch
                        ' the right IP's own nodes and RIPDict are not changed, and SetFullPLSName
                        ' is not called on the right IP.
                        pan.LIPDict(StringTable.GetText284()) = StringTable.GetText286()

                        pan.LeftIP.BasicNodes(1).PLSName = pan.LIPDict(StringTable.GetText284())
                        pan.LeftIP.BasicNodes(1).FullPLSName = pan.LIPDict(StringTable.GetText284()) & StringTable.GetText2()

                        'ugly hack
                        pan.LeftIP.Node2P = pan.LIPDict(StringTable.GetText284()) & StringTable.GetText2()

                        pan.LeftIP.SetFullPLSName(pan.LeftIP.BasicNodes(1), Nothing, Nothing)

                        ' cursor - 1 is the left-IP row because the merge test requires LeftIP
                        ' IsNot Nothing. The LeftIP block above has therefore just written that
                        ' row, and nothing since has moved the cursor. Only columns 1 and 2
                        ' change; coordinates stay those of the left IP's node 1.
                        _contextMapA.GetCell(cursor.RowIndex - 1, 1).Value = pan.LIPDict(StringTable.GetText284())
                        _contextMapA.GetCell(cursor.RowIndex - 1, 2).Value = StringTable.GetText35()
                        ' The node's symmetry changes after SetFullPLSName has already run on the
                        ' line above. Cell and node agree only because both are set to GetText35
                        ' directly.
                        pan.LeftIP.BasicNodes(1).Symmetry = StringTable.GetText35()

                    Else
                        ' Otherwise the right IP gets its own row, with the fixed name GetText287.
                        pan.RIPDict(StringTable.GetText276()) = pan.dict(StringTable.GetText279())
                        ' Like the left IP, every right IP that is not merged gets the same fixed
                        ' name, GetText287, and no counter.
                        pan.RIPDict(StringTable.GetText284()) = StringTable.GetText287()

                        pan.RightIP.BasicNodes(1).PLSName = pan.RIPDict(StringTable.GetText284())
                        pan.RightIP.BasicNodes(1).FullPLSName = pan.RIPDict(StringTable.GetText284()) & StringTable.GetText2()

                        'ugly hack
                        pan.RightIP.Node2P = pan.RIPDict(StringTable.GetText284()) & StringTable.GetText2()

                        pan.RightIP.SetFullPLSName(pan.RightIP.BasicNodes(1), Nothing, Nothing)

                        _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.RIPDict(StringTable.GetText284())
                        _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.RightIP.BasicNodes(1).Symmetry
                        _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.RightIP.BasicNodes(1).y)
                        _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.RightIP.BasicNodes(1).x
                        _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.RightIP.BasicNodes(1).z
                        _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()

                        cursor.RowIndex += 1
                    End If
                End If

                ' Left arm rows are written in a fixed order: node 2, then nodes 3 and 4 when the
                ' arm is double-sloped, then the IP-arm node. The same-arm branch for the right
                ' arm finds these rows by counting back from the cursor, so this order must not
                ' change.
                If pan.WithLeftCrossArm Then

                    ' Left-arm node 2 gets GetText288 followed by the arm number. Nodes 3 and 4,
                    ' when present, take GetText289 and GetText290 with the same number, so one
                    ' number labels the whole arm. Example: the second left arm in the body slopes
                    ' gives GetText288 & 2, GetText289 & 2 and GetText290 & 2.
                    pan.LArmdict(StringTable.GetText276()) = StringTable.GetText288() & indexCracross

                    pan.LeftArm.BasicNodes(2).PLSName = pan.LArmdict(StringTable.GetText276())
                    pan.LeftArm.BasicNodes(2).FullPLSName = pan.LArmdict(StringTable.GetText276()) & StringTable.GetText2()

                    'ugly hack
                    pan.LeftArm.Node3P = pan.LArmdict(StringTable.GetText276()) & StringTable.GetText2()

                    pan.LeftArm.SetFullPLSName(pan.LeftArm.BasicNodes(2), Nothing, Nothing)

                    'write in template
                    _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.LArmdict(StringTable.GetText276())
                    _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.LeftArm.BasicNodes(2).Symmetry
                    _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.LeftArm.BasicNodes(2).y)
                    _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.LeftArm.BasicNodes(2).x
                    _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.LeftArm.BasicNodes(2).z
                    _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                    cursor.RowIndex += 1

                    ' Only a double-sloped left arm has rows for nodes 3 and 4. That is why the
                    ' same-arm branch below adds density = 2 when counting back to node 2's row.
                    If pan.LeftArm.WithDoubleSlope Then

                        pan.LArmdict(StringTable.GetText279()) = StringTable.GetText289() & indexCracross

                        pan.LeftArm.BasicNodes(3).PLSName = pan.LArmdict(StringTable.GetText279())
                        pan.LeftArm.BasicNodes(3).FullPLSName = pan.LArmdict(StringTable.GetText279()) & StringTable.GetText2()
                        pan.LeftArm.SetFullPLSName(pan.LeftArm.BasicNodes(3), Nothing, Nothing)

                        'write in template
                        _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.LArmdict(StringTable.GetText279())
                        _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.LeftArm.BasicNodes(3).Symmetry
                        _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.LeftArm.BasicNodes(3).y)
                        _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.LeftArm.BasicNodes(3).x
                        _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.LeftArm.BasicNodes(3).z
                        _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()

                        cursor.RowIndex += 1

                        pan.LArmdict(StringTable.GetText280()) = StringTable.GetText290() & indexCracross

                        pan.LeftArm.BasicNodes(4).PLSName = pan.LArmdict(StringTable.GetText280())
                        pan.LeftArm.BasicNodes(4).FullPLSName = pan.LArmdict(StringTable.GetText280()) & StringTable.GetText2()
                        pan.LeftArm.SetFullPLSName(pan.LeftArm.BasicNodes(4), Nothing, Nothing)

                        'write in template
                        _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.LArmdict(StringTable.GetText280())
                        _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.LeftArm.BasicNodes(4).Symmetry
                        _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.LeftArm.BasicNodes(4).y)
                        _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.LeftArm.BasicNodes(4).x
                        _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.LeftArm.BasicNodes(4).z
                        _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()

                        cursor.RowIndex += 1
                    End If

                    ' The counter advances before the right-arm branch runs, so that branch uses
                    ' indexCracross - 1 to refer to this arm.
                    indexCracross += 1

                    ' The IP-arm row is the last of the left arm's rows, written after
                    ' indexCracross has advanced. It is numbered from its own counter,
                    ' indexLcraip.
                    If pan.LeftIP_Arm IsNot Nothing Then

                        ' Example: the first left arm with an IP arm gets GetText291 & 1, and
                        ' indexLcraip moves to 2. A matching right IP arm later in this panel
                        ' reuses that 1 through indexLcraip - 1.
                        pan.LCAIPDict(StringTable.GetText284()) = StringTable.GetText291() & indexLcraip

                        pan.LeftIP_Arm.BasicNodes(1).PLSName = pan.LCAIPDict(StringTable.GetText284())
                        pan.LeftIP_Arm.BasicNodes(1).FullPLSName = pan.LCAIPDict(StringTable.GetText284()) & StringTable.GetText2()

                        'ugly hack
                        pan.LeftIP_Arm.Node2P = pan.LCAIPDict(StringTable.GetText284()) & StringTable.GetText2()

                        pan.LeftIP_Arm.SetFullPLSName(pan.LeftIP_Arm.BasicNodes(1), Nothing, Nothing)

                        'write in template
                        _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.LCAIPDict(StringTable.GetText284())
                        _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.LeftIP_Arm.BasicNodes(1).Symmetry
                        _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.LeftIP_Arm.BasicNodes(1).y)
                        _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.LeftIP_Arm.BasicNodes(1).x
                        _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.LeftIP_Arm.BasicNodes(1).z
                        _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()

                        cursor.RowIndex += 1
                        indexLcraip += 1

                    End If

                End If

                ' The right arm is handled after all of the left arm's rows are in the buffer. The
                ' same-arm branch can therefore rewrite them by offset, but it never writes a row
                ' of its own for the right arm's nodes 2 to 4.
                If pan.WithRightCrossArm Then
                    'Check RightCA is same as LeftCA
                    If pan.WithLeftCrossArm AndAlso pan.LeftArm.SameArm Then

                        ' density and IPLoc count the rows written after the left arm's node-2
                        ' row, so earlier rows can be found by counting back from the cursor.
                        ' Example: with a double slope and an IP arm, a cursor of 20 puts node 2
                        ' at row 16, node 3 at 17, node 4 at 18 and the IP arm at 19.
                        Dim density As Integer = 0
                        If pan.LeftArm.WithDoubleSlope Then density = 2

                        Dim IPLoc As Integer = If(pan.LeftIP_Arm IsNot Nothing, 1, 0)

                        ' A right arm that is the same as the left adds no rows. The left arm's
                        ' existing rows are renamed and their symmetry changed, and the right
                        ' arm's nodes take the same PLSName with GetText12 ending the full name
                        ' instead of GetText2. The coordinates in those rows stay the left arm's.
                        pan.LArmdict(StringTable.GetText276()) = StringTable.GetText292() & indexCracross - 1 'Left CrossArm Name
                        ' The shared name uses GetText292 in place of GetText288, with the left
                        ' arm's number. Example: a left arm written as GetText288 & 3 leaves
                        ' indexCracross at 4, so here the name is GetText292 & 3 and that row is
                        ' renamed to it.
                        pan.LeftArm.BasicNodes(2).PLSName = pan.LArmdict(StringTable.GetText276())
                        pan.LeftArm.BasicNodes(2).FullPLSName = pan.LArmdict(StringTable.GetText276()) & StringTable.GetText2()

                        'ugly hack
                        pan.LeftArm.Node3P = pan.LArmdict(StringTable.GetText276()) & StringTable.GetText2()

                        pan.RightArm.BasicNodes(2).PLSName = pan.LArmdict(StringTable.GetText276())
                        pan.RightArm.BasicNodes(2).FullPLSName = pan.LArmdict(StringTable.GetText276()) & StringTable.GetText12()

                        'ugly hack
                        pan.RightArm.Node3P = pan.LArmdict(StringTable.GetText276()) & StringTable.GetText12()

                        ' With neither a double slope nor an IP arm, density and IPLoc are both 0,
                        ' so this is cursor - 1, the node-2 row itself. Only columns 1 and 2
                        ' change, so the coordinates stay the left arm's.
                        _contextMapA.GetCell(cursor.RowIndex - 1 - density - IPLoc, 1).Value = pan.LArmdict(StringTable.GetText276())
                        pan.LeftArm.BasicNodes(2).Symmetry = StringTable.GetText34()
                        _contextMapA.GetCell(cursor.RowIndex - 1 - density - IPLoc, 2).Value = pan.LeftArm.BasicNodes(2).Symmetry

                        ' Node 2's symmetry becomes GetText35 instead of GetText34 when the arm
                        ' type contains GetText293; nodes 3 and 4 always get GetText34.
                        If InStr(pan.LeftArm.PanelType, StringTable.GetText293()) Then
                            pan.LeftArm.BasicNodes(2).Symmetry = StringTable.GetText35()
                            _contextMapA.GetCell(cursor.RowIndex - 1 - density - IPLoc, 2).Value = pan.LeftArm.BasicNodes(2).Symmetry
                        End If

                        ' RightArm is passed as the second argument here, unlike the calls for
                        ' arms written on their own.
                        pan.LeftArm.SetFullPLSName(pan.LeftArm.BasicNodes(2), pan.RightArm, Nothing)

                        ' Whether nodes 3 and 4 are renamed depends on the left arm's
                        ' WithDoubleSlope alone; RightArm.WithDoubleSlope is not read. The right
                        ' arm's nodes 3 and 4 are named from the left arm's entries.
                        If pan.LeftArm.WithDoubleSlope Then

                            pan.LArmdict(StringTable.GetText279()) = StringTable.GetText294() & indexCracross - 1
                            pan.LeftArm.BasicNodes(3).PLSName = pan.LArmdict(StringTable.GetText279())
                            pan.LeftArm.BasicNodes(3).FullPLSName = pan.LArmdict(StringTable.GetText279()) & StringTable.GetText2()

                            pan.RightArm.BasicNodes(3).PLSName = pan.LArmdict(StringTable.GetText279())
                            pan.RightArm.BasicNodes(3).FullPLSName = pan.LArmdict(StringTable.GetText279()) & StringTable.GetText12()
                            ' Node 3's row is cursor - 2 - IPLoc, because node 4's row sits at
                            ' cursor - 1 - IPLoc and the IP-arm row, if any, at cursor - 1.
                            _contextMapA.GetCell(cursor.RowIndex - 2 - IPLoc, 1).Value = pan.LArmdict(StringTable.GetText279())
                            pan.LeftArm.BasicNodes(3).Symmetry = StringTable.GetText34()
                            _contextMapA.GetCell(cursor.RowIndex - 2 - IPLoc, 2).Value = pan.LeftArm.BasicNodes(3).Symmetry
                            pan.LeftArm.SetFullPLSName(pan.LeftArm.BasicNodes(3), pan.RightArm, Nothing)

                            pan.LArmdict(StringTable.GetText280()) = StringTable.GetText295() & indexCracross - 1
                            pan.LeftArm.BasicNodes(4).PLSName = pan.LArmdict(StringTable.GetText280())
                            pan.LeftArm.BasicNodes(4).FullPLSName = pan.LArmdict(StringTable.GetText280()) & StringTable.GetText2()

                            pan.RightArm.BasicNodes(4).PLSName = pan.LArmdict(StringTable.GetText280())
                            pan.RightArm.BasicNodes(4).FullPLSName = pan.LArmdict(StringTable.GetText280()) & StringTable.GetText12()
                            _contextMapA.GetCell(cursor.RowIndex - 1 - IPLoc, 1).Value = pan.LArmdict(StringTable.GetText280())
                            pan.LeftArm.BasicNodes(4).Symmetry = StringTable.GetText34()
                            _contextMapA.GetCell(cursor.RowIndex - 1 - IPLoc, 2).Value = pan.LeftArm.BasicNodes(4).Symmetry
                            pan.LeftArm.SetFullPLSName(pan.LeftArm.BasicNodes(4), pan.RightArm, Nothing)

                        End If

                        ' Nothing happens here when there is no right IP arm. The left IP-arm row
                        ' then keeps its GetText291 name, even though the left arm's rows were
                        ' renamed to the shared form.
                        If pan.RightIP_Arm IsNot Nothing Then

                            ' A matching right IP arm overwrites the row just above the cursor.
                            ' That row is the left IP-arm row, because nothing between that write
                            ' and here adds a row.
                            If pan.LeftIP_Arm IsNot Nothing AndAlso pan.LeftIP_Arm.SameIP_Arm Then
                                ' indexLcraip has already moved past this panel's left IP arm, so
                                ' indexLcraip - 1 is that arm's number. Example: a row written as
                                ' GetText291 & 2 becomes GetText296 & 2.
                                pan.LCAIPDict(StringTable.GetText284()) = StringTable.GetText296() & indexLcraip - 1
                                pan.LeftIP_Arm.BasicNodes(1).PLSName = pan.LCAIPDict(StringTable.GetText284())
                                pan.LeftIP_Arm.BasicNodes(1).FullPLSName = pan.LCAIPDict(StringTable.GetText284()) & StringTable.GetText2()

                                'ugly hack
                                pan.LeftIP_Arm.Node2P = pan.LCAIPDict(StringTable.GetText284()) & StringTable.GetText2()

                                ' The right IP arm's node gets the shared name, with GetText12 as
                                ' its full-name suffix, and no row. SetFullPLSName in this branch
                                ' is called only for the left IP arm, after its symmetry has
                                ' changed.
                                pan.RightIP_Arm.BasicNodes(1).PLSName = pan.LCAIPDict(StringTable.GetText284())
                                pan.RightIP_Arm.BasicNodes(1).FullPLSName = pan.LCAIPDict(StringTable.GetText284()) & StringTable.GetText12()

                                'ugly hack
                                pan.RightIP_Arm.Node2P = pan.LCAIPDict(StringTable.GetText284()) & StringTable.GetText12()

                                _contextMapA.GetCell(cursor.RowIndex - 1, 1).Value = pan.LCAIPDict(StringTable.GetText284())
                                _contextMapA.GetCell(cursor.RowIndex - 1, 2).Value = StringTable.GetText35()
                                pan.LeftIP_Arm.BasicNodes(1).Symmetry = StringTable.GetText35()

                                pan.LeftIP_Arm.SetFullPLSName(pan.LeftIP_Arm.BasicNodes(1), Nothing, Nothing)
                            Else

                                ' When the IP arms differ, the right IP arm gets a complete row of
                                ' its own, numbered from indexRcraip. That row follows the left
                                ' arm's rows directly, since the shared branch added none.
                                pan.RCAIPDict(StringTable.GetText284()) = StringTable.GetText297() & indexRcraip

                                pan.RightIP_Arm.BasicNodes(1).PLSName = pan.RCAIPDict(StringTable.GetText284())
                                pan.RightIP_Arm.BasicNodes(1).FullPLSName = pan.RCAIPDict(StringTable.GetText284()) & StringTable.GetText2()

                                'ugly hack
                                pan.RightIP_Arm.Node2P = pan.RCAIPDict(StringTable.GetText284()) & StringTable.GetText2()

                                pan.RightIP_Arm.SetFullPLSName(pan.RightIP_Arm.BasicNodes(1), Nothing, Nothing)

                                'write in template
                                _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.RCAIPDict(StringTable.GetText284())
                                _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.RightIP_Arm.BasicNodes(1).Symmetry
                                _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.RightIP_Arm.BasicNodes(1).y)
                                _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.RightIP_Arm.BasicNodes(1).x
                                _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.RightIP_Arm.BasicNodes(1).z
                                _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                                cursor.RowIndex += 1

                                indexRcraip += 1
                            End If
                        End If
                    Else  'If CrossArm of Left Leg and Right leg are not same

                        ' Rows here are left open: columns 1 to 5 are written now, and columns 6
                        ' to 11 are filled by whichever block runs next, just before the cursor
                        ' moves. With neither a double slope nor an IP arm, the final block below
                        ' completes the node-2 row.
                        pan.RArmdict(StringTable.GetText276()) = StringTable.GetText298() & indexRCracross
                        ' A right arm that differs from the left is numbered from indexRCracross,
                        ' independently of the left arm. Example: after two shared arms and one
                        ' separate left arm, the first separate right arm is still GetText298 & 1.
                        pan.RightArm.BasicNodes(2).PLSName = pan.RArmdict(StringTable.GetText276())
                        pan.RightArm.BasicNodes(2).FullPLSName = pan.RArmdict(StringTable.GetText276()) & StringTable.GetText2()

                        'ugly hack
                        pan.RightArm.Node3P = pan.RArmdict(StringTable.GetText276()) & StringTable.GetText2()

                        pan.RightArm.SetFullPLSName(pan.RightArm.BasicNodes(2), Nothing, Nothing)

                        _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.RArmdict(StringTable.GetText276())
                        _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.RightArm.BasicNodes(2).Symmetry
                        _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.RightArm.BasicNodes(2).y)
                        _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.RightArm.BasicNodes(2).x
                        _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.RightArm.BasicNodes(2).z

                        ' For a double-sloped right arm, node 2's row is completed and the cursor
                        ' moved before node 3 is named. Node 3's row is written in full, and node
                        ' 4's row is then left open in turn.
                        If pan.RightArm.WithDoubleSlope Then

                            _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                            cursor.RowIndex += 1

                            ' Nodes 3 and 4 share indexRCracross with node 2, so the whole
                            ' separate right arm carries one number, as the left arm does.
                            pan.RArmdict(StringTable.GetText279()) = StringTable.GetText299() & indexRCracross
                            pan.RightArm.BasicNodes(3).PLSName = pan.RArmdict(StringTable.GetText279())
                            pan.RightArm.BasicNodes(3).FullPLSName = pan.RArmdict(StringTable.GetText279()) & StringTable.GetText2()
                            pan.RightArm.SetFullPLSName(pan.RightArm.BasicNodes(3), Nothing, Nothing)

                            _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.RArmdict(StringTable.GetText279())
                            _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.RightArm.BasicNodes(3).Symmetry
                            _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.RightArm.BasicNodes(3).y)
                            _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.RightArm.BasicNodes(3).x
                            _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.RightArm.BasicNodes(3).z
                            _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                            cursor.RowIndex += 1

                            pan.RArmdict(StringTable.GetText280()) = StringTable.GetText300() & indexRCracross
                            pan.RightArm.BasicNodes(4).PLSName = pan.RArmdict(StringTable.GetText280())
                            pan.RightArm.BasicNodes(4).FullPLSName = pan.RArmdict(StringTable.GetText280()) & StringTable.GetText2()
                            pan.RightArm.SetFullPLSName(pan.RightArm.BasicNodes(4), Nothing, Nothing)
                            ' Node 4's row stops at column 5. Either the IP-arm block or the
                            ' closing block below completes it, depending on whether a right IP
                            ' arm exists.
                            _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.RArmdict(StringTable.GetText280())
                            _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.RightArm.BasicNodes(4).Symmetry
                            _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.RightArm.BasicNodes(4).y)
                            _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.RightArm.BasicNodes(4).x
                            _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.RightArm.BasicNodes(4).z

                        End If

                        ' Advances once per separate right arm, after all of its node names are
                        ' made, so every node of the arm used the same value.
                        indexRCracross += 1

                        ' Entering this block first completes the open row, node 2's or node 4's,
                        ' and moves the cursor. The IP-arm row therefore starts on a fresh row.
                        If pan.RightIP_Arm IsNot Nothing Then
                            _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()

                            cursor.RowIndex += 1

                            pan.RCAIPDict(StringTable.GetText284()) = StringTable.GetText297() & indexRcraip

                            pan.RightIP_Arm.BasicNodes(1).PLSName = pan.RCAIPDict(StringTable.GetText284())
                            pan.RightIP_Arm.BasicNodes(1).FullPLSName = pan.RCAIPDict(StringTable.GetText284()) & StringTable.GetText2()

                            'ugly hack
                            pan.RightIP_Arm.Node2P = pan.RCAIPDict(StringTable.GetText284()) & StringTable.GetText2()

                            pan.RightIP_Arm.SetFullPLSName(pan.RightIP_Arm.BasicNodes(1), Nothing, Nothing)
                            ' The IP-arm row also stops at column 5. The closing block below
                            ' completes it and moves the cursor past it.
                            _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.RCAIPDict(StringTable.GetText284())
                            _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.RightIP_Arm.BasicNodes(1).Symmetry
                            _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.RightIP_Arm.BasicNodes(1).y)
                            _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.RightIP_Arm.BasicNodes(1).x
                            _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.RightIP_Arm.BasicNodes(1).z
                            indexRcraip += 1

                        End If

                        ' Completes whichever row was left open above.
                        _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                        ' Example: with no double slope but an IP arm, node 2's row r is completed
                        ' by the IP block and the cursor moves to r + 1. The IP-arm row r + 1 is
                        ' completed here, and the cursor ends at r + 2.
                        _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                        cursor.RowIndex += 1
                    End If
                End If

                ' Back-arm rows follow the same order as the left arm, and the front-arm branch
                ' counts back over them in the same way.
                If pan.WithBackCrossArm Then

                    ' Back-arm node 2 takes GetText301 & indexBCracross. Nodes 3 and 4, for a
                    ' double slope, take GetText302 and GetText303 with the same number. The row
                    ' layout is the same as for the left arm.
                    pan.BArmdict(StringTable.GetText276()) = StringTable.GetText301() & indexBCracross

                    pan.BackArm.BasicNodes(2).PLSName = pan.BArmdict(StringTable.GetText276())
                    pan.BackArm.BasicNodes(2).FullPLSName = pan.BArmdict(StringTable.GetText276()) & StringTable.GetText2()

                    'ugly hack
                    pan.BackArm.Node3P = pan.BArmdict(StringTable.GetText276()) & StringTable.GetText2()

                    pan.BackArm.SetFullPLSName(pan.BackArm.BasicNodes(2), Nothing, Nothing)

                    _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.BArmdict(StringTable.GetText276())
                    _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.BackArm.BasicNodes(2).Symmetry
                    _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.BackArm.BasicNodes(2).y)
                    _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.BackArm.BasicNodes(2).x
                    _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.BackArm.BasicNodes(2).z
                    _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                    _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()

                    cursor.RowIndex += 1

                    If pan.BackArm.WithDoubleSlope Then
                        pan.BArmdict(StringTable.GetText279()) = StringTable.GetText302() & indexBCracross

                        pan.BackArm.BasicNodes(3).PLSName = pan.BArmdict(StringTable.GetText279())
                        pan.BackArm.BasicNodes(3).FullPLSName = pan.BArmdict(StringTable.GetText279()) & StringTable.GetText2()
                        pan.BackArm.SetFullPLSName(pan.BackArm.BasicNodes(3), Nothing, Nothing)

                        _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.BArmdict(StringTable.GetText279())
                        _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.BackArm.BasicNodes(3).Symmetry
                        _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.BackArm.BasicNodes(3).y)
                        _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.BackArm.BasicNodes(3).x
                        _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.BackArm.BasicNodes(3).z
                        _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()

                        cursor.RowIndex += 1

                        pan.BArmdict(StringTable.GetText280()) = StringTable.GetText303() & indexBCracross

                        pan.BackArm.BasicNodes(4).PLSName = pan.BArmdict(StringTable.GetText280())
                        pan.BackArm.BasicNodes(4).FullPLSName = pan.BArmdict(StringTable.GetText280()) & StringTable.GetText2()
                        pan.BackArm.SetFullPLSName(pan.BackArm.BasicNodes(4), Nothing, Nothing)

                        _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.BArmdict(StringTable.GetText280())
                        _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.BackArm.BasicNodes(4).Symmetry
                        _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.BackArm.BasicNodes(4).y)
                        _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.BackArm.BasicNodes(4).x
                        _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.BackArm.BasicNodes(4).z
                        _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                        cursor.RowIndex += 1

                    End If

                    ' Advances before the front-arm branch runs, so that branch refers to this
                    ' back arm through indexBCracross - 1.
                    indexBCracross += 1

                    ' The back IP-arm row is the last of the back arm's rows. When it exists, it
                    ' sits at cursor - 1 for the front-arm branch, which is what IPLoc allows for.
                    If pan.BackIP_Arm IsNot Nothing Then

                        pan.BCAIPDict(StringTable.GetText284()) = StringTable.GetText304() & indexBCraip

                        pan.BackIP_Arm.BasicNodes(1).PLSName = pan.BCAIPDict(StringTable.GetText284())
                        pan.BackIP_Arm.BasicNodes(1).FullPLSName = pan.BCAIPDict(StringTable.GetText284()) & StringTable.GetText2()

                        'ugly hack
                        pan.BackIP_Arm.Node2P = pan.BCAIPDict(StringTable.GetText284()) & StringTable.GetText2()

                        pan.BackIP_Arm.SetFullPLSName(pan.BackIP_Arm.BasicNodes(1), Nothing, Nothing)

                        _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.BCAIPDict(StringTable.GetText284())
                        _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.BackIP_Arm.BasicNodes(1).Symmetry
                        _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.BackIP_Arm.BasicNodes(1).y)
                        _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.BackIP_Arm.BasicNodes(1).x
                        _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.BackIP_Arm.BasicNodes(1).z
                        _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()

                        cursor.RowIndex += 1
                        indexBCraip += 1

                    End If

                End If

                ' The front arm is the last of the four arms handled for the panel. Its same-arm
                ' branch therefore rewrites back-arm rows that nothing after them has moved.
                If pan.WithFrontCrossArm Then
                    ' Mirrors the left/right same-arm case. Here GetText13 ends the front arm's
                    ' full names, and GetText36 replaces GetText35 for GetText293 types and for a
                    ' matching IP arm.
                    If pan.WithBackCrossArm AndAlso pan.BackArm.SameArm Then

                        Dim density As Integer = 0
                        If pan.BackArm.WithDoubleSlope Then density = 2

                        Dim IPLoc As Integer = If(pan.BackIP_Arm IsNot Nothing, 1, 0)

                        ' Example: a back arm written as GetText301 & 2 leaves indexBCracross at
                        ' 3, so here it is renamed GetText305 & 2. The front arm's node 2 takes
                        ' that same PLSName.
                        pan.BArmdict(StringTable.GetText276()) = StringTable.GetText305() & indexBCracross - 1

                        pan.BackArm.BasicNodes(2).PLSName = pan.BArmdict(StringTable.GetText276())
                        pan.BackArm.BasicNodes(2).FullPLSName = pan.BArmdict(StringTable.GetText276()) & StringTable.GetText2()

                        'ugly hack
                        pan.BackArm.Node3P = pan.BArmdict(StringTable.GetText276()) & StringTable.GetText2()

                        pan.FrontArm.BasicNodes(2).PLSName = pan.BArmdict(StringTable.GetText276())
                        pan.FrontArm.BasicNodes(2).FullPLSName = pan.BArmdict(StringTable.GetText276()) & StringTable.GetText13()

                        'ugly hack
                        pan.FrontArm.Node3P = pan.BArmdict(StringTable.GetText276()) & StringTable.GetText13()

                        _contextMapA.GetCell(cursor.RowIndex - 1 - density - IPLoc, 1).Value = pan.BArmdict(StringTable.GetText276())
                        pan.BackArm.BasicNodes(2).Symmetry = StringTable.GetText34()
                        _contextMapA.GetCell(cursor.RowIndex - 1 - density - IPLoc, 2).Value = pan.BackArm.BasicNodes(2).Symmetry
                        If InStr(pan.BackArm.PanelType, StringTable.GetText293()) Then
                            pan.BackArm.BasicNodes(2).Symmetry = StringTable.GetText36()
                            _contextMapA.GetCell(cursor.RowIndex - 1 - density - IPLoc, 2).Value = pan.BackArm.BasicNodes(2).Symmetry
                        End If

                        ' FrontArm goes in the third argument, where the left/right case passes
                        ' RightArm in the second.
                        pan.BackArm.SetFullPLSName(pan.BackArm.BasicNodes(2), Nothing, pan.FrontArm)

                        ' As on the left side, only the back arm's WithDoubleSlope decides whether
                        ' nodes 3 and 4 are renamed; the front arm's flag is not read.
                        If pan.BackArm.WithDoubleSlope Then

                            pan.BArmdict(StringTable.GetText279()) = StringTable.GetText306() & indexBCracross - 1
                            pan.BackArm.BasicNodes(3).PLSName = pan.BArmdict(StringTable.GetText279())
                            pan.BackArm.BasicNodes(3).FullPLSName = pan.BArmdict(StringTable.GetText279()) & StringTable.GetText2()

                            pan.FrontArm.BasicNodes(3).PLSName = pan.BArmdict(StringTable.GetText279())
                            pan.FrontArm.BasicNodes(3).FullPLSName = pan.BArmdict(StringTable.GetText279()) & StringTable.GetText13()
                            ' Node 3's row is cursor - 2 - IPLoc, and node 4's is cursor - 1 -
                            ' IPLoc, just below. These offsets hold only because the back IP-arm
                            ' row, if present, is the single row after node 4.
                            _contextMapA.GetCell(cursor.RowIndex - 2 - IPLoc, 1).Value = pan.BArmdict(StringTable.GetText279())
                            pan.BackArm.BasicNodes(3).Symmetry = StringTable.GetText34()
                            _contextMapA.GetCell(cursor.RowIndex - 2 - IPLoc, 2).Value = pan.BackArm.BasicNodes(3).Symmetry

                            pan.BackArm.SetFullPLSName(pan.BackArm.BasicNodes(3), Nothing, pan.FrontArm)

                            pan.BArmdict(StringTable.GetText280()) = StringTable.GetText307() & indexBCracross - 1
                            pan.BackArm.BasicNodes(4).PLSName = pan.BArmdict(StringTable.GetText280())
                            pan.BackArm.BasicNodes(4).FullPLSName = pan.BArmdict(StringTable.GetText280()) & StringTable.GetText2()

                            pan.FrontArm.BasicNodes(4).PLSName = pan.BArmdict(StringTable.GetText280())
                            pan.FrontArm.BasicNodes(4).FullPLSName = pan.BArmdict(StringTable.GetText280()) & StringTable.GetText13()
                            _contextMapA.GetCell(cursor.RowIndex - 1 - IPLoc, 1).Value = pan.BArmdict(StringTable.GetText280())
                            pan.BackArm.BasicNodes(4).Symmetry = StringTable.GetText34()
                            _contextMapA.GetCell(cursor.RowIndex - 1 - IPLoc, 2).Value = pan.BackArm.BasicNodes(4).Symmetry

                            pan.BackArm.SetFullPLSName(pan.BackArm.BasicNodes(4), Nothing, pan.FrontArm)

                        End If

                        If pan.FrontIP_Arm IsNot Nothing Then

                            ' The merge needs the back IP arm to exist and be marked SameIP_Arm.
                            ' Otherwise the front IP arm gets its own GetText309 row, numbered
                            ' from indexFCraip.
                            If pan.BackIP_Arm IsNot Nothing AndAlso pan.BackIP_Arm.SameIP_Arm Then

                                ' Example: a back IP arm written as GetText304 & 1 leaves
                                ' indexBCraip at 2, so here it is renamed GetText308 & 1. The
                                ' front IP arm's node shares that name with GetText13 as suffix.
                                pan.BCAIPDict(StringTable.GetText284()) = StringTable.GetText308() & indexBCraip - 1
                                pan.BackIP_Arm.BasicNodes(1).PLSName = pan.BCAIPDict(StringTable.GetText284())
                                pan.BackIP_Arm.BasicNodes(1).FullPLSName = pan.BCAIPDict(StringTable.GetText284()) & StringTable.GetText2()

                                'ugly hack
                                pan.BackIP_Arm.Node2P = pan.BCAIPDict(StringTable.GetText284()) & StringTable.GetText2()

                                ' Here SetFullPLSName runs for the back IP arm before its symmetry
                                ' becomes GetText36, and it runs for the front IP arm's node too.
                                ' The left/right case instead changes symmetry first and calls it
                                ' only for the left IP arm.
                                pan.BackIP_Arm.SetFullPLSName(pan.BackIP_Arm.BasicNodes(1), Nothing, Nothing)

                                pan.FrontIP_Arm.BasicNodes(1).PLSName = pan.BCAIPDict(StringTable.GetText284())
                                pan.FrontIP_Arm.BasicNodes(1).FullPLSName = pan.BCAIPDict(StringTable.GetText284()) & StringTable.GetText13()

                                'ugly hack
                                pan.FrontIP_Arm.Node2P = pan.BCAIPDict(StringTable.GetText284()) & StringTable.GetText13()

                                pan.FrontIP_Arm.SetFullPLSName(pan.FrontIP_Arm.BasicNodes(1), Nothing, Nothing)

                                ' cursor - 1 is the back IP-arm row, since no row has been added
                                ' after it in this branch.
                                _contextMapA.GetCell(cursor.RowIndex - 1, 1).Value = pan.BCAIPDict(StringTable.GetText284())
                                pan.BackIP_Arm.BasicNodes(1).Symmetry = StringTable.GetText36()
                                _contextMapA.GetCell(cursor.RowIndex - 1, 2).Value = pan.BackIP_Arm.BasicNodes(1).Symmetry

                            Else
                                ' The front IP arm's own row is numbered from indexFCraip. The
                                ' separate-arm branch uses the same counter, so front IP arms form
                                ' one sequence whichever branch writes them.
                                pan.FCAIPDict(StringTable.GetText284()) = StringTable.GetText309() & indexFCraip

                                pan.FrontIP_Arm.BasicNodes(1).PLSName = pan.FCAIPDict(StringTable.GetText284())
                                pan.FrontIP_Arm.BasicNodes(1).FullPLSName = pan.FCAIPDict(StringTable.GetText284()) & StringTable.GetText2()

                                'ugly hack
                                pan.FrontIP_Arm.Node2P = pan.FCAIPDict(StringTable.GetText284()) & StringTable.GetText2()

                                pan.FrontIP_Arm.SetFullPLSName(pan.FrontIP_Arm.BasicNodes(1), Nothing, Nothing)

                                'write in template
                                _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.FCAIPDict(StringTable.GetText284())
                                _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.FrontIP_Arm.BasicNodes(1).Symmetry
                                _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.FrontIP_Arm.BasicNodes(1).y)
                                _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.FrontIP_Arm.BasicNodes(1).x
                                _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.FrontIP_Arm.BasicNodes(1).z
                                _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                                cursor.RowIndex += 1

                                indexFCraip += 1

                            End If
                        End If
                    Else

                        ' Same open-row scheme as for a right arm that differs from the left.
                        pan.FArmdict(StringTable.GetText276()) = StringTable.GetText310() & indexFCracross

                        pan.FrontArm.BasicNodes(2).PLSName = pan.FArmdict(StringTable.GetText276())
                        pan.FrontArm.BasicNodes(2).FullPLSName = pan.FArmdict(StringTable.GetText276()) & StringTable.GetText2()

                        'ugly hack
                        pan.FrontArm.Node3P = pan.FArmdict(StringTable.GetText276()) & StringTable.GetText2()

                        pan.FrontArm.SetFullPLSName(pan.FrontArm.BasicNodes(2), Nothing, Nothing)

                        _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.FArmdict(StringTable.GetText276())
                        _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.FrontArm.BasicNodes(2).Symmetry
                        _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.FrontArm.BasicNodes(2).y)
                        _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.FrontArm.BasicNodes(2).x
                        _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.FrontArm.BasicNodes(2).z

                        ' Mirrors the right side: node 2's row is completed here only for a double
                        ' slope. Otherwise it stays open for the IP-arm block or the closing block
                        ' below.
                        If pan.FrontArm.WithDoubleSlope Then
                            _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                            cursor.RowIndex += 1

                            pan.FArmdict(StringTable.GetText279()) = StringTable.GetText311() & indexFCracross

                            pan.FrontArm.BasicNodes(3).PLSName = pan.FArmdict(StringTable.GetText279())
                            pan.FrontArm.BasicNodes(3).FullPLSName = pan.FArmdict(StringTable.GetText279()) & StringTable.GetText2()
                            pan.FrontArm.SetFullPLSName(pan.FrontArm.BasicNodes(3), Nothing, Nothing)

                            _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.FArmdict(StringTable.GetText279())
                            _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.FrontArm.BasicNodes(3).Symmetry
                            _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.FrontArm.BasicNodes(3).y)
                            _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.FrontArm.BasicNodes(3).x
                            _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.FrontArm.BasicNodes(3).z
                            _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                            cursor.RowIndex += 1

                            pan.FArmdict(StringTable.GetText280()) = StringTable.GetText312() & indexFCracross

                            pan.FrontArm.BasicNodes(4).PLSName = pan.FArmdict(StringTable.GetText280())
                            pan.FrontArm.BasicNodes(4).FullPLSName = pan.FArmdict(StringTable.GetText280()) & StringTable.GetText2()
                            pan.FrontArm.SetFullPLSName(pan.FrontArm.BasicNodes(4), Nothing, Nothing)

                            ' Node 4's row stops at column 5 and is completed by the IP-arm block
                            ' or the closing block.
                            _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.FArmdict(StringTable.GetText280())
                            _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.FrontArm.BasicNodes(4).Symmetry
                            _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.FrontArm.BasicNodes(4).y)
                            _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.FrontArm.BasicNodes(4).x
                            _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.FrontArm.BasicNodes(4).z

                        End If

                        indexFCracross += 1

                        If pan.FrontIP_Arm IsNot Nothing Then

                            _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                            cursor.RowIndex += 1
                            pan.FCAIPDict(StringTable.GetText284()) = StringTable.GetText309() & indexFCraip

                            pan.FrontIP_Arm.BasicNodes(1).PLSName = pan.FCAIPDict(StringTable.GetText284())
                            pan.FrontIP_Arm.BasicNodes(1).FullPLSName = pan.FCAIPDict(StringTable.GetText284()) & StringTable.GetText2()

                            'ugly hack
                            pan.FrontIP_Arm.Node2P = pan.FCAIPDict(StringTable.GetText284()) & StringTable.GetText2()

                            pan.FrontIP_Arm.SetFullPLSName(pan.FrontIP_Arm.BasicNodes(1), Nothing, Nothing)

                            ' The front IP-arm row is left open after column 5. The closing block
                            ' after this If fills columns 6 to 11 and moves the cursor.
                            _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.FCAIPDict(StringTable.GetText284())
                            _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.FrontIP_Arm.BasicNodes(1).Symmetry
                            _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.FrontIP_Arm.BasicNodes(1).y)
                            _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.FrontIP_Arm.BasicNodes(1).x
                            _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.FrontIP_Arm.BasicNodes(1).z
                            indexFCraip += 1

                        End If
                        ' Completes whichever row was left open: node 2's, node 4's or the IP
                        ' arm's, depending on WithDoubleSlope and FrontIP_Arm.
                        _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                        _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                        cursor.RowIndex += 1

                    End If
                End If

                ' The alias is cleared at the end of each panel, and the next iteration assigns a
                ' fresh one.
                pan = Nothing

            Next
        Next

        ' After the loop s equals SlopeCount; stepping back selects the last body slope.
        s -= 1

        ' When the last panel is GetText246, its bottom node continues the body numbering: with
        ' SlopeCount = 3, s = 2 and the name ends in 4. The next node is then taken from the panel
        ' below it (nPanels - 2); otherwise from the last panel (nPanels - 1).
        If _slopes(s).panels.Last.PanelType = StringTable.GetText246() Then
            ' The GetText246 test reads panels.Last, while Extn is counted from nPanels. Example:
            ' with nPanels = 5 and a GetText246 last panel, Extn is 3, so node 1 of panel 3
            ' receives the top name.
            Extn = _slopes(s).nPanels - 2
            _slopes(s).panels.Last.dict(StringTable.GetText253()) = StringTable.GetText2() & s + 2
            _slopes(s).panels.Last.BasicNodes(0).PLSName = StringTable.GetText2() & s + 2
            _slopes(s).panels.Last.BasicNodes(0).FullPLSName = StringTable.GetText2() & s + 2 & StringTable.GetText2()
            ' This GetText246 node gets no row of its own. The row written below for node 1 of
            ' panels(Extn) carries the same name, unless one of the branches after it renames that
            ' row.
            _slopes(s).panels.Last.SetFullPLSName(_slopes(s).panels.Last.BasicNodes(0), Nothing, Nothing)

        Else
            ' Without a GetText246 last panel, the last panel supplies node 1, and no panel in
            ' this slope gets the s + 2 name under key GetText253.
            Extn = _slopes(s).nPanels - 1

        End If

        ' Under key GetText284 this is the same name as the GetText246 panel's bottom name above,
        ' so both refer to one node.
        _slopes(s).panels(Extn).dict(StringTable.GetText284()) = StringTable.GetText2() & s + 2

        _slopes(s).panels(Extn).BasicNodes(1).PLSName = _slopes(s).panels(Extn).dict(StringTable.GetText284())
        _slopes(s).panels(Extn).BasicNodes(1).FullPLSName = _slopes(s).panels(Extn).dict(StringTable.GetText284()) & StringTable.GetText2()

        _slopes(s).panels(Extn).SetFullPLSName(_slopes(s).panels(Extn).BasicNodes(1), Nothing, Nothing)

        _contextMapA.GetCell(cursor.RowIndex, 1).Value = _slopes(s).panels(Extn).dict(StringTable.GetText284())
        _contextMapA.GetCell(cursor.RowIndex, 2).Value = _slopes(s).panels(Extn).BasicNodes(1).Symmetry
        _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(_slopes(s).panels(Extn).BasicNodes(1).y)

        _contextMapA.GetCell(cursor.RowIndex, 4).Value = _slopes(s).panels(Extn).BasicNodes(1).x

        _contextMapA.GetCell(cursor.RowIndex, 5).Value = _slopes(s).panels(Extn).BasicNodes(1).z

        ' Columns 1 to 5 of this row are already written. Both branches replace only the name in
        ' column 1, so the row keeps the coordinates and symmetry of panels(Extn) node 1.
        If InStr(_slopes(s).panels.Last.PanelType, StringTable.GetText207()) Then
            ' For a GetText207 last panel, node 1 of that panel is named GetText313 & s + 2, and
            ' its name replaces column 1 of the open row. When the last panel is also
            ' panels(Extn), its GetText284 entry is overwritten.
            _slopes(s).panels.Last.dict(StringTable.GetText284()) = StringTable.GetText313() & s + 2
            _slopes(s).panels.Last.BasicNodes(1).PLSName = _slopes(s).panels.Last.dict(StringTable.GetText284())
            _slopes(s).panels.Last.BasicNodes(1).FullPLSName = _slopes(s).panels.Last.dict(StringTable.GetText284()) & StringTable.GetText2()

            _slopes(s).panels.Last.SetFullPLSName(_slopes(s).panels.Last.BasicNodes(1), Nothing, Nothing)

            _contextMapA.GetCell(cursor.RowIndex, 1).Value = _slopes(s).panels.Last.dict(StringTable.GetText284())
            _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
            _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
            _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
            _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
            _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
            _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
            ' The node-1 row is closed here. The node-2 row written next starts on the following
            ' row and is completed by the shared block after the If.
            cursor.RowIndex += 1

            ' Example: with SlopeCount = 3, node 1 becomes GetText313 & 4 and node 2 GetText314 &
            ' 4. Both rows are written, the second completed after the If.
            _slopes(s).panels.Last.dict(StringTable.GetText276()) = StringTable.GetText314() & s + 2

            _slopes(s).panels.Last.BasicNodes(2).PLSName = _slopes(s).panels.Last.dict(StringTable.GetText276())
            _slopes(s).panels.Last.BasicNodes(2).FullPLSName = _slopes(s).panels.Last.dict(StringTable.GetText276()) & StringTable.GetText2()
            _slopes(s).panels.Last.SetFullPLSName(_slopes(s).panels.Last.BasicNodes(2), Nothing, Nothing)

            _contextMapA.GetCell(cursor.RowIndex, 1).Value = _slopes(s).panels.Last.dict(StringTable.GetText276())
            _contextMapA.GetCell(cursor.RowIndex, 2).Value = _slopes(s).panels.Last.BasicNodes(2).Symmetry
            _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(_slopes(s).panels.Last.BasicNodes(2).y)
            _contextMapA.GetCell(cursor.RowIndex, 4).Value = _slopes(s).panels.Last.BasicNodes(2).x
            _contextMapA.GetCell(cursor.RowIndex, 5).Value = _slopes(s).panels.Last.BasicNodes(2).z

        ElseIf InStr(_slopes(s).panels.Last.PanelType, StringTable.GetText203()) Or InStr(_slopes(s).panels.Last.PanelType, StringTable.GetText315()) Then
            ' The GetText203 or GetText315 case follows the same layout. Node 1 is renamed
            ' GetText316 & s + 2 in the open row, then node 6, under key GetText317, gets a second
            ' row named GetText318 & s + 2.
            _slopes(s).panels.Last.dict(StringTable.GetText284()) = StringTable.GetText316() & s + 2
            _slopes(s).panels.Last.BasicNodes(1).PLSName = _slopes(s).panels.Last.dict(StringTable.GetText284())
            _slopes(s).panels.Last.BasicNodes(1).FullPLSName = _slopes(s).panels.Last.dict(StringTable.GetText284()) & StringTable.GetText2()

            _slopes(s).panels.Last.SetFullPLSName(_slopes(s).panels.Last.BasicNodes(1), Nothing, Nothing)

            _contextMapA.GetCell(cursor.RowIndex, 1).Value = _slopes(s).panels.Last.dict(StringTable.GetText284())
            _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
            _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
            _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
            _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
            _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
            _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
            cursor.RowIndex += 1

            _slopes(s).panels.Last.dict(StringTable.GetText317()) = StringTable.GetText318() & s + 2
            _slopes(s).panels.Last.BasicNodes(6).PLSName = _slopes(s).panels.Last.dict(StringTable.GetText317())
            _slopes(s).panels.Last.BasicNodes(6).FullPLSName = _slopes(s).panels.Last.dict(StringTable.GetText317()) & StringTable.GetText2()
            _slopes(s).panels.Last.SetFullPLSName(_slopes(s).panels.Last.BasicNodes(6), Nothing, Nothing)

            _contextMapA.GetCell(cursor.RowIndex, 1).Value = _slopes(s).panels.Last.dict(StringTable.GetText317())
            _contextMapA.GetCell(cursor.RowIndex, 2).Value = _slopes(s).panels.Last.BasicNodes(6).Symmetry
            _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(_slopes(s).panels.Last.BasicNodes(6).y)
            _contextMapA.GetCell(cursor.RowIndex, 4).Value = _slopes(s).panels.Last.BasicNodes(6).x
            _contextMapA.GetCell(cursor.RowIndex, 5).Value = _slopes(s).panels.Last.BasicNodes(6).z

        End If
        ' Completes whichever row is still open, whether or not a branch above ran.
        _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
        _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
        _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
        _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
        _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
        _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
        ' After this row the cursor points at the first free row for the second pass. Nothing in
        ' the first pass writes below it.
        cursor.RowIndex += 1

        ' ExtnFlag and auxNodeAdded start the second pass cleared. Exist and Extnprimpointflag
        ' start False from their declarations, since the first pass never sets them.
        ExtnFlag = False
        auxNodeAdded = False

        ' _elevationLabels is keyed by commonnodecount: 0 for the seed entry, then -1 for the
        ' first later slope, -2 for the second, and so on. Writes to commonnodecount + 1 and + 2
        ' below reach the one and two slopes before.
        Dim commonnodecount As Integer = 0
        ' The label dictionary is replaced on every call, so labels from an earlier export are
        ' dropped before any new ones are written.
        _elevationLabels = New Dictionary(Of Integer, String)
        ' Key 0 is seeded with GetText272, the same text that the first later slope takes as its
        ' lower name in several branches below.
        _elevationLabels(commonnodecount) = StringTable.GetText272()

        ' Second pass: the slopes after the body slopes. When there are none, nothing is written
        ' here.
        For s = SlopeCount To _slopes.Count - 1

            'because earlier commonnodecount is starting with 0 index value is (- 1) for the next number
            commonnodecount -= 1
            ' Each later slope starts with a GetText0 label. The branches that name panel 0 or a
            ' bottom node replace it, and a slope whose panels name nothing keeps GetText0.
            _elevationLabels(commonnodecount) = StringTable.GetText0()

            ' Each panel of the slope runs the pattern search first. If no pattern matched, it
            ' then takes counter-based names, and finally the slope may be registered as a new
            ' pattern at its last panel.
            For p = 0 To _slopes(s).panels.Count - 1
                'write OptiTower nodes for common nodes
                If ExportOptions.DrawOptiTowerNodes AndAlso s = _slopes.Count - 1 Then
                    ' Only the last slope's panels are marked. For them, column 1 gets
                    ' AddCommonNode's result, or GetText322, in place of the name.
                    _slopes(s).panels(p).IsCommonNode = True
                End If
                ' Once any slope has ExtnPrimPoint, the flag stays true for all later slopes and
                ' panels of this call.
                If Not Extnprimpointflag Then
                    'Extnprimpoint is trying to find whether extension primary point from this stucture
                    Extnprimpointflag = _slopes(s).ExtnPrimPoint
                End If
                ' A GetText246 panel resets the slope name: to GetText0 on the first later slope,
                ' else to the previous slope's name. The pattern tests below and later slopes
                ' compare against this new value.
                If _slopes(s).panels(p).PanelType = StringTable.GetText246() Then  'updating slope name if panel is cross girder
                    ' Example: with SlopeCount = 2, a GetText246 panel in slope 2 sets that
                    ' slope's name to GetText0, and one in slope 3 copies slope 2's name. The
                    ' pattern tests compare slopeName, so this decides which patterns can match.
                    _slopes(s).slopeName = If(s = SlopeCount, StringTable.GetText0(), _slopes(s - 1).slopeName)
                End If

                Dim pan As Panel = _slopes(s).panels(p)

                ' The first matching pattern wins (Exit For). Each slope can be appended to
                ' UniquePatterns at the end of its panels, so a later slope can match one from
                ' earlier in this call. Entries already in ExportOptions on entry are matched too.
                For ip = 0 To ExportOptions.UniquePatterns.Count - 1

                    If pan.PanelType = StringTable.GetText319() Then

                        ' Keep the panel count check first: OrElse stops before panels(p) is read
                        ' when the pattern has fewer panels. Widths here are compared exactly, and
                        ' only when Extnprimpointflag is set. A miss goes straight to the next
                        ' pattern and skips the tolerance test below, so that test only ever
                        ' applies to panels that are not GetText319.
                        If p > ExportOptions.UniquePatterns(ip).panels.Count - 1 OrElse
                            Not (ExportOptions.UniquePatterns(ip).slopeName = _slopes(s).slopeName And
                                ExportOptions.UniquePatterns(ip).panels(p).PanelPattern = pan.PanelPattern And
                                ExportOptions.UniquePatterns(ip).panels(p).PanelHeight = pan.PanelHeight And
                                ExportOptions.UniquePatterns(ip).panels(p).ExtnName = pan.ExtnName And
                                ExportOptions.UniquePatterns(ip).panels(p).WidthOfGirderTran = pan.WidthOfGirderTran And
                                ExportOptions.UniquePatterns(ip).panels(p).WidthOfGirderLong = pan.WidthOfGirderLong) OrElse
                            ExportOptions.UniquePatterns(ip).IsTerminalLegCombination <> _slopes(s).IsTerminalLegCombination OrElse
                            Not (Not Extnprimpointflag Or
                                (Extnprimpointflag And
                                ExportOptions.UniquePatterns(ip).panels(p).BaseWidthX = pan.BaseWidthX And
                                ExportOptions.UniquePatterns(ip).panels(p).TopWidthX = pan.TopWidthX And
                                ExportOptions.UniquePatterns(ip).panels(p).BaseWidthY = pan.BaseWidthY And
                                ExportOptions.UniquePatterns(ip).panels(p).TopWidthY = pan.TopWidthY)) Then

                            Continue For
                        End If

                        ' Exist stays true until a later unmatched panel reads it and clears it.
                        pan.ExistFlag = True
                        ' The unmatched branches below read Exist. The Extnprimpointflag branch
                        ' moves the cursor before overwriting, and the intermediate branch links
                        ' to the previous slope's bottom name.
                        Exist = True

                        ' The panel takes the matched pattern panel's Viewsdict in place of its
                        ' own.
                        pan.Viewsdict = ExportOptions.UniquePatterns(ip).panels(p).Viewsdict

                        ' Without Extnprimpointflag, only the bottom name is taken (the Else
                        ' below), and no bottom-node row is written for this panel.
                        If Extnprimpointflag Then

                            'Common Node condition
                            If p = 0 Then
                                ' Only panel 0 sets the slope's elevation label, so the label is
                                ' the pattern's panel-0 bottom name.
                                _elevationLabels(commonnodecount) = ExportOptions.UniquePatterns(ip).panels(p).dict(StringTable.GetText253())
                            End If

                            pan.dict(StringTable.GetText253()) = ExportOptions.UniquePatterns(ip).panels(p).dict(StringTable.GetText253())
                            pan.BasicNodes(0).PLSName = ExportOptions.UniquePatterns(ip).panels(p).dict(StringTable.GetText253())
                            pan.BasicNodes(0).FullPLSName = ExportOptions.UniquePatterns(ip).panels(p).dict(StringTable.GetText253()) & StringTable.GetText2()

                            pan.SetFullPLSName(pan.BasicNodes(0), Nothing, Nothing)

                            ' In a non-terminal leg combination only panel 1 writes a row, with
                            ' symmetry GetText34; the other panels of such a slope only take the
                            ' name.
                            If Not _slopes(s).IsLegCombination OrElse
                               _slopes(s).IsTerminalLegCombination OrElse
                               p = 1 Then

                                If _slopes(s).IsLegCombination AndAlso Not _slopes(s).IsTerminalLegCombination Then
                                    pan.BasicNodes(0).Symmetry = StringTable.GetText34()
                                End If

                                'Common Node condition
                                _contextMapA.GetCell(cursor.RowIndex, 1).Value = ExternalApp.CreatePLS.AddCommonNode(p, _slopes(s).panels(p).IsCommonNode, ExportOptions.UniquePatterns(ip).panels(p).dict(StringTable.GetText253()))
                                _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.BasicNodes(0).Symmetry
                                _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.BasicNodes(0).y)
                                _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.BasicNodes(0).x
                                _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.BasicNodes(0).z
                                _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()

                                ' Rows of the last slope get GetText273 in columns 6 to 8 and are
                                ' registered with GetFixedSupportNodes. The same holds everywhere
                                ' this test appears below.
                                If s = _slopes.Count - 1 Then
                                    _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText273()
                                    _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText273()
                                    _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText273()

                                    ' In the last slope, GetFixedSupportNodes receives column 1 as
                                    ' AddCommonNode returned it, not the dictionary name.
                                    PLSData.GetFixedSupportNodes(CStr(_contextMapA.GetCell(cursor.RowIndex, 1).Value),
                                                                 CStr(_contextMapA.GetCell(cursor.RowIndex, 2).Value))

                                End If

                                _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                                cursor.RowIndex += 1

                            End If
                        Else
                            ' The name is copied into pan.dict only. The node's PLSName and
                            ' FullPLSName stay as they were, and no row is written.
                            pan.dict(StringTable.GetText253()) = ExportOptions.UniquePatterns(ip).panels(p).dict(StringTable.GetText253())
                        End If

                        ' pansamelevel may be Nothing, which the tests below check for.
                        ' girderPanel is passed straight to TryResolveNodeName.
                        Dim pansamelevel As Panel = FindAdjacentPanel(s, p, True)
                        Dim girderPanel As Panel = FindNearestPanel(s, p, True)

                        ' s is at least SlopeCount here, and SlopeCount is at least 1, so slope s
                        ' - 1 exists.
                        If pan.HasGirder Then
                            ' A girder panel copies its lower, node-2 and node-3 names from panel
                            ' 0 of the previous slope and writes no rows for them. Those three
                            ' keys must already be in that panel's dictionary.
                            pan.dict(StringTable.GetText284()) = _slopes(s - 1).panels(0).dict(StringTable.GetText253())
                            pan.dict(StringTable.GetText276()) = _slopes(s - 1).panels(0).dict(StringTable.GetText276())
                            pan.dict(StringTable.GetText279()) = _slopes(s - 1).panels(0).dict(StringTable.GetText279())
                        Else

                            'Check the node exists at the same level and if yes then assign that existing node
                            If s = SlopeCount OrElse pansamelevel Is Nothing OrElse Not pansamelevel.dict.ContainsKey(StringTable.GetText253()) Then
                                ' The first later slope, or a panel with no named neighbour at
                                ' this level, takes GetText272 as its lower name.
                                pan.dict(StringTable.GetText284()) = StringTable.GetText272()
                            Else
                                ' The neighbour's bottom name becomes this panel's lower name, so
                                ' both panels refer to one node.
                                pan.dict(StringTable.GetText284()) = pansamelevel.dict(StringTable.GetText253())

                            End If

                            ' key starts as GetText0 and is stored only when TryResolveNodeName
                            ' returns True.
                            Dim key As String = StringTable.GetText0()
                            ' A name already given at this level in girderPanel is reused.
                            ' Otherwise the pattern's name is used, or GetText0 when the pattern
                            ' has none.
                            If TryResolveNodeName(girderPanel, pan.BasicNodes(2), key) Then ' for checking crossarm node exists at same level for otherpatterns
                                pan.dict(StringTable.GetText276()) = key
                            Else
                                ' The ContainsKey test means a pattern panel without a GetText276
                                ' entry gives GetText0 rather than being indexed. GetText0 then
                                ' fails the row test below unless it starts with GetText2.
                                pan.dict(StringTable.GetText276()) = If(ExportOptions.UniquePatterns(ip).panels(p).dict.ContainsKey(StringTable.GetText276()), ExportOptions.UniquePatterns(ip).panels(p).dict(StringTable.GetText276()), StringTable.GetText0())
                            End If

                            ' Only names that begin with GetText2 and are not yet in PLSdictRow
                            ' get a row, so a node shared by several panels is written once.
                            If pan.dict(StringTable.GetText276()).StartsWith(StringTable.GetText2()) And Not PLSdictRow.Contains(pan.dict(StringTable.GetText276())) Then

                                ' The name is recorded before its row is written. A later panel in
                                ' this or a later slope that resolves to the same name is then
                                ' skipped.
                                PLSdictRow.Add(pan.dict(StringTable.GetText276()))

                                pan.BasicNodes(2).PLSName = pan.dict(StringTable.GetText276())
                                pan.BasicNodes(2).FullPLSName = pan.dict(StringTable.GetText276()) & StringTable.GetText2()
                                pan.SetFullPLSName(pan.BasicNodes(2), Nothing, Nothing)

                                _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.dict(StringTable.GetText276())
                                _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.BasicNodes(2).Symmetry
                                _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.BasicNodes(2).y)
                                _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.BasicNodes(2).x
                                _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.BasicNodes(2).z
                                _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                                cursor.RowIndex += 1

                            End If

                            ' Node 3 is resolved the same way as node 2, falling back to the
                            ' pattern's GetText279 entry.
                            Dim key2 As String = StringTable.GetText0()
                            If TryResolveNodeName(girderPanel, pan.BasicNodes(3), key2) Then 'checking the bodyslope node exists or not
                                pan.dict(StringTable.GetText279()) = key2
                            Else
                                pan.dict(StringTable.GetText279()) = If(ExportOptions.UniquePatterns(ip).panels(p).dict.ContainsKey(StringTable.GetText279()), ExportOptions.UniquePatterns(ip).panels(p).dict(StringTable.GetText279()), StringTable.GetText0())
                            End If

                            ' Same single-row rule as node 2: the name must start with GetText2
                            ' and must not already be in PLSdictRow.
                            If pan.dict(StringTable.GetText279()).StartsWith(StringTable.GetText2()) And Not PLSdictRow.Contains(pan.dict(StringTable.GetText279())) Then

                                PLSdictRow.Add(pan.dict(StringTable.GetText279()))
                                pan.BasicNodes(3).PLSName = pan.dict(StringTable.GetText279())
                                pan.BasicNodes(3).FullPLSName = pan.dict(StringTable.GetText279()) & StringTable.GetText2()
                                pan.SetFullPLSName(pan.BasicNodes(3), Nothing, Nothing)

                                _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.dict(StringTable.GetText279())
                                _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.BasicNodes(3).Symmetry
                                _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.BasicNodes(3).y)
                                _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.BasicNodes(3).x
                                _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.BasicNodes(3).z
                                _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                                cursor.RowIndex += 1

                            End If

                        End If

                        ' This body-slope block runs for every matched GetText319 panel, girder or
                        ' not.
                        If pan.IsBodySlopeAdded AndAlso pan.BodySlopeNode <> StringTable.GetText0() AndAlso
                           Not IsRedundantNode(pan.BasicNodes, pan.FindNode(pan.BodySlopeNode, CType(0, Pat_Enums.NodeNameEnum), False)) Then

                            Dim bsnode As Pat_Node = pan.FindNode(pan.BodySlopeNode, CType(0, Pat_Enums.NodeNameEnum), False)
                            Dim bskey As String = Split(bsnode.Name, StringTable.GetText2())(0)
                            ' Takes the name from the pattern panel under the same key, so that
                            ' panel must hold an entry for it. No counter advances here.
                            pan.dict(bskey) = ExportOptions.UniquePatterns(ip).panels(p).dict(bskey)
                            bsnode.PLSName = pan.dict(bskey)
                            bsnode.FullPLSName = pan.dict(bskey) & StringTable.GetText2()

                            pan.SetFullPLSName(bsnode, Nothing, Nothing)

                            _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.dict(bskey)
                            _contextMapA.GetCell(cursor.RowIndex, 2).Value = bsnode.Symmetry
                            _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(bsnode.y)
                            _contextMapA.GetCell(cursor.RowIndex, 4).Value = bsnode.x
                            _contextMapA.GetCell(cursor.RowIndex, 5).Value = bsnode.z
                            _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                            cursor.RowIndex += 1

                            ' The face node is looked up only after the body-slope row is written,
                            ' so both rows sit together.
                            Dim facenode As Pat_Node = pan.FindNode(bsnode.FacePoint, CType(0, Pat_Enums.NodeNameEnum), False)

                            If Not IsRedundantNode(pan.BasicNodes, facenode) Then

                                Dim facekey As String = Split(facenode.Name, StringTable.GetText2())(0)
                                ' No BodySlopeNodeCount is used here. Both names come from the
                                ' pattern panel's dictionary under their own keys.
                                pan.dict(facekey) = ExportOptions.UniquePatterns(ip).panels(p).dict(facekey)
                                facenode.PLSName = pan.dict(facekey)
                                facenode.FullPLSName = pan.dict(facekey) & StringTable.GetText2()
                                pan.SetFullPLSName(facenode, Nothing, Nothing)

                                _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.dict(facekey)
                                _contextMapA.GetCell(cursor.RowIndex, 2).Value = facenode.Symmetry
                                _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(facenode.y)
                                _contextMapA.GetCell(cursor.RowIndex, 4).Value = facenode.x
                                _contextMapA.GetCell(cursor.RowIndex, 5).Value = facenode.z
                                _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                                cursor.RowIndex += 1

                            End If
                        End If

                        ' Maps each of the pattern's names under keys GetText284, GetText276 and
                        ' GetText279 to this panel's name, but only when neither side is GetText0.
                        ' The indexer overwrites, so if two keys share one pattern name the later
                        ' mapping wins.
                        Dim samenames As New Dictionary(Of String, String)

                        ' Each entry maps the pattern's old name to this panel's new one.
                        ' UpdateAllStartAndEndNames receives the map with p and sym1.
                        If ExportOptions.UniquePatterns(ip).panels(p).dict.ContainsKey(StringTable.GetText284()) AndAlso
                            ExportOptions.UniquePatterns(ip).panels(p).dict(StringTable.GetText284()) <> StringTable.GetText0() AndAlso
                            pan.dict.ContainsKey(StringTable.GetText284()) AndAlso
                            pan.dict(StringTable.GetText284()) <> StringTable.GetText0() Then
                            samenames(ExportOptions.UniquePatterns(ip).panels(p).dict(StringTable.GetText284())) = pan.dict(StringTable.GetText284())
                        End If

                        If ExportOptions.UniquePatterns(ip).panels(p).dict.ContainsKey(StringTable.GetText276()) AndAlso
                            ExportOptions.UniquePatterns(ip).panels(p).dict(StringTable.GetText276()) <> StringTable.GetText0() AndAlso
                            pan.dict.ContainsKey(StringTable.GetText276()) AndAlso
                            pan.dict(StringTable.GetText276()) <> StringTable.GetText0() Then

                            samenames(ExportOptions.UniquePatterns(ip).panels(p).dict(StringTable.GetText276())) = pan.dict(StringTable.GetText276())

                        End If

                        If ExportOptions.UniquePatterns(ip).panels(p).dict.ContainsKey(StringTable.GetText279()) AndAlso
                            ExportOptions.UniquePatterns(ip).panels(p).dict(StringTable.GetText279()) <> StringTable.GetText0() AndAlso
                            pan.dict.ContainsKey(StringTable.GetText279()) AndAlso
                            pan.dict(StringTable.GetText279()) <> StringTable.GetText0() Then

                            samenames(ExportOptions.UniquePatterns(ip).panels(p).dict(StringTable.GetText279())) = pan.dict(StringTable.GetText279())

                        End If

                        ' Uses the symmetry of the neighbour's node 2 when it has one, else
                        ' GetText0.
                        Dim sym1 As String = If(pansamelevel IsNot Nothing AndAlso pansamelevel.BasicNodes.Count > 2, pansamelevel.BasicNodes(2).Symmetry, StringTable.GetText0())

                        'using UniquePatterns(ip).panels(p) call panel updates existing loop values in current panel
                        pan.UpdateAllStartAndEndNames(ExportOptions.UniquePatterns(ip).panels(p), samenames, p, sym1)

                        ' Leaving here skips the tolerance test below for this pattern, and all
                        ' later patterns are never tried.
                        Exit For

                    End If

                    ' Widths are compared with EqualApprox and a tolerance of 0.00002. Base and
                    ' top heights are also compared, unless the type contains GetText260.
                    If p <= ExportOptions.UniquePatterns(ip).panels.Count - 1 AndAlso
                        (ExportOptions.UniquePatterns(ip).slopeName = _slopes(s).slopeName And
                        ExportOptions.UniquePatterns(ip).panels(p).PanelPattern = pan.PanelPattern And
                        Pat_Math.EqualApprox(ExportOptions.UniquePatterns(ip).panels(p).BaseWidthX, pan.BaseWidthX, 0.00002D) And
                        Pat_Math.EqualApprox(ExportOptions.UniquePatterns(ip).panels(p).TopWidthX, pan.TopWidthX, 0.00002D) And
                        Pat_Math.EqualApprox(ExportOptions.UniquePatterns(ip).panels(p).BaseWidthY, pan.BaseWidthY, 0.00002D) And
                        Pat_Math.EqualApprox(ExportOptions.UniquePatterns(ip).panels(p).TopWidthY, pan.TopWidthY, 0.00002D) And
                        Pat_Math.EqualApprox(ExportOptions.UniquePatterns(ip).panels(p).WidthOfGirderTran, pan.WidthOfGirderTran, 0.00002D) And
                        Pat_Math.EqualApprox(ExportOptions.UniquePatterns(ip).panels(p).WidthOfGirderLong, pan.WidthOfGirderLong, 0.00002D)) AndAlso
                        (InStr(pan.PanelType, StringTable.GetText260()) Or ((Not InStr(pan.PanelType, StringTable.GetText260())) And (Pat_Math.EqualApprox(ExportOptions.UniquePatterns(ip).panels(p).TopHeightZ, pan.TopHeightZ, 0.00002D) And Pat_Math.EqualApprox(ExportOptions.UniquePatterns(ip).panels(p).BaseHeightZ, pan.BaseHeightZ, 0.00002D)))) Then

                        ' A tolerance match marks the panel just as the GetText319 branch does, so
                        ' the unmatched block below is skipped.
                        pan.ExistFlag = True
                        Exist = True

                        pan.Viewsdict = ExportOptions.UniquePatterns(ip).panels(p).Viewsdict

                        ' A GetText246 panel takes no lower name. It only takes a bottom name,
                        ' from the previous slope or GetText272.
                        If pan.PanelType <> StringTable.GetText246() Then
                            ' The lower name comes from the same panel index in the previous
                            ' slope. If that panel is GetText246, it looks one slope further back
                            ' when that slope is still a later slope; otherwise it uses
                            ' GetText272. Example: s = SlopeCount + 2 with a GetText246 panel in
                            ' slope s - 1 takes slope s - 2's name. Slopes s - 1 and s - 2 need a
                            ' panel at index p.
                            pan.dict(StringTable.GetText284()) = If(s = SlopeCount, StringTable.GetText272(), If(_slopes(s - 1).panels(p).PanelType = StringTable.GetText246(), If(s - 1 > SlopeCount, _slopes(s - 2).panels(p).dict(StringTable.GetText253()), StringTable.GetText272()), _slopes(s - 1).panels(p).dict(StringTable.GetText253())))

                            ' Usually the previous slope already wrote and recorded this name at
                            ' its own bottom-node step, so no row is added here. A row appears
                            ' only for a name not yet written in this pass.
                            If pan.dict(StringTable.GetText284()).StartsWith(StringTable.GetText2()) And Not PLSdictRow.Contains(pan.dict(StringTable.GetText284())) Then

                                PLSdictRow.Add(pan.dict(StringTable.GetText284()))
                                pan.BasicNodes(1).PLSName = pan.dict(StringTable.GetText284())
                                pan.BasicNodes(1).FullPLSName = pan.dict(StringTable.GetText284()) & StringTable.GetText2()
                                pan.SetFullPLSName(pan.BasicNodes(1), Nothing, Nothing)

                                _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.dict(StringTable.GetText284())
                                _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.BasicNodes(1).Symmetry
                                _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.BasicNodes(1).y)
                                _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.BasicNodes(1).x
                                _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.BasicNodes(1).z
                                _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                                cursor.RowIndex += 1

                            End If

                            ' Set after the lower name above, which reads the previous slope
                            ' rather than this value.
                            pan.dict(StringTable.GetText253()) = ExportOptions.UniquePatterns(ip).panels(p).dict(StringTable.GetText253())

                        Else
                            ' Example: in the first later slope the bottom name is GetText272. In
                            ' the next slope it repeats the previous slope's bottom name at the
                            ' same index.
                            pan.dict(StringTable.GetText253()) = If(s = SlopeCount, StringTable.GetText272(), _slopes(s - 1).panels(p).dict(StringTable.GetText253()))

                        End If

                        ' flag records whether one of the renames below happened, so the
                        ' old-to-new map is applied only then.
                        Dim flag As Boolean = False
                        ' Keeps the name from before any renaming below, so
                        ' UpdateAllStartAndEndNames can map old to new.
                        Dim key As String = pan.dict(StringTable.GetText253())

                        ' The AndAlso guard stops _slopes(s + 1) from being read on the last
                        ' slope. A name starting with GetText3 is replaced by a new
                        ' PrimAuxNodesCount name when the next slope has a different name.
                        If pan.dict(StringTable.GetText253()).StartsWith(StringTable.GetText3()) And (s <> _slopes.Count - 1 AndAlso _slopes(s).slopeName <> _slopes(s + 1).slopeName) Then

                            'for top krora panel, only last strucure has patname and first stucture gets patname as bottom node 
                            pan.dict(StringTable.GetText253()) = StringTable.GetText320() & ExportOptions.PrimAuxNodesCount

                            pan.BasicNodes(0).PLSName = StringTable.GetText320() & ExportOptions.PrimAuxNodesCount
                            pan.BasicNodes(0).FullPLSName = StringTable.GetText320() & ExportOptions.PrimAuxNodesCount & StringTable.GetText2()

                            pan.SetFullPLSName(pan.BasicNodes(0), Nothing, Nothing)

                            ExportOptions.PrimAuxNodesCount += 1

                            auxNodeAdded = True
                            flag = True

                        ElseIf pan.PanelType <> StringTable.GetText246() And pan.dict(StringTable.GetText253()).StartsWith(StringTable.GetText2()) And (s <> _slopes.Count - 1 AndAlso _slopes(s).slopeName = _slopes(s + 1).slopeName) Then

                            ' When the next slope has the same name, the node gets a
                            ' FacePointNodeCount name instead, with GetText3 ending its full name
                            ' rather than GetText2.
                            pan.dict(StringTable.GetText253()) = StringTable.GetText321() & ExportOptions.FacePointNodeCount
                            pan.BasicNodes(0).PLSName = StringTable.GetText321() & ExportOptions.FacePointNodeCount
                            pan.BasicNodes(0).FullPLSName = StringTable.GetText321() & ExportOptions.FacePointNodeCount & StringTable.GetText3()

                            pan.SetFullPLSName(pan.BasicNodes(0), Nothing, Nothing)

                            ExportOptions.FacePointNodeCount += 1

                            flag = True

                        End If

                        If flag Then

                            ' The map has one entry, from the bottom name held before the rename
                            ' to the new aux or face-point name.
                            Dim dict As New Dictionary(Of String, String) From {
                                {key, pan.dict(StringTable.GetText253())}
                            }

                            ' Here 0 and GetText0 are passed, where the pattern-match call passed
                            ' p and sym1.
                            pan.UpdateAllStartAndEndNames(ExportOptions.UniquePatterns(ip).panels(p), dict, 0, StringTable.GetText0())

                        End If

                        ' Also records the name as this slope's elevation label.
                        If pan.dict(StringTable.GetText253()).StartsWith(StringTable.GetText2()) And Not PLSdictRow.Contains(pan.dict(StringTable.GetText253())) Then

                            PLSdictRow.Add(pan.dict(StringTable.GetText253()))
                            _elevationLabels(commonnodecount) = pan.dict(StringTable.GetText253())

                            pan.BasicNodes(0).PLSName = pan.dict(StringTable.GetText253())
                            pan.BasicNodes(0).FullPLSName = pan.dict(StringTable.GetText253()) & StringTable.GetText2()
                            pan.SetFullPLSName(pan.BasicNodes(0), Nothing, Nothing)

                            ' The sheet shows GetText322 for a common node, while PLSdictRow, the
                            ' dictionary, the label and the node keep the real name.
                            _contextMapA.GetCell(cursor.RowIndex, 1).Value = If(pan.IsCommonNode, StringTable.GetText322(), pan.dict(StringTable.GetText253()))
                            _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.BasicNodes(0).Symmetry
                            _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.BasicNodes(0).y)
                            _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.BasicNodes(0).x
                            _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.BasicNodes(0).z
                            _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()

                            If s = _slopes.Count - 1 Then
                                _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText273()
                                _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText273()
                                _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText273()
                                ' For a common node in the last slope, GetFixedSupportNodes
                                ' receives GetText322 as the name, since it reads column 1.
                                PLSData.GetFixedSupportNodes(CStr(_contextMapA.GetCell(cursor.RowIndex, 1).Value),
                                                             CStr(_contextMapA.GetCell(cursor.RowIndex, 2).Value))
                            End If

                            _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                            cursor.RowIndex += 1

                        End If

                        ' These two rows are written without a PLSdictRow check.
                        If InStr(pan.PanelType, StringTable.GetText260()) Then

                            'write crossarm point
                            pan.dict(StringTable.GetText276()) = ExportOptions.UniquePatterns(ip).panels(p).dict(StringTable.GetText276())
                            ' The pattern's entries are copied without a ContainsKey test, so a
                            ' GetText260 pattern panel must hold both GetText276 and GetText279.
                            pan.BasicNodes(2).PLSName = pan.dict(StringTable.GetText276())
                            pan.BasicNodes(2).FullPLSName = pan.dict(StringTable.GetText276()) & StringTable.GetText2()

                            pan.SetFullPLSName(pan.BasicNodes(2), Nothing, Nothing)

                            _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.dict(StringTable.GetText276())
                            _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.BasicNodes(2).Symmetry
                            _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.BasicNodes(2).y)
                            _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.BasicNodes(2).x
                            _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.BasicNodes(2).z
                            _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                            cursor.RowIndex += 1

                            'write bodyslopenode 
                            pan.dict(StringTable.GetText279()) = ExportOptions.UniquePatterns(ip).panels(p).dict(StringTable.GetText279())
                            pan.BasicNodes(3).PLSName = pan.dict(StringTable.GetText279())
                            pan.BasicNodes(3).FullPLSName = pan.dict(StringTable.GetText279()) & StringTable.GetText2()

                            pan.SetFullPLSName(pan.BasicNodes(3), Nothing, Nothing)

                            _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.dict(StringTable.GetText279())
                            _contextMapA.GetCell(cursor.RowIndex, 2).Value = pan.BasicNodes(3).Symmetry
                            _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(pan.BasicNodes(3).y)
                            _contextMapA.GetCell(cursor.RowIndex, 4).Value = pan.BasicNodes(3).x
                            _contextMapA.GetCell(cursor.RowIndex, 5).Value = pan.BasicNodes(3).z
                            _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                            cursor.RowIndex += 1

                        End If

                        ' Same body-slope handling as in the GetText319 branch, with names taken
                        ' from the pattern panel.
                        If pan.IsBodySlopeAdded AndAlso pan.BodySlopeNode <> StringTable.GetText0() AndAlso
                           Not IsRedundantNode(pan.BasicNodes, pan.FindNode(pan.BodySlopeNode, CType(0, Pat_Enums.NodeNameEnum), False)) Then

                            Dim bsnode As Pat_Node = pan.FindNode(pan.BodySlopeNode, CType(0, Pat_Enums.NodeNameEnum), False)
                            Dim key2 As String = Split(bsnode.Name, StringTable.GetText2())(0)
                            pan.dict(key2) = ExportOptions.UniquePatterns(ip).panels(p).dict(key2)
                            bsnode.PLSName = pan.dict(key2)
                            bsnode.FullPLSName = pan.dict(key2) & StringTable.GetText2()

                            pan.SetFullPLSName(bsnode, Nothing, Nothing)

                            _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.dict(key2)
                            _contextMapA.GetCell(cursor.RowIndex, 2).Value = bsnode.Symmetry
                            _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(bsnode.y)
                            _contextMapA.GetCell(cursor.RowIndex, 4).Value = bsnode.x
                            _contextMapA.GetCell(cursor.RowIndex, 5).Value = bsnode.z
                            _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                            cursor.RowIndex += 1

                            Dim facenode As Pat_Node = pan.FindNode(bsnode.FacePoint, CType(0, Pat_Enums.NodeNameEnum), False)

                            If Not IsRedundantNode(pan.BasicNodes, facenode) Then

                                Dim key3 As String = Split(facenode.Name, StringTable.GetText2())(0)
                                pan.dict(key3) = ExportOptions.UniquePatterns(ip).panels(p).dict(key3)
                                facenode.PLSName = pan.dict(key3)
                                facenode.FullPLSName = pan.dict(key3) & StringTable.GetText2()
                                pan.SetFullPLSName(facenode, Nothing, Nothing)

                                _contextMapA.GetCell(cursor.RowIndex, 1).Value = pan.dict(key3)
                                _contextMapA.GetCell(cursor.RowIndex, 2).Value = facenode.Symmetry
                                _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(facenode.y)
                                _contextMapA.GetCell(cursor.RowIndex, 4).Value = facenode.x
                                _contextMapA.GetCell(cursor.RowIndex, 5).Value = facenode.z
                                _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                                cursor.RowIndex += 1

                            End If
                        End If

                        Exit For

                    End If

                Next

                ' From here on, the panel is reached through _slopes(s).panels(p).
                pan = Nothing

                ' No pattern matched, so new names come from the ExportOptions counters.
                If Not _slopes(s).panels(p).ExistFlag Then
                    ' An unmatched GetText246 panel also sets the elevation label to that name.
                    If _slopes(s).panels(p).PanelType = StringTable.GetText246() Then

                        ' An unmatched GetText246 panel takes the previous slope's bottom name, or
                        ' GetText272 on the first later slope, and writes no row.
                        _slopes(s).panels(p).dict(StringTable.GetText253()) = If(s = SlopeCount, StringTable.GetText272(), _slopes(s - 1).panels(p).dict(StringTable.GetText253()))

                        _elevationLabels(commonnodecount) = _slopes(s).panels(p).dict(StringTable.GetText253())

                    Else
                        ' Reads slope s - 1, which exists because s is at least SlopeCount.
                        If _slopes(s).slopeName <> _slopes(s - 1).slopeName Then

                            ' GetText319 panels skip this block and are named by their own block
                            ' further down.
                            If _slopes(s).panels(p).PanelType <> StringTable.GetText319() Then

                                ' Example: with SlopeCount = 2, slope 2 always takes GetText272
                                ' here. Slope 3 takes it only when slope 2's panel at this index
                                ' is GetText246.
                                If s = SlopeCount Or (s - 1 = SlopeCount AndAlso _slopes(s - 1).panels(p).PanelType = StringTable.GetText246()) Then  'top node and last girderline

                                    _slopes(s).panels(p).dict(StringTable.GetText284()) = StringTable.GetText272()

                                End If

                                ' Sets ExtnFlag so that a following panel with the same slope
                                ' name, under Extnprimpointflag, can take back this
                                ' PrimAuxNodesCount number.
                                If Extnprimpointflag Or (s <> _slopes.Count - 1 AndAlso _slopes(s).slopeName <> _slopes(s + 1).slopeName) Then      ' common node for // slope structures

                                    ' When the line above has already set GetText272, this copy is
                                    ' skipped, so node 1's PLSName is not set here.
                                    If Not _slopes(s).panels(p).dict.ContainsKey(StringTable.GetText284()) Then
                                        ' Otherwise the lower name is the previous slope's bottom
                                        ' name at the same index, which must exist there.
                                        _slopes(s).panels(p).dict(StringTable.GetText284()) = _slopes(s - 1).panels(p).dict(StringTable.GetText253())

                                        _slopes(s).panels(p).BasicNodes(1).PLSName = _slopes(s).panels(p).dict(StringTable.GetText284())
                                        _slopes(s).panels(p).BasicNodes(1).FullPLSName = _slopes(s).panels(p).dict(StringTable.GetText284()) & StringTable.GetText2()
                                        _slopes(s).panels(p).SetFullPLSName(_slopes(s).panels(p).BasicNodes(1), Nothing, Nothing)
                                    End If

                                    ExtnFlag = True

                                    _slopes(s).panels(p).dict(StringTable.GetText253()) = StringTable.GetText320() & ExportOptions.PrimAuxNodesCount

                                    _slopes(s).panels(p).BasicNodes(0).PLSName = _slopes(s).panels(p).dict(StringTable.GetText253())

                                    _slopes(s).panels(p).BasicNodes(0).FullPLSName = _slopes(s).panels(p).dict(StringTable.GetText253()) & StringTable.GetText2()

                                    _slopes(s).panels(p).SetFullPLSName(_slopes(s).panels(p).BasicNodes(0), Nothing, Nothing)

                                    ' The label follows the new aux name.
                                    _elevationLabels(commonnodecount) = _slopes(s).panels(p).dict(StringTable.GetText253())

                                    ' Column 1 shows GetText322 for a common node; the dictionary
                                    ' and the label keep the aux name.
                                    _contextMapA.GetCell(cursor.RowIndex, 1).Value = If(_slopes(s).panels(p).IsCommonNode, StringTable.GetText322(), _slopes(s).panels(p).dict(StringTable.GetText253()))
                                    _contextMapA.GetCell(cursor.RowIndex, 2).Value = _slopes(s).panels(p).BasicNodes(0).Symmetry
                                    _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(_slopes(s).panels(p).BasicNodes(0).y)
                                    _contextMapA.GetCell(cursor.RowIndex, 4).Value = _slopes(s).panels(p).BasicNodes(0).x
                                    _contextMapA.GetCell(cursor.RowIndex, 5).Value = _slopes(s).panels(p).BasicNodes(0).z

                                    _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                                    _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                                    _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                                    If s = _slopes.Count - 1 Then   ' last common node
                                        _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText273()
                                        _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText273()
                                        _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText273()
                                        PLSData.GetFixedSupportNodes(CStr(_contextMapA.GetCell(cursor.RowIndex, 1).Value),
                                                                     CStr(_contextMapA.GetCell(cursor.RowIndex, 2).Value))
                                    End If

                                    _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                                    _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                                    _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                                    cursor.RowIndex += 1
                                    ' The counter advances only after the row is written. The
                                    ' face-point branch below relies on this when it steps the
                                    ' counter back by one.
                                    ExportOptions.PrimAuxNodesCount += 1
                                    auxNodeAdded = True

                                Else   ' common node for normal structures

                                    ' Face-point chain: the lower name takes the previous number.
                                    ' With FacePointNodeCount at 7, key GetText284 gets the 6
                                    ' name, key GetText253 the 7 name, and the counter ends at 8.
                                    ' No row is written in this branch.
                                    If Not _slopes(s).panels(p).dict.ContainsKey(StringTable.GetText284()) Then
                                        ' This branch runs when Extnprimpointflag is off and
                                        ' either this is the last slope or the next slope has the
                                        ' same name.
                                        _slopes(s).panels(p).dict(StringTable.GetText284()) = StringTable.GetText321() & ExportOptions.FacePointNodeCount - 1
                                    End If

                                    _slopes(s).panels(p).dict(StringTable.GetText253()) = StringTable.GetText321() & ExportOptions.FacePointNodeCount
                                    ExportOptions.FacePointNodeCount += 1

                                End If

                            End If

                        ElseIf Extnprimpointflag Then 'normal structures # common nodes

                            Dim flag As Boolean = False

                            ' Reached when the slope name equals the previous one and
                            ' Extnprimpointflag is set. GetText319 panels go to the p = 0 branch
                            ' instead.
                            If _slopes(s).panels(p).PanelType <> StringTable.GetText319() Then

                                ' A previous name starting with GetText3 is kept and flag is set,
                                ' so FacePointNodeCount is not advanced below.
                                If Not _slopes(s - 1).panels(p).dict(StringTable.GetText253()).StartsWith(StringTable.GetText3()) Then
                                    ' Only the dictionary entry changes; the previous slope's node
                                    ' PLSName stays as it was.
                                    _slopes(s - 1).panels(p).dict(StringTable.GetText253()) = StringTable.GetText321() & ExportOptions.FacePointNodeCount
                                Else
                                    flag = True
                                End If

                                ' When slope s - 1 has a GetText246 panel at this index, that
                                ' panel repeats s - 2's bottom name, so s - 2 is renamed and its
                                ' label cleared too.
                                _elevationLabels(commonnodecount + 1) = StringTable.GetText0()
                                If _slopes(s - 1).panels(p).PanelType = StringTable.GetText246() And s - 2 >= SlopeCount Then
                                    If Not _slopes(s - 2).panels(p).dict(StringTable.GetText253()).StartsWith(StringTable.GetText3()) Then
                                        _slopes(s - 2).panels(p).dict(StringTable.GetText253()) = StringTable.GetText321() & ExportOptions.FacePointNodeCount
                                    Else
                                        flag = True
                                    End If
                                    _elevationLabels(commonnodecount + 2) = StringTable.GetText0()
                                End If

                                ' Three cases decide what the row at cursor - 1 becomes. If an aux
                                ' node was just written (ExtnFlag), PrimAuxNodesCount steps back
                                ' so this node takes the same number and overwrites that aux row.
                                ' Example: the aux row took number 5 and the counter moved to 6;
                                ' it steps back to 5, the row is rewritten for this node, and the
                                ' counter returns to 6. If the previous panel matched a pattern
                                ' (Exist), the cursor moves on first, so cursor - 1 is a fresh
                                ' row. Otherwise the previous row is overwritten.
                                If ExtnFlag Then
                                    ExtnFlag = False
                                    ExportOptions.PrimAuxNodesCount -= 1
                                    Exist = False
                                ElseIf Exist Then
                                    Exist = False
                                    cursor.RowIndex += 1
                                End If

                                ' Must follow the renaming of slope s - 1 above so it picks up the
                                ' new name.
                                _slopes(s).panels(p).dict(StringTable.GetText284()) = _slopes(s - 1).panels(p).dict(StringTable.GetText253())

                                ' Example: with FacePointNodeCount at 7, slope s - 1's bottom
                                ' becomes the 7 name and the counter moves to 8. If that name
                                ' already started with GetText3, it is kept and the counter stays
                                ' at 7.
                                If Not flag Then _
                                ExportOptions.FacePointNodeCount += 1
                                _slopes(s).panels(p).dict(StringTable.GetText253()) = StringTable.GetText320() & ExportOptions.PrimAuxNodesCount
                                _elevationLabels(commonnodecount) = StringTable.GetText320() & ExportOptions.PrimAuxNodesCount

                                _slopes(s).panels(p).BasicNodes(0).PLSName = _slopes(s).panels(p).dict(StringTable.GetText253())
                                _slopes(s).panels(p).BasicNodes(0).FullPLSName = _slopes(s).panels(p).dict(StringTable.GetText253()) & StringTable.GetText2()
                                _slopes(s).panels(p).SetFullPLSName(_slopes(s).panels(p).BasicNodes(0), Nothing, Nothing)

                                ' The row at cursor - 1 is rewritten in full, so whatever it held
                                ' is replaced by this panel's bottom node.
                                _contextMapA.GetCell(cursor.RowIndex - 1, 1).Value = If(_slopes(s).panels(p).IsCommonNode, StringTable.GetText322(), _slopes(s).panels(p).dict(StringTable.GetText253()))
                                _contextMapA.GetCell(cursor.RowIndex - 1, 2).Value = _slopes(s).panels(p).BasicNodes(0).Symmetry
                                _contextMapA.GetCell(cursor.RowIndex - 1, 3).Value = -(_slopes(s).panels(p).BasicNodes(0).y)
                                _contextMapA.GetCell(cursor.RowIndex - 1, 4).Value = _slopes(s).panels(p).BasicNodes(0).x
                                _contextMapA.GetCell(cursor.RowIndex - 1, 5).Value = _slopes(s).panels(p).BasicNodes(0).z
                                _contextMapA.GetCell(cursor.RowIndex - 1, 6).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex - 1, 7).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex - 1, 8).Value = StringTable.GetText33()

                                ' last common node
                                If s = _slopes.Count - 1 Then
                                    _contextMapA.GetCell(cursor.RowIndex - 1, 6).Value = StringTable.GetText273()
                                    _contextMapA.GetCell(cursor.RowIndex - 1, 7).Value = StringTable.GetText273()
                                    _contextMapA.GetCell(cursor.RowIndex - 1, 8).Value = StringTable.GetText273()
                                    PLSData.GetFixedSupportNodes(CStr(_contextMapA.GetCell(cursor.RowIndex - 1, 1).Value),
                                                                 CStr(_contextMapA.GetCell(cursor.RowIndex - 1, 2).Value))
                                End If

                                _contextMapA.GetCell(cursor.RowIndex - 1, 9).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex - 1, 10).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex - 1, 11).Value = StringTable.GetText33()

                                ' With ExtnFlag set, the counter returns to its value from before
                                ' the step back. Otherwise it moves on to the next number.
                                ExportOptions.PrimAuxNodesCount += 1
                                auxNodeAdded = True

                            ElseIf p = 0 Then   'for wingbrace first panel (p=0)

                                ' Removes the row three above the cursor from the sheet, clears it
                                ' in the buffer, then steps the cursor back one.
                                If _slopes(s - 1).panels(0).PanelType = StringTable.GetText260() AndAlso _slopes(s - 1).panels(0).dict(StringTable.GetText253()).StartsWith(StringTable.GetText2()) Then
                                    ' The row is deleted on NodeCoordSheet directly, while every
                                    ' other write goes through the buffer.
                                    NodeCoordSheet.Row(cursor.RowIndex - 3).Delete()
                                    _contextMapA.GetRowRef(cursor.RowIndex - 3).Clear()
                                    cursor.RowIndex -= 1
                                End If

                                ' Same renaming of the previous slope's panel 0 as in the block
                                ' above, but no row is written for this panel.
                                If Not _slopes(s - 1).panels(0).dict(StringTable.GetText253()).StartsWith(StringTable.GetText3()) Then
                                    _slopes(s - 1).panels(0).dict(StringTable.GetText253()) = StringTable.GetText321() & ExportOptions.FacePointNodeCount
                                Else
                                    flag = True
                                End If
                                _elevationLabels(commonnodecount + 1) = StringTable.GetText0()
                                If _slopes(s - 1).panels(0).PanelType = StringTable.GetText246() And s - 2 >= SlopeCount Then
                                    If Not _slopes(s - 2).panels(0).dict(StringTable.GetText253()).StartsWith(StringTable.GetText3()) Then
                                        _slopes(s - 2).panels(0).dict(StringTable.GetText253()) = StringTable.GetText321() & ExportOptions.FacePointNodeCount
                                    Else
                                        flag = True
                                    End If
                                    _elevationLabels(commonnodecount + 2) = StringTable.GetText0()
                                End If

                                If Not flag Then _
                                    ExportOptions.FacePointNodeCount += 1

                                ' auxNodeAdded is set and never cleared in this method. Once any
                                ' aux node has been added, every panel reaching here steps
                                ' PrimAuxNodesCount back.
                                If auxNodeAdded Then
                                    ExportOptions.PrimAuxNodesCount -= 1
                                End If

                            End If

                        ElseIf InStr(_slopes(s).panels(p).PanelType, StringTable.GetText319()) = 0 Then   ' for intermediate panels and slopes (but not extn prim points)

                            ' Exist is cleared after use, so only the first unmatched panel after
                            ' a matched one links to the previous slope's name.
                            If (Exist Or (s > SlopeCount AndAlso _slopes(s - 1).panels(p).PanelType = StringTable.GetText246())) Then

                                _slopes(s).panels(p).dict(StringTable.GetText284()) = _slopes(s - 1).panels(p).dict(StringTable.GetText253())
                                Exist = False
                            Else
                                ' Example: with FacePointNodeCount at 4, the lower name becomes
                                ' the 3 name and the bottom the 4 name, and the counter ends at 5.
                                ' This chains the panel to the face point named just before.
                                _slopes(s).panels(p).dict(StringTable.GetText284()) = StringTable.GetText321() & ExportOptions.FacePointNodeCount - 1
                            End If

                            _slopes(s).panels(p).dict(StringTable.GetText253()) = StringTable.GetText321() & ExportOptions.FacePointNodeCount
                            ExportOptions.FacePointNodeCount += 1

                        End If

                        ' Node 2 and node 3 take the same CrossGirderNodeCount value with
                        ' different prefixes; the counter advances once for the pair.
                        If _slopes(s).panels(p).PanelType = StringTable.GetText260() Then
                            ' An unmatched GetText260 panel takes fresh node-2 and node-3 names
                            ' from CrossGirderNodeCount. Both rows are always written, with no
                            ' PLSdictRow check.
                            _slopes(s).panels(p).dict(StringTable.GetText276()) = StringTable.GetText323() & ExportOptions.CrossGirderNodeCount
                            _slopes(s).panels(p).BasicNodes(2).PLSName = _slopes(s).panels(p).dict(StringTable.GetText276())
                            _slopes(s).panels(p).BasicNodes(2).FullPLSName = _slopes(s).panels(p).dict(StringTable.GetText276()) & StringTable.GetText2()

                            _slopes(s).panels(p).SetFullPLSName(_slopes(s).panels(p).BasicNodes(2), Nothing, Nothing)

                            _contextMapA.GetCell(cursor.RowIndex, 1).Value = _slopes(s).panels(p).dict(StringTable.GetText276())
                            _contextMapA.GetCell(cursor.RowIndex, 2).Value = _slopes(s).panels(p).BasicNodes(2).Symmetry
                            _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(_slopes(s).panels(p).BasicNodes(2).y)
                            _contextMapA.GetCell(cursor.RowIndex, 4).Value = _slopes(s).panels(p).BasicNodes(2).x
                            _contextMapA.GetCell(cursor.RowIndex, 5).Value = _slopes(s).panels(p).BasicNodes(2).z
                            _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                            cursor.RowIndex += 1

                            _slopes(s).panels(p).dict(StringTable.GetText279()) = StringTable.GetText324() & ExportOptions.CrossGirderNodeCount
                            _slopes(s).panels(p).BasicNodes(3).PLSName = _slopes(s).panels(p).dict(StringTable.GetText279())
                            _slopes(s).panels(p).BasicNodes(3).FullPLSName = _slopes(s).panels(p).dict(StringTable.GetText279()) & StringTable.GetText2()

                            _slopes(s).panels(p).SetFullPLSName(_slopes(s).panels(p).BasicNodes(3), Nothing, Nothing)

                            _contextMapA.GetCell(cursor.RowIndex, 1).Value = _slopes(s).panels(p).dict(StringTable.GetText279())
                            _contextMapA.GetCell(cursor.RowIndex, 2).Value = _slopes(s).panels(p).BasicNodes(3).Symmetry
                            _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(_slopes(s).panels(p).BasicNodes(3).y)
                            _contextMapA.GetCell(cursor.RowIndex, 4).Value = _slopes(s).panels(p).BasicNodes(3).x
                            _contextMapA.GetCell(cursor.RowIndex, 5).Value = _slopes(s).panels(p).BasicNodes(3).z
                            _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                            cursor.RowIndex += 1

                            ExportOptions.CrossGirderNodeCount += 1
                        End If

                        ' An unmatched GetText319 panel gets its bottom name here. Whether a row
                        ' is written depends on Extnprimpointflag and the leg-combination flags.
                        If _slopes(s).panels(p).PanelType = StringTable.GetText319() Then

                            If Extnprimpointflag Then

                                If _slopes(s).IsLegCombination AndAlso Not _slopes(s).IsTerminalLegCombination Then
                                    ' In a non-terminal leg combination, panel 0 takes a new
                                    ' number and later panels reuse panel 0's name.
                                    ' PrimAuxNodesCount only advances when a row is written: panel
                                    ' 0 is named with number N, panel 1 writes that same N, and
                                    ' only then does the counter advance.
                                    _slopes(s).panels(p).dict(StringTable.GetText253()) = If(p = 0, StringTable.GetText320() & ExportOptions.PrimAuxNodesCount, _slopes(s).panels(0).dict(StringTable.GetText253()))
                                Else
                                    ' In every other case, each panel takes the current number.
                                    _slopes(s).panels(p).dict(StringTable.GetText253()) = StringTable.GetText320() & ExportOptions.PrimAuxNodesCount
                                End If

                                If p = 0 Then
                                    _elevationLabels(commonnodecount) = _slopes(s).panels(p).dict(StringTable.GetText253())
                                End If

                                _slopes(s).panels(p).BasicNodes(0).PLSName = _slopes(s).panels(p).dict(StringTable.GetText253())
                                _slopes(s).panels(p).BasicNodes(0).FullPLSName = _slopes(s).panels(p).dict(StringTable.GetText253()) & StringTable.GetText2()
                                _slopes(s).panels(p).SetFullPLSName(_slopes(s).panels(p).BasicNodes(0), Nothing, Nothing)

                                If Not _slopes(s).IsLegCombination OrElse
                                   _slopes(s).IsTerminalLegCombination OrElse
                                   p = 1 Then

                                    If _slopes(s).IsLegCombination AndAlso Not _slopes(s).IsTerminalLegCombination Then
                                        _slopes(s).panels(p).BasicNodes(0).Symmetry = StringTable.GetText34()
                                    End If

                                    'Common Node condition
                                    _contextMapA.GetCell(cursor.RowIndex, 1).Value = ExternalApp.CreatePLS.AddCommonNode(p, _slopes(s).panels(p).IsCommonNode, _slopes(s).panels(p).dict(StringTable.GetText253()))
                                    _contextMapA.GetCell(cursor.RowIndex, 2).Value = _slopes(s).panels(p).BasicNodes(0).Symmetry
                                    _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(_slopes(s).panels(p).BasicNodes(0).y)
                                    _contextMapA.GetCell(cursor.RowIndex, 4).Value = _slopes(s).panels(p).BasicNodes(0).x
                                    _contextMapA.GetCell(cursor.RowIndex, 5).Value = _slopes(s).panels(p).BasicNodes(0).z
                                    _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                                    _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                                    _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()

                                    If s = _slopes.Count - 1 Then
                                        _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText273()
                                        _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText273()
                                        _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText273()
                                        PLSData.GetFixedSupportNodes(CStr(_contextMapA.GetCell(cursor.RowIndex, 1).Value),
                                                                     CStr(_contextMapA.GetCell(cursor.RowIndex, 2).Value))
                                    End If

                                    _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                                    _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                                    _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                                    cursor.RowIndex += 1
                                    ExportOptions.PrimAuxNodesCount += 1

                                End If

                            ElseIf _slopes(s).IsLegCombination AndAlso Not _slopes(s).IsTerminalLegCombination Then
                                ' Same name sharing without Extnprimpointflag; FacePointNodeCount
                                ' advances only for panel 0.
                                _slopes(s).panels(p).dict(StringTable.GetText253()) = If(p = 0, StringTable.GetText321() & ExportOptions.FacePointNodeCount, _slopes(s).panels(0).dict(StringTable.GetText253()))
                                If p = 0 Then
                                    ExportOptions.FacePointNodeCount += 1
                                End If
                            Else
                                ' Without Extnprimpointflag, no row is written for the bottom
                                ' node; only the dictionary entry is set.
                                _slopes(s).panels(p).dict(StringTable.GetText253()) = StringTable.GetText321() & ExportOptions.FacePointNodeCount
                                ExportOptions.FacePointNodeCount += 1
                            End If

                            Dim pansamelevel As Panel = FindAdjacentPanel(s, p, True)
                            Dim girderPanel As Panel = FindNearestPanel(s, p, True)

                            If _slopes(s).panels(p).HasGirder Then
                                If pansamelevel Is Nothing Then
                                    ' With no neighbour at this level, the previous slope's panel
                                    ' 0 supplies the names.
                                    pansamelevel = _slopes(s - 1).panels(0)
                                End If
                                ' A girder panel takes its lower, node-2 and node-3 names from
                                ' that panel's bottom, GetText276 and GetText279 entries, and
                                ' writes no rows.
                                _slopes(s).panels(p).dict(StringTable.GetText284()) = pansamelevel.dict(StringTable.GetText253())
                                _slopes(s).panels(p).dict(StringTable.GetText276()) = pansamelevel.dict(StringTable.GetText276())
                                _slopes(s).panels(p).dict(StringTable.GetText279()) = pansamelevel.dict(StringTable.GetText279())
                            Else
                                If s = SlopeCount OrElse pansamelevel Is Nothing OrElse Not pansamelevel.dict.ContainsKey(StringTable.GetText253()) Then
                                    _slopes(s).panels(p).dict(StringTable.GetText284()) = StringTable.GetText272()
                                Else
                                    _slopes(s).panels(p).dict(StringTable.GetText284()) = pansamelevel.dict(StringTable.GetText253())
                                End If

                                ' Only panel 0 resolves or creates the node 2 and node 3 names;
                                ' later panels copy them from panel 0.
                                If p = 0 Then
                                    Dim girderNodeAdded As Boolean = False
                                    Dim flangeName As String = StringTable.GetText0()
                                    Dim slopeNodeName As String = StringTable.GetText0()
                                    ' Both names are resolved before either is written. A found
                                    ' node 2 with a missing node 3 still gives node 3 a new name
                                    ' and a row of its own.
                                    Dim flangeFound As Boolean = TryResolveNodeName(girderPanel, _slopes(s).panels(p).BasicNodes(2), flangeName)
                                    Dim slopeNodeFound As Boolean = TryResolveNodeName(girderPanel, _slopes(s).panels(p).BasicNodes(3), slopeNodeName)

                                    If flangeFound Then
                                        _slopes(s).panels(p).dict(StringTable.GetText276()) = flangeName
                                    Else
                                        ' Example: with CrossGirderNodeCount at 2, node 2 becomes
                                        ' GetText323 & 2 and node 3 GetText324 & 2, after which
                                        ' the counter moves to 3.
                                        _slopes(s).panels(p).dict(StringTable.GetText276()) = StringTable.GetText323() & ExportOptions.CrossGirderNodeCount
                                        _slopes(s).panels(p).BasicNodes(2).PLSName = _slopes(s).panels(p).dict(StringTable.GetText276())
                                        _slopes(s).panels(p).BasicNodes(2).FullPLSName = _slopes(s).panels(p).dict(StringTable.GetText276()) & StringTable.GetText2()
                                        _slopes(s).panels(p).SetFullPLSName(_slopes(s).panels(p).BasicNodes(2), Nothing, Nothing)

                                        _contextMapA.GetCell(cursor.RowIndex, 1).Value = _slopes(s).panels(p).dict(StringTable.GetText276())
                                        _contextMapA.GetCell(cursor.RowIndex, 2).Value = _slopes(s).panels(p).BasicNodes(2).Symmetry
                                        _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(_slopes(s).panels(p).BasicNodes(2).y)
                                        _contextMapA.GetCell(cursor.RowIndex, 4).Value = _slopes(s).panels(p).BasicNodes(2).x
                                        _contextMapA.GetCell(cursor.RowIndex, 5).Value = _slopes(s).panels(p).BasicNodes(2).z
                                        _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                                        _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                                        _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                                        _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                                        _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                                        _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                                        cursor.RowIndex += 1
                                        girderNodeAdded = True
                                    End If

                                    If slopeNodeFound Then
                                        _slopes(s).panels(p).dict(StringTable.GetText279()) = slopeNodeName
                                    Else
                                        _slopes(s).panels(p).dict(StringTable.GetText279()) = StringTable.GetText324() & ExportOptions.CrossGirderNodeCount
                                        _slopes(s).panels(p).BasicNodes(3).PLSName = _slopes(s).panels(p).dict(StringTable.GetText279())
                                        _slopes(s).panels(p).BasicNodes(3).FullPLSName = _slopes(s).panels(p).dict(StringTable.GetText279()) & StringTable.GetText2()
                                        _slopes(s).panels(p).SetFullPLSName(_slopes(s).panels(p).BasicNodes(3), Nothing, Nothing)

                                        _contextMapA.GetCell(cursor.RowIndex, 1).Value = _slopes(s).panels(p).dict(StringTable.GetText279())
                                        _contextMapA.GetCell(cursor.RowIndex, 2).Value = _slopes(s).panels(p).BasicNodes(3).Symmetry
                                        _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(_slopes(s).panels(p).BasicNodes(3).y)
                                        _contextMapA.GetCell(cursor.RowIndex, 4).Value = _slopes(s).panels(p).BasicNodes(3).x
                                        _contextMapA.GetCell(cursor.RowIndex, 5).Value = _slopes(s).panels(p).BasicNodes(3).z
                                        _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                                        _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                                        _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                                        _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                                        _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                                        _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                                        cursor.RowIndex += 1
                                        girderNodeAdded = True
                                    End If

                                    ' Both new nodes share one number, so the counter advances
                                    ' once.
                                    If girderNodeAdded Then
                                        ExportOptions.CrossGirderNodeCount += 1
                                    End If
                                Else
                                    ' Panel 0's dictionary must already hold both keys when a
                                    ' later panel of the same slope reaches this point.
                                    _slopes(s).panels(p).dict(StringTable.GetText276()) = _slopes(s).panels(0).dict(StringTable.GetText276())
                                    _slopes(s).panels(p).dict(StringTable.GetText279()) = _slopes(s).panels(0).dict(StringTable.GetText279())
                                End If
                            End If
                        End If

                        ' curPanel holds the unmatched panel for the body-slope step and is
                        ' cleared afterwards.
                        Dim curPanel As Panel = _slopes(s).panels(p)
                        ' This block runs for unmatched panels of any type and draws new numbers,
                        ' unlike the matched branches, which copy names from the pattern.
                        If curPanel.IsBodySlopeAdded AndAlso curPanel.BodySlopeNode <> StringTable.GetText0() AndAlso
                           Not IsRedundantNode(curPanel.BasicNodes, curPanel.FindNode(curPanel.BodySlopeNode, CType(0, Pat_Enums.NodeNameEnum), False)) Then

                            Dim bsnode As Pat_Node = curPanel.FindNode(curPanel.BodySlopeNode, CType(0, Pat_Enums.NodeNameEnum), False)
                            Dim bskey As String = Split(bsnode.Name, StringTable.GetText2())(0)
                            ' Same pairing and counting as for body slopes in the first pass.
                            curPanel.dict(bskey) = StringTable.GetText274() & ExportOptions.BodySlopeNodeCount
                            bsnode.PLSName = curPanel.dict(bskey)
                            bsnode.FullPLSName = curPanel.dict(bskey) & StringTable.GetText2()
                            curPanel.SetFullPLSName(bsnode, Nothing, Nothing)

                            _contextMapA.GetCell(cursor.RowIndex, 1).Value = curPanel.dict(bskey)
                            _contextMapA.GetCell(cursor.RowIndex, 2).Value = bsnode.Symmetry
                            _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(bsnode.y)
                            _contextMapA.GetCell(cursor.RowIndex, 4).Value = bsnode.x
                            _contextMapA.GetCell(cursor.RowIndex, 5).Value = bsnode.z
                            _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                            _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                            cursor.RowIndex += 1

                            Dim facenode As Pat_Node = curPanel.FindNode(bsnode.FacePoint, CType(0, Pat_Enums.NodeNameEnum), False)
                            If Not IsRedundantNode(curPanel.BasicNodes, facenode) Then
                                Dim facekey As String = Split(facenode.Name, StringTable.GetText2())(0)
                                curPanel.dict(facekey) = StringTable.GetText275() & ExportOptions.BodySlopeNodeCount
                                facenode.PLSName = curPanel.dict(facekey)
                                facenode.FullPLSName = curPanel.dict(facekey) & StringTable.GetText2()
                                curPanel.SetFullPLSName(facenode, Nothing, Nothing)

                                _contextMapA.GetCell(cursor.RowIndex, 1).Value = curPanel.dict(facekey)
                                _contextMapA.GetCell(cursor.RowIndex, 2).Value = facenode.Symmetry
                                _contextMapA.GetCell(cursor.RowIndex, 3).Value = -(facenode.y)
                                _contextMapA.GetCell(cursor.RowIndex, 4).Value = facenode.x
                                _contextMapA.GetCell(cursor.RowIndex, 5).Value = facenode.z
                                _contextMapA.GetCell(cursor.RowIndex, 6).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 7).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 8).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 9).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 10).Value = StringTable.GetText33()
                                _contextMapA.GetCell(cursor.RowIndex, 11).Value = StringTable.GetText33()
                                cursor.RowIndex += 1
                            End If
                            ' Advances once per body-slope pair, continuing from where the first
                            ' pass left off.
                            ExportOptions.BodySlopeNodeCount += 1
                        End If
                        curPanel = Nothing

                    End If
                End If

                ' Only the last panel's ExistFlag decides: the slope becomes a pattern when that
                ' panel matched none. The Contains check stops it from being added twice.
                If (Not _slopes(s).panels(p).ExistFlag And s >= SlopeCount) AndAlso p = _slopes(s).panels.Count - 1 AndAlso Not ExportOptions.UniquePatterns.Contains(_slopes(s)) Then
                    ExportOptions.UniquePatterns.Add(_slopes(s))
                End If

            Next

        Next

        ' Row and non-blank cell counts are taken before Flush and are used only for the log.
        Dim LastRowIndex As Integer = _contextMapA.RowCount
        ' Despite its name, this holds the count of non-blank cells, not a column index.
        Dim LastColumnIndex As Integer = _contextMapA.NonBlankCellCount

        LogTimedSummary(NodeCoordSheet.Name, StringTable.GetText325(), st, LastRowIndex, 11, LastColumnIndex, 0, 1, True)

        ' Writes the buffered cells to the sheet. The buffer is dropped right after, so nothing
        ' below may use _contextMapA.
        RunLoggedStep(NodeCoordSheet.Name, LastRowIndex, 11, LastColumnIndex, 0, 1, AddressOf _contextMapA.Flush)

        _contextMapA = Nothing

        ' BuildGhostGraph runs after the flush, once every node name above has been set.
        RunTimedStep(StringTable.GetText326(), AddressOf BuildGhostGraph)

        ' The cursor's AdvanceRowIndex runs as a timed step after the sheet has been written.
        RunTimedStep(StringTable.GetText327(), AddressOf cursor.AdvanceRowIndex)
        ' AddPrimaryNodesForTOW works on NodeCoordSheet itself, after the buffer has been written
        ' out.
        If IsOptiTower Then
            ' AddPrimaryNodesForTOW runs only when IsOptiTower is set, as the last timed step.
            RunTimedStep(StringTable.GetText328(), Sub() PLSData.AddPrimaryNodesForTOW(NodeCoordSheet))
        End If

    End Sub

#End Region

End Class
End Namespace
