Imports AlreTor

' The clearance import (MainWindow.CircuitsAndClearances) creates each suspension insulator with ResourceStrings.SuspensionName;
' the window cannot load here, so its insulator is made as that import makes it.
Public Class SuspensionInsulatorImportTests
    <Fact>
    Public Sub ImportedSuspensionInsulatorLinksDownDropAngleAndDistance()
        Dim insulator As New Pat_Arm.Clearance.Insulator(Resources2.ResourceStrings.SuspensionName) With {.DownDropAngle = 5}

        insulator.DownDropDistance = 300

        Assert.Equal(0D, insulator.DownDropAngle)
    End Sub
End Class
