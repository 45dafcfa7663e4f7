''' <summary>
''' The text file writer of the member, drawing and script files:
''' WriteLine writes a line, Append writes text as it is (a script piece that carries its own line
''' ends), Close flushes and closes the file.
''' </summary>
Public Class LineWriter
    Private ReadOnly _writer As IO.StreamWriter

    Public Sub New(ByVal path As String)
        _writer = New IO.StreamWriter(path, False)
    End Sub

    Public Sub WriteLine(ByVal text As String)
        _writer.WriteLine(text)
    End Sub

    Public Sub Append(ByVal text As String)
        _writer.Write(text)
    End Sub

    Public Sub Close()
        _writer.Close()
    End Sub
End Class
