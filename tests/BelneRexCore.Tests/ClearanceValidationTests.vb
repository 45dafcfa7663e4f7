Imports AlreTor
Imports BelneRex_Core

' Tower.ValidateClearance, as the clearance drawing runs it on each placement before drawing it:
' an empty list means the clearance's settings are consistent.
Public Class ClearanceValidationTests

    ''' <summary>A tension clearance with equal front and back insulators and a jumper depth.</summary>
    Private Shared Function TensionClearance(hasPilot As Boolean) As Pat_Arm.Clearance
        Dim clearance As New Pat_Arm.Clearance(1, "C1")
        clearance.TensionFrontInsulator.MaxInsulatorLength = 2.5D
        clearance.TensionBackInsulator.MaxInsulatorLength = 2.5D
        clearance.JumperDepth = 1.2D
        clearance.HasPilot = hasPilot
        Return clearance
    End Function

    <Fact>
    Public Sub ValidateClearance_ConsistentClearanceWithoutPilotPasses()
        Assert.Empty(Tower.ValidateClearance(TensionClearance(False), False))
        ' A clearance that offers a pilot which the placement does not use is drawn without it.
        Assert.Empty(Tower.ValidateClearance(TensionClearance(True), False))
        ' The jumper depth is still required without a pilot.
        Dim noJumper = TensionClearance(False)
        noJumper.JumperDepth = 0D
        Assert.Single(Tower.ValidateClearance(noJumper, False))
    End Sub
End Class
