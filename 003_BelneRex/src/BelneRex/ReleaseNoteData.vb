' Holds release-note metadata and its features in shapes meant for JSON serialization, and picks
' the introduction text for one audience. ShouldSerialize methods leave empty optional fields out
' of the output, and the intro resolver falls back to the general intro when the audience-specific
' one is blank.
Namespace BelneRex
Public Class ReleaseNote
    Public Property RVersion As String = String.Empty
    Public Property RDate As Date
    Public Property RIntro As String = String.Empty
    Public Property RStandardIntro As String = String.Empty
    Public Property RDeveloperIntro As String = String.Empty
    Public Property RDownloadUrl As String = String.Empty
    Public Property RState As String = String.Empty
    Public Property RMailAudienceMode As String = String.Empty
    ''' <summary>
    ''' Both collections start out empty, so callers can add to them without null checks.
    ''' </summary>
    Public Property RFeatures As New List(Of ReleaseFeature)
    ''' <summary>
    ''' Keys compare case-insensitively, so "Fixes" and "fixes" address the same section list.
    ''' </summary>
    Public Property RSections As New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)

    Public Function ResolveWhatsNewIntro(_IncludeDeveloperContent As Boolean) As String
        ' Example: with developer content requested and RDeveloperIntro set to "  ", the
        ' whitespace check fails and the method returns RIntro instead.
        Dim lIntro As String = If(_IncludeDeveloperContent, RDeveloperIntro, RStandardIntro)
        If Not String.IsNullOrWhiteSpace(lIntro) Then Return lIntro
        ' The If guard returns "" when RIntro was set to Nothing, so this method never returns
        ' Nothing.
        Return If(RIntro, String.Empty)
    End Function

    Public Function UsesAudienceSpecificWhatsNewIntroductions() As Boolean
        ' True when either audience intro has text, even if the other one is blank.
        Return Not String.IsNullOrWhiteSpace(RStandardIntro) OrElse
               Not String.IsNullOrWhiteSpace(RDeveloperIntro)
    End Function

    '--- omit empty optional fields so json4poc_licence_plugin v1.json
    '--- does not get dirty when audience intro metadata is not authored
    Public Function ShouldSerializeRStandardIntro() As Boolean
        Return Not String.IsNullOrWhiteSpace(RStandardIntro)
    End Function

    Public Function ShouldSerializeRDeveloperIntro() As Boolean
        Return Not String.IsNullOrWhiteSpace(RDeveloperIntro)
    End Function
End Class

Public Class ReleaseFeature
    Public Property Id As String = String.Empty
    Public Property Order As Integer
    ''' <summary>
    ''' Features are tagged "All release users" unless an audience is given.
    ''' </summary>
    Public Property Audience As String = "All release users"
    Public Property Title As String = String.Empty
    Public Property Summary As String = String.Empty
    Public Property WhereToFind As String = String.Empty
    Public Property HowToUse As New List(Of String)
    Public Property Details As New List(Of String)
    '--- optional per-feature flag. Set to true in json4poc_licence_plugin v1.json
    '--- for user-facing features that must ship a screenshot before publish.
    '--- Leave false (default, omitted from json4poc_licence_plugin v1.json) for internal/dev features.
    Public Property RequiresMedia As Boolean = False
    ''' <summary>
    ''' Has no initializer, so it stays Nothing unless media is assigned.
    ''' </summary>
    Public Property Media As ReleaseFeatureMedia

    ''' <summary>
    ''' Returns the flag itself, so it is written out only when it is True.
    ''' </summary>
    Public Function ShouldSerializeRequiresMedia() As Boolean
        Return RequiresMedia
    End Function
End Class

Public Class ReleaseFeatureMedia
    Public Property AssetPath As String = String.Empty
    Public Property AltText As String = String.Empty
    Public Property Sha256 As String = String.Empty
End Class
End Namespace
