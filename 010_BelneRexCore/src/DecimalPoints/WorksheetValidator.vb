Imports ClosedXML.Excel

Namespace DecimalPoints
Friend Module WorksheetValidator
    ''' <summary>
    ''' Verifies that each data row has a value in the first column.
    ''' </summary>
    ''' <param name="worksheet">The worksheet.</param>
    ''' <param name="dataFile">The source data file.</param>
    ''' <returns>The last used row.</returns>
    Friend Function ValidateRows(worksheet As IXLWorksheet, dataFile As String) As Integer
        ' A null worksheet makes lastCell Nothing, so it is rejected below with
        ' InvalidDataException rather than NullReferenceException. Only cells with contents count,
        ' so formatting alone does not extend the range.
        Dim lastCell = worksheet?.Column(1).LastCellUsed(XLCellsUsedOptions.Contents)
        ' Row 1 is treated as the header, so an empty sheet or a header-only sheet is rejected.
        If lastCell Is Nothing OrElse lastCell.Address.RowNumber < 2 Then
            Throw New System.IO.InvalidDataException(Resources.StringTable.GetCachedString1086() & dataFile & Resources.StringTable.GetCachedString1087())
        End If

        Dim lastRow = lastCell.Address.RowNumber

        ' Every row up to the last filled one must have a first-column value, so callers can walk
        ' rows 2 to the returned row without gaps.
        For row As Integer = 2 To lastRow
            Dim firstCell = worksheet.Cell(row, 1)

            If String.IsNullOrWhiteSpace(firstCell.GetString()) Then
                Throw New System.IO.InvalidDataException(String.Format(Resources.StringTable.GetCachedString1088(), row) & Environment.NewLine & Environment.NewLine &
                        String.Format(Resources.StringTable.GetCachedString1089(), dataFile))
            End If
        Next

        Return lastRow
    End Function
    ''' <summary>
    ''' Verifies that each value in the ninth column is numeric.
    ''' </summary>
    ''' <param name="worksheet">The worksheet.</param>
    ''' <param name="dataFile">The source data file.</param>
    Friend Sub ValidateNumericColumn(worksheet As IXLWorksheet,
                dataFile As String)
        ' Column 9 is checked only as far as the last filled row of column 1, after the row checks
        ' pass.
        Dim lastRow = ValidateRows(worksheet, dataFile)

        For row As Integer = 2 To lastRow
            Dim valueCell = worksheet.Cell(row, 9)
            Dim value As Object = valueCell.Value

            ' Only Double or Decimal values pass; any other value, blank included, throws for that
            ' row.
            If TypeOf value Is Double OrElse TypeOf value Is Decimal Then Continue For

            Dim label = worksheet.Cell(row, 2).GetString()

            ' Labels and values are cut to 80 characters plus a marker, which keeps the error
            ' message bounded.
            If label.Length > 80 Then label = label.Substring(0, 80) & Resources.StringTable.GetCachedString1090()
            Dim valueText = valueCell.GetString()

            If valueText.Length > 80 Then valueText = valueText.Substring(0, 80) & Resources.StringTable.GetCachedString1090()
            Dim detail = If(String.IsNullOrWhiteSpace(valueText), Resources.StringTable.GetCachedString1092(), String.Format(Resources.StringTable.GetCachedString1091(), valueText))
            Throw New System.IO.InvalidDataException(String.Format(Resources.StringTable.GetCachedString1093(), row, detail) &
                    If(String.IsNullOrWhiteSpace(label), Resources.StringTable.GetText0(), String.Format(Resources.StringTable.GetCachedString1094(), label)) &
                    Environment.NewLine & Environment.NewLine &
                    String.Format(Resources.StringTable.GetCachedString1095(), dataFile))
        Next

    End Sub

End Module
End Namespace
