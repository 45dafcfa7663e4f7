Imports AlreTor

' The kinds the cross-arm flyout's body-point fillers take (MainWindow.15 Cartesian, .23 Body, .24 Primary); no code sets a node's kind.
Public Class NodeKindTests
    <Fact>
    Public Sub AnUnsetNodeIsABodyNodeToEveryFiller()
        Dim node As New Pat_Node
        Assert.True(node.Type = Pat_Enums.NodeTypeEnum.Cartesian)
        Assert.True(node.NodeType = Pat_Enums.NodeType.Body)
        Assert.True(node.NodeType = Pat_Enums.NodeTypeEnum.Primary)
    End Sub
End Class
