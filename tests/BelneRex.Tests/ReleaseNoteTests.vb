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
End Class
