Imports System.Reflection
Imports ClosedXML.Excel
Imports ExternalApp

' The console program as BelneRex starts it: Geometry.Main with the arguments of a Run, on an input
' workbook the test makes. The tower sheets are looked up by hidden names (no text), so the run
' stops where the first required sheet is opened; everything before it is checked here.
<Collection("Geometry")>
Public Class GeometryMainTests
    Implements IDisposable

    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "BelneRexCoreTests_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(_dir)
        GlobalProperties.G_FamilyManagerList.Clear()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_dir, True)
    End Sub

    ''' <summary>Input workbook: "Geometry Inputs" with two tower combinations A and B, extension heights 0 and 3.</summary>
    Private Function MakeInput() As String
        Dim input As String = Path.Combine(_dir, "Project_Tower.xlsx")
        Using wb As New XLWorkbook()
            Dim ws = wb.AddWorksheet("Geometry Inputs")
            ws.Cell(2, 13).Value = "Yes"
            ws.Cell(10, 1).Value = "Tower Combinations"
            ws.Cell(10, 4).Value = 2
            ws.Cell(10, 7).Value = "0|3"
            ws.Cell(11, 2).Value = "A"
            ws.Cell(12, 2).Value = "B"
            wb.SaveAs(input)
        End Using
        Return input
    End Function

    Private Function MakeOutputTemplate() As String
        Dim output As String = Path.Combine(_dir, "TowerRawTemp.xlsx")
        Using wb As New XLWorkbook()
            wb.AddWorksheet("Sheet1").Cell(1, 1).Value = "template"
            wb.SaveAs(output)
        End Using
        Return output
    End Function

    Private Shared Function RunMain(args As String()) As Exception
        Dim main As MethodInfo = GetType(App.ExportOptions).Assembly.GetType("BelneRex_Core.Geometry").GetMethod("Main", BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Static)
        Try
            main.Invoke(Nothing, New Object() {args})
            Return Nothing
        Catch ex As TargetInvocationException
            Return ex.InnerException
        End Try
    End Function

    Private Function RunArgs(output As String, input As String, optiTower As Boolean) As String()
        ' 0 output, 1 input, 2 library, 3 name by description, 4 clearance, 5 custom dimensions,
        ' 6 coloured drawing, 7 view columns, 8 OptiTower, 9 unique angle groups, 10 common node,
        ' 11 sort angle groups, 12 design members, 13-17 2D/3D scripts, 2D/3D DXF, individual .tow files.
        Return {output, input, _dir, "True", "False", "False", "False", "4", optiTower.ToString(), "False", "False", "True", "False",
                "True", "True", "False", "False", "True"}
    End Function

    <Fact>
    Public Sub Main_CopiesTheOutputPerCombinationAndStartsItsTower()
        Dim output = MakeOutputTemplate()
        Dim failure = RunMain(RunArgs(output, MakeInput(), True))

        ' The first combination's workbook is named after the template, its number and description.
        Assert.True(File.Exists(Path.Combine(_dir, "Tower_TC_01_A.xlsm")))
        Assert.Equal("A", GlobalProperties.G_FamilyManagerList.Single().Description)
        ' OptiTower: the PLS folders are laid out beside the output before the tower is built.
        Assert.True(Directory.Exists(Path.Combine(_dir, "User")))
        Assert.Equal(Path.Combine(_dir, "User", "Tower_Legs.tow"), GlobalProperties.CommonTowName)
        ' Arguments 13 to 17 reach the run options.
        Assert.True(App.ExportOptions.FoldSplit AndAlso App.ExportOptions.FoldStress AndAlso App.ExportOptions.OV)
        ' OptiTower turns on unique angle groups and common nodes; argument 11 sorts the angle groups.
        Assert.True(App.ExportOptions.show_Ang_Grp_second_sheet AndAlso App.ExportOptions.DrawOptiTowerNodes AndAlso App.ExportOptions.show_reorder_Ang_Grp)
        ' The tower's first required sheet has a hidden name, so the run stops there.
        Assert.IsType(Of ArgumentException)(failure)
        Assert.Contains("LoadWorkbooks", failure.StackTrace)
    End Sub

    <Fact>
    Public Sub Main_FewerThanThirteenArgumentsThrows()
        Assert.IsType(Of IndexOutOfRangeException)(RunMain({"a", "b", "c"}))
    End Sub

    <Fact>
    Public Sub Main_InputFileNameWithoutUnderscoreIsRefused()
        Dim output = MakeOutputTemplate()
        Dim input = Path.Combine(_dir, "Tower.xlsx")
        File.Copy(MakeInput(), input)
        ' The PLS file names take the part of the input name after its first "_".
        Assert.IsType(Of IndexOutOfRangeException)(RunMain(RunArgs(output, input, False)))
    End Sub
End Class
