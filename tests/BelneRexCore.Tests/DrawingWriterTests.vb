Imports DecimalPoints

' The clearance drawing script (DecimalPoints.DrawingWriter) as GenerateReportFiles calls it.
' Its template file names and script header are hidden text, so the tests cover what the writer
' decides before any of that text is needed.
Public Class DrawingWriterTests
    Implements IDisposable

    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "DrawingWriterTests_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_dir)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    Private Function Spec() As ClearanceSpec
        Return New ClearanceSpec("TC1 P1 left", New DecimalPoint(1000D, 2000D), "L", Nothing, Nothing, Nothing, 500D, 1250D, 0D, "Single", Nothing, Nothing,
                                 {New SwingPoint(0D, 1200D), New SwingPoint(30D, 1200D)})
    End Function

    <Fact>
    Public Sub WriteDrawing_NoClearancesWritesNothingAndNeedsNoTemplate()
        Dim script = Path.Combine(_dir, "empty.scr")
        Dim writer As New LineWriter(script)
        DrawingWriter.WriteDrawing(writer, Path.Combine(_dir, "missing"), New List(Of ClearanceResult))
        writer.Close()
        Assert.Equal(0L, New FileInfo(script).Length)
    End Sub

    <Fact>
    Public Sub WriteDrawing_MissingTemplateFailsBeforeAnyOutput()
        Dim script = Path.Combine(_dir, "drawing.scr")
        Dim writer As New LineWriter(script)
        Assert.Throws(Of FileNotFoundException)(Sub() DrawingWriter.WriteDrawing(writer, Path.Combine(_dir, "templates"), {Spec()}))
        writer.Close()
        Assert.Equal(0L, New FileInfo(script).Length)
    End Sub

    <Fact>
    Public Sub WriteDrawing_NeedsAWriter()
        Assert.Throws(Of ArgumentNullException)(Sub() DrawingWriter.WriteDrawing(Nothing, _dir, {Spec()}))
    End Sub

    <Fact>
    Public Sub WrapLines_BreaksOnlyAtUnquotedSpacesAfter900Characters()
        Dim quoted As String = """" & New String("q"c, 950) & " x"""
        ' A quoted value stays whole; the space after it, at more than 900 characters, is a break.
        Dim wrapped = DrawingWriter.WrapLines(quoted & " tail")
        Assert.StartsWith(quoted, wrapped)
        Assert.DoesNotContain(quoted & " tail", wrapped)
        ' Short text is left as it is.
        Assert.Equal("a b c", DrawingWriter.WrapLines("a b c"))
    End Sub
End Class
