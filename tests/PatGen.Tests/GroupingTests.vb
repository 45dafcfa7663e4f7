Imports AlreTor
Imports Grouping

' Renumbering and layout planning (Grouping) on node and member rows the tests build, as MainPWindow
' calls them when nodes are renamed and members divided. (Pat_Panel itself does not load under Mono:
' its IFC members hold WPF 3D types.)
Public Class GroupingTests

    <Fact>
    Public Sub NodeRenumberingClosesGapsAndRewritesEveryRowThatNamesTheNodes()
        ' Node rows: field 1/2 the end nodes, field 6 the created nodes; member rows: fields 2/3.
        Dim nodesText As New List(Of String) From {"I;3T;12T;;;;7T,G9T;;;;"}
        Dim membersText As New List(Of String) From {"1;M;3T;7T;1;;;;;1;;"}
        Dim renumbering = NodeRemapper.BuildFromNodes({"3T", "12T"}, nodesText)

        Assert.Equal(5, renumbering.NextNodePrefix)
        Assert.True(NodeRemapper.RemapAllRows(nodesText, membersText, renumbering))
        Assert.Equal("I;1T;4T;;;;2T, G3T;;;;", nodesText(0))
        Assert.Equal("1;M;1T;2T;1;;;;;1;;", membersText(0))
    End Sub

    <Fact>
    Public Sub NamesThatAreNotOrdinaryNodeNamesAreLeftAsWritten()
        Dim map As New Dictionary(Of Integer, Integer) From {{5, 1}}
        Assert.Equal("1T", NodeRemapper.RemapName("5T", map))
        Assert.Equal("1t", NodeRemapper.RemapName(" 5t", map))
        Assert.Equal("6T", NodeRemapper.RemapName("6T", map))
        Assert.Equal("F1", NodeRemapper.RemapName("F1", map))
        Assert.Equal("5X", NodeRemapper.RemapName("5X", map))
        Assert.Equal("G1A", NodeRemapper.RemapName("G5A", map))
    End Sub

    <Fact>
    Public Sub CommaListsKeepOneSpaceAfterEachComma()
        Dim map As New Dictionary(Of Integer, Integer) From {{3, 1}}
        Assert.Equal("1T, 5T, G6T", NodeRemapper.RemapCommaList("3T, 5T, G6T", map))
    End Sub

    <Fact>
    Public Sub AnUnchangedNumberingRewritesNothing()
        Dim nodesText As New List(Of String) From {"I;1T;2T;;;;3T;;;;"}
        Dim renumbering = NodeRemapper.BuildFromNodes({"1T", "2T"}, nodesText)
        Assert.False(renumbering.HasChanges)
        Assert.False(NodeRemapper.RemapAllRows(nodesText, Nothing, renumbering))
        Assert.Equal("I;1T;2T;;;;3T;;;;", nodesText(0))
    End Sub

    <Fact>
    Public Sub LayoutPlanRefusesBadDivisionRequestsBeforeReadingTheRows()
        Dim rows As New List(Of String) From {"10,11;M;1T;2T;2;;;;;1;;"}
        Dim result As LayoutSnapshot = Nothing
        Dim message As String = Nothing

        Assert.False(LayoutPlanner.TryPlan(Nothing, Nothing, Nothing, result, message))
        Assert.Null(result)
        Dim missing = message

        Assert.False(LayoutPlanner.TryPlan(rows, New Dictionary(Of Integer, Integer) From {{1, 2}}, Nothing, result, message))
        Assert.Contains("1", message)
        Assert.NotEqual(missing, message)

        Assert.False(LayoutPlanner.TryPlan(rows, New Dictionary(Of Integer, Integer) From {{0, 0}}, Nothing, result, message))
        Assert.Contains("0", message)
        Assert.Null(result)
    End Sub

    <Fact>
    Public Sub LayoutPlanRefusesEmptyAndShortRows()
        Dim result As LayoutSnapshot = Nothing
        Dim message As String = Nothing

        Assert.False(LayoutPlanner.TryPlan(New List(Of String) From {"  "}, Nothing, Nothing, result, message))
        Dim emptyMessage = message
        Assert.False(LayoutPlanner.TryPlan(New List(Of String) From {"10;M;1T;2T"}, Nothing, Nothing, result, message))
        Assert.NotEqual(emptyMessage, message)
        Assert.Null(result)
    End Sub

    <Fact>
    Public Sub TheDeletionStatusListsEachEntryOnceAndFallsBackToTheLengthText()
        Dim one = SummaryFormatter.FormatSummary({" 12T ", "12T", ""}, "9T", Nothing)
        Dim fromLength = SummaryFormatter.FormatSummary(Nothing, " 9T ", Nothing)
        Dim several = SummaryFormatter.FormatSummary({"12T", "13T"}, "9T", " 4 ")

        Assert.Equal(one.Replace("12T", "9T"), fromLength)
        Assert.Contains("12T, 13T", several)
        Assert.DoesNotContain("9T", several)
        Assert.NotEqual(several.Replace("12T, 13T", "12T"), one)
    End Sub
End Class
