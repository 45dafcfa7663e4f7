Namespace BelneRex
''' <summary>
''' The clearance inputs window MainWindow opens (RibBtnClearance_Click) and whose CmbCircuitName
''' it notifies after a unit change; bound to the view model.
''' </summary>
Partial Public Class ClearanceInputsWindow
    ''' <summary>
    ''' MainWindow keeps this one instance (RibBtnClearance_Click shows it again, the Open command
    ''' closes it), so closing only hides it, like the console window; its owner's close ends it.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        e.Cancel = True
        Hide()
    End Sub
End Class
End Namespace
