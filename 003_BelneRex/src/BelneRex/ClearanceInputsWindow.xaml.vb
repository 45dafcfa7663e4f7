Namespace BelneRex
''' <summary>
''' The clearance inputs window MainWindow opens (RibBtnClearance_Click) and whose CmbCircuitName
''' it notifies after a unit change; written for this build, bound to the view model.
''' </summary>
Partial Public Class ClearanceInputsWindow
End Class
End Namespace
