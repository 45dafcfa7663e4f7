Imports BelneRex

' The dependency expansion that IFCDependencyGraphWindow draws (IFCDependencyExpansionSnapshot).
Public Class DependencySnapshotTests
    <Fact>
    Public Sub SnapshotKeepsItsOwnCopyOfTheNodesAndMarksRoots()
        Dim nodes As New List(Of IFCDependencyExpansionNode) From {
            New IFCDependencyExpansionNode(1, Nothing, 0, "L1", Nothing, "T1", "direct", "Flange"),
            New IFCDependencyExpansionNode(2, 0, 1, Nothing, "id", Nothing, Nothing, Nothing, _OutputChanged:=False)}
        Dim snapshot As New IFCDependencyExpansionSnapshot(nodes, 5, "expanded", True)
        nodes.Clear()

        Assert.Equal(2, snapshot.Nodes.Count)
        Assert.True(snapshot.Nodes(0).IsRoot)
        ' A parent id of 0 is still a parent.
        Assert.False(snapshot.Nodes(1).IsRoot)
        Assert.Equal(String.Empty, snapshot.Nodes(1).MemberName)
        Assert.Null(snapshot.Nodes(0).OutputChanged)
        Assert.Equal(5, snapshot.TotalMemberCount)
    End Sub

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
