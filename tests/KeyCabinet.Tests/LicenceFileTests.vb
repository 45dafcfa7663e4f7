Imports KeyCabinet

Public Class LicenceFileTests
    Private Shared Function TempPath() As String
        Return Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".txt")
    End Function

    <Fact>
    Public Sub WrittenTextIsReadBackAndReplacesTheOldFile()
        Dim filePath = TempPath()
        TLICManager.WriteToTlicFile(filePath, "first")
        TLICManager.WriteToTlicFile(filePath, "second")

        Assert.Equal("second", TLICManager.ReadFromTlicFile(filePath))
        ' Only the file itself is left; the temporary copy is gone.
        Assert.Single(Directory.GetFiles(Path.GetDirectoryName(filePath), "*" & Path.GetFileName(filePath) & "*"))
    End Sub

    <Fact>
    Public Sub MissingFileReadsAsEmpty()
        Assert.Equal(String.Empty, TLICManager.ReadFromTlicFile(TempPath()))
    End Sub
End Class
