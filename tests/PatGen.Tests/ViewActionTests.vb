Imports App.Text

' The view actions WinEditViews hands to MainPWindow.ApplyViewChanges (a WPF window, so its
' Select Case is not run here): the edit row's action must reach the branch that re-picks the
' view's nodes (Case GetAddViewAction, the only branch that takes an existing view's number).
Public Class ViewActionTests

    <Fact>
    Public Sub TheEditRowReachesTheRepickBranchAndNotTheDeleteBranch()
        Assert.Equal(StringTable.GetAddViewAction(), StringTable.GetEditViewAction())
        Assert.NotEqual(StringTable.GetDeleteViewAction(), StringTable.GetEditViewAction())
        Assert.NotEqual(StringTable.GetString613(), StringTable.GetEditViewAction())
    End Sub
End Class
