' Buffers cell values and formulas for a rectangular block of a ClosedXML worksheet in memory and
' writes them all in one Flush. SheetBuffer keeps one Object() per row, allocated lazily from the
' start row, and a dictionary of formulas keyed by the packed absolute row and column. SetValue
' and SetFormula each clear the other kind, so a cell never holds both. Flush writes the value
' rows in batches through InsertData, can restore each cell's style, and then writes formulas with
' runs of identical text merged into column ranges. After that, any further cell access or a
' second Flush throws, while the count properties stay readable. CellRef and RowRef forward to the
' buffer, and Fnv1aHash computes a 32-bit FNV-1a hash of a string.
Imports System.Runtime.CompilerServices
Imports ClosedXML.Excel

Namespace DecimalPoints
''' <summary>内部ヘルパー: ClosedXML 操作を簡潔にするラッパー群。MS Excel 依存なし。</summary>
Friend NotInheritable Class SheetBuffer

    ''' <summary>Excel 列数上限 (16,384)。</summary>
    Private Const MaxColumns As Integer = 1 << 14
    ''' <summary>Excel 行数上限 (1,048,576)。</summary>
    Private Const MaxRows As Integer = 1 << 20
    ''' <summary>行×16385 + 列 のパックキー用 (<c>row * CellKeyPitch + col</c> で使用)。</summary>
    Private Const CellKeyPitch As Long = 16385L
    ''' <summary>数式の並べ替えキー: <c>(col * FormulaKeyPitch + row)</c> で使用。</summary>
    Private Const FormulaKeyPitch As Long = 1048577L

    ''' <summary>InsertData 1回あたりの行数。</summary>
    Private Const BatchRows As Integer = 10000

    Private ReadOnly _sheet As IXLWorksheet
    Private ReadOnly _startRow As Integer
    Private ReadOnly _startColumn As Integer
    Private ReadOnly _columnCount As Integer
    ''' <summary>
    ''' When True, Flush reads and reassigns the style of every cell in each batch, which touches
    ''' every cell of the block twice.
    ''' </summary>
    Private ReadOnly _preserveStyles As Boolean
    ''' <summary>行バッファ: <c>_rows(row - _startRow)</c> = 1行分の object()。遅延確保。</summary>
    Private ReadOnly _rows As New List(Of Object())
    ''' <summary>数式セル: Key = (row, col) pack 値、Value = 数式文字列。</summary>
    Private ReadOnly _formulas As New Dictionary(Of Long, String)
    ''' <summary>非空白セル累積数。</summary>
    Private _nonBlankCount As Integer
    ''' <summary>数式セル累積数。</summary>
    Private _formulaCount As Integer
    ''' <summary>発行した数式範囲バッチ数。</summary>
    Private _formulaBatchCount As Integer
    ''' <summary>Flush 済み (Flush 後の書込み抑止)。</summary>
    Private _flushed As Boolean

    Friend Sub New(ByVal sheet As IXLWorksheet, ByVal startRow As Integer, ByVal startColumn As Integer, ByVal columnCount As Integer, Optional ByVal preserveStyles As Boolean = True)
        If sheet Is Nothing Then Throw New ArgumentNullException(Resources.StringTable.GetCachedString1096())
        If startRow < 1 OrElse startRow > MaxRows Then Throw New ArgumentOutOfRangeException(Resources.StringTable.GetCachedString1097())
        If startColumn < 1 OrElse startColumn > MaxColumns Then Throw New ArgumentOutOfRangeException(Resources.StringTable.GetCachedString1098())
        ' Keeps the last column within 16384. For example, startColumn 16380 allows at most 5
        ' columns.
        If columnCount < 1 OrElse columnCount > MaxColumns - startColumn + 1 Then Throw New ArgumentOutOfRangeException(Resources.StringTable.GetCachedString1099())

        _sheet = sheet
        _startRow = startRow
        _startColumn = startColumn
        _columnCount = columnCount
        _preserveStyles = preserveStyles
    End Sub

    ''' <summary>
    ''' Counts buffered rows, including blank ones that GetRow allocated. After Flush the count
    ''' stays the same even though the row arrays are released.
    ''' </summary>
    Friend ReadOnly Property RowCount As Integer
        Get
            Return _rows.Count
        End Get
    End Property
    Friend ReadOnly Property StartRow As Integer
        Get
            Return _startRow
        End Get
    End Property
    Friend ReadOnly Property StartColumn As Integer
        Get
            Return _startColumn
        End Get
    End Property
    Friend ReadOnly Property ColumnCount As Integer
        Get
            Return _columnCount
        End Get
    End Property
    Friend ReadOnly Property NonBlankCellCount As Integer
        Get
            Return _nonBlankCount
        End Get
    End Property
    Friend ReadOnly Property FormulaCellCount As Integer
        Get
            Return _formulaCount
        End Get
    End Property
    ''' <summary>
    ''' Set only by WriteFormulas: one per single cell or merged range it writes.
    ''' </summary>
    Friend ReadOnly Property FormulaBatchCount As Integer
        Get
            Return _formulaBatchCount
        End Get
    End Property

    ''' <summary>
    ''' Row index is the offset from _startRow. Asking for a row past the buffer appends blank rows
    ''' for every row in between, so row _startRow+99 on an empty buffer allocates 100 arrays. The
    ''' returned array is the live storage, so writing into it directly skips the non-blank count
    ''' and the formula removal done by SetValue.
    ''' </summary>
    Friend Function GetRow(ByVal row As Integer) As Object()
        CheckNotFlushed()
        CheckRow(row)
        Dim index As Integer = row - _startRow
        While _rows.Count <= index
            _rows.Add(New Object(_columnCount - 1) {})
        End While
        Return _rows(index)
    End Function

    ''' <summary>
    ''' Arguments are checked here, and again on each CellRef access.
    ''' </summary>
    Friend Function GetCell(ByVal row As Integer, ByVal column As Integer) As CellRef
        CheckNotFlushed()
        CheckRow(row)
        CheckColumn(column)
        Return New CellRef(Me, row, column)
    End Function

    Friend Function GetRowRef(ByVal row As Integer) As RowRef
        CheckNotFlushed()
        CheckRow(row)
        Return New RowRef(Me, row)
    End Function

    ''' <summary>
    ''' The column is checked first. GetRow then checks the flushed state and the row, and may
    ''' allocate rows.
    ''' </summary>
    Friend Sub SetValue(ByVal row As Integer, ByVal column As Integer, ByVal value As Object)
        CheckColumn(column)
        Dim rowData As Object() = GetRow(row)
        Dim index As Integer = column - _startColumn
        Dim key As Long = PackKey(row, column)

        ' Writing any value, Nothing included, removes a formula at the same cell so the cell
        ' keeps one kind only.
        If _formulas.Remove(key) Then _formulaCount -= 1

        Dim oldValue As Object = rowData(index)
        ' The non-blank count changes only when a cell goes from Nothing to a value or back.
        ' Replacing one value with another leaves it unchanged.
        If oldValue Is Nothing AndAlso value IsNot Nothing Then
            _nonBlankCount += 1
        ElseIf oldValue IsNot Nothing AndAlso value Is Nothing Then
            _nonBlankCount -= 1
        End If

        rowData(index) = value
    End Sub

    ''' <summary>
    ''' A Nothing formula clears the cell through SetValue, which removes both the value and the
    ''' formula.
    ''' </summary>
    Friend Sub SetFormula(ByVal row As Integer, ByVal column As Integer, ByVal formula As String)
        If formula Is Nothing Then
            SetValue(row, column, Nothing)
            Return
        End If

        CheckColumn(column)

        Dim rowData As Object() = GetRow(row)
        Dim index As Integer = column - _startColumn
        ' Any value in the cell is discarded, so Flush never writes both a value and a formula
        ' there.
        If rowData(index) IsNot Nothing Then
            rowData(index) = Nothing
            _nonBlankCount -= 1
        End If

        Dim key As Long = PackKey(row, column)
        ' Replacing an existing formula keeps the count; only a cell without a formula adds one.
        If Not _formulas.ContainsKey(key) Then _formulaCount += 1
        _formulas(key) = formula
    End Sub

    Friend Function GetValue(ByVal row As Integer, ByVal column As Integer) As Object
        CheckNotFlushed()
        CheckRow(row)
        CheckColumn(column)
        Dim index As Integer = row - _startRow
        ' Rows that were never allocated read as Nothing, and reading them does not grow the
        ' buffer.
        If index >= _rows.Count Then Return Nothing
        Return _rows(index)(column - _startColumn)
    End Function

    Friend Function GetFormula(ByVal row As Integer, ByVal column As Integer) As String
        CheckNotFlushed()
        CheckRow(row)
        CheckColumn(column)
        Dim formula As String = Nothing
        ' TryGetValue leaves Nothing for cells without a formula.
        _formulas.TryGetValue(PackKey(row, column), formula)
        Return formula
    End Function

    ''' <summary>
    ''' Removes the row instead of blanking it. Later buffered rows move up one, and formulas on the
    ''' row are dropped.
    ''' </summary>
    Friend Sub ClearRow(ByVal row As Integer)
        CheckNotFlushed()
        CheckRow(row)

        Dim index As Integer = row - _startRow
        If index < _rows.Count Then
            Dim rowData As Object() = _rows(index)
            For i As Integer = 0 To rowData.Length - 1
                If rowData(i) IsNot Nothing Then _nonBlankCount -= 1
            Next
            _rows.RemoveAt(index)
        End If

        ' Formulas below the removed row move up one, so their keys change. A new dictionary is
        ' built and copied back. Example: row 5, column 3 has key 81928, and clearing row 4
        ' re-packs it as row 4, column 3, key 65543.
        If _formulas.Count > 0 Then
            Dim shifted As New Dictionary(Of Long, String)

            For Each entry As KeyValuePair(Of Long, String) In _formulas
                ' Decoding is exact because no column exceeds 16384, which is below the pitch
                ' 16385.
                Dim formulaRow As Integer = CInt(entry.Key \ CellKeyPitch)
                Dim formulaColumn As Integer = CInt(entry.Key Mod CellKeyPitch)

                If formulaRow = row Then
                    _formulaCount -= 1
                ElseIf formulaRow > row Then
                    formulaRow -= 1
                    shifted(PackKey(formulaRow, formulaColumn)) = entry.Value
                Else
                    shifted(PackKey(formulaRow, formulaColumn)) = entry.Value
                End If
            Next

            _formulas.Clear()
            For Each item In shifted
                _formulas(item.Key) = item.Value
            Next
        End If
    End Sub

    ''' <summary>
    ''' _flushed is set before any writing, so the buffer cannot be reused even if a write throws
    ''' part-way. An empty buffer returns before WriteFormulas.
    ''' </summary>
    Friend Sub Flush()
        CheckNotFlushed()
        _flushed = True
        If _rows.Count = 0 Then Exit Sub

        ' Example: 25,000 rows give offsets 0, 10000 and 20000, with counts 10000, 10000 and 5000.
        For offset As Integer = 0 To _rows.Count - 1 Step BatchRows
            Dim count As Integer = Math.Min(BatchRows, _rows.Count - offset)
            ' GetRange makes a new list that refers to the same row arrays.
            Dim batch As List(Of Object()) = _rows.GetRange(offset, count)
            Dim styles As IXLStyle(,) = Nothing

            If _preserveStyles Then
                styles = New IXLStyle(count - 1, _columnCount - 1) {}
                For i As Integer = 0 To count - 1
                    For j As Integer = 0 To _columnCount - 1
                        ' Styles are read from the target cells before the insert.
                        styles(i, j) = _sheet.Cell(_startRow + offset + i, _startColumn + j).Style
                    Next
                Next
            End If

            ' The cast passes the list as a plain sequence; each element is one row array, written
            ' from the batch's first sheet row.
            _sheet.Cell(_startRow + offset, _startColumn).InsertData(DirectCast(batch, IEnumerable))

            If _preserveStyles Then
                For i As Integer = 0 To count - 1
                    For j As Integer = 0 To _columnCount - 1
                        ' The captured style objects are assigned back to the same cells after the
                        ' insert.
                        _sheet.Cell(_startRow + offset + i, _startColumn + j).Style = styles(i, j)
                    Next
                Next
            End If

            For i As Integer = offset To offset + count - 1
                ' Row arrays are released after writing. _rows keeps its length, so RowCount does
                ' not change.
                _rows(i) = Nothing
            Next

            batch.Clear()
        Next

        ' Formulas are written only after all value batches.
        WriteFormulas()
    End Sub

    Private Sub WriteFormulas()
        If _formulas.Count = 0 Then Exit Sub

        ' Re-keys as column*1048577+row so sorted order runs down each column, then across
        ' columns. Because 1048577 exceeds the largest row, a row never spills into the next
        ' column. Example: column 3, row 5 gives 3145736.
        Dim sorted As New SortedDictionary(Of Long, String)
        For Each entry As KeyValuePair(Of Long, String) In _formulas
            Dim row As Integer = CInt(entry.Key \ CellKeyPitch)
            Dim column As Integer = CInt(entry.Key Mod CellKeyPitch)
            sorted(column * FormulaKeyPitch + row) = entry.Value
        Next

        ' The keys are copied to an array so the loop can look ahead by index.
        Dim sortedKeys(sorted.Count - 1) As Long
        sorted.Keys.CopyTo(sortedKeys, 0)

        Dim index As Integer = 0
        While index < sortedKeys.Length
            Dim key As Long = sortedKeys(index)

            Dim column As Integer = CInt(key \ FormulaKeyPitch)
            Dim firstRow As Integer = CInt(key Mod FormulaKeyPitch)
            Dim lastRow As Integer = firstRow
            Dim formula As String = sorted(key)

            ' Extends the run while the next key is in the same column, on the next row, and has
            ' ordinally equal text. Example: the same formula in rows 4, 5, 6 and 8 of column 3
            ' gives two writes, the range 4–6 and the cell at row 8.
            While index + 1 < sortedKeys.Length
                Dim nextKey As Long = sortedKeys(index + 1)
                Dim nextColumn As Integer = CInt(nextKey \ FormulaKeyPitch)
                Dim nextRow As Integer = CInt(nextKey Mod FormulaKeyPitch)

                If Not (nextColumn = column AndAlso nextRow = lastRow + 1 AndAlso String.Equals(sorted(nextKey), formula, StringComparison.Ordinal)) Then Exit While
                index += 1
                lastRow = nextRow
            End While

            If firstRow = lastRow Then
                ' Keys hold the absolute row and column, so no start offset is added here.
                _sheet.Cell(firstRow, column).FormulaA1 = formula
            Else
                _sheet.Range(firstRow, column, lastRow, column).FormulaA1 = formula
            End If
            ' Counts one batch per write, whether a single cell or a range.
            _formulaBatchCount += 1
            index += 1
        End While

        ' FormulaCellCount keeps its value after the dictionary is cleared.
        _formulas.Clear()
    End Sub

    Private Shared Function PackKey(ByVal row As Integer, ByVal column As Integer) As Long
        ' Integer row times the Long constant is computed in Long. The largest key,
        ' 1048576*16385+16384, fits.
        Return row * CellKeyPitch + column
    End Function

    Private Sub CheckNotFlushed()
        If _flushed Then Throw New InvalidOperationException(Resources.StringTable.GetCachedString1100())
    End Sub

    Private Sub CheckRow(ByVal row As Integer)
        ' Only the lower bound depends on the start row. The upper bound is the sheet's row limit,
        ' not the buffer size.
        If row < _startRow OrElse row > MaxRows Then Throw New ArgumentOutOfRangeException(Resources.StringTable.GetCachedString1101())
    End Sub

    Private Sub CheckColumn(ByVal column As Integer)
        ' The column must lie inside the buffer's column block.
        If column < _startColumn OrElse column >= _startColumn + _columnCount Then Throw New ArgumentOutOfRangeException(Resources.StringTable.GetCachedString1102())
    End Sub

End Class

''' <summary>セル参照: <see cref="SheetBuffer.GetCell(Integer, Integer)"/> で取得。</summary>
Friend NotInheritable Class CellRef

    Private ReadOnly _buffer As SheetBuffer
    Private ReadOnly _row As Integer
    Private ReadOnly _column As Integer

    ''' <summary>
    ''' No checks here; GetCell validates before creating the handle.
    ''' </summary>
    Friend Sub New(ByVal buffer As SheetBuffer, ByVal row As Integer, ByVal column As Integer)
        _buffer = buffer
        _row = row
        _column = column
    End Sub

    ''' <summary>
    ''' Each access is validated again by the buffer, so a CellRef kept past Flush throws.
    ''' </summary>
    Friend Property Value As Object
        Get
            Return _buffer.GetValue(_row, _column)
        End Get
        Set(ByVal value As Object)
            _buffer.SetValue(_row, _column, value)
        End Set
    End Property

    Friend Property FormulaA1 As String
        Get
            Return _buffer.GetFormula(_row, _column)
        End Get
        Set(ByVal value As String)
            _buffer.SetFormula(_row, _column, value)
        End Set
    End Property
End Class

''' <summary>行参照: <see cref="SheetBuffer.GetRowRef(Integer)"/> で取得。</summary>
Friend NotInheritable Class RowRef

    Private ReadOnly _buffer As SheetBuffer
    Private ReadOnly _row As Integer

    Friend Sub New(ByVal buffer As SheetBuffer, ByVal row As Integer)
        _buffer = buffer
        _row = row
    End Sub

    ''' <summary>
    ''' Removes the row and shifts later buffered rows up, as in ClearRow.
    ''' </summary>
    Friend Sub Clear()
        _buffer.ClearRow(_row)
    End Sub
End Class

''' <summary>文字列ハッシュ (FNV-1a 32bit)。</summary>
Friend NotInheritable Class Fnv1aHash

    ''' <summary>
    ''' Null and empty text both return the offset basis 2166136261. The hash runs over UTF-16 code
    ''' units from AscW, one per Char, so non-ASCII text hashes differently than FNV-1a over UTF-8
    ''' bytes.
    ''' </summary>
    Friend Shared Function ComputeHash(ByVal text As String) As UInteger
        Dim hash As UInteger = 2166136261UI
        If text IsNot Nothing Then
            For i As Integer = 0 To text.Length - 1
                Dim mixed As UInteger = CUInt(AscW(text(i))) Xor hash
                ' The multiply is done in ULong and masked to the low 32 bits, because multiplying
                ' in UInteger could overflow and throw when integer overflow checks are on.
                hash = CUInt((CULng(mixed) * 16777619UL) And &HFFFFFFFFUL)
            Next
        End If
        Return hash
    End Function

End Class

End Namespace
