' Builds the tower wind report on an Excel worksheet with ClosedXML. WriteReport first fills six
' panel sheets: front views at 0, 30 and 45 degrees and side views at 0, 45 and 90. It then clears
' the report sheet and copies each panel sheet into it in the same order, merging header ranges
' between the copies. Below the used area it writes two note rows and a grid of height labels, and
' that grid empties the shared section label dictionaries as it goes.
Imports System.Math
Imports ClosedXML.Excel
Imports AlreTor
Imports AlreTor.Pat_Arm
Imports Resources
Imports DecimalPoints

Namespace BelneRex_Core
Partial Public Class Tower

#Region " Worksheets "

#End Region


#Region " Вспомогательные переменные "

#End Region


    Private Sub WriteReport()

        ' SortedWindLevels is rebuilt in WRow order before any panel sheet is filled, so it is in
        ' place for all six FillPanelSheet calls.
        SortedWindLevels = (From Level In WindLevels Order By Level.WRow).ToList
        FillPanelSheet(FrontSheet0, 0)
        FillPanelSheet(FrontSheet30, 30)
        FillPanelSheet(FrontSheet45, 45)
        FillPanelSheet(SideSheet0, 0)
        FillPanelSheet(SideSheet45, 45)
        FillPanelSheet(SideSheet90, 90)

        ' Clearing all contents and formats makes each run start from an empty report sheet
        ' instead of writing over an earlier one.
        ReportSheet.Cells.Clear(XLClearOptions.All)
        ReportSheet.Range(StringTable.CachedText644).Value = StringTable.CachedText645
        ReportSheet.Range(StringTable.CachedText646).Value = StringTable.CachedText647
        ReportSheet.Range(StringTable.CachedText648).Merge()
        ReportSheet.Range(StringTable.CachedText649).Merge()

        WriteTowerSheet(FrontSheet0, 0)
        ReportSheet.Range(StringTable.CachedText650).Merge()
        ReportSheet.Range(StringTable.CachedText651).Merge()

        WriteTowerSheet(FrontSheet30, 30)
        ReportSheet.Range(StringTable.CachedText652).Merge()
        ReportSheet.Range(StringTable.CachedText653).Merge()

        WriteTowerSheet(FrontSheet45, 45)
        ReportSheet.Range(StringTable.CachedText654).Merge()
        ReportSheet.Range(StringTable.CachedText655).Merge()

        WriteTowerSheet(SideSheet0, 0)
        ReportSheet.Range(StringTable.CachedText656).Merge()
        ReportSheet.Range(StringTable.CachedText657).Merge()

        WriteTowerSheet(SideSheet45, 45)
        ReportSheet.Range(StringTable.CachedText658).Merge()
        ReportSheet.Range(StringTable.CachedText659).Merge()

        WriteTowerSheet(SideSheet90, 90)
        ReportSheet.Row(1).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Center)
        ReportSheet.Row(2).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Center)
        ReportSheet.Row(3).Style.Alignment.SetHorizontal(XLAlignmentHorizontalValues.Center)

        ' Starting two rows below the last used row leaves one blank row between the copied tower
        ' sheets and the notes block.
        Dim Nn As Integer = ReportSheet.RangeUsed.LastRowUsed.RowNumber + 2
        ReportSheet.Cell(Nn, 1).Value = StringTable.CachedText660
        Nn += 1
        ReportSheet.Cell(Nn, 1).Value = StringTable.CachedText661

        ' Column 2 holds a flag: 1 when the note differs from the default text and 0 otherwise.
        ' Only a present note is written to column 3 and passed to WriteNamePair.
        If FirstNote <> StringTable.GetText0 Then
            ReportSheet.Cell(Nn, 2).Value = 1
            ReportSheet.Cell(Nn, 3).Value = FirstNote
            WriteNamePair(FirstNote)
        Else
            ReportSheet.Cell(Nn, 2).Value = 0
        End If

        Nn += 1
        ReportSheet.Cell(Nn, 1).Value = StringTable.CachedText662

        If SecondNote <> StringTable.GetText0 Then
            ReportSheet.Cell(Nn, 2).Value = 1
            ReportSheet.Cell(Nn, 3).Value = SecondNote
            WriteNamePair(SecondNote)
        Else
            ReportSheet.Cell(Nn, 2).Value = 0
        End If

        '' Остальные высоты
        Nn += 2

        Heights.Sort()

        ReportSheet.Cell(Nn, 1).Value = StringTable.CachedText663
        ' The counts are written before the loop because the loop removes each matched key, which
        ' would leave these dictionaries smaller or empty afterwards.
        ReportSheet.Cell(Nn, 2).Value = SectionOneLabels.Keys.Count

        ReportSheet.Cell(Nn + 1, 1).Value = StringTable.CachedText664
        ReportSheet.Cell(Nn + 1, 2).Value = SectionTwoLabels.Keys.Count

        ' The third and fourth section rows appear only when either of them holds a label, so
        ' otherwise the grid has two label rows.
        If SectionThreeLabels.Keys.Any Or SectionFourLabels.Keys.Any Then
            ReportSheet.Cell(Nn + 2, 1).Value = StringTable.CachedText665
            ReportSheet.Cell(Nn + 2, 2).Value = SectionThreeLabels.Keys.Count

            ReportSheet.Cell(Nn + 3, 1).Value = StringTable.CachedText666
            ReportSheet.Cell(Nn + 3, 2).Value = SectionFourLabels.Keys.Count
        End If

        Dim Cnt As Integer = 0
        Dim Pnt As Double

        For Idx = 0 To Heights.Count - 1

            ' Pnt takes the first height and moves only when a new distinct height is met, so
            ' heights within 0.00002 of it share one column. For example, sorted 1.0, 1.00001, 2.5
            ' give Cnt 1, 1, 2 and columns 3, 3, 4.
            If Idx = 0 OrElse Not Pat_Math.EqualApprox(Pnt, Heights(Idx), 0.00002) Then
                Pnt = Heights(Idx)
                Cnt += 1
            End If

            ' Every height writes its column header, so a height that matches no section still
            ' labels its column.
            ReportSheet.Cell(Nn - 1, Cnt + 2).Value = StringTable.CachedText667 & Cnt
            ' Lookups use the exact height, while columns group close heights. A height is placed
            ' in the first section that holds it, checked in order one to four. Removing the key
            ' means a repeated equal height finds it gone and falls through to a later section or
            ' to no row.
            If SectionOneLabels.ContainsKey(Heights(Idx)) Then
                ReportSheet.Cell(Nn, Cnt + 2).Value = SectionOneLabels(Heights(Idx))

                ' Name pairs are written here only when UI clearances are off or the clearance
                ' list is empty.
                If Not (ExportOptions.UseUIClearances And UI_ClearanceList.Any) Then _
                WriteNamePair(SectionOneLabels(Heights(Idx)))

                SectionOneLabels.Remove(Heights(Idx))
            ElseIf SectionTwoLabels.ContainsKey(Heights(Idx)) Then
                ReportSheet.Cell(Nn + 1, Cnt + 2).Value = SectionTwoLabels(Heights(Idx))

                If Not (ExportOptions.UseUIClearances And UI_ClearanceList.Any) Then _
                WriteNamePair(SectionTwoLabels(Heights(Idx)))

                SectionTwoLabels.Remove(Heights(Idx))
            ElseIf SectionThreeLabels.ContainsKey(Heights(Idx)) Then
                ReportSheet.Cell(Nn + 2, Cnt + 2).Value = SectionThreeLabels(Heights(Idx))
                If Not (ExportOptions.UseUIClearances And UI_ClearanceList.Any) Then _
                WriteNamePair(SectionThreeLabels(Heights(Idx)))
                SectionThreeLabels.Remove(Heights(Idx))
            ElseIf SectionFourLabels.ContainsKey(Heights(Idx)) Then
                ReportSheet.Cell(Nn + 3, Cnt + 2).Value = SectionFourLabels(Heights(Idx))

                If Not (ExportOptions.UseUIClearances And UI_ClearanceList.Any) Then _
                WriteNamePair(SectionFourLabels(Heights(Idx)))

                SectionFourLabels.Remove(Heights(Idx))
            End If

        Next

    End Sub


End Class
End Namespace
