' Writes plain-text export files for an external program from worksheet data and from an
' extension's node and member lists. WriteInlineReport copies rows from three worksheets and two
' fixed cells of a fourth into the file at GlobalProperties.InlPath. WriteEqpReport and
' WriteCanReport write short fixed files to EqpPath and CanPath. WriteExtensionSection writes one
' extension's blocks to a writer the caller opens and closes, and buffers each block in a
' StringBuilder so its count line can be written before its rows. AppendMemberLines adds mirrored
' copies of each node or member and raises the same counter, and all text layout comes from
' StringTable format strings.
Imports ClosedXML.Excel
Imports System.IO
Imports System.Text
Imports StringResources

Partial Public Class CreatePLS

#Region "Export plates"
    ''' <summary>
    ''' Builds the file as a header, then a Connection, a Member and a Plate section, then a fixed
    ''' trailer and repeated closing blocks. Each section starts with its row count and writes two
    ''' lines per row, so the count line always matches the rows that follow.
    ''' </summary>
    Private Shared Sub WriteInlineReport(Joint As IXLWorksheet, Member As IXLWorksheet, Connection As IXLWorksheet, Plate As IXLWorksheet)
        ' Passing False truncates any existing file, so every call rewrites the whole report
        ' rather than adding to it.
        Dim strmWrtr As New StreamWriter(GlobalProperties.InlPath, False)
        strmWrtr.WriteLine(StringTable.GetString150() + GlobalProperties.InlPath + StringTable.GetString5())
        strmWrtr.WriteLine(StringTable.GetString151())
        strmWrtr.WriteLine(StringTable.GetString152())
        ' Only row 14 of the Joint sheet is read, and its column 1 value fills two placeholders of
        ' this format.
        strmWrtr.WriteLine(String.Format(StringTable.GetString153(), Joint.Cell(14, 1).Value, Joint.Cell(14, 1).Value, Joint.Cell(14, 3).Value))
        strmWrtr.WriteLine(String.Format(StringTable.GetString154(), Joint.Cell(14, 1).Value, Joint.Cell(14, 3).Value))
        strmWrtr.WriteLine(StringTable.GetString155())

        ' LastRowUsed is Nothing on an empty sheet, which gives a count of 0 and skips the loop.
        ' Otherwise the count is the last used row number rather than the number of filled rows.
        ' For example, a last used row of 5 writes "5" plus the suffix and then ten lines, blank
        ' rows included, because the loop starts at row 1.
        Dim mLastRow As Integer = If(Connection.LastRowUsed Is Nothing, 0, Connection.LastRowUsed.RowNumber)
        strmWrtr.WriteLine(mLastRow & StringTable.GetString156())
        For i = 1 To mLastRow
            ' Columns are passed in the order 1, 6, 3, 5, 4, so the placeholder order in
            ' GetString157 does not follow the sheet's column order.
            strmWrtr.WriteLine(String.Format(StringTable.GetString157(), Connection.Cell(i, 1).Value, Connection.Cell(i, 6).Value, Connection.Cell(i, 3).Value, Connection.Cell(i, 5).Value, Connection.Cell(i, 4).Value))
            ' The second line of each Connection row holds column 9 only.
            strmWrtr.WriteLine(String.Format(StringTable.GetString158(), Connection.Cell(i, 9).Value))
        Next
        strmWrtr.WriteLine(StringTable.GetString159())

        ' Uses the same count-then-rows pattern on the Member sheet. Its second line per row takes
        ' column 13 instead of 9.
        Dim pConnLastRow As Integer = If(Member.LastRowUsed Is Nothing, 0, Member.LastRowUsed.RowNumber)
        strmWrtr.WriteLine(pConnLastRow & StringTable.GetString160())
        For i = 1 To pConnLastRow
            strmWrtr.WriteLine(String.Format(StringTable.GetString161(), Member.Cell(i, 1).Value, Member.Cell(i, 6).Value, Member.Cell(i, 3).Value, Member.Cell(i, 5).Value, Member.Cell(i, 4).Value))
            strmWrtr.WriteLine(String.Format(StringTable.GetString158(), Member.Cell(i, 13).Value))
        Next
        strmWrtr.WriteLine(StringTable.GetString162())

        ' Plate rows use column 1 and columns 3 through 10 in sheet order, and column 2 is not
        ' written.
        Dim pPckLastRow As Integer = If(Plate.LastRowUsed Is Nothing, 0, Plate.LastRowUsed.RowNumber)
        strmWrtr.WriteLine(pPckLastRow & StringTable.GetString163())
        For i = 1 To pPckLastRow
            strmWrtr.WriteLine(String.Format(StringTable.GetString164(), Plate.Cell(i, 1).Value, Plate.Cell(i, 3).Value, Plate.Cell(i, 4).Value, Plate.Cell(i, 5).Value, Plate.Cell(i, 6).Value, Plate.Cell(i, 7).Value, Plate.Cell(i, 8).Value, Plate.Cell(i, 9).Value, Plate.Cell(i, 10).Value))
            ' Shares the GetString158 format with the other two sections and fills it from column
            ' 13.
            strmWrtr.WriteLine(String.Format(StringTable.GetString158(), Plate.Cell(i, 13).Value))
        Next
        strmWrtr.WriteLine(StringTable.GetString165())
        strmWrtr.WriteLine(StringTable.GetString166())
        strmWrtr.WriteLine(StringTable.GetString167())
        strmWrtr.WriteLine(StringTable.GetString168())

        ' The InlPath is written again inside the trailer, so the file names itself both at its
        ' start and here.
        strmWrtr.WriteLine(StringTable.GetString143() + GlobalProperties.InlPath + StringTable.GetString5())
        strmWrtr.WriteLine(StringTable.GetString136())
        strmWrtr.WriteLine(StringTable.GetString137())
        strmWrtr.WriteLine(StringTable.GetString138())
        strmWrtr.WriteLine(StringTable.GetString144())
        strmWrtr.WriteLine(StringTable.GetString140())
        ' The loop variable is not used in the body, so the same two lines are written five times,
        ' once for each value from 2 to 6.
        For i = 2 To 6
            strmWrtr.WriteLine(StringTable.GetString143() + GlobalProperties.InlPath + StringTable.GetString5())
            strmWrtr.WriteLine(StringTable.GetString169())
        Next
        strmWrtr.WriteLine()

        ' Closing flushes the buffered writer, and the file is complete on disk only after this
        ' call.
        strmWrtr.Close()
    End Sub

    ''' <summary>
    ''' Overwrites EqpPath with four fixed lines and embeds the path twice, once in the header and
    ''' once in the trailer.
    ''' </summary>
    Private Shared Sub WriteEqpReport()
        Dim strmWrtr As New StreamWriter(GlobalProperties.EqpPath, False)
        strmWrtr.WriteLine(StringTable.GetString170() + GlobalProperties.EqpPath + StringTable.GetString5())
        strmWrtr.WriteLine(StringTable.GetString171())
        strmWrtr.WriteLine(StringTable.GetString143() + GlobalProperties.EqpPath + StringTable.GetString5())
        strmWrtr.WriteLine(StringTable.GetString149())
        strmWrtr.Close()
    End Sub
    ''' <summary>
    ''' Follows the same pattern as WriteEqpReport for CanPath, with its own header and body strings
    ''' and the same closing line.
    ''' </summary>
    Private Shared Sub WriteCanReport()
        Dim strmWrtr As New StreamWriter(GlobalProperties.CanPath, False)
        strmWrtr.WriteLine(StringTable.GetString172() + GlobalProperties.CanPath + StringTable.GetString5())
        strmWrtr.WriteLine(StringTable.GetString173())
        strmWrtr.WriteLine(StringTable.GetString143() + GlobalProperties.CanPath + StringTable.GetString5())
        strmWrtr.WriteLine(StringTable.GetString149())
        strmWrtr.Close()
    End Sub

#Region "Export members"
    ''' <summary>
    ''' Writes a header with the extension's coordinates and then four blocks in a fixed order:
    ''' unique nodes, primary nodes, secondary nodes and angle members. Each block is a count line
    ''' followed by its buffered records. A flag of 0 adds one final line, and HeightDiff only fills
    ''' a header placeholder.
    ''' </summary>
    Private Shared Sub WriteExtensionSection(ByRef strmWrtr As StreamWriter, Ed As ExtensionData, Optional flag As Integer = 0, Optional HeightDiff As Decimal = 0)
        Dim CommonSB As New StringBuilder
        Dim lcount As Integer = 0

        ' X and Y of the start and end points go through Math.Abs while Z stays signed. StartZ and
        ' EndZ each fill two placeholders.
        strmWrtr.WriteLine(String.Format(StringTable.GetString174(), Ed.ExtnName, flag, Ed.StartZ, Ed.EndZ, HeightDiff, Ed.DiffY, Ed.DiffX, Math.Abs(Ed.StartY), Math.Abs(Ed.StartX), Ed.StartZ, Math.Abs(Ed.EndY), Math.Abs(Ed.EndX), Ed.EndZ))
        strmWrtr.WriteLine(StringTable.GetString175())
        ' Deduplicates by JointLabel, so only the first node with a given label gets a base
        ' record. AppendMemberLines is still called for every list entry, so entries with a
        ' repeated label can still add mirrored records.
        Dim AlreadyAdded As New List(Of String)
        Dim UniqueJoint As PrimaryNodes
        For i = 0 To Ed.UniqueNodesList.Count - 1
            UniqueJoint = Ed.UniqueNodesList(i)
            If Not (AlreadyAdded.Contains(UniqueJoint.JointLabel)) Then
                AlreadyAdded.Add(UniqueJoint.JointLabel)
                ' IsCommonDiaNode picks which of two suffixes follows the label in this first
                ' line.
                CommonSB.AppendLine(String.Format(StringTable.GetString176(), UniqueJoint.JointLabel, If(UniqueJoint.IsCommonDiaNode, StringTable.GetString177(), StringTable.GetString39())))
                CommonSB.AppendLine(UniqueJoint.DispString)
                CommonSB.AppendLine(String.Format(StringTable.GetString35(), UniqueJoint.X, UniqueJoint.Y, UniqueJoint.Z, UniqueJoint.Distance))
                ' Symmetry is translated through LookupCode against the GetString37 table before
                ' it is written. The mirrored copies in AppendMemberLines write fixed lines
                ' instead.
                CommonSB.AppendLine(String.Format(StringTable.GetString36(), LookupCode(StringTable.GetString37(), UniqueJoint.Symmetry)))
                CommonSB.AppendLine(String.Format(StringTable.GetString38(), UniqueJoint.Ratio))
                lcount += 1
            End If
            UniqueJoint = Nothing
            ' lcount is passed ByRef, so mirrored copies add to the same counter that the block's
            ' count line reports. For example, a node whose Symmetry equals the GetString66 value
            ' contributes 1 base record plus 3 copies, which makes 4.
            AppendMemberLines(CommonSB, Ed.UniqueNodesList(i), lcount)
        Next
        ' The count is known only after the loop, which is why the records are buffered and
        ' written after this line.
        strmWrtr.WriteLine(lcount & StringTable.GetString33())
        strmWrtr.Write(CommonSB.ToString())


        ' Each primary node is written without deduplication, and the buffer and counter are reset
        ' so this block's count excludes the unique nodes.
        CommonSB = New StringBuilder
        lcount = 0
        Dim PrimaryNode As PrimaryNodes
        For i = 0 To Ed.PrimaryNodesList.Count - 1
            PrimaryNode = Ed.PrimaryNodesList(i)
            ' The label format GetString178 differs from the unique-node format GetString176, so
            ' the two node kinds are written differently.
            CommonSB.AppendLine(String.Format(StringTable.GetString178(), PrimaryNode.JointLabel))
            CommonSB.AppendLine(PrimaryNode.DispString)
            CommonSB.AppendLine(String.Format(StringTable.GetString35(), PrimaryNode.X, PrimaryNode.Y, PrimaryNode.Z, PrimaryNode.Distance))
            CommonSB.AppendLine(String.Format(StringTable.GetString36(), LookupCode(StringTable.GetString37(), PrimaryNode.Symmetry)))
            CommonSB.AppendLine(String.Format(StringTable.GetString38(), PrimaryNode.Ratio))
            lcount += 1
            PrimaryNode = Nothing
            AppendMemberLines(CommonSB, Ed.PrimaryNodesList(i), lcount)
        Next
        strmWrtr.WriteLine(lcount & StringTable.GetString33())
        strmWrtr.Write(CommonSB.ToString())

        CommonSB = New StringBuilder
        lcount = 0
        Dim SecondaryNode As SecondaryNodes
        For i = 0 To Ed.SecondaryNodesList.Count - 1
            SecondaryNode = Ed.SecondaryNodesList(i)
            ' Secondary nodes write their StartName, EndName and Ratio through GetString42 instead
            ' of the ratio-only GetString38 line.
            CommonSB.AppendLine(String.Format(StringTable.GetString34(), SecondaryNode.JointLabel))
            CommonSB.AppendLine(SecondaryNode.DispString)
            CommonSB.AppendLine(String.Format(StringTable.GetString35(), SecondaryNode.X, SecondaryNode.Y, SecondaryNode.Z, SecondaryNode.Distance))
            CommonSB.AppendLine(String.Format(StringTable.GetString36(), LookupCode(StringTable.GetString37(), SecondaryNode.Symmetry)))
            CommonSB.AppendLine(String.Format(StringTable.GetString42(), SecondaryNode.StartName, SecondaryNode.EndName, SecondaryNode.Ratio))
            lcount += 1
            SecondaryNode = Nothing
            AppendMemberLines(CommonSB, Ed.SecondaryNodesList(i), lcount)
        Next
        ' The count suffix GetString41 differs from the node blocks' GetString33. A blank line
        ' follows only this block.
        strmWrtr.WriteLine(lcount & StringTable.GetString41())
        strmWrtr.Write(CommonSB.ToString())
        strmWrtr.WriteLine()

        CommonSB = New StringBuilder
        lcount = 0
        Dim mem As AngleMembers
        For i = 0 To Ed.AngleMembersList.Count - 1
            mem = Ed.AngleMembersList(i)

            ' Every base member label gets the GetString39 suffix, while the mirrored copies in
            ' AppendMemberLines use other suffixes.
            CommonSB.AppendLine(mem.MemLabel + StringTable.GetString39())
            ' An end name that matches a unique node's label loses its last character and gets the
            ' GetString39 suffix. For example, a 4-character name keeps its first 3 characters
            ' plus that suffix, and a name with no match is written unchanged.
            CommonSB.AppendLine(If(Ed.UniqueNodesList.Any(Function(x) (x.JointLabel = mem.StartName)), mem.StartName.Remove(mem.StartName.Length - 1) + StringTable.GetString39(), mem.StartName))
            CommonSB.AppendLine(If(Ed.UniqueNodesList.Any(Function(x) (x.JointLabel = mem.EndName)), mem.EndName.Remove(mem.EndName.Length - 1) + StringTable.GetString39(), mem.EndName))
            CommonSB.AppendLine(mem.BoltType)
            CommonSB.AppendLine(String.Format(StringTable.GetString44(), mem.GroupLabel, mem.Section))
            CommonSB.AppendLine(String.Format(StringTable.GetString45(), LookupCode(StringTable.GetString37(), mem.Symmetry), mem.EccCode, mem.RestCode, mem.RLX, mem.RLY, mem.RLZ))
            CommonSB.AppendLine(String.Format(StringTable.GetString46(), mem.BoltCount, mem.HoleCount, mem.ShearPlanes, LookupCode(StringTable.GetString47(), mem.ConnectLeg)))
            CommonSB.AppendLine(StringTable.GetString48())
            lcount += 1
            ' The unique-node list is passed so the mirrored copies can look up each end's node
            ' and rename the ends to match.
            AppendMemberLines(CommonSB, Ed.AngleMembersList(i), lcount, Ed.UniqueNodesList)
        Next
        ' The count covers base members and their mirrored copies, and it is written before the
        ' buffered records.
        strmWrtr.WriteLine(lcount & StringTable.GetString43())
        strmWrtr.Write(CommonSB.ToString())

        ' Two closing lines are written, then GetString23 once more, so that line appears twice in
        ' a row.
        strmWrtr.WriteLine(StringTable.GetString179())
        strmWrtr.WriteLine(StringTable.GetString23())

        strmWrtr.WriteLine(StringTable.GetString23())
        ' The default flag of 0 adds the GetString180 line, and any other value leaves it out.
        If flag = 0 Then
            strmWrtr.WriteLine(StringTable.GetString180())
        End If
    End Sub
    ''' <summary>
    ''' Dispatches on the runtime type of the joint: PrimaryNodes, SecondaryNodes or AngleMembers.
    ''' Any other type adds nothing. A Symmetry equal to GetString70 adds a Y-mirrored copy and
    ''' GetString71 adds an X-mirrored copy. GetString66 adds both of those plus a copy mirrored in
    ''' X and Y, so each call adds 0 to 3 records and raises lcount once per record.
    ''' </summary>
    Private Shared Sub AppendMemberLines(ByRef CommonSB As StringBuilder, joint As Object, ByRef lcount As Integer, Optional UniqueNodes As List(Of PrimaryNodes) = Nothing)
        If TypeOf joint Is PrimaryNodes Then
            Dim pnode = CType(joint, PrimaryNodes)
            If (pnode.Symmetry = StringTable.GetString70() Or pnode.Symmetry = StringTable.GetString66()) Then
                ' Each primary copy has its own label format (GetString181, GetString183 or
                ' GetString185), so the three mirrors stay distinguishable.
                CommonSB.AppendLine(String.Format(StringTable.GetString181(), pnode.JointLabel))
                CommonSB.AppendLine(pnode.DispString)
                ' Only Y is negated, and Z and Distance are kept.
                CommonSB.AppendLine(String.Format(StringTable.GetString35(), pnode.X, -pnode.Y, pnode.Z, pnode.Distance))
                ' A fixed line stands in for the symmetry lookup line of the base record.
                CommonSB.AppendLine(StringTable.GetString182())
                CommonSB.AppendLine(String.Format(StringTable.GetString38(), pnode.Ratio))
                lcount += 1
            End If
            If (pnode.Symmetry = StringTable.GetString71() Or pnode.Symmetry = StringTable.GetString66()) Then
                CommonSB.AppendLine(String.Format(StringTable.GetString183(), pnode.JointLabel))
                CommonSB.AppendLine(pnode.DispString)
                ' Only X is negated for this copy.
                CommonSB.AppendLine(String.Format(StringTable.GetString35(), -pnode.X, pnode.Y, pnode.Z, pnode.Distance))
                CommonSB.AppendLine(StringTable.GetString184())
                CommonSB.AppendLine(String.Format(StringTable.GetString38(), pnode.Ratio))
                lcount += 1
            End If
            If (pnode.Symmetry = StringTable.GetString66()) Then
                CommonSB.AppendLine(String.Format(StringTable.GetString185(), pnode.JointLabel))
                CommonSB.AppendLine(pnode.DispString)
                ' Both X and Y are negated, which mirrors the node through the Z axis.
                CommonSB.AppendLine(String.Format(StringTable.GetString35(), -pnode.X, -pnode.Y, pnode.Z, pnode.Distance))
                CommonSB.AppendLine(StringTable.GetString186())
                CommonSB.AppendLine(String.Format(StringTable.GetString38(), pnode.Ratio))
                lcount += 1
            End If
            pnode = Nothing
        ElseIf TypeOf joint Is SecondaryNodes Then
            Dim snode = CType(joint, SecondaryNodes)
            If (snode.Symmetry = StringTable.GetString70() Or snode.Symmetry = StringTable.GetString66()) Then
                ' Secondary copies reuse the base label format GetString34 with the unchanged
                ' label. Only the coordinates and the fixed symmetry line mark them as mirrors.
                CommonSB.AppendLine(String.Format(StringTable.GetString34(), snode.JointLabel))
                CommonSB.AppendLine(snode.DispString)
                CommonSB.AppendLine(String.Format(StringTable.GetString35(), snode.X, -snode.Y, snode.Z, snode.Distance))
                CommonSB.AppendLine(StringTable.GetString182())
                CommonSB.AppendLine(String.Format(StringTable.GetString42(), snode.StartName, snode.EndName, snode.Ratio))
                lcount += 1
            End If
            If (snode.Symmetry = StringTable.GetString71() Or snode.Symmetry = StringTable.GetString66()) Then
                CommonSB.AppendLine(String.Format(StringTable.GetString34(), snode.JointLabel))
                CommonSB.AppendLine(snode.DispString)
                ' X is negated and Y is kept, so this is the X-mirrored copy of the secondary
                ' node.
                CommonSB.AppendLine(String.Format(StringTable.GetString35(), -snode.X, snode.Y, snode.Z, snode.Distance))
                CommonSB.AppendLine(StringTable.GetString184())
                CommonSB.AppendLine(String.Format(StringTable.GetString42(), snode.StartName, snode.EndName, snode.Ratio))
                lcount += 1
            End If
            If (snode.Symmetry = StringTable.GetString66()) Then
                CommonSB.AppendLine(String.Format(StringTable.GetString34(), snode.JointLabel))
                CommonSB.AppendLine(snode.DispString)
                ' Both X and Y are negated, and StartName and EndName are written as in the base
                ' record.
                CommonSB.AppendLine(String.Format(StringTable.GetString35(), -snode.X, -snode.Y, snode.Z, snode.Distance))
                CommonSB.AppendLine(StringTable.GetString186())
                CommonSB.AppendLine(String.Format(StringTable.GetString42(), snode.StartName, snode.EndName, snode.Ratio))
                lcount += 1
            End If
            snode = Nothing
        ElseIf TypeOf joint Is AngleMembers Then
            Dim angMbr As AngleMembers = joint
            ' Finds each end's unique node by exact label, and gets Nothing when there is no
            ' match. UniqueNodes must be supplied whenever joint is an AngleMembers, and the only
            ' such call in WriteExtensionSection passes it.
            Dim pnode1 As PrimaryNodes = UniqueNodes.FirstOrDefault(Function(x) (x.JointLabel = angMbr.StartName))
            Dim pnode2 As PrimaryNodes = UniqueNodes.FirstOrDefault(Function(x) (x.JointLabel = angMbr.EndName))
            If (angMbr.Symmetry = StringTable.GetString70() Or angMbr.Symmetry = StringTable.GetString66()) Then
                ' The Y-mirrored member gets the GetString67 suffix. The end names below are
                ' rewritten so that the copy connects to the matching mirrored nodes.
                CommonSB.AppendLine(angMbr.MemLabel + StringTable.GetString67())
                If pnode1 IsNot Nothing Then
                    ' If the name already ends with the GetString68 suffix, its last character
                    ' becomes GetString69 when the node's Symmetry contains GetString67. Otherwise
                    ' it becomes GetString68, which leaves the name as it was.
                    If (angMbr.StartName.EndsWith(StringTable.GetString68())) Then
                        CommonSB.AppendLine(angMbr.StartName.Remove(angMbr.StartName.Length - 1) + If(pnode1.Symmetry.Contains(StringTable.GetString67()), StringTable.GetString69(), StringTable.GetString68()))
                    ElseIf pnode1.Symmetry.Contains(StringTable.GetString67()) Then
                        ' When the node is mirrored in this direction, a trailing GetString67 is
                        ' turned back into GetString39. Any other last character is replaced by
                        ' GetString67.
                        If (angMbr.StartName.Last().ToString() = StringTable.GetString67()) Then
                            CommonSB.AppendLine(angMbr.StartName.Remove(angMbr.StartName.Length - 1) + StringTable.GetString39())
                        Else
                            CommonSB.AppendLine(angMbr.StartName.Remove(angMbr.StartName.Length - 1) + StringTable.GetString67())
                        End If
                    Else
                        ' A node that WasSecondary has its last character replaced by GetString39,
                        ' and otherwise the name is kept unchanged.
                        CommonSB.AppendLine(If(pnode1.WasSecondary, angMbr.StartName.Remove(angMbr.StartName.Length - 1) + StringTable.GetString39(), angMbr.StartName))
                    End If
                Else
                    CommonSB.AppendLine(angMbr.StartName)
                End If
                ' The EndName follows the same rules as StartName, using pnode2.
                If pnode2 IsNot Nothing Then
                    If (angMbr.EndName.EndsWith(StringTable.GetString68())) Then
                        CommonSB.AppendLine(angMbr.EndName.Remove(angMbr.EndName.Length - 1) + If(pnode2.Symmetry.Contains(StringTable.GetString67()), StringTable.GetString69(), StringTable.GetString68()))
                    ElseIf pnode2.Symmetry.Contains(StringTable.GetString67()) Then
                        If (angMbr.EndName.Last().ToString() = StringTable.GetString67()) Then
                            CommonSB.AppendLine(angMbr.EndName.Remove(angMbr.EndName.Length - 1) + StringTable.GetString39())
                        Else
                            CommonSB.AppendLine(angMbr.EndName.Remove(angMbr.EndName.Length - 1) + StringTable.GetString67())
                        End If
                    Else
                        CommonSB.AppendLine(If(pnode2.WasSecondary, angMbr.EndName.Remove(angMbr.EndName.Length - 1) + StringTable.GetString39(), angMbr.EndName))
                    End If
                Else
                    CommonSB.AppendLine(angMbr.EndName)
                End If
                CommonSB.AppendLine(angMbr.BoltType)
                CommonSB.AppendLine(String.Format(StringTable.GetString44(), angMbr.GroupLabel, angMbr.Section))
                ' GetString187 leaves out the symmetry lookup that GetString45 has in the base
                ' record, so the copy's line has one placeholder fewer.
                CommonSB.AppendLine(String.Format(StringTable.GetString187(), angMbr.EccCode, angMbr.RestCode, angMbr.RLX, angMbr.RLY, angMbr.RLZ))
                CommonSB.AppendLine(String.Format(StringTable.GetString46(), angMbr.BoltCount, angMbr.HoleCount, angMbr.ShearPlanes, LookupCode(StringTable.GetString47(), angMbr.ConnectLeg)))
                CommonSB.AppendLine(StringTable.GetString48())
                lcount += 1
            End If
            If (angMbr.Symmetry = StringTable.GetString71() Or angMbr.Symmetry = StringTable.GetString66()) Then
                ' The X-mirrored member gets the GetString68 suffix, and its end-name rules mirror
                ' the Y case with GetString67 and GetString68 swapped.
                CommonSB.AppendLine(angMbr.MemLabel + StringTable.GetString68())
                If pnode1 IsNot Nothing Then
                    If (angMbr.StartName.EndsWith(StringTable.GetString67())) Then
                        ' A name ending in GetString67 keeps all its characters and gains one
                        ' more, either GetString68 or GetString77. For example, a 4-character name
                        ' becomes 5 characters, unlike the other branches, which replace the last
                        ' character.
                        CommonSB.AppendLine(angMbr.StartName + If(pnode1.Symmetry.Contains(StringTable.GetString68()), StringTable.GetString68(), StringTable.GetString77()))
                    ElseIf pnode1.Symmetry.Contains(StringTable.GetString68()) Then
                        If (angMbr.StartName.Last().ToString() = StringTable.GetString68()) Then
                            CommonSB.AppendLine(angMbr.StartName.Remove(angMbr.StartName.Length - 1) + StringTable.GetString39())
                        Else
                            CommonSB.AppendLine(angMbr.StartName.Remove(angMbr.StartName.Length - 1) + StringTable.GetString68())
                        End If
                    Else
                        ' The fallback is the same WasSecondary rule as in the Y-mirrored copy.
                        CommonSB.AppendLine(If(pnode1.WasSecondary, angMbr.StartName.Remove(angMbr.StartName.Length - 1) + StringTable.GetString39(), angMbr.StartName))
                    End If
                Else
                    CommonSB.AppendLine(angMbr.StartName)
                End If
                If pnode2 IsNot Nothing Then
                    If (angMbr.EndName.EndsWith(StringTable.GetString67())) Then
                        CommonSB.AppendLine(angMbr.EndName + If(pnode2.Symmetry.Contains(StringTable.GetString68()), StringTable.GetString68(), StringTable.GetString77()))
                    ElseIf pnode2.Symmetry.Contains(StringTable.GetString68()) Then
                        If (angMbr.EndName.Last().ToString() = StringTable.GetString68()) Then
                            CommonSB.AppendLine(angMbr.EndName.Remove(angMbr.EndName.Length - 1) + StringTable.GetString39())
                        Else
                            CommonSB.AppendLine(angMbr.EndName.Remove(angMbr.EndName.Length - 1) + StringTable.GetString68())
                        End If
                    Else
                        CommonSB.AppendLine(If(pnode2.WasSecondary, angMbr.EndName.Remove(angMbr.EndName.Length - 1) + StringTable.GetString39(), angMbr.EndName))
                    End If
                Else
                    CommonSB.AppendLine(angMbr.EndName)
                End If
                CommonSB.AppendLine(angMbr.BoltType)
                CommonSB.AppendLine(String.Format(StringTable.GetString44(), angMbr.GroupLabel, angMbr.Section))
                ' Uses its own format GetString188 for the code line of the X-mirrored copy.
                CommonSB.AppendLine(String.Format(StringTable.GetString188(), angMbr.EccCode, angMbr.RestCode, angMbr.RLX, angMbr.RLY, angMbr.RLZ))
                CommonSB.AppendLine(String.Format(StringTable.GetString46(), angMbr.BoltCount, angMbr.HoleCount, angMbr.ShearPlanes, LookupCode(StringTable.GetString47(), angMbr.ConnectLeg)))
                CommonSB.AppendLine(StringTable.GetString48())
                lcount += 1
            End If
            If (angMbr.Symmetry = StringTable.GetString66()) Then
                ' The copy mirrored in both axes exists only for the GetString66 value and gets
                ' the GetString69 suffix.
                CommonSB.AppendLine(angMbr.MemLabel + StringTable.GetString69())
                If pnode1 IsNot Nothing Then
                    ' If the node itself has a copy in both axes, a last character of GetString67
                    ' becomes GetString68 and GetString68 becomes GetString67. Any other last
                    ' character becomes GetString69.
                    If (pnode1.Symmetry.Contains(StringTable.GetString69())) Then
                        If (angMbr.StartName.Last().ToString() = StringTable.GetString67()) Then
                            CommonSB.AppendLine(angMbr.StartName.Remove(angMbr.StartName.Length - 1) + StringTable.GetString68())
                        ElseIf (angMbr.StartName.Last().ToString() = StringTable.GetString68()) Then
                            CommonSB.AppendLine(angMbr.StartName.Remove(angMbr.StartName.Length - 1) + StringTable.GetString67())
                        Else
                            CommonSB.AppendLine(angMbr.StartName.Remove(angMbr.StartName.Length - 1) + StringTable.GetString69())
                        End If
                    ElseIf (pnode1.Symmetry.Contains(StringTable.GetString67())) Then
                        CommonSB.AppendLine(angMbr.StartName.Remove(angMbr.StartName.Length - 1) + StringTable.GetString67())
                    ElseIf (pnode1.Symmetry.Contains(StringTable.GetString68())) Then
                        CommonSB.AppendLine(angMbr.StartName.Remove(angMbr.StartName.Length - 1) + StringTable.GetString68())
                    Else
                        ' The fallback is the same WasSecondary rule, where a node with no
                        ' matching mirror keeps its name unless it WasSecondary.
                        CommonSB.AppendLine(If(pnode1.WasSecondary, angMbr.StartName.Remove(angMbr.StartName.Length - 1) + StringTable.GetString39(), angMbr.StartName))
                    End If
                Else
                    CommonSB.AppendLine(angMbr.StartName)
                End If
                If pnode2 IsNot Nothing Then
                    ' The EndName follows the same three-way rule, using pnode2.
                    If (pnode2.Symmetry.Contains(StringTable.GetString69())) Then
                        If (angMbr.EndName.Last().ToString() = StringTable.GetString67()) Then
                            CommonSB.AppendLine(angMbr.EndName.Remove(angMbr.EndName.Length - 1) + StringTable.GetString68())
                        ElseIf (angMbr.EndName.Last().ToString() = StringTable.GetString68()) Then
                            CommonSB.AppendLine(angMbr.EndName.Remove(angMbr.EndName.Length - 1) + StringTable.GetString67())
                        Else
                            CommonSB.AppendLine(angMbr.EndName.Remove(angMbr.EndName.Length - 1) + StringTable.GetString69())
                        End If
                    ElseIf (pnode2.Symmetry.Contains(StringTable.GetString67())) Then
                        CommonSB.AppendLine(angMbr.EndName.Remove(angMbr.EndName.Length - 1) + StringTable.GetString67())
                    ElseIf (pnode2.Symmetry.Contains(StringTable.GetString68())) Then
                        CommonSB.AppendLine(angMbr.EndName.Remove(angMbr.EndName.Length - 1) + StringTable.GetString68())
                    Else
                        CommonSB.AppendLine(If(pnode2.WasSecondary, angMbr.EndName.Remove(angMbr.EndName.Length - 1) + StringTable.GetString39(), angMbr.EndName))
                    End If
                Else
                    CommonSB.AppendLine(angMbr.EndName)
                End If
                CommonSB.AppendLine(angMbr.BoltType)
                CommonSB.AppendLine(String.Format(StringTable.GetString44(), angMbr.GroupLabel, angMbr.Section))
                ' GetString189 is the third per-copy variant of the code line, one for each
                ' mirror.
                CommonSB.AppendLine(String.Format(StringTable.GetString189(), angMbr.EccCode, angMbr.RestCode, angMbr.RLX, angMbr.RLY, angMbr.RLZ))
                CommonSB.AppendLine(String.Format(StringTable.GetString46(), angMbr.BoltCount, angMbr.HoleCount, angMbr.ShearPlanes, LookupCode(StringTable.GetString47(), angMbr.ConnectLeg)))
                CommonSB.AppendLine(StringTable.GetString48())
                ' Each member copy counts once, like the node copies, so the block's count in
                ' WriteExtensionSection stays equal to the records written.
                lcount += 1
            End If
        End If
    End Sub
#End Region


#End Region

End Class
