' Repeatedly rebuilds flange connectivity on a set of members, calling the caller's reconnect
' action between rounds until no member reports a change, with a cap of three rounds.
Imports AlreTor

Namespace MemberTopology
Friend NotInheritable Class ConnectionSolver

    Friend Shared Sub SolveConnections(ByVal members As IEnumerable(Of Pat_IFC_Member), ByVal cloneFactory As Func(Of IFCMemConnect, String, Pat_IFC_Member), ByVal extendLimit As Decimal, ByVal reconnect As Action)
        If reconnect Is Nothing Then Throw New ArgumentNullException(Resources2.ResourceStrings.ReconnectParameterName())
        ' A null sequence becomes an empty pool, and null entries and duplicates are dropped, so
        ' each member is rebuilt once per round.
        Dim pool As List(Of Pat_IFC_Member) = If(members, Enumerable.Empty(Of Pat_IFC_Member)()).Where(Function(n) n IsNot Nothing).Distinct().ToList()
        Dim changed As Boolean = False
        For Each member As Pat_IFC_Member In pool
            If member.RebuildFlangeConnectivity(cloneFactory, extendLimit, False) Then changed = True
        Next
        If changed Then
            ' If changes persist after three rounds, caches are cleared and reconnect runs once
            ' more instead of looping further.
            For i As Integer = 1 To 3
                reconnect()
                changed = False
                For Each member2 As Pat_IFC_Member In pool
                    If member2.RebuildFlangeConnectivity(cloneFactory, extendLimit, True) Then changed = True
                Next
                If Not changed Then Return
            Next
            For Each member3 As Pat_IFC_Member In pool
                member3.ClearFlangeConnectivityCache()
            Next
            reconnect()
        End If
    End Sub

    Private Sub New()
    End Sub

End Class
End Namespace
