Imports App.UndoBinding

' Undo / redo with history: UndoStack runs ValueAction steps as MainPWindow.RecordUndoState pushes them.
Public Class UndoStackTests

    Private Shared Function StepTo(stack As UndoStack, state As List(Of Integer), label As String, newValue As Integer) As Integer
        Dim oldValue = state(0)
        state(0) = newValue
        stack.Push(New ValueAction(Of Integer)(label, oldValue, newValue, Sub(v) state(0) = v))
        Return newValue
    End Function

    <Fact>
    Public Sub UndoThenRedoRestoresTheValuesAndListsNewestFirst()
        Dim state As New List(Of Integer) From {0}
        Dim stack As New UndoStack()
        StepTo(stack, state, "one", 1)
        StepTo(stack, state, "two", 2)

        Assert.Equal({"two", "one"}, stack.UndoDescriptions())
        stack.Undo()
        Assert.Equal(1, state(0))
        Assert.Equal({"two"}, stack.RedoDescriptions())
        stack.Redo()
        Assert.Equal(2, state(0))
        Assert.False(stack.CanRedo)
    End Sub

    <Fact>
    Public Sub UndoStepsClampsToTheHistoryAndANewPushDropsRedo()
        Dim state As New List(Of Integer) From {0}
        Dim stack As New UndoStack()
        StepTo(stack, state, "one", 1)
        StepTo(stack, state, "two", 2)

        stack.UndoSteps(5)
        Assert.Equal(0, state(0))
        Assert.False(stack.CanUndo)
        Assert.Equal(2, stack.RedoDescriptions().Count)

        StepTo(stack, state, "three", 3)
        Assert.False(stack.CanRedo)
    End Sub

    <Fact>
    Public Sub TheOldestStepIsDroppedPastTheLimitAndPushesDuringUndoAreIgnored()
        Dim state As New List(Of Integer) From {0}
        Dim stack As New UndoStack(2)
        StepTo(stack, state, "one", 1)
        StepTo(stack, state, "two", 2)
        StepTo(stack, state, "three", 3)
        Assert.Equal({"three", "two"}, stack.UndoDescriptions())

        ' A step whose undo records another step: the inner push is ignored while applying.
        stack.Push(New ValueAction(Of Integer)("nested", 3, 4, Sub(v) stack.Push(New ValueAction(Of Integer)("inner", 0, 0, Sub(x) state(0) = x))))
        stack.Undo()
        Assert.Equal({"three"}, stack.UndoDescriptions())
        Assert.Equal({"nested"}, stack.RedoDescriptions())
    End Sub

    <Fact>
    Public Sub MenuItemsAreCappedAndAnEmptyHistoryGivesOneDisabledPlaceholder()
        Dim items = MenuBuilder.BuildMenuItems(Enumerable.Range(1, 30).Select(Function(i) "step " & i).ToList(), "Undo", "Nothing to undo", 20)
        Assert.Equal(20, items.Count)
        Assert.Equal(20, items.Last().Level)
        Assert.True(items.All(Function(i) i.IsEnabled))

        Dim empty = MenuBuilder.BuildMenuItems(New List(Of String)(), "Undo", "Nothing to undo", 20)
        Assert.Single(empty)
        Assert.False(empty(0).IsEnabled)
        Assert.Equal(0, empty(0).Level)
        Assert.Equal("Nothing to undo", MenuBuilder.ResolveLatestLabel(Nothing, "Undo", "Nothing to undo"))
    End Sub

    <Fact>
    Public Sub SummaryListsAtMostSixItemsPerSectionAndCountsTheRest()
        Dim nodes = Enumerable.Range(1, 9).Select(Function(i) "N" & i).ToList()
        Dim text = SummaryBuilder.BuildSummary("Delete nodes", nodes, Nothing, Nothing)
        Assert.Contains("N6", text)
        Assert.DoesNotContain("N7", text)
        Assert.Contains("3 more", text)
        Assert.Equal("Plain", SummaryBuilder.BuildSummary("Plain", Nothing, New List(Of String)(), Nothing))
    End Sub
End Class
