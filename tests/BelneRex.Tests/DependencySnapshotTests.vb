Imports BelneRex

' The dependency expansion that IFCDependencyGraphWindow draws (IFCDependencyExpansionSnapshot): the snapshot shown
' when no expansion is computed.
Public Class DependencySnapshotTests
    <Fact>
    Public Sub UnavailableSnapshotHasNoNodesAndFallsBackToTheDefaultReason()
        Dim blank = IFCDependencyExpansionSnapshot.CreateUnavailable("  ", 7)
        Assert.False(blank.IsAvailable)
        Assert.Empty(blank.Nodes)
        Assert.Equal(7, blank.TotalMemberCount)
        Assert.False(String.IsNullOrWhiteSpace(blank.Description))

        Assert.Equal("no plan", IFCDependencyExpansionSnapshot.CreateUnavailable("no plan").Description)
    End Sub
End Class
