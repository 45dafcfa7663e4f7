Imports ClosedXML.Excel

' Helpers that CreatePLS and the node classes call by name.

''' <summary>Text helpers of the PLS writer and the readers of the "Design" sheet.</summary>
Friend Module PLSHelpers

    ''' <summary>Displacement line of a node whose displacement is free.</summary>
    Friend Const PLSFileText1 As String = "0 0 0"
    ''' <summary>Displacement line of a node that is not free ("N"): fixed in X, Y and Z.</summary>
    Friend Const PLSFileText2 As String = "1 1 1"

    ''' <summary>A run of count spaces; none when count is zero or below.</summary>
    Friend Function Spaces(ByVal count As Integer) As String
        Return New String(" "c, Math.Max(0, count))
    End Function

    ''' <summary>The number of characters the text takes in a fixed-width field.</summary>
    Friend Function TextWidth(ByVal text As String) As Integer
        Return If(text Is Nothing, 0, text.Length)
    End Function

    ''' <summary>
    ''' The code of key in a table of "key:code" pairs separated by commas; the key itself when
    ''' the table has no entry for it.
    ''' </summary>
    Friend Function LookupCode(ByVal table As String, ByVal key As String) As String
        For Each pair As String In If(table, "").Split(","c)
            Dim parts As String() = pair.Split(":"c)
            If parts.Length = 2 AndAlso parts(0).Trim() = key Then Return parts(1).Trim()
        Next
        Return key
    End Function

    ''' <summary>The value of a member field, or the given label when the field is blank.</summary>
    Friend Function ReplaceNodeLabel(ByVal label As String, ByVal value As String) As String
        Return If(String.IsNullOrWhiteSpace(value), label, value)
    End Function

    ''' <summary>Replaces every find with replacement; text is returned as it is when find is empty.</summary>
    Friend Function ReplaceText(ByVal text As String, ByVal find As String, ByVal replacement As String) As String
        If String.IsNullOrEmpty(text) OrElse String.IsNullOrEmpty(find) Then Return text
        Return text.Replace(find, replacement)
    End Function

    ''' <summary>The line with each run of blanks made one space and no blanks at either end.</summary>
    Friend Function RemoveWhiteSpace(ByVal line As String) As String
        If line Is Nothing Then Return String.Empty
        Return String.Join(" ", line.Split(New Char() {" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries))
    End Function

    ' The "Design" sheet holds one row per member: column 1 the member label, column 2 the tower
    ' combination (data A). Or it holds blocks (data B): a title row with the combination name in
    ' column 1 and nothing in column 2, followed by that combination's member rows.

    ''' <summary>
    ''' Reads rows 1 to lastRow as data A: combination, then member label, to its rows.
    ''' isMemberDataEmpty is True when no row is a block title, so the sheet is data A.
    ''' </summary>
    Friend Function GetPLSMemberData(ByVal sheet As IXLWorksheet, ByVal lastRow As Integer, ByRef isMemberDataEmpty As Boolean) As Dictionary(Of String, Dictionary(Of String, List(Of Integer)))
        Dim data As New Dictionary(Of String, Dictionary(Of String, List(Of Integer)))
        isMemberDataEmpty = True
        For row As Integer = 1 To lastRow
            Dim label As String = sheet.Cell(row, 1).GetString().Trim()
            Dim comb As String = sheet.Cell(row, 2).GetString().Trim()
            If label = "" Then Continue For
            If comb = "" Then isMemberDataEmpty = False : Continue For
            If Not data.ContainsKey(comb) Then data(comb) = New Dictionary(Of String, List(Of Integer))
            If Not data(comb).ContainsKey(label) Then data(comb)(label) = New List(Of Integer)
            data(comb)(label).Add(row)
        Next
        Return data
    End Function

    ''' <summary>Data B: member label to its rows, for the rows after combRow and before endRow.</summary>
    Friend Function GetPLSMemberData(ByVal sheet As IXLWorksheet, ByVal combRow As Integer, ByVal endRow As Integer) As Dictionary(Of String, List(Of Integer))
        Dim data As New Dictionary(Of String, List(Of Integer))
        For row As Integer = combRow + 1 To endRow - 1
            Dim label As String = sheet.Cell(row, 1).GetString().Trim()
            If label = "" Then Continue For
            If Not data.ContainsKey(label) Then data(label) = New List(Of Integer)
            data(label).Add(row)
        Next
        Return data
    End Function

    ''' <summary>
    ''' Data B: finds the title row of the combination (combRow) and the row that ends its block
    ''' (endRow: the next title row, or lastRow + 1). Both stay 0 and lastRow + 1 when the title is
    ''' missing.
    ''' </summary>
    Friend Sub CheckCombInDataB(ByVal sheet As IXLWorksheet, ByVal lastRow As Integer, ByVal combName As String, ByRef combRow As Integer, ByRef endRow As Integer)
        combRow = 0
        endRow = lastRow + 1
        For row As Integer = 1 To lastRow
            Dim isTitle As Boolean = sheet.Cell(row, 1).GetString().Trim() <> "" AndAlso sheet.Cell(row, 2).GetString().Trim() = ""
            If Not isTitle Then Continue For
            If combRow > 0 Then endRow = row : Exit For
            If sheet.Cell(row, 1).GetString().Trim() = combName Then combRow = row
        Next
    End Sub

    ''' <summary>The first row of the member in the combination (data A).</summary>
    Friend Function GetRowIndexForDataA(ByVal data As Dictionary(Of String, Dictionary(Of String, List(Of Integer))), ByVal combName As String, ByVal label As String) As Integer
        Dim members As Dictionary(Of String, List(Of Integer)) = Nothing
        Dim rows As List(Of Integer) = Nothing
        If data.TryGetValue(combName, members) AndAlso members.TryGetValue(RemoveWhiteSpace(label), rows) Then Return rows(0)
        Throw New KeyNotFoundException(String.Format("Member {0} of {1} is not on the Design sheet.", label, combName))
    End Function

    ''' <summary>The first row of the member in the combination's block (data B).</summary>
    Friend Function GetRowIndexForDataB(ByVal data As Dictionary(Of String, List(Of Integer)), ByVal combName As String, ByVal label As String) As Integer
        Dim rows As List(Of Integer) = Nothing
        If data IsNot Nothing AndAlso data.TryGetValue(RemoveWhiteSpace(label), rows) Then Return rows(0)
        Throw New KeyNotFoundException(String.Format("Member {0} of {1} is not on the Design sheet.", label, combName))
    End Function

    ''' <summary>
    ''' Sets stage to the tower combination that the line names (the title of its linear or
    ''' nonlinear analysis section); stage is left as it is when the line names none.
    ''' </summary>
    Friend Sub CheckFor_LinearNonlinearOptions(ByVal line As String, ByVal combinations As IEnumerable(Of String), ByRef stage As String)
        If line Is Nothing OrElse combinations Is Nothing Then Return
        For Each comb As String In combinations
            If Not String.IsNullOrEmpty(comb) AndAlso line.Contains(comb) Then stage = comb : Return
        Next
    End Sub
End Module

''' <summary>Number formatting of the coordinates and ratios written into the PLS files.</summary>
Friend NotInheritable Class CellConverter
    Friend Shared Function NumeralFormat(ByVal value As Decimal) As String
        Return value.ToString("0.0#####", Globalization.CultureInfo.InvariantCulture)
    End Function
End Class
