Imports MemberTopology

' The save checks of SaveWorkflow on files in a folder the test makes. Its folder names and the
' hash text are hidden strings here, so the whole SaveFileSafely run stops early (see the README).
Public Class SaveDiagnosticsTests
    <Fact>
    Public Sub MissingAndEmptyFilesFailTheCheckWithAnEntryEach()
        Dim folder = Path.Combine(Path.GetTempPath(), "BelneRexTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim emptyFile = Path.Combine(folder, "empty.xlsm")
        File.WriteAllBytes(emptyFile, New Byte() {})
        Dim report As New SaveReport()

        Assert.Equal(String.Empty, SaveWorkflow.ValidateAndHashFile(report, "target", Path.Combine(folder, "missing.xlsm")))
        Assert.Equal(String.Empty, SaveWorkflow.ValidateAndHashFile(report, "stage", emptyFile))
        Assert.Equal(2, report.Exceptions.Count)
        Assert.Contains(report.Exceptions, Function(x) x.StartsWith("stage") AndAlso x.EndsWith(emptyFile))
    End Sub
End Class
