Namespace KeyCabinet
''' <summary>
''' Provides utility methods for reading and writing TLIC files in a static manner.
''' </summary>
Public NotInheritable Class TLICManager
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Saves TLIC content to the specified file path atomically.
    ''' </summary>
    Public Shared Sub WriteToTlicFile(filePath As String, licenseData As String)
        AtomicFileWriter.WriteAllText(filePath, licenseData)
    End Sub

    ''' <summary>
    ''' A missing file gives an empty string rather than an error, so callers cannot tell it apart
    ''' from an empty file.
    ''' </summary>
    Public Shared Function ReadFromTlicFile(filePath As String) As String
        Dim license As String = System.String.Empty

        If System.IO.File.Exists(filePath) Then
            license = System.IO.File.ReadAllText(filePath)
        End If

        Return license
    End Function
End Class
End Namespace
