' Loads tower geometry rows from ClosedXML worksheets into the shared GlobalProperties node lists
' and into the per-combination G_FamilyManagerList entries, and builds text blocks that describe
' nodes and angle groups. AddSecondaryNodesForTOW walks each node row once. It routes the row by
' its Z value (column 18) and its X/Y signs into global, panel and leg-corner lists, and appends a
' report entry for every row wherever it was routed. AddAngleGroupsForTOW formats each angle-group
' row into a line. When it runs for the last of several tower combinations, it also rewrites the
' first combination's file, placing a freshly formatted angle block between the text kept before
' and after that file's angle section. TowerCombID must be set before either method runs, because
' it picks the routing branches and the family manager entry.
Imports StringResources

Partial Public Class CreatePLS

    ''' <summary>
    ''' One-based index of the current tower combination. The value 1 also fills the global primary
    ''' and secondary lists, any value above 0 selects G_FamilyManagerList(TowerCombID - 1), and the
    ''' angle method compares it with the total combination count to detect the last combination.
    ''' </summary>
    Public TowerCombID As Integer
    ''' <summary>
    ''' Both report builders are replaced with new instances each time their method runs, so each
    ''' holds only the text of the most recent sheet.
    ''' </summary>
    Private _nodeReport As System.Text.StringBuilder
    Private _angleReport As System.Text.StringBuilder
    ''' <summary>
    ''' Assigned only inside the last-combination branch of AddAngleGroupsForTOW. In other calls it
    ''' keeps whatever an earlier call left, possibly Nothing.
    ''' </summary>
    Private _firstCombAngleReport As System.Text.StringBuilder

    ''' <summary>
    ''' Column 1 is the joint label and columns 16, 17 and 18 are X, Y and Z, converted with CDec.
    ''' Column 7 is compared with GetString55 to decide whether the label also goes into a
    ''' FixedSupportNodesFm list. One row can land in several lists at once: the global lists, the Z
    ''' = 0 set, the family's panel, and up to four leg corners.
    ''' </summary>
    Public Sub AddSecondaryNodesForTOW(ByVal _xlSecondaryNodes As ClosedXML.Excel.IXLWorksheet)
        _nodeReport = New System.Text.StringBuilder
        ' The count is written at the top of the report before the loop, and every row from 1 to
        ' this number is treated as data.
        Dim LastCountSecNodes As Integer = _xlSecondaryNodes.LastRowUsed.RowNumber
        _nodeReport.AppendLine(LastCountSecNodes.ToString + StringTable.GetString41())
        For i As Integer = 1 To LastCountSecNodes
            ' For the first combination only, nodes with Z < 0 become primary nodes in
            ' G_PrimaryNodesList and nodes with Z >= 0 go into G_SecondaryNodesList. Other
            ' combinations skip this block and add only their Z = 0 nodes globally through the
            ' check further down.
            If TowerCombID = 1 Then
                If _xlSecondaryNodes.Cell(i, 18).Value < 0 Then
                    GlobalProperties.G_PrimaryNodesList.Add(New PrimaryNodes(CStr(_xlSecondaryNodes.Cell(i, 1).Value), CStr(_xlSecondaryNodes.Cell(i, 2).Value),
                                                                          CDec(_xlSecondaryNodes.Cell(i, 16).Value), CDec(_xlSecondaryNodes.Cell(i, 17).Value), CDec(_xlSecondaryNodes.Cell(i, 18).Value),
                                                                          CStr(_xlSecondaryNodes.Cell(i, 7).Value), CStr(_xlSecondaryNodes.Cell(i, 5).Value), CStr(_xlSecondaryNodes.Cell(i, 6).Value), True))

                    ' Rows whose column 7 differs from GetString55 add their label suffixed with
                    ' GetString39. The same test repeats for the panel and for each matching leg
                    ' corner, so one row can append its label to a family's FixedSupportNodesFm
                    ' more than once.
                    If _xlSecondaryNodes.Cell(i, 7).Value <> StringTable.GetString55() Then
                        GlobalProperties.G_FixedSupportNodesFm.Add(CStr(_xlSecondaryNodes.Cell(i, 1).Value & StringTable.GetString39()))
                    End If
                Else
                    GlobalProperties.G_SecondaryNodesList.Add(New SecondaryNodes(CStr(_xlSecondaryNodes.Cell(i, 1).Value), CStr(_xlSecondaryNodes.Cell(i, 2).Value), CStr(_xlSecondaryNodes.Cell(i, 3).Value), CStr(_xlSecondaryNodes.Cell(i, 4).Value),
                                                                               CDec(_xlSecondaryNodes.Cell(i, 16).Value), CDec(_xlSecondaryNodes.Cell(i, 17).Value), CDec(_xlSecondaryNodes.Cell(i, 18).Value),
                                                                               CDec(_xlSecondaryNodes.Cell(i, 5).Value), CDec(_xlSecondaryNodes.Cell(i, 6).Value), CStr(_xlSecondaryNodes.Cell(i, 7).Value)))

                End If
            End If
            ' Nodes exactly at Z = 0 are gathered into G_SecondaryNodesList while the common
            ' diaphragm status is NotAdded or InProcess. Setting it to InProcess lets later rows
            ' and later combinations keep adding. Once the status is set to any other value, this
            ' block adds nothing.
            If _xlSecondaryNodes.Cell(i, 18).Value = 0 AndAlso (GlobalProperties.G_CommonDiaphragmStatus = GlobalProperties.AddStatus.NotAdded Or GlobalProperties.G_CommonDiaphragmStatus = GlobalProperties.AddStatus.InProcess) Then
                GlobalProperties.G_CommonDiaphragmStatus = GlobalProperties.AddStatus.InProcess
                ' Deduplicating by JointLabel is needed because the first combination already
                ' added its Z = 0 rows in the Else branch above, and a later combination's sheet
                ' may repeat a label that is already present.
                If Not GlobalProperties.G_SecondaryNodesList.Any(Function(o) o.JointLabel = CStr(_xlSecondaryNodes.Cell(i, 1).Value)) Then
                    GlobalProperties.G_SecondaryNodesList.Add(New SecondaryNodes(CStr(_xlSecondaryNodes.Cell(i, 1).Value), CStr(_xlSecondaryNodes.Cell(i, 2).Value), CStr(_xlSecondaryNodes.Cell(i, 3).Value), CStr(_xlSecondaryNodes.Cell(i, 4).Value),
                                                                               CDec(_xlSecondaryNodes.Cell(i, 16).Value), CDec(_xlSecondaryNodes.Cell(i, 17).Value), CDec(_xlSecondaryNodes.Cell(i, 18).Value),
                                                                               CDec(_xlSecondaryNodes.Cell(i, 5).Value), CDec(_xlSecondaryNodes.Cell(i, 6).Value), CStr(_xlSecondaryNodes.Cell(i, 7).Value)))
                End If
            End If
            ' With TowerCombID at 0 or below, a row reaches only the Z = 0 global check above and
            ' the report below.
            If TowerCombID > 0 Then


                ' TowerCombID is one-based while the list is zero-based, so combination 1 uses
                ' element 0.
                With GlobalProperties.G_FamilyManagerList(TowerCombID - 1)
                    ' The panel takes nodes between its EndZ and zero, both bounds inclusive. For
                    ' example, with Panel.EndZ = -10, Z values of 0, -4 and -10 qualify, while -12
                    ' does not.
                    If .Panel IsNot Nothing AndAlso (_xlSecondaryNodes.Cell(i, 18).Value <= 0 And _xlSecondaryNodes.Cell(i, 18).Value >= .Panel.EndZ) Then
                        ' A Z = 0 node is marked IsCommonDiaNode and gets False as the last
                        ' constructor argument, while every other node in range gets True. Only
                        ' nodes strictly below zero are also copied into the panel's
                        ' PrimaryNodesList just below.
                        .Panel.UniqueNodesList.Add(New PrimaryNodes(CStr(_xlSecondaryNodes.Cell(i, 1).Value), CStr(_xlSecondaryNodes.Cell(i, 2).Value),
                                                                       CDec(_xlSecondaryNodes.Cell(i, 16).Value), CDec(_xlSecondaryNodes.Cell(i, 17).Value),
                                                                       CDec(_xlSecondaryNodes.Cell(i, 18).Value), CStr(_xlSecondaryNodes.Cell(i, 7).Value),
                                                                       CStr(_xlSecondaryNodes.Cell(i, 5).Value), CStr(_xlSecondaryNodes.Cell(i, 6).Value), Not _xlSecondaryNodes.Cell(i, 18).Value = 0) With {.IsCommonDiaNode = (_xlSecondaryNodes.Cell(i, 18).Value = 0)})

                        If _xlSecondaryNodes.Cell(i, 18).Value < 0 Then

                            .Panel.PrimaryNodesList.Add(New PrimaryNodes(CStr(_xlSecondaryNodes.Cell(i, 1).Value), CStr(_xlSecondaryNodes.Cell(i, 2).Value),
                                                                         CDec(_xlSecondaryNodes.Cell(i, 16).Value), CDec(_xlSecondaryNodes.Cell(i, 17).Value), CDec(_xlSecondaryNodes.Cell(i, 18).Value),
                                                                         CStr(_xlSecondaryNodes.Cell(i, 7).Value), CStr(_xlSecondaryNodes.Cell(i, 5).Value), CStr(_xlSecondaryNodes.Cell(i, 6).Value), True))

                        End If

                        If _xlSecondaryNodes.Cell(i, 7).Value <> StringTable.GetString55() Then
                            .FixedSupportNodesFm.Add(CStr(_xlSecondaryNodes.Cell(i, 1).Value & StringTable.GetString39()))
                        End If

                    End If


                    '---------------------Add Nodes for Leg Panels----------------------------

                    If .HasLegPanel Then
                        ' Each leg corner takes nodes from the panel's EndZ down to that corner's
                        ' own EndZ. A node at Panel.EndZ, matched through EqualApprox, is taken by
                        ' every corner whose range it fits. Below that level, the X/Y signs pick
                        ' the quadrant: here X >= 0 and Y >= 0. Because the sign bounds are
                        ' inclusive, a node on an axis, such as X = 0, Y = 5, fits both corner 1
                        ' and corner 4.
                        If _xlSecondaryNodes.Cell(i, 18).Value <= .Panel?.EndZ And _xlSecondaryNodes.Cell(i, 18).Value >= .LegCorner1.EndZ And (EqualApprox(CDec(_xlSecondaryNodes.Cell(i, 18).Value), CDec(.Panel?.EndZ)) Or (_xlSecondaryNodes.Cell(i, 16).Value >= 0 And _xlSecondaryNodes.Cell(i, 17).Value >= 0)) Then

                            .LegCorner1.UniqueNodesList.Add(New PrimaryNodes(CStr(_xlSecondaryNodes.Cell(i, 1).Value), CStr(_xlSecondaryNodes.Cell(i, 2).Value),
                                                                       CDec(_xlSecondaryNodes.Cell(i, 16).Value), CDec(_xlSecondaryNodes.Cell(i, 17).Value),
                                                                       CDec(_xlSecondaryNodes.Cell(i, 18).Value), CStr(_xlSecondaryNodes.Cell(i, 7).Value),
                                                                       CStr(_xlSecondaryNodes.Cell(i, 5).Value), CStr(_xlSecondaryNodes.Cell(i, 6).Value), True))

                            ' Only nodes strictly below Panel.EndZ become primary nodes of the
                            ' corner, so nodes at the shared end level stay in the corner's unique
                            ' list alone.
                            If _xlSecondaryNodes.Cell(i, 18).Value < .Panel?.EndZ Then
                                .LegCorner1.PrimaryNodesList.Add(New PrimaryNodes(CStr(_xlSecondaryNodes.Cell(i, 1).Value), CStr(_xlSecondaryNodes.Cell(i, 2).Value),
                                                                          CDec(_xlSecondaryNodes.Cell(i, 16).Value), CDec(_xlSecondaryNodes.Cell(i, 17).Value), CDec(_xlSecondaryNodes.Cell(i, 18).Value),
                                                                          CStr(_xlSecondaryNodes.Cell(i, 7).Value), CStr(_xlSecondaryNodes.Cell(i, 5).Value), CStr(_xlSecondaryNodes.Cell(i, 6).Value), True))
                            End If
                            If _xlSecondaryNodes.Cell(i, 7).Value <> StringTable.GetString55() Then
                                .FixedSupportNodesFm.Add(CStr(_xlSecondaryNodes.Cell(i, 1).Value & StringTable.GetString39()))
                            End If
                        End If

                        ' Same test as corner 1, but the quadrant is X >= 0 and Y <= 0, so Y = 0
                        ' nodes can match both corners 1 and 2.
                        If _xlSecondaryNodes.Cell(i, 18).Value <= .Panel?.EndZ And _xlSecondaryNodes.Cell(i, 18).Value >= .LegCorner2.EndZ And
                            (EqualApprox(CDec(_xlSecondaryNodes.Cell(i, 18).Value), CDec(.Panel?.EndZ)) Or (_xlSecondaryNodes.Cell(i, 16).Value >= 0 And _xlSecondaryNodes.Cell(i, 17).Value <= 0)) Then

                            .LegCorner2.UniqueNodesList.Add(New PrimaryNodes(CStr(_xlSecondaryNodes.Cell(i, 1).Value), CStr(_xlSecondaryNodes.Cell(i, 2).Value),
                                                                               CDec(_xlSecondaryNodes.Cell(i, 16).Value), CDec(_xlSecondaryNodes.Cell(i, 17).Value),
                                                                               CDec(_xlSecondaryNodes.Cell(i, 18).Value), CStr(_xlSecondaryNodes.Cell(i, 7).Value),
                                                                               CStr(_xlSecondaryNodes.Cell(i, 5).Value), CStr(_xlSecondaryNodes.Cell(i, 6).Value), True))
                            If _xlSecondaryNodes.Cell(i, 18).Value < .Panel?.EndZ Then

                                .LegCorner2.PrimaryNodesList.Add(New PrimaryNodes(CStr(_xlSecondaryNodes.Cell(i, 1).Value), CStr(_xlSecondaryNodes.Cell(i, 2).Value),
                                                                          CDec(_xlSecondaryNodes.Cell(i, 16).Value), CDec(_xlSecondaryNodes.Cell(i, 17).Value), CDec(_xlSecondaryNodes.Cell(i, 18).Value),
                                                                          CStr(_xlSecondaryNodes.Cell(i, 7).Value), CStr(_xlSecondaryNodes.Cell(i, 5).Value), CStr(_xlSecondaryNodes.Cell(i, 6).Value), True))
                            End If
                            If _xlSecondaryNodes.Cell(i, 7).Value <> StringTable.GetString55() Then
                                .FixedSupportNodesFm.Add(CStr(_xlSecondaryNodes.Cell(i, 1).Value & StringTable.GetString39()))
                            End If
                        End If

                        ' Same test with the quadrant X <= 0 and Y <= 0.
                        If _xlSecondaryNodes.Cell(i, 18).Value <= .Panel?.EndZ And _xlSecondaryNodes.Cell(i, 18).Value >= .LegCorner3.EndZ And
                            (EqualApprox(CDec(_xlSecondaryNodes.Cell(i, 18).Value), CDec(.Panel?.EndZ)) Or (_xlSecondaryNodes.Cell(i, 16).Value <= 0 And _xlSecondaryNodes.Cell(i, 17).Value <= 0)) Then

                            .LegCorner3.UniqueNodesList.Add(New PrimaryNodes(CStr(_xlSecondaryNodes.Cell(i, 1).Value), CStr(_xlSecondaryNodes.Cell(i, 2).Value),
                                                                               CDec(_xlSecondaryNodes.Cell(i, 16).Value), CDec(_xlSecondaryNodes.Cell(i, 17).Value),
                                                                               CDec(_xlSecondaryNodes.Cell(i, 18).Value), CStr(_xlSecondaryNodes.Cell(i, 7).Value),
                                                                               CStr(_xlSecondaryNodes.Cell(i, 5).Value), CStr(_xlSecondaryNodes.Cell(i, 6).Value), True))
                            If _xlSecondaryNodes.Cell(i, 18).Value < .Panel?.EndZ Then

                                .LegCorner3.PrimaryNodesList.Add(New PrimaryNodes(CStr(_xlSecondaryNodes.Cell(i, 1).Value), CStr(_xlSecondaryNodes.Cell(i, 2).Value),
                                                                          CDec(_xlSecondaryNodes.Cell(i, 16).Value), CDec(_xlSecondaryNodes.Cell(i, 17).Value), CDec(_xlSecondaryNodes.Cell(i, 18).Value),
                                                                          CStr(_xlSecondaryNodes.Cell(i, 7).Value), CStr(_xlSecondaryNodes.Cell(i, 5).Value), CStr(_xlSecondaryNodes.Cell(i, 6).Value), True))
                            End If
                            If _xlSecondaryNodes.Cell(i, 7).Value <> StringTable.GetString55() Then
                                .FixedSupportNodesFm.Add(CStr(_xlSecondaryNodes.Cell(i, 1).Value & StringTable.GetString39()))
                            End If
                        End If

                        ' Same test with the quadrant X <= 0 and Y >= 0, which closes the ring of
                        ' corners back to corner 1 along Y = 0 and X = 0.
                        If _xlSecondaryNodes.Cell(i, 18).Value <= .Panel?.EndZ And _xlSecondaryNodes.Cell(i, 18).Value >= .LegCorner4.EndZ And
                        (EqualApprox(CDec(_xlSecondaryNodes.Cell(i, 18).Value), CDec(.Panel?.EndZ)) Or (_xlSecondaryNodes.Cell(i, 16).Value <= 0 And _xlSecondaryNodes.Cell(i, 17).Value >= 0)) Then

                            .LegCorner4.UniqueNodesList.Add(New PrimaryNodes(CStr(_xlSecondaryNodes.Cell(i, 1).Value), CStr(_xlSecondaryNodes.Cell(i, 2).Value),
                                                                           CDec(_xlSecondaryNodes.Cell(i, 16).Value), CDec(_xlSecondaryNodes.Cell(i, 17).Value),
                                                                           CDec(_xlSecondaryNodes.Cell(i, 18).Value), CStr(_xlSecondaryNodes.Cell(i, 7).Value),
                                                                           CStr(_xlSecondaryNodes.Cell(i, 5).Value), CStr(_xlSecondaryNodes.Cell(i, 6).Value), True))
                            If _xlSecondaryNodes.Cell(i, 18).Value < .Panel?.EndZ Then

                                .LegCorner4.PrimaryNodesList.Add(New PrimaryNodes(CStr(_xlSecondaryNodes.Cell(i, 1).Value), CStr(_xlSecondaryNodes.Cell(i, 2).Value),
                                                                          CDec(_xlSecondaryNodes.Cell(i, 16).Value), CDec(_xlSecondaryNodes.Cell(i, 17).Value), CDec(_xlSecondaryNodes.Cell(i, 18).Value),
                                                                          CStr(_xlSecondaryNodes.Cell(i, 7).Value), CStr(_xlSecondaryNodes.Cell(i, 5).Value), CStr(_xlSecondaryNodes.Cell(i, 6).Value), True))
                            End If
                            If _xlSecondaryNodes.Cell(i, 7).Value <> StringTable.GetString55() Then
                                .FixedSupportNodesFm.Add(CStr(_xlSecondaryNodes.Cell(i, 1).Value & StringTable.GetString39()))
                            End If
                        End If

                    End If
                    '--------------------------------------------------------------------------

                End With


            End If

            ' Every row is reported, whatever TowerCombID is and whichever lists it joined. Each
            ' entry has five lines: the name, one of two fixed lines chosen by the same column 7
            ' test used for the support lists, the coordinates with column 6, the column 2 code
            ' translated through LookupCode with table GetString37, and columns 3, 4 and 5.
            _nodeReport.AppendLine(String.Format(StringTable.GetString34(), _xlSecondaryNodes.Cell(i, 1).Value))   'Node Name
            If _xlSecondaryNodes.Cell(i, 7).Value = StringTable.GetString55() Then
                _nodeReport.AppendLine(StringTable.GetString56())
            Else
                _nodeReport.AppendLine(StringTable.GetString57())
            End If
            _nodeReport.AppendLine(String.Format(StringTable.GetString35(), _xlSecondaryNodes.Cell(i, 16).Value, _xlSecondaryNodes.Cell(i, 17).Value, _xlSecondaryNodes.Cell(i, 18).Value, _xlSecondaryNodes.Cell(i, 6).Value))
            _nodeReport.AppendLine(String.Format(StringTable.GetString36(), LookupCode(StringTable.GetString37(), CStr(_xlSecondaryNodes.Cell(i, 2).Value))))
            _nodeReport.AppendLine(String.Format(StringTable.GetString42(), _xlSecondaryNodes.Cell(i, 3).Value, _xlSecondaryNodes.Cell(i, 4).Value, _xlSecondaryNodes.Cell(i, 5).Value))
        Next
    End Sub

    ''' <summary>
    ''' Formats the angle-group rows into _angleReport. On the last of several combinations, it also
    ''' rewrites the first combination's file so that its angle block comes from
    ''' FirstTowCombAngSheet.
    ''' </summary>
    Public Sub AddAngleGroupsForTOW(ByVal _xlAngleGroups As ClosedXML.Excel.IXLWorksheet, ByVal FirstTowCombAngSheet As ClosedXML.Excel.IXLWorksheet, ByVal GlobalTowerCombCount As Integer)
        _angleReport = New System.Text.StringBuilder
        Dim LastCount As Integer = _xlAngleGroups.LastRowUsed.RowNumber
        _angleReport.AppendLine(LastCount.ToString + StringTable.GetString60())
        For j As Integer = 1 To LastCount 'Adding Angle Groups
            ' Columns are written in the order 1, 2, 4, 5, 3, followed by columns 6, 7 and 8, each
            ' translated through its own LookupCode table, and finally column 9 divided by 100, so
            ' a cell holding 85 is written as 0.85.
            _angleReport.AppendLine(CStr(StringTable.GetString5() & _xlAngleGroups.Cell(j, 1).Value & StringTable.GetString25() & _xlAngleGroups.Cell(j, 2).Value & StringTable.GetString25() & _xlAngleGroups.Cell(j, 4).Value & StringTable.GetString25() & _xlAngleGroups.Cell(j, 5).Value &
                          StringTable.GetString25() & _xlAngleGroups.Cell(j, 3).Value & StringTable.GetString26() & LookupCode(StringTable.GetString61(), CStr(_xlAngleGroups.Cell(j, 6).Value)) & StringTable.GetString27() & LookupCode(StringTable.GetString62(), CStr(_xlAngleGroups.Cell(j, 7).Value)) &
                          StringTable.GetString27() & LookupCode(StringTable.GetString63(), CStr(_xlAngleGroups.Cell(j, 8).Value)) & StringTable.GetString27() & _xlAngleGroups.Cell(j, 9).Value / 100))
        Next
        ' Runs only when a first-combination sheet is given, there is more than one combination,
        ' and this call is for the last one. And evaluates both sides, but if any part fails, the
        ' rewrite is skipped.
        If FirstTowCombAngSheet IsNot Nothing AndAlso GlobalTowerCombCount > 1 And TowerCombID = GlobalTowerCombCount Then
            Dim s As String
            Dim sb As New Text.StringBuilder
            Dim sb1 As New Text.StringBuilder
            Dim Variable1 As Boolean = False
            Dim Variable2 As Boolean = False
            ' The whole file is read into memory before the StreamWriter below opens it with
            ' append False, which truncates it. Reading afterwards would find the content gone.
            Using r As IO.StringReader = New IO.StringReader(IO.File.ReadAllText(GlobalProperties.FirstCombTowName))
                Do
                    s = r.ReadLine()
                    If s Is Nothing Then
                        Exit Do
                    End If
                    ' Splits the file into three parts. sb keeps the lines before the first line
                    ' containing GetString64. The lines from that marker up to the first later
                    ' line containing GlobalProperties.AngPath are dropped. sb1 keeps that AngPath
                    ' line and everything after it. The marker line itself is excluded from sb
                    ' because Variable1 is set before the sb check.
                    If s.Contains(StringTable.GetString64()) Then
                        Variable1 = True
                    End If
                    If Variable1 = True And s.Contains(GlobalProperties.AngPath) Then
                        Variable2 = True
                    End If
                    ' If the marker never appears, sb holds the whole file and sb1 stays empty, so
                    ' the new block ends up at the end of the file. If AngPath never follows the
                    ' marker, everything after the marker is discarded.
                    If Variable1 = False Then
                        sb.AppendLine(s)
                    End If
                    If Variable2 = True Then
                        sb1.AppendLine(s)
                    End If
                Loop
            End Using
            ' Uses the same line format as the current combination's block above, but reads from
            ' FirstTowCombAngSheet; the result takes the place of the dropped section.
            _firstCombAngleReport = New System.Text.StringBuilder
            Dim FirstCombAngCount As Integer = FirstTowCombAngSheet.LastRowUsed.RowNumber
            _firstCombAngleReport.AppendLine(FirstCombAngCount.ToString + StringTable.GetString60())
            For j As Integer = 1 To FirstCombAngCount 'Adding Angle Groups
                _firstCombAngleReport.AppendLine(CStr(StringTable.GetString5() & FirstTowCombAngSheet.Cell(j, 1).Value & StringTable.GetString25() & FirstTowCombAngSheet.Cell(j, 2).Value & StringTable.GetString25() & FirstTowCombAngSheet.Cell(j, 4).Value & StringTable.GetString25() & FirstTowCombAngSheet.Cell(j, 5).Value &
                          StringTable.GetString25() & FirstTowCombAngSheet.Cell(j, 3).Value & StringTable.GetString26() & LookupCode(StringTable.GetString61(), CStr(FirstTowCombAngSheet.Cell(j, 6).Value)) & StringTable.GetString27() & LookupCode(StringTable.GetString62(), CStr(FirstTowCombAngSheet.Cell(j, 7).Value)) &
                          StringTable.GetString27() & LookupCode(StringTable.GetString63(), CStr(FirstTowCombAngSheet.Cell(j, 8).Value)) & StringTable.GetString27() & FirstTowCombAngSheet.Cell(j, 9).Value / 100))
            Next
            ' The write order is kept head, new angle block, kept tail, which reproduces the
            ' original file with only its angle section replaced.
            Dim writer As New IO.StreamWriter(GlobalProperties.FirstCombTowName, False)
            writer.Write(sb)
            writer.Write(_firstCombAngleReport)
            writer.Write(sb1)
            writer.Close()

        End If
    End Sub


End Class
