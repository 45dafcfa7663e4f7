' Builds a one-line status text from member texts, a fallback length text and an optional custom
' size.
Namespace Grouping
Friend NotInheritable Class SummaryFormatter

    Private Sub New()
    End Sub

    ' build status text
    Friend Shared Function FormatSummary(memberTexts As IEnumerable(Of String), firstLengthText As String, customSizeText As String) As String
        Dim normalizedTexts As List(Of String) = NormalizeMemberTexts(memberTexts)
        ' When no usable member text remains, the trimmed first length text stands in so that the
        ' status still shows a value.
        If normalizedTexts.Count = 0 AndAlso Not String.IsNullOrWhiteSpace(firstLengthText) Then normalizedTexts.Add(firstLengthText.Trim)

        Dim membersText As String = If(normalizedTexts.Count = 0, My.Resources.Str_CheckMember_StatusNone, String.Join(My.Resources.Str_CommandField_Join, normalizedTexts))
        ' Exactly one text selects the length prefix; zero or several select the size prefix, and
        ' zero shows the none text.
        Dim lengthText As String = If(normalizedTexts.Count = 1, My.Resources.Str_CheckMember_EffectiveLengthPrefix & membersText, My.Resources.Str_CheckMember_EffectiveSizePrefix & membersText)
        ' A blank custom size yields the skip text instead of an applied size.
        Dim sizeText As String = If(String.IsNullOrWhiteSpace(customSizeText), My.Resources.Str_CheckMember_EffectiveSizeSkip, My.Resources.Str_CheckMember_EffectiveSizeApplyPrefix & customSizeText.Trim)
        Return String.Format(My.Resources.Str_CheckMember_StatusFormat, lengthText, sizeText, membersText)
    End Function

    ' normalize member texts
    Private Shared Function NormalizeMemberTexts(memberTexts As IEnumerable(Of String)) As List(Of String)
        ' Blank texts are dropped and the rest trimmed. Duplicates are removed by ordinal,
        ' case-sensitive comparison, keeping the first, so " A" and "A" collapse while "a" and "A"
        ' both stay.
        Dim ret As New List(Of String)
        If memberTexts Is Nothing Then Return ret

        For Each memberText As String In memberTexts
            If String.IsNullOrWhiteSpace(memberText) Then Continue For

            Dim trimmedText As String = memberText.Trim
            If Not ret.Any(Function(x) String.Equals(x, trimmedText, StringComparison.Ordinal)) Then ret.Add(trimmedText)
        Next
        Return ret
    End Function
End Class
End Namespace
