''' <summary>
''' Maps a panel type string to the ordered list of surface names it allows, then picks from that
''' list the entry that best matches a detected surface text by scoring token matches. Every list
''' ends with gString4, which serves as the fallback when nothing scores. A separate helper rewrites
''' field 10 of semicolon-separated legacy member text.
''' </summary>
Public NotInheritable Class PatGenMemberSurfacePolicy

    Private Sub New()
    End Sub

    Public Shared Function GetSurfaceItems(ByVal _PanelType As String) As IReadOnlyList(Of String)
        ' A null type is treated as empty so that the Contains checks cannot throw.
        Dim PType As String = If(_PanelType, String.Empty)
        Dim Items As String()
        ' The branches are tested in order, so a type that matches several conditions gets the
        ' first matching list.
        If PType.Contains(gString174) Then
            Items = {gString47, gString67, gString68, gString87, gString88, gString95, gString4}
        ElseIf PType = gString175 Then
            Items = {gString47, gString4}
        ElseIf PType = gString176 OrElse PType.Contains(gString177) Then
            Items = {gString47, gString102, gString146, gString4}
        ElseIf PType.Contains(gString178) Then
            Items = {gString47, gString49, gString88, gString50, gString51, gString4}
        ElseIf PType = gString179 Then
            Items = {gString47, gString49, gString88, gString89, gString50, gString51, gString180, gString4}
        ElseIf PType.Contains(gString181) Then
            Items = {gString47, gString48, gString89, gString52, gString53, gString4}
        ElseIf PType = gString48 Then
            Items = {gString48, gString52, gString4}
        ElseIf PType = gString182 Then
            Items = {gString47, gString89, gString180, gString4}
        Else
            Items = {gString47, gString48, gString89, gString52, gString180, gString4}
        End If
        ' The array is wrapped read-only so callers cannot change it.
        Return Array.AsReadOnly(Items)
    End Function

    Public Shared Function NormalizeLegacyMemberTextLine(ByVal _MemberTextLine As String) As String
        If String.IsNullOrEmpty(_MemberTextLine) Then Return _MemberTextLine

        Dim mem_str As String = _MemberTextLine
        Dim AttrStr As String() = mem_str.Split(New Char() {";"c})

        ' Lines with 11 or fewer fields are returned unchanged; otherwise field 10's two legacy
        ' values become gString47 and the fields are rejoined with gString94.
        If AttrStr.Length <= 10 Then Return mem_str

        AttrStr(10) = AttrStr(10).Replace(gString56, gString47).Replace(gString57, gString47)
        Return String.Join(gString94, AttrStr)
    End Function

    Public Shared Function GetExpectedSurface(ByVal _PanelType As String, ByVal _DetectedSurface As String) As String
        Dim Items = GetSurfaceItems(_PanelType)
        ' Each list from GetSurfaceItems contains gString4, so the fallback index is never -1
        ' here.
        Return Items(GetBestSurfaceItemIndex(_DetectedSurface, Items))
    End Function

    Public Shared Function GetBestSurfaceItemIndex(ByVal _DetectedSurface As String, ByVal _SurfaceItems As IEnumerable(Of String)) As Integer
        If _SurfaceItems Is Nothing Then Throw New ArgumentNullException(gString99)

        Dim ItemList = _SurfaceItems.ToList()
        Dim BestIndex As Integer = -1
        ' BestScore starts at 0, so only a positive score is chosen. The strict comparison keeps
        ' the earliest item when scores tie.
        Dim BestScore As Integer = 0

        For i As Integer = 0 To ItemList.Count - 1
            Dim item As String = ItemList(i)
            ' The gString4 entry is never scored; it is used only as the fallback.
            If String.Equals(item, gString4, StringComparison.OrdinalIgnoreCase) Then Continue For

            Dim score As Integer = Score_Surface_Based_on_Detected(_DetectedSurface, item)
            If score > BestScore Then
                BestIndex = i
                BestScore = score
            End If
        Next

        ' If no item scores, the index of gString4 is returned, or -1 when the list lacks it.
        Return If(BestIndex >= 0, BestIndex, ItemList.IndexOf(gString4))
    End Function

    Private Shared Function Score_Surface_Based_on_Detected(ByVal _DetectedSurface As String, ByVal _SurfaceItem As String) As Integer
        If String.IsNullOrWhiteSpace(_DetectedSurface) OrElse String.IsNullOrWhiteSpace(_SurfaceItem) Then Return 0

        Dim score As Integer = 0
        ' Every token of the item must occur in the detected text, compared case-insensitively, or
        ' the score is 0. The score is the sum of token lengths, so tokens of lengths 2 and 3 that
        ' are both found score 5.
        Dim textSplit = _SurfaceItem.Split(New String() {gString100}, StringSplitOptions.RemoveEmptyEntries)

        For Each txt_val In textSplit
            Dim txt As String = txt_val.Trim()
            ' Tokens equal to gString4 are ignored, so an item made only of such tokens scores 0.
            If txt = gString4 Then Continue For
            If _DetectedSurface.IndexOf(txt, StringComparison.OrdinalIgnoreCase) < 0 Then Return 0
            score += txt.Length
        Next

        Return score
    End Function
End Class
