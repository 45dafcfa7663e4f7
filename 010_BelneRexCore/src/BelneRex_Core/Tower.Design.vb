' Builds the member classification worksheet of the tower report with ClosedXML. After a header
' row that embeds the tower name, tower number and grade, it walks every slope and every panel and
' writes one row per selected member. Most columns are filled with formulas pointing into the
' primary or secondary sheet, the third report sheet, the material sheet and the main sheet. Those
' row positions come from fields of the partial class (PrimaryLastRow, SecondaryRow,
' ExportedCount, MaterialRow, BaseFactor), so they must be set before WriteReport2 runs. Each
' panel's block lists, in order, its own members, its left inclined plane, its left, back and
' front cross arms and the plane between front arm and inclined plane. A closing row ends each
' block, and its address is stored in PanelLabels.
Imports ClosedXML.Excel
Imports AlreTor

Namespace BelneRex_Core
Partial Public Class Tower

    'Member Classification


    '=============================================
    'MEMBER CLASSIFICATION
    Private Sub WriteReport2()
        ' Clearing every cell matters because the loop below only overwrites the rows it reaches,
        ' so rows left from an earlier, longer run would otherwise survive below the new last row.
        ReportSheet2.Cells().Clear()    'First Clear the whole WorkSheet

        ' Row 1 holds the eight column headers; columns 5, 6 and 8 pass the tower name, tower
        ' number and grade through String.Format, so the header text follows the current tower.
        ReportSheet2.Cell(1, 1).Value = Localization.StringTable.CachedText556()
        ReportSheet2.Cell(1, 2).Value = Localization.StringTable.CachedText508()
        ReportSheet2.Cell(1, 3).Value = Localization.StringTable.CachedText557()
        ReportSheet2.Cell(1, 4).Value = Localization.StringTable.CachedText558()
        ReportSheet2.Cell(1, 5).Value = String.Format(Localization.StringTable.CachedText559(), TowerName)
        ReportSheet2.Cell(1, 6).Value = String.Format(Localization.StringTable.CachedText560(), TowerNumber)
        ReportSheet2.Cell(1, 7).Value = Localization.StringTable.CachedText510()
        ReportSheet2.Cell(1, 8).Value = String.Format(Localization.StringTable.CachedText561(), Grade)


        ' PrimaryLastRow is read only in branches that also require ANGLMODELN, so refreshing it
        ' from the last used row of PrimarySheet under that option alone is enough; with the
        ' option off the stored value is not used here.
        If App.ExportOptions.ANGLMODELN Then
            PrimaryLastRow = PrimarySheet.LastRowUsed.RowNumber
        End If


        'Write the Member-Classification Data for Each of the Slopes, hence cycle through each panels

        Dim rowCounter = 2
        ' rowCounter is shared by all slopes and panels and only grows, so the panel blocks are
        ' stacked one below another, slope by slope and panel by panel, starting under the header
        ' row.
        For i = 0 To _slopes.Count - 1
            ' The pair (i, j) of slope and panel index is also the index into PanelLabels written
            ' at the end of each panel.
            For j = 0 To _slopes(i).panels.Count - 1    'PANELNO For Each Slope

                ' k is one more than the number of rows written for the current panel; it rises
                ' together with rowCounter on every written row, so at the end rowCounter - k + 1
                ' is the first row of the block, and k = 1 means nothing was written.
                Dim k = 1       'Each Panel Starts at k = 1
                ' Only members whose direction text lacks CachedText381 and whose surface text
                ' contains CachedText442 get a row; both tests call String.Contains, so
                ' MemDirection and Surface must not be Nothing here.
                For l = 0 To _slopes(i).panels(j).Members.Count - 1
                    'Print Panel Members Data
                    If _
                         Not _slopes(i).panels(j).Members(l).MemDirection.Contains(Localization.StringTable.CachedText381()) _
                        And _slopes(i).panels(j).Members(l).Surface.Contains(Localization.StringTable.CachedText442()) _
                        Then

                        ' Column 1 takes the panel's PanelID, and column 2 receives the member's
                        ' GroupNameFormula as an A1 formula, so the workbook computes the group
                        ' name rather than holding fixed text.
                        ReportSheet2.Cell(rowCounter, 1).Value = _slopes(i).panels(j).PanelID
                        ReportSheet2.Cell(rowCounter, 2).FormulaA1 = _slopes(i).panels(j).Members(l).GroupNameFormula

                        ' When ANGLMODELN is on and the member's MClass equals GetText363, columns
                        ' 3 and 4 are built from PrimarySheet and PrimaryLastRow; every other
                        ' member, and all members when the option is off, reads from
                        ' SecondarySheet at SecondaryRow. Both formats also get the current row.
                        If (App.ExportOptions.ANGLMODELN And _slopes(i).panels(j).Members(l).MClass = Localization.StringTable.GetText363()) Then
                            ReportSheet2.Cell(rowCounter, 3).FormulaA1 =
                                String.Format(Localization.StringTable.CachedText562(), rowCounter, PrimarySheet.Name, PrimaryLastRow)
                            ReportSheet2.Cell(rowCounter, 4).FormulaA1 =
                                String.Format(Localization.StringTable.CachedText563(), rowCounter, PrimarySheet.Name, PrimaryLastRow)
                        Else
                            ReportSheet2.Cell(rowCounter, 3).FormulaA1 = String.Format(Localization.StringTable.CachedText564(), rowCounter, SecondarySheet.Name, SecondaryRow)
                            ReportSheet2.Cell(rowCounter, 4).FormulaA1 = String.Format(Localization.StringTable.CachedText565(), rowCounter, SecondarySheet.Name, SecondaryRow)    'Effective Length
                        End If

                        ' Column 5 passes ReportSheet3's name and ExportedCount twice, with the
                        ' current row between them; panel, inclined-plane, left-arm and LeftIP_Arm
                        ' rows use the CachedText574 format.
                        ReportSheet2.Cell(rowCounter, 5).FormulaA1 = String.Format(Localization.StringTable.CachedText574(), ReportSheet3.Name, ExportedCount, rowCounter, ReportSheet3.Name, ExportedCount)
                        ' Column 6 combines MaterialSheet at MaterialRow, two references to this
                        ' sheet's own current row and BaseFactor on MainSheet, so its result
                        ' depends on other cells of the same row.
                        ReportSheet2.Cell(rowCounter, 6).FormulaA1 =
                            String.Format(Localization.StringTable.CachedText567(), MaterialSheet.Name, MaterialRow, ReportSheet2.Name, rowCounter, ReportSheet2.Name, rowCounter, MaterialSheet.Name, MaterialRow, MainSheet.Name, BaseFactor)
                        ' Column 7 is a multiplier: 2 when the member's Symm equals GetText164,
                        ' otherwise 1. Back and front arm rows use MultFactor instead.
                        ReportSheet2.Cell(rowCounter, 7).Value =
                            If(_slopes(i).panels(j).Members(l).Symm = Localization.StringTable.GetText164(), 2, 1)
                        ' Column 8 refers three times to its own row and appends one unit text:
                        ' CachedText570 for the metric unit system, CachedText569 for any other.
                        ReportSheet2.Cell(rowCounter, 8).FormulaA1 =
                            String.Format(Localization.StringTable.CachedText568(), rowCounter, rowCounter, rowCounter, If(UnitSystem = Pat_Enums.UnitSystemEnum.Metric, Localization.StringTable.CachedText570(), Localization.StringTable.CachedText569()))
                        ' Both counters advance only when a row is written, which keeps the block
                        ' contiguous for the range in the closing row.
                        k = k + 1
                        rowCounter = rowCounter + 1
                    End If
                Next

                ' The left inclined plane is optional; a panel without one goes straight on to its
                ' arms.
                If Not _slopes(i).panels(j).LeftIP Is Nothing Then
                    ' Same filter and columns as the panel members, but the tests use InStr, which
                    ' returns 0 when the text is not found; CBool turns any nonzero position into
                    ' True. Column 1 takes the inclined plane's own PanelID.
                    For l = 0 To _slopes(i).panels(j).LeftIP.Members.Count - 1
                        'Print Inclined Plane Members Data
                        If _
                            Not CBool(InStr(_slopes(i).panels(j).LeftIP.Members(l).MemDirection, Localization.StringTable.CachedText381())) _
                            And CBool(InStr(_slopes(i).panels(j).LeftIP.Members(l).Surface, Localization.StringTable.CachedText442())) _
                            Then
                            ReportSheet2.Cell(rowCounter, 1).Value = _slopes(i).panels(j).LeftIP.PanelID
                            ReportSheet2.Cell(rowCounter, 2).FormulaA1 =
                                _slopes(i).panels(j).LeftIP.Members(l).GroupNameFormula

                            If (
                                App.ExportOptions.ANGLMODELN And _slopes(i).panels(j).LeftIP.Members(l).MClass = Localization.StringTable.GetText363()) _
                                Then
                                ReportSheet2.Cell(rowCounter, 3).FormulaA1 =
                                    String.Format(Localization.StringTable.CachedText562(), rowCounter, PrimarySheet.Name, PrimaryLastRow)
                                ReportSheet2.Cell(rowCounter, 4).FormulaA1 =
                                    String.Format(Localization.StringTable.CachedText563(), rowCounter, PrimarySheet.Name, PrimaryLastRow)
                            Else
                                ReportSheet2.Cell(rowCounter, 3).FormulaA1 = String.Format(Localization.StringTable.CachedText564(), rowCounter, SecondarySheet.Name, SecondaryRow)
                                ReportSheet2.Cell(rowCounter, 4).FormulaA1 = String.Format(Localization.StringTable.CachedText565(), rowCounter, SecondarySheet.Name, SecondaryRow)    'Effective Length
                            End If

                            ReportSheet2.Cell(rowCounter, 5).FormulaA1 = String.Format(Localization.StringTable.CachedText574(), ReportSheet3.Name, ExportedCount, rowCounter, ReportSheet3.Name, ExportedCount)
                            ReportSheet2.Cell(rowCounter, 6).FormulaA1 =
                                String.Format(Localization.StringTable.CachedText567(), MaterialSheet.Name, MaterialRow, ReportSheet2.Name, rowCounter, ReportSheet2.Name, rowCounter, MaterialSheet.Name, MaterialRow, MainSheet.Name, BaseFactor)
                            ReportSheet2.Cell(rowCounter, 7).Value =
                                If(_slopes(i).panels(j).LeftIP.Members(l).Symm = Localization.StringTable.GetText164(), 2, 1)
                            ReportSheet2.Cell(rowCounter, 8).FormulaA1 =
                                String.Format(Localization.StringTable.CachedText568(), rowCounter, rowCounter, rowCounter, If(UnitSystem = Pat_Enums.UnitSystemEnum.Metric, Localization.StringTable.CachedText570(), Localization.StringTable.CachedText569()))
                            k = k + 1
                            rowCounter = rowCounter + 1
                        End If
                    Next
                End If

                ' Left arm members are selected by geometry through views, not by the direction
                ' test used for panels and inclined planes.
                If _slopes(i).panels(j).WithLeftCrossArm Then
                    With _slopes(i).panels(j)
                        'Print the Member Classification Data for Left Arm Members
                        Dim lablePanel = _slopes(i).GetYValue(.LeftArm.BasicNodes(2).z) <> .LeftArm.EndWidth
                        ' Vw collects the views that non-surface members are checked against; each
                        ' candidate view is added only when the angle of its two end nodes with
                        ' the horizontal is nonzero, so horizontal lines never contribute a view.
                        Dim Vw As New List(Of Pat_View)

                        If .LeftArm.PanelType.Contains(Localization.StringTable.CachedText571()) Then
                            If Pat_Math.GetAngleWithHorizontal(.LeftArm.BasicNodes(0), .LeftArm.BasicNodes(3)) <> 0 Then _
                                Vw.Add(New Pat_View(.LeftArm.BasicNodes(0), .LeftArm.BasicNodes(3),
                                                    .LeftArm.AllNodes(1), 0, True))
                            If Pat_Math.GetAngleWithHorizontal(.LeftArm.BasicNodes(3), .LeftArm.BasicNodes(2)) <> 0 Then _
                                Vw.Add(New Pat_View(.LeftArm.BasicNodes(3), .LeftArm.BasicNodes(2),
                                                    .LeftArm.FindNode(Localization.StringTable.CachedText572(), Pat_Enums.NodeNameEnum.DefaultName, False), 0, True))
                            If Pat_Math.GetAngleWithHorizontal(.LeftArm.BasicNodes(1), .LeftArm.BasicNodes(4)) <> 0 Then _
                                Vw.Add(New Pat_View(.LeftArm.BasicNodes(1), .LeftArm.BasicNodes(4),
                                                    .LeftArm.AllNodes(3), 0, True))
                            If Pat_Math.GetAngleWithHorizontal(.LeftArm.BasicNodes(4), .LeftArm.BasicNodes(2)) <> 0 Then _
                                Vw.Add(New Pat_View(.LeftArm.BasicNodes(4), .LeftArm.BasicNodes(2),
                                                    .LeftArm.FindNode(Localization.StringTable.CachedText573(), Pat_Enums.NodeNameEnum.DefaultName, False), 0, True))
                        Else
                            If Pat_Math.GetAngleWithHorizontal(.LeftArm.BasicNodes(0), .LeftArm.BasicNodes(2)) <> 0 Then _
                                Vw.Add(New Pat_View(.LeftArm.BasicNodes(0), .LeftArm.BasicNodes(2),
                                                    .LeftArm.AllNodes(1), 0, True))
                            If Pat_Math.GetAngleWithHorizontal(.LeftArm.BasicNodes(1), .LeftArm.BasicNodes(2)) <> 0 Then _
                                Vw.Add(New Pat_View(.LeftArm.BasicNodes(1), .LeftArm.BasicNodes(2),
                                                    .LeftArm.AllNodes(3), 0, True))
                        End If

                        ' Each arm member is judged on its own, with writeMember reset to False
                        ' for it.
                        For l = 0 To .LeftArm.Members.Count - 1
                            Dim writeMember = False
                            ' Only members whose surface lacks CachedText442 are checked against
                            ' the views, and the first view whose MemberViewCheck accepts the
                            ' member's start and end nodes ends the search.
                            If Not CBool(InStr(.LeftArm.Members(l).Surface, Localization.StringTable.CachedText442())) Then
                                For Each Vi In Vw
                                    If Vi.MemberViewCheck(.LeftArm.Members(l).StartNode, .LeftArm.Members(l).EndNode) Then
                                        writeMember = True
                                        Exit For
                                    End If
                                Next
                            End If
                            ' And binds tighter than Or, so a row is written when a view matched,
                            ' or when lablePanel is True and the member is a surface member.
                            ' Example: a surface member with lablePanel False is skipped, while a
                            ' matched non-surface member is written whatever lablePanel is.
                            If writeMember Or lablePanel And CBool(InStr(.LeftArm.Members(l).Surface, Localization.StringTable.CachedText442())) Then
                                ' Arm rows put the arm's PanelName, not a PanelID, in column 1.
                                ReportSheet2.Cell(rowCounter, 1).Value = .LeftArm.PanelName
                                ReportSheet2.Cell(rowCounter, 2).FormulaA1 = .LeftArm.Members(l).GroupNameFormula

                                If (App.ExportOptions.ANGLMODELN And .LeftArm.Members(l).MClass = Localization.StringTable.GetText363()) Then
                                    ReportSheet2.Cell(rowCounter, 3).FormulaA1 =
                                        String.Format(Localization.StringTable.CachedText562(), rowCounter, PrimarySheet.Name, PrimaryLastRow)
                                    ReportSheet2.Cell(rowCounter, 4).FormulaA1 =
                                        String.Format(Localization.StringTable.CachedText563(), rowCounter, PrimarySheet.Name, PrimaryLastRow)
                                Else
                                    ReportSheet2.Cell(rowCounter, 3).FormulaA1 = String.Format(Localization.StringTable.CachedText564(), rowCounter, SecondarySheet.Name, SecondaryRow)
                                    ReportSheet2.Cell(rowCounter, 4).FormulaA1 = String.Format(Localization.StringTable.CachedText565(), rowCounter, SecondarySheet.Name, SecondaryRow)    'Effective Length
                                End If

                                ReportSheet2.Cell(rowCounter, 5).FormulaA1 =
                                    String.Format(Localization.StringTable.CachedText574(), ReportSheet3.Name, ExportedCount, rowCounter, ReportSheet3.Name, ExportedCount)
                                ReportSheet2.Cell(rowCounter, 6).FormulaA1 =
                                    String.Format(Localization.StringTable.CachedText567(), MaterialSheet.Name, MaterialRow, ReportSheet2.Name, rowCounter, ReportSheet2.Name, rowCounter, MaterialSheet.Name, MaterialRow, MainSheet.Name, BaseFactor)
                                ReportSheet2.Cell(rowCounter, 7).Value = If(.LeftArm.Members(l).Symm = Localization.StringTable.GetText164(), 2, 1)
                                ReportSheet2.Cell(rowCounter, 8).FormulaA1 =
                                    String.Format(Localization.StringTable.CachedText568(), rowCounter, rowCounter, rowCounter, If(UnitSystem = Pat_Enums.UnitSystemEnum.Metric, Localization.StringTable.CachedText570(), Localization.StringTable.CachedText569()))
                                k = k + 1
                                rowCounter = rowCounter + 1
                            End If
                        Next
                    End With
                End If


                ' Back arm rows take every member whose surface contains CachedText442, with no
                ' direction test and no view check.
                If _slopes(i).panels(j).WithBackCrossArm Then
                    'Print the Member Classification Data for BackArm Members
                    For l = 0 To _slopes(i).panels(j).BackArm.Members.Count - 1
                        If CBool(InStr(_slopes(i).panels(j).BackArm.Members(l).Surface, Localization.StringTable.CachedText442())) Then

                            ReportSheet2.Cell(rowCounter, 1).Value = _slopes(i).panels(j).BackArm.PanelName
                            ReportSheet2.Cell(rowCounter, 2).FormulaA1 =
                                _slopes(i).panels(j).BackArm.Members(l).GroupNameFormula

                            If (App.ExportOptions.ANGLMODELN And _slopes(i).panels(j).BackArm.Members(l).MClass = Localization.StringTable.GetText363()) _
                                Then
                                ReportSheet2.Cell(rowCounter, 3).FormulaA1 =
                                    String.Format(Localization.StringTable.CachedText562(), rowCounter, PrimarySheet.Name, PrimaryLastRow)
                                ReportSheet2.Cell(rowCounter, 4).FormulaA1 =
                                    String.Format(Localization.StringTable.CachedText563(), rowCounter, PrimarySheet.Name, PrimaryLastRow)
                            Else
                                ReportSheet2.Cell(rowCounter, 3).FormulaA1 = String.Format(Localization.StringTable.CachedText564(), rowCounter, SecondarySheet.Name, SecondaryRow)
                                ReportSheet2.Cell(rowCounter, 4).FormulaA1 = String.Format(Localization.StringTable.CachedText565(), rowCounter, SecondarySheet.Name, SecondaryRow)    'Effective Length
                            End If

                            ' Back and front arm rows use the CachedText566 format for column 5
                            ' where the other rows use CachedText574, with the same arguments.
                            ReportSheet2.Cell(rowCounter, 5).FormulaA1 =
                                String.Format(Localization.StringTable.CachedText566(), ReportSheet3.Name, ExportedCount, rowCounter, ReportSheet3.Name, ExportedCount)
                            ReportSheet2.Cell(rowCounter, 6).FormulaA1 =
                                String.Format(Localization.StringTable.CachedText567(), MaterialSheet.Name, MaterialRow, ReportSheet2.Name, rowCounter, ReportSheet2.Name, rowCounter, MaterialSheet.Name, MaterialRow, MainSheet.Name, BaseFactor)
                            ' Column 7 takes the member's MultFactor, halved when SameArm is set;
                            ' for example MultFactor 4 gives 4, or 2 with SameArm.
                            ReportSheet2.Cell(rowCounter, 7).Value = _slopes(i).panels(j).BackArm.Members(l).MultFactor
                            If _slopes(i).panels(j).BackArm.SameArm Then
                                ReportSheet2.Cell(rowCounter, 7).Value = _slopes(i).panels(j).BackArm.Members(l).MultFactor / 2
                            End If
                            ReportSheet2.Cell(rowCounter, 8).FormulaA1 =
                                String.Format(Localization.StringTable.CachedText568(), rowCounter, rowCounter, rowCounter, If(UnitSystem = Pat_Enums.UnitSystemEnum.Metric, Localization.StringTable.CachedText570(), Localization.StringTable.CachedText569()))
                            k = k + 1
                            rowCounter = rowCounter + 1
                        End If
                    Next
                End If


                ' Front arm members are filtered by the surface test alone, like the back arm.
                If _slopes(i).panels(j).WithFrontCrossArm Then
                    'Print the Member Classification Data for FrontArm Members
                    For l = 0 To _slopes(i).panels(j).FrontArm.Members.Count - 1
                        If CBool(InStr(_slopes(i).panels(j).FrontArm.Members(l).Surface, Localization.StringTable.CachedText442())) Then

                            ReportSheet2.Cell(rowCounter, 1).Value = _slopes(i).panels(j).FrontArm.PanelName
                            ReportSheet2.Cell(rowCounter, 2).FormulaA1 =
                                _slopes(i).panels(j).FrontArm.Members(l).GroupNameFormula
                            ' Column 7 is written before the SameArm check so that the check can
                            ' replace it together with column 2.
                            ReportSheet2.Cell(rowCounter, 7).Value = _slopes(i).panels(j).FrontArm.Members(l).MultFactor
                            ' With a back arm present and SameArm set, columns 2 and 7 are
                            ' overwritten from the back arm member at the same index l, its
                            ' MultFactor halved, so the back arm's member list must line up with
                            ' the front arm's index by index and be at least as long.
                            If _slopes(i).panels(j).WithBackCrossArm Then
                                If _slopes(i).panels(j).BackArm.SameArm Then
                                    ReportSheet2.Cell(rowCounter, 2).FormulaA1 =
                                        _slopes(i).panels(j).BackArm.Members(l).GroupNameFormula
                                    ReportSheet2.Cell(rowCounter, 7).Value =
                                        _slopes(i).panels(j).BackArm.Members(l).MultFactor / 2
                                End If
                            End If

                            If (App.ExportOptions.ANGLMODELN And _slopes(i).panels(j).FrontArm.Members(l).MClass = Localization.StringTable.GetText363()) Then
                                ReportSheet2.Cell(rowCounter, 3).FormulaA1 = String.Format(Localization.StringTable.CachedText562(), rowCounter, PrimarySheet.Name, PrimaryLastRow)
                                ReportSheet2.Cell(rowCounter, 4).FormulaA1 = String.Format(Localization.StringTable.CachedText563(), rowCounter, PrimarySheet.Name, PrimaryLastRow)
                            Else
                                ReportSheet2.Cell(rowCounter, 3).FormulaA1 = String.Format(Localization.StringTable.CachedText564(), rowCounter, SecondarySheet.Name, SecondaryRow)
                                ReportSheet2.Cell(rowCounter, 4).FormulaA1 = String.Format(Localization.StringTable.CachedText565(), rowCounter, SecondarySheet.Name, SecondaryRow)    'Effective Length
                            End If

                            ReportSheet2.Cell(rowCounter, 5).FormulaA1 =
                                String.Format(Localization.StringTable.CachedText566(), ReportSheet3.Name, ExportedCount, rowCounter, ReportSheet3.Name, ExportedCount)
                            ReportSheet2.Cell(rowCounter, 6).FormulaA1 =
                                String.Format(Localization.StringTable.CachedText567(), MaterialSheet.Name, MaterialRow, ReportSheet2.Name, rowCounter, ReportSheet2.Name, rowCounter, MaterialSheet.Name, MaterialRow, MainSheet.Name, BaseFactor)
                            ReportSheet2.Cell(rowCounter, 8).FormulaA1 =
                                String.Format(Localization.StringTable.CachedText568(), rowCounter, rowCounter, rowCounter, If(UnitSystem = Pat_Enums.UnitSystemEnum.Metric, Localization.StringTable.CachedText570(), Localization.StringTable.CachedText569()))
                            k = k + 1
                            rowCounter = rowCounter + 1
                        End If
                    Next
                End If

                ' The plane between the front arm and the inclined plane is optional and is
                ' handled like the panel members, with the String.Contains tests and the
                ' Symm-based multiplier.
                If Not _slopes(i).panels(j).LeftIP_Arm Is Nothing Then
                    'For the Vertical Plane Created between the Front Arm and The In-Clined Plane
                    For l = 0 To _slopes(i).panels(j).LeftIP_Arm.Members.Count - 1
                        'Print Inclined Plane Members Data
                        If _
                            Not _slopes(i).panels(j).LeftIP_Arm.Members(l).MemDirection.Contains(Localization.StringTable.CachedText381()) _
                            And _slopes(i).panels(j).LeftIP_Arm.Members(l).Surface.Contains(Localization.StringTable.CachedText442()) _
                            Then
                            ReportSheet2.Cell(rowCounter, 1).Value = _slopes(i).panels(j).LeftIP_Arm.PanelID
                            ReportSheet2.Cell(rowCounter, 2).FormulaA1 =
                                _slopes(i).panels(j).LeftIP_Arm.Members(l).GroupNameFormula

                            If (App.ExportOptions.ANGLMODELN And _slopes(i).panels(j).LeftIP_Arm.Members(l).MClass = Localization.StringTable.GetText363()) _
                                Then
                                ReportSheet2.Cell(rowCounter, 3).FormulaA1 =
                                    String.Format(Localization.StringTable.CachedText562(), rowCounter, PrimarySheet.Name, PrimaryLastRow)
                                ReportSheet2.Cell(rowCounter, 4).FormulaA1 =
                                    String.Format(Localization.StringTable.CachedText563(), rowCounter, PrimarySheet.Name, PrimaryLastRow)
                            Else
                                ReportSheet2.Cell(rowCounter, 3).FormulaA1 = String.Format(Localization.StringTable.CachedText564(), rowCounter, SecondarySheet.Name, SecondaryRow)
                                ReportSheet2.Cell(rowCounter, 4).FormulaA1 = String.Format(Localization.StringTable.CachedText565(), rowCounter, SecondarySheet.Name, SecondaryRow)    'Effective Length
                            End If

                            ReportSheet2.Cell(rowCounter, 5).FormulaA1 =
                                String.Format(Localization.StringTable.CachedText574(), ReportSheet3.Name, ExportedCount, rowCounter, ReportSheet3.Name, ExportedCount)
                            ReportSheet2.Cell(rowCounter, 6).FormulaA1 =
                                String.Format(Localization.StringTable.CachedText567(), MaterialSheet.Name, MaterialRow, ReportSheet2.Name, rowCounter, ReportSheet2.Name, rowCounter, MaterialSheet.Name, MaterialRow, MainSheet.Name, BaseFactor)
                            ReportSheet2.Cell(rowCounter, 7).Value =
                                If(_slopes(i).panels(j).LeftIP_Arm.Members(l).Symm = Localization.StringTable.GetText164(), 2, 1)
                            ReportSheet2.Cell(rowCounter, 8).FormulaA1 =
                                String.Format(Localization.StringTable.CachedText568(), rowCounter, rowCounter, rowCounter, If(UnitSystem = Pat_Enums.UnitSystemEnum.Metric, Localization.StringTable.CachedText570(), Localization.StringTable.CachedText569()))
                            k = k + 1
                            rowCounter = rowCounter + 1
                        End If
                    Next
                End If

                'Dead-end bolts row of the panel
                ReportSheet2.Cell(rowCounter, 7).Value = Localization.StringTable.CachedText575()
                ' The closing row's column 8 is 0 when k is still 1, meaning the panel produced no
                ' rows; otherwise the CachedText580 format spans rows rowCounter - k + 1 to
                ' rowCounter - 1. Example: a block starting at row 10 with three rows leaves
                ' rowCounter 13 and k 4, giving rows 10 to 12.
                ReportSheet2.Cell(rowCounter, 8).FormulaA1 =
                    If(k = 1, 0, String.Format(Localization.StringTable.CachedText580(), rowCounter - k + 1, rowCounter - 1))
                ' PanelLabels(i, j) is built from GetText365, this sheet's name, CachedText579 and
                ' the closing row number, so it points at the row just written. rowCounter is
                ' advanced only after this, so the next panel starts on the row below.
                PanelLabels(i, j) = Localization.StringTable.GetText365() & ReportSheet2.Name & Localization.StringTable.CachedText579() & rowCounter

                'For next Panel increment Row 1 unit
                rowCounter = rowCounter + 1
            Next
        Next
    End Sub

End Class
End Namespace
