Imports DecimalPoints

' The rules that decide which files a run writes or removes.
Public Class FileCleanupTests

    <Fact>
    Public Sub IsEligible_TowFileOnlyInOptiTowerForFirstOrSingleCombinationUnlessForced()
        ' (OptiTower, individual .tow files, combination count, combination number)
        Assert.True(FileCleanup.IsEligible(True, False, 3, 1))
        Assert.True(FileCleanup.IsEligible(True, False, 1, 2))
        Assert.False(FileCleanup.IsEligible(True, False, 3, 2))
        Assert.True(FileCleanup.IsEligible(True, True, 3, 2))
        Assert.False(FileCleanup.IsEligible(False, True, 1, 1))
    End Sub

    <Fact>
    Public Sub DeleteFiles_CountsEachExistingFileOnceAndRefusesAnotherExtension()
        Dim dir = Path.Combine(Path.GetTempPath(), "FileCleanupTests_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Dim target = Path.Combine(dir, "member")
            File.WriteAllText(target, "x")
            ' The file named twice and a missing one: one deletion.
            Assert.Equal(1, FileCleanup.DeleteFiles({target, target, Path.Combine(dir, "gone"), ""}))
            Assert.False(File.Exists(target))
            Dim other = Path.Combine(dir, "keep.xlsx")
            File.WriteAllText(other, "x")
            Assert.Throws(Of ArgumentException)(Function() FileCleanup.DeleteFiles({other}))
            Assert.True(File.Exists(other))
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub
End Class
