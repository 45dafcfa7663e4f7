Imports BelneRex
Imports MemberTopology

' The model-input sidecar beside a project file: save, load, migrate, refuse to overwrite.
Public Class SidecarStorageTests
    Private Shared Function NewBmfPath() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "BelneRexTests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return Path.Combine(folder, "Tower.bmf")
    End Function

    <Fact>
    Public Sub SavedDocumentLoadsBackWithItsMemberInputs()
        Dim bmf = NewBmfPath()
        Dim document As New MirilioModelInputDocument()
        Dim modelVariant As New MirilioModelInputVariant()
        modelVariant.Members.Add(New MirilioMemberInputRecord With {.PanelID = "P1", .MemberNum = "M1", .StartThicknessOffset = 2.5D, .IsBackmarkEnabled = True})
        document.Variants.Add("TC1", modelVariant)

        MirilioModelInputStorage.SaveDocument(bmf, document, MirilioModelInputLoadStatus.Missing)
        Dim result = MirilioModelInputStorage.LoadDocument(bmf)

        Assert.Equal(MirilioModelInputLoadStatus.Loaded, result.Status)
        Assert.Equal(MirilioModelInputStorage.MaxFormatVersion, result.Document.FormatVersion)
        Dim member = result.Document.Variants("tc1").Members.Single()
        Assert.Equal("M1", member.MemberNum)
        Assert.Equal(2.5D, member.StartThicknessOffset)
        Assert.True(member.IsBackmarkEnabled)
    End Sub

    <Fact>
    Public Sub VersionOneFileIsMigratedToVersionThreeWithoutTopology()
        Dim bmf = NewBmfPath()
        File.WriteAllText(MirilioModelInputStorage.GetSidecarPath(bmf),
            "{""formatVersion"":1,""variants"":{""TC1"":{""members"":[{""panelID"":""P1"",""memberNum"":""M1""}]," &
            """topologyNodeInputs"":[{""nodeID"":""N1""}]}}}")

        Dim result = MirilioModelInputStorage.LoadDocument(bmf)

        Assert.Equal(MirilioModelInputLoadStatus.Loaded, result.Status)
        Assert.Equal(3, result.Document.FormatVersion)
        Assert.Empty(result.Document.Variants("TC1").TopologyNodeInputs)
        Assert.Equal("P1", result.Document.Variants("TC1").Members.Single().PanelID)
    End Sub

    <Fact>
    Public Sub MissingAndMalformedFilesAreReportedNotThrown()
        Dim bmf = NewBmfPath()
        Assert.Equal(MirilioModelInputLoadStatus.Missing, MirilioModelInputStorage.LoadDocument(bmf).Status)

        File.WriteAllText(MirilioModelInputStorage.GetSidecarPath(bmf), "{""variants"":{}}")
        Assert.Equal(MirilioModelInputLoadStatus.Malformed, MirilioModelInputStorage.LoadDocument(bmf).Status)
    End Sub

    <Fact>
    Public Sub NewerFileIsNotOverwrittenWithoutBeingAsked()
        Dim bmf = NewBmfPath()
        Dim sidecar = MirilioModelInputStorage.GetSidecarPath(bmf)
        File.WriteAllText(sidecar, "{""formatVersion"":4,""variants"":{}}")
        Dim status = MirilioModelInputStorage.LoadDocument(bmf).Status
        Assert.Equal(MirilioModelInputLoadStatus.UnsupportedVersion, status)

        Assert.Throws(Of InvalidOperationException)(Sub() MirilioModelInputStorage.SaveDocument(bmf, New MirilioModelInputDocument(), status))
        Assert.Contains("""formatVersion"":4", File.ReadAllText(sidecar))
    End Sub
End Class
