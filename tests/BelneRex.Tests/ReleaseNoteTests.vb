Imports BelneRex

' The release notes shown by WhatsNewWindow (ReleaseNoteData).
Public Class ReleaseNoteTests
    <Fact>
    Public Sub IntroFollowsTheAudienceAndFallsBackToTheCommonIntro()
        Dim json = "[{""rVersion"":""2.1"",""rIntro"":""All"",""rDeveloperIntro"":""Dev"",""rSections"":{""Fixes"":[""a""]}}]"
        Dim notes = Text.Json.JsonSerializer.Deserialize(Of List(Of ReleaseNote))(json, New Text.Json.JsonSerializerOptions With {.PropertyNameCaseInsensitive = True})
        Dim note = notes.Single()

        Assert.Equal("Dev", note.ResolveWhatsNewIntro(True))
        ' A blank standard intro falls back to RIntro, never to the developer one.
        Assert.Equal("All", note.ResolveWhatsNewIntro(False))
        Assert.True(note.UsesAudienceSpecificWhatsNewIntroductions())
        Assert.Equal({"a"}, note.RSections("Fixes").ToArray())
        Assert.False(note.ShouldSerializeRStandardIntro())
    End Sub

    <Fact>
    Public Sub EmbeddedNotesHoldOneEntryForTheProgramsVersion()
        ' MainViewModel.LoadEmbeddedReleaseNotes cannot run here (the view model holds WPF fields), so
        ' its resource is read by the name end and with the options it uses.
        Dim program = GetType(ReleaseNote).Assembly
        Dim name = program.GetManifestResourceNames().Single(Function(x) x.EndsWith(".BracingLoadPoints2.Resources.ReleaseNotes.json", StringComparison.OrdinalIgnoreCase))
        Using reader As New StreamReader(program.GetManifestResourceStream(name))
            Dim notes = Text.Json.JsonSerializer.Deserialize(Of List(Of ReleaseNote))(reader.ReadToEnd(), New Text.Json.JsonSerializerOptions With {.PropertyNameCaseInsensitive = True, .ReadCommentHandling = Text.Json.JsonCommentHandling.Skip})

            Assert.Equal(program.GetName().Version.ToString(), notes.Single().RVersion)
            Assert.False(String.IsNullOrWhiteSpace(notes.Single().ResolveWhatsNewIntro(False)))
        End Using
    End Sub
End Class
