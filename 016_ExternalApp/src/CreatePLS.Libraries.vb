' Turns worksheet rows into fixed-width text files, with one method per output file. Each file
' gets a header line containing its GlobalProperties path, a row count, one padded line per data
' row, and a closing block of fixed StringTable lines. The three worksheet writers share a
' pattern: reset a GlobalProperties line cache, find the last used row, write the rows, and copy
' the text built for the first data row into that cache. WriteSmpFile also caches its second row.
' Cells are addressed by joining a StringTable column string with the row number, and every writer
' replaces any existing file at its path.
Imports ClosedXML.Excel
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports StringResources

Partial Public Class CreatePLS
    ''' <summary>
    ''' Writes rows 2 through the last row with contents in column 1, treating row 1 as a header,
    ''' and keeps the row-2 line in GlobalProperties.AngLine.
    ''' </summary>
    Private Shared Sub WritePlsFile(sheet As IXLWorksheet)
        ' Append is False, so an existing file at AngPath is truncated rather than extended.
        Dim writer As New System.IO.StreamWriter(GlobalProperties.AngPath, False)
        ' Resetting AngLine first means that when the sheet has no data rows, the cache holds
        ' GetString77 instead of a line from an earlier call.
        GlobalProperties.AngLine = StringTable.GetString77()
        ' The bound comes from column 1 alone and counts only cells with contents, so other
        ' columns that run further down are not written.
        Dim lastRow As Integer = sheet.Column(1).LastCellUsed(XLCellsUsedOptions.Contents).Address.RowNumber
        writer.WriteLine(StringTable.GetString105() & GlobalProperties.AngPath & StringTable.GetString5())
        ' The count leaves out the header: with lastRow 10 this writes 9, matching rows 2 through
        ' 10 written below.
        writer.WriteLine(lastRow - 1 & StringTable.GetString106())
        Dim row As Integer = 2
        Do While row <= lastRow
            ' Each field is preceded by Spaces(13 - TextWidth(text)), so a value whose text
            ' measures 5 gets a pad count of 8. The GetString115 column is rounded to 9 decimals
            ' both for measuring and for output. The GetString119 column passes through six
            ' chained ReplaceText calls, whose search and replacement strings come in pairs from
            ' StringTable. The GetString134 column is formatted with the GetString133 format
            ' string.
            writer.WriteLine(StringTable.GetString5() & sheet.Cell(StringTable.GetString107() & row).GetString() & StringTable.GetString25() & sheet.Cell(StringTable.GetString108() & row).GetString() & StringTable.GetString5() & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString109() & row).GetString())) & sheet.Cell(StringTable.GetString109() & row).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString110() & row).GetString())) & sheet.Cell(StringTable.GetString110() & row).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString111() & row).GetString())) & sheet.Cell(StringTable.GetString111() & row).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString112() & row).GetString())) & sheet.Cell(StringTable.GetString112() & row).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString113() & row).GetString())) & sheet.Cell(StringTable.GetString113() & row).Value & Spaces(13 - TextWidth(Math.Round(sheet.Cell(StringTable.GetString115() & row).Value, 9).ToString())) & Math.Round(sheet.Cell(StringTable.GetString115() & row).Value, 9) & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString116() & row).GetString())) & sheet.Cell(StringTable.GetString116() & row).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString117() & row).GetString())) & sheet.Cell(StringTable.GetString117() & row).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString118() & row).GetString())) & sheet.Cell(StringTable.GetString118() & row).Value & StringTable.GetString27() & ReplaceText(ReplaceText(ReplaceText(ReplaceText(ReplaceText(ReplaceText(CStr(sheet.Cell(StringTable.GetString119() & row).Value), StringTable.GetString114(), StringTable.GetString120()), StringTable.GetString121(), StringTable.GetString28()), StringTable.GetString122(), StringTable.GetString123()), StringTable.GetString124(), StringTable.GetString125()), StringTable.GetString126(), StringTable.GetString127()), StringTable.GetString128(), StringTable.GetString129()) & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString130() & row).GetString())) & sheet.Cell(StringTable.GetString130() & row).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString131() & row).GetString())) & sheet.Cell(StringTable.GetString131() & row).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString39() & row).GetString())) & sheet.Cell(StringTable.GetString39() & row).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString132() & row).GetString())) & sheet.Cell(StringTable.GetString132() & row).Value & StringTable.GetString27() & String.Format(StringTable.GetString133(), sheet.Cell(StringTable.GetString134() & row).Value))
            ' Only the first data row is cached; later rows go to the file alone.
            If row = 2 Then
                ' The row-2 text is rebuilt here as a separate expression, so any change to the
                ' line layout has to be made in both expressions to keep AngLine in step with the
                ' file.
                GlobalProperties.AngLine = CStr(StringTable.GetString5() & sheet.Cell(StringTable.GetString107() & row).GetString() & StringTable.GetString25() & sheet.Cell(StringTable.GetString108() & row).GetString() & StringTable.GetString5() & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString109() & row).GetString())) & sheet.Cell(StringTable.GetString109() & row).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString110() & row).GetString())) & sheet.Cell(StringTable.GetString110() & row).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString111() & row).GetString())) & sheet.Cell(StringTable.GetString111() & row).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString112() & row).GetString())) & sheet.Cell(StringTable.GetString112() & row).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString113() & row).GetString())) & sheet.Cell(StringTable.GetString113() & row).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString115() & row).GetString())) & sheet.Cell(StringTable.GetString115() & row).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString116() & row).GetString())) & sheet.Cell(StringTable.GetString116() & row).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString117() & row).GetString())) & sheet.Cell(StringTable.GetString117() & row).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString118() & row).GetString())) & sheet.Cell(StringTable.GetString118() & row).Value & StringTable.GetString27() & ReplaceText(ReplaceText(ReplaceText(ReplaceText(ReplaceText(ReplaceText(CStr(sheet.Cell(StringTable.GetString119() & row).Value), StringTable.GetString114(), StringTable.GetString120()), StringTable.GetString121(), StringTable.GetString28()), StringTable.GetString122(), StringTable.GetString123()), StringTable.GetString124(), StringTable.GetString125()), StringTable.GetString126(), StringTable.GetString127()), StringTable.GetString128(), StringTable.GetString129()) & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString130() & row).GetString())) & sheet.Cell(StringTable.GetString130() & row).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString131() & row).GetString())) & sheet.Cell(StringTable.GetString131() & row).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString39() & row).GetString())) & sheet.Cell(StringTable.GetString39() & row).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString132() & row).GetString())) & sheet.Cell(StringTable.GetString132() & row).Value & StringTable.GetString27() & String.Format(StringTable.GetString133(), sheet.Cell(StringTable.GetString134() & row).Value))
            End If
            row += 1
        Loop
        ' The closing block is a trailer that again contains AngPath, followed by five fixed
        ' lines. GetString136 to GetString138 and GetString140 also appear in the other footers,
        ' while GetString139 is used only here.
        writer.WriteLine(StringTable.GetString135() & GlobalProperties.AngPath & StringTable.GetString5())
        writer.WriteLine(StringTable.GetString136())
        writer.WriteLine(StringTable.GetString137())
        writer.WriteLine(StringTable.GetString138())
        writer.WriteLine(StringTable.GetString139())
        writer.WriteLine(StringTable.GetString140())
        ' Close flushes the buffered text, so the file on disk is complete only after this call.
        writer.Close()
    End Sub

    ''' <summary>
    ''' Writes sheet rows starting at row 1 with no header skipped, and caches rows 1 and 2 in
    ''' SteelLine1 and SteelLine2.
    ''' </summary>
    Private Shared Sub WriteSmpFile(sheet As IXLWorksheet)
        Dim writer As New System.IO.StreamWriter(GlobalProperties.SmpPath, False)
        ' Both caches are reset, so a sheet with only one counted row leaves SteelLine2 at
        ' GetString77 rather than at text from an earlier call.
        GlobalProperties.SteelLine1 = StringTable.GetString77()
        GlobalProperties.SteelLine2 = StringTable.GetString77()
        ' Unlike WritePlsFile, the bound is the last used row of the whole sheet, not of one
        ' column.
        Dim lastRow As Integer = sheet.LastRowUsed.RowNumber
        writer.WriteLine(StringTable.GetString141() & GlobalProperties.SmpPath & StringTable.GetString5())
        Dim usedRows As Integer = 0
        Dim row As Integer = 1
        Do While row <= lastRow
            ' A row counts when its GetString108 cell differs from GetString77, the same value the
            ' caches are reset to.
            If CStr(sheet.Cell(StringTable.GetString108() & row).Value) <> StringTable.GetString77() Then
                usedRows += 1
            End If
            row += 1
        Loop
        writer.WriteLine(usedRows & StringTable.GetString142())
        ' The count doubles as the last row to write, so filled rows are expected to run without
        ' gaps from row 1. For example, with rows 1 to 4 filled, the loop writes rows 1, 2, 3 and
        ' 4.
        Dim line As Integer = 1
        Do While line <= usedRows
            ' Three measured fields, each 16 wide, follow the GetString108 value: the
            ' GetString107, GetString110 and GetString109 columns, in that order. Six fixed
            ' trailing fields follow, each 15 spaces and GetString120.
            writer.WriteLine(StringTable.GetString5() & sheet.Cell(StringTable.GetString108() & line).Value & StringTable.GetString5() & Spaces(16 - TextWidth(sheet.Cell(StringTable.GetString107() & line).GetString())) & sheet.Cell(StringTable.GetString107() & line).Value & Spaces(16 - TextWidth(sheet.Cell(StringTable.GetString110() & line).GetString())) & sheet.Cell(StringTable.GetString110() & line).Value & Spaces(16 - TextWidth(sheet.Cell(StringTable.GetString109() & line).GetString())) & sheet.Cell(StringTable.GetString109() & line).Value & Spaces(15) & StringTable.GetString120() & Spaces(15) & StringTable.GetString120() & Spaces(15) & StringTable.GetString120() & Spaces(15) & StringTable.GetString120() & Spaces(15) & StringTable.GetString120() & Spaces(15) & StringTable.GetString120())
            If line = 1 Then
                GlobalProperties.SteelLine1 = CStr(StringTable.GetString5() & sheet.Cell(StringTable.GetString108() & line).Value & StringTable.GetString5() & Spaces(16 - TextWidth(sheet.Cell(StringTable.GetString107() & line).GetString())) & sheet.Cell(StringTable.GetString107() & line).Value & Spaces(16 - TextWidth(sheet.Cell(StringTable.GetString110() & line).GetString())) & sheet.Cell(StringTable.GetString110() & line).Value & Spaces(16 - TextWidth(sheet.Cell(StringTable.GetString109() & line).GetString())) & sheet.Cell(StringTable.GetString109() & line).Value & Spaces(15) & StringTable.GetString120() & Spaces(15) & StringTable.GetString120() & Spaces(15) & StringTable.GetString120() & Spaces(15) & StringTable.GetString120() & Spaces(15) & StringTable.GetString120() & Spaces(15) & StringTable.GetString120())
            End If
            If line = 2 Then
                GlobalProperties.SteelLine2 = CStr(StringTable.GetString5() & sheet.Cell(StringTable.GetString108() & line).Value & StringTable.GetString5() & Spaces(16 - TextWidth(sheet.Cell(StringTable.GetString107() & line).GetString())) & sheet.Cell(StringTable.GetString107() & line).Value & Spaces(16 - TextWidth(sheet.Cell(StringTable.GetString110() & line).GetString())) & sheet.Cell(StringTable.GetString110() & line).Value & Spaces(16 - TextWidth(sheet.Cell(StringTable.GetString109() & line).GetString())) & sheet.Cell(StringTable.GetString109() & line).Value & Spaces(15) & StringTable.GetString120() & Spaces(15) & StringTable.GetString120() & Spaces(15) & StringTable.GetString120() & Spaces(15) & StringTable.GetString120() & Spaces(15) & StringTable.GetString120() & Spaces(15) & StringTable.GetString120())
            End If
            line += 1
        Loop
        ' The trailer uses GetString143, the same prefix WriteBltFile uses. The block then differs
        ' from WritePlsFile's only in GetString144, which takes the place of GetString139.
        writer.WriteLine(StringTable.GetString143() & GlobalProperties.SmpPath & StringTable.GetString5())
        writer.WriteLine(StringTable.GetString136())
        writer.WriteLine(StringTable.GetString137())
        writer.WriteLine(StringTable.GetString138())
        writer.WriteLine(StringTable.GetString144())
        writer.WriteLine(StringTable.GetString140())
        writer.Close()
    End Sub

    ''' <summary>
    ''' Counts and writes rows the same way as WriteSmpFile, but with 13-wide fields and four fixed
    ''' trailing fields of 12 spaces, and caches only the first line in BltLine.
    ''' </summary>
    Private Shared Sub WriteBltFile(sheet As IXLWorksheet)
        Dim writer As New System.IO.StreamWriter(GlobalProperties.BltPath, False)
        ' The reset lets a sheet with no counted rows leave BltLine at GetString77.
        GlobalProperties.BltLine = StringTable.GetString77()
        Dim lastRow As Integer = sheet.LastRowUsed.RowNumber
        writer.WriteLine(StringTable.GetString145() & GlobalProperties.BltPath & StringTable.GetString5())
        Dim usedRows As Integer = 0
        Dim row As Integer = 1
        Do While row <= lastRow
            If CStr(sheet.Cell(StringTable.GetString108() & row).Value) <> StringTable.GetString77() Then
                usedRows += 1
            End If
            row += 1
        Loop
        writer.WriteLine(usedRows & StringTable.GetString146())
        Dim line As Integer = 1
        Do While line <= usedRows
            ' Padding for the GetString110 column is measured on the cell text after CDbl and
            ' rounding to 10 decimals, while the value written is the cell as stored. For example,
            ' 0.12345678901 rounds to 0.123456789, so the pad count comes from that shorter text.
            ' CDbl throws InvalidCastException on non-numeric text, so this column must hold
            ' numbers on every written row.
            writer.WriteLine(StringTable.GetString5() & sheet.Cell(StringTable.GetString108() & line).Value & StringTable.GetString5() & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString107() & line).GetString())) & sheet.Cell(StringTable.GetString107() & line).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString109() & line).GetString())) & sheet.Cell(StringTable.GetString109() & line).Value & Spaces(13 - TextWidth(CStr(Math.Round(CDbl(sheet.Cell(StringTable.GetString110() & line).GetString()), 10)))) & sheet.Cell(StringTable.GetString110() & line).Value & Spaces(12) & StringTable.GetString120() & Spaces(12) & StringTable.GetString120() & Spaces(12) & StringTable.GetString120() & Spaces(12) & StringTable.GetString120())
            If line = 1 Then
                GlobalProperties.BltLine = CStr(StringTable.GetString5() & sheet.Cell(StringTable.GetString108() & line).Value & StringTable.GetString5() & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString107() & line).GetString())) & sheet.Cell(StringTable.GetString107() & line).Value & Spaces(13 - TextWidth(sheet.Cell(StringTable.GetString109() & line).GetString())) & sheet.Cell(StringTable.GetString109() & line).Value & Spaces(13 - TextWidth(CStr(Math.Round(CDbl(sheet.Cell(StringTable.GetString110() & line).GetString()), 10)))) & sheet.Cell(StringTable.GetString110() & line).Value & Spaces(12) & StringTable.GetString120() & Spaces(12) & StringTable.GetString120() & Spaces(12) & StringTable.GetString120() & Spaces(12) & StringTable.GetString120())
            End If
            line += 1
        Loop
        ' Shares the GetString143 trailer prefix and the whole closing block with WriteSmpFile,
        ' with BltPath in place of SmpPath.
        writer.WriteLine(StringTable.GetString143() & GlobalProperties.BltPath & StringTable.GetString5())
        writer.WriteLine(StringTable.GetString136())
        writer.WriteLine(StringTable.GetString137())
        writer.WriteLine(StringTable.GetString138())
        writer.WriteLine(StringTable.GetString144())
        writer.WriteLine(StringTable.GetString140())
        writer.Close()
    End Sub

    ''' <summary>
    ''' Writes a fixed four-line file that takes no worksheet input: a header containing CabPath, a
    ''' GetString120 line, a second line containing CabPath, and a closing GetString149 line.
    ''' </summary>
    Private Shared Sub WriteCabFile()
        ' Append is False, so any existing file at CabPath is replaced.
        Dim writer As New System.IO.StreamWriter(GlobalProperties.CabPath, False)
        writer.WriteLine(StringTable.GetString147() & GlobalProperties.CabPath & StringTable.GetString5())
        writer.WriteLine(StringTable.GetString120())
        writer.WriteLine(StringTable.GetString148() & GlobalProperties.CabPath & StringTable.GetString5())
        writer.WriteLine(StringTable.GetString149())
        writer.Close()
    End Sub
End Class
