Namespace BelneRex
''' <summary>How a release version is shown: "1.6.4.0" shows as "1.6.4"; text that is no version shows trimmed.</summary>
Friend NotInheritable Class ReleaseVersionFormat
    Private Sub New()
    End Sub

    Friend Shared Function ToDisplayVersion(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then Return String.Empty
        Dim parsed As Version = Nothing
        If Not Version.TryParse(text.Trim(), parsed) Then Return text.Trim()
        Return parsed.ToString(If(parsed.Build < 0, 2, 3))
    End Function
End Class
End Namespace
