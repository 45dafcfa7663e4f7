Namespace KeyCabinet
''' <summary>
''' Writes or copies a file through a temporary file beside it and then swaps it in, so a reader
''' sees the old or the new file, never a half-written one.
''' </summary>
Public NotInheritable Class AtomicFileWriter
    Private Sub New()
    End Sub

    Public Shared Sub WriteAllText(path As String, contents As String)
        Dim tempPath = GetTempPath(path)
        Try
            File.WriteAllText(tempPath, contents)
            Swap(tempPath, path)
        Finally
            If File.Exists(tempPath) Then File.Delete(tempPath)
        End Try
    End Sub

    Public Shared Sub Copy(sourcePath As String, destinationPath As String)
        Dim tempPath = GetTempPath(destinationPath)
        Try
            File.Copy(sourcePath, tempPath)
            Swap(tempPath, destinationPath)
        Finally
            If File.Exists(tempPath) Then File.Delete(tempPath)
        End Try
    End Sub

    Private Shared Function GetTempPath(path As String) As String
        Return IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(path)), "." & IO.Path.GetFileName(path) & "." & Guid.NewGuid().ToString("N") & ".tmp")
    End Function

    Private Shared Sub Swap(tempPath As String, path As String)
        If File.Exists(path) Then
            File.Replace(tempPath, path, Nothing)
        Else
            File.Move(tempPath, path)
        End If
    End Sub
End Class
End Namespace
