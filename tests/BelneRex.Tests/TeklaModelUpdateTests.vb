' The result texts of the Tekla model update (MainWindow.RunModelUpdate writes them, its completion handler reads them).
Public Class TeklaModelUpdateTests
    <Fact>
    Public Sub UpdateResultsSplitIntoTheFlagsTheCompletionReads()
        ' The writer appends "any member processed" as True/False; the reader splits on "," and reads fields 0 and 1 with CBool.
        Dim updated = Split(Global.My.Resources.UI_Msg_UpdateModelResult & False, ",")
        Assert.True(CBool(updated(0)))
        Assert.False(CBool(updated(1)))
        ' A failed commit shows nothing: field 0 is False.
        Assert.False(CBool(Split(Global.My.Resources.UI_Msg_not_update_Model, ",")(0)))
    End Sub
End Class
