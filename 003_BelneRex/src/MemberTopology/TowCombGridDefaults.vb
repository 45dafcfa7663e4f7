Namespace MemberTopology
''' <summary>
''' Pure business logic helpers on TUC grids. No UI dependencies.
''' Resolves which grid carries the IsDefault flag.
''' </summary>
Friend NotInheritable Class TowCombGridDefaults

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Sets IsDefault only on <paramref name="preferred"/>, and only when
    ''' <paramref name="preferEnabled"/> is True. All other grids end up IsDefault=False.
    ''' </summary>
    Friend Shared Sub SetDefault(ByVal grids As IList(Of BelneRex.MainViewModel.TowCombGrid),
                                 ByVal preferred As BelneRex.MainViewModel.TowCombGrid,
                                 ByVal preferEnabled As Boolean)
        ' A null list is ignored. Null entries are skipped and keep whatever flag they already
        ' had.
        If grids Is Nothing Then Exit Sub
        For Each g In grids
            If g Is Nothing Then Continue For
            ' Matching is by reference, so an equal-looking copy of the preferred grid stays
            ' False. Passing preferEnabled False clears every flag.
            g.IsDefault = (preferEnabled AndAlso ReferenceEquals(g, preferred))
        Next
    End Sub

    ''' <summary>
    ''' Returns the index of the first grid flagged as default.
    ''' Returns -1 for empty lists, 0 for no defaults.
    ''' Does not touch the grid objects, only identifies the right index.
    ''' </summary>
    Friend Shared Function FindDefaultIndex(ByVal grids As IList(Of BelneRex.MainViewModel.TowCombGrid)) As Integer
        If grids Is Nothing OrElse grids.Count = 0 Then Return -1
        For i As Integer = 0 To grids.Count - 1
            If grids(i) IsNot Nothing AndAlso grids(i).IsDefault Then Return i
        Next
        ' Index 0 is returned both when the first grid is default and when none is, so callers
        ' cannot tell these cases apart.
        Return 0
    End Function

    ''' <summary>
    ''' Demotes every TUC to IsDefault=False, then promotes the TUC with the
    ''' requested ID and returns its list index. Returns -1 for empty lists and
    ''' falls back to index 0 if the ID is not present.
    ''' </summary>
    Friend Shared Function FindIndexByID(ByVal grids As IList(Of BelneRex.MainViewModel.TowCombGrid),
                                         ByVal defaultID As Integer) As Integer
        ' Flags are cleared before any early return, so an ID of zero or less, or a missing ID,
        ' leaves no grid flagged while index 0 is returned.
        SetDefault(grids, Nothing, False)
        If grids Is Nothing OrElse grids.Count = 0 Then Return -1
        If defaultID <= 0 Then Return 0
        For i As Integer = 0 To grids.Count - 1
            Dim g = grids(i)
            If g Is Nothing OrElse g.ID <> defaultID Then Continue For
            ' Only the first grid with a matching ID is promoted. Later grids with the same ID
            ' stay False.
            SetDefault(grids, g, True)
            Return i
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Returns the ID of the first grid flagged as default whose ID lies between 1 and the list count.
    ''' Returns 0 if no such default is flagged.
    ''' </summary>
    Friend Shared Function GetDefaultID(ByVal grids As IList(Of BelneRex.MainViewModel.TowCombGrid)) As Integer
        If grids Is Nothing Then Return 0
        For Each g In grids
            ' IDs outside 1..Count are skipped even when flagged. For example, a flagged ID 5 in a
            ' three-item list yields 0.
            If g Is Nothing OrElse Not g.IsDefault OrElse g.ID <= 0 OrElse g.ID > grids.Count Then Continue For
            Return g.ID
        Next
        Return 0
    End Function

End Class
End Namespace
