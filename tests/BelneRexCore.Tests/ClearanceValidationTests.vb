Imports System.Reflection
Imports AlreTor
Imports BelneRex_Core
Imports ClosedXML.Excel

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

    <Fact>
    Public Sub LoadFromWorksheet_BlankClearanceTypeFlagsReadAsIString()
        Using wb As New XLWorkbook()
            Dim ws = wb.AddWorksheet("Tower")
            ws.Cell(1, 1).Value = "Circuit Input"
            ws.Cell(1, 2).Value = 0
            ws.Cell(4, 2).Value = 1
            ws.Cell(6, 1).Value = 1
            ws.Cell(6, 2).Value = "C1"
            For col = 3 To 67
                ' Columns AT and BG, the V- and Y-string flags, are left blank.
                If col <> 46 AndAlso col <> 59 Then ws.Cell(6, col).Value = 0
            Next
            ws.Cell(7, 2).Value = 0
            Dim tower As New Tower()
            Const flags = BindingFlags.NonPublic Or BindingFlags.Instance
            GetType(Tower).GetField("Worksheet", flags).SetValue(tower, ws)
            GetType(Tower).GetField("RowCount", flags).SetValue(tower, 7)
            GetType(Tower).GetMethod("LoadFromWorksheet", flags).Invoke(tower, Nothing)
            Assert.Equal(Pat_Enums.ClearanceTypeEnum.Istring, tower.UI_ClearanceList.Single().ClearanceType)
        End Using
    End Sub
End Class
