' Panel arithmetic (Pat_Math's bracket expressions, read from a panel's effective-length block)
' and member angles (Pat_Member), on plain values.
Public Class ExpressionAndAngleTests

    <Fact>
    Public Sub RemoveBracketsAndCalculate_EvaluatesSiblingGroupsInsideOneBracketPair()
        Assert.Equal(21D, Pat_Math.RemoveBracketsAndCalculate("((1+2)*(3+4))"))
    End Sub

    <Fact>
    Public Sub ComputeValue_KeepsTheSignOfALeadingMinus()
        Assert.Equal(-4D, Pat_Math.ComputeValue("-4"))
        Assert.Equal(-6D, Pat_Math.ComputeValue("-4-2"))
        Assert.Equal(-4D, Pat_Math.RemoveBracketsAndCalculate("(3-7)"))
    End Sub

    <Fact>
    Public Sub ComputeAngleWithHorizontal_ZeroLengthMemberHasAngleZero()
        Dim member As New Pat_Member With {.StartNode = New Pat_Node(1D, 2D, 3D), .EndNode = New Pat_Node(1D, 2D, 3D)}
        member.ComputeLengths()
        Assert.Equal(0D, member.ComputeAngleWithHorizontal())
    End Sub
End Class
