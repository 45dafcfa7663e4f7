Imports ClosedXML.Excel
Imports ExternalApp

' The PLS writer (CreatePLS) as the output program calls it, on nodes and members given here.
' GlobalProperties is process-wide, so every test of this class starts from a clean state.
Public Class CreatePLSTests
    Implements IDisposable

    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "ExternalAppTests_" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _book As New XLWorkbook()

    Public Sub New()
        Directory.CreateDirectory(_dir)
        GlobalProperties.G_FamilyManagerList.Clear()
        GlobalProperties.G_PrimaryNodesList.Clear()
        GlobalProperties.G_SecondaryNodesList.Clear()
        GlobalProperties.G_AngleMembersList.Clear()
        GlobalProperties.G_FixedSupportNodesFm.Clear()
        GlobalProperties.G_CommonDiaphragmStatus = GlobalProperties.AddStatus.NotAdded
        GlobalProperties.AngPath = Nothing
        GlobalProperties.LcgPath = Nothing
        GlobalProperties.InlPath = Nothing
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _book.Dispose()
        Directory.Delete(_dir, True)
    End Sub

    ' Node rows: 1 name, 2 symmetry, 3 start, 4 end, 5 ratio, 6 distance, 7 displacement, 16-18 X Y Z.
    Private Function NodeSheet() As IXLWorksheet
        Dim ws = _book.AddWorksheet("Nodes")
        AddNode(ws, 1, "N1", 2, 3, -10, "N")
        AddNode(ws, 2, "N2", 1, 1, 0, "N")
        AddNode(ws, 3, "N3", 1.5, 2, 5, "")
        Return ws
    End Function

    Private Shared Sub AddNode(ws As IXLWorksheet, row As Integer, name As String, x As Double, y As Double, z As Double, disp As String)
        ws.Cell(row, 1).Value = name
        ws.Cell(row, 2).Value = "AL"
        ws.Cell(row, 3).Value = "S" & row
        ws.Cell(row, 4).Value = "E" & row
        ws.Cell(row, 5).Value = 0.5
        ws.Cell(row, 6).Value = 1
        ws.Cell(row, 7).Value = disp
        ws.Cell(row, 16).Value = x
        ws.Cell(row, 17).Value = y
        ws.Cell(row, 18).Value = z
    End Sub

    ' Member rows: 1 label, 2 group, 3 section, 4 symmetry, 5 start, 6 end, 7-11 codes, 12 bolt type,
    ' 13-15 bolts, 16 connected leg, 28 status.
    Private Function MemberSheet() As IXLWorksheet
        Dim ws = _book.AddWorksheet("Members")
        Dim values As Object() = {"M1", "G1", "L50x5", "", "N1", "N2", "1", "2", "1", "1", "1", "B16", "2", "2", "1", ""}
        For c As Integer = 1 To values.Length
            ws.Cell(1, c).Value = values(c - 1)
        Next
        ws.Cell(1, 28).Value = PLSDesign.MemberStatusDiaphragm
        Return ws
    End Function

    ' Node coordinate rows: name, symmetry, X, Y, Z, displacement.
    Private Function CoordinateSheet(ParamArray rows As Object()()) As IXLWorksheet
        Dim ws = _book.AddWorksheet("Coordinates")
        For r As Integer = 0 To rows.Length - 1
            For c As Integer = 0 To 5
                ws.Cell(r + 1, c + 1).Value = rows(r)(c)
            Next
        Next
        Return ws
    End Function

    Private Function NewExporter(combId As Integer) As CreatePLS
        Dim pls As New CreatePLS With {.TowerCombID = combId}
        GlobalProperties.SetCommonTowName(Path.Combine(_dir, "Out.xlsm"), Path.Combine(_dir, "Input_Tower.xlsx"))
        pls.SetOutputPath(Path.Combine(_dir, "Out.xlsm"))
        pls.SetTowPath(True)
        Return pls
    End Function

    <Fact>
    Public Sub WriteTowFile_WritesNodesAndMemberRecordsOfTheCombination()
        GlobalProperties.G_FamilyManagerList.Add(New FamilyManagerPLS(1, "A", 0D))
        Dim pls = NewExporter(1)
        pls.AddSecondaryNodesForTOW(NodeSheet())
        pls.AddAngleMembersForTOW(MemberSheet())
        pls.GetFixedSupportNodes("N1", PLSDesign.NodeSymm_LeftA)
        pls.WriteTowFile(3D, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        Assert.Equal(Path.Combine(_dir, "User", "Tower_TC_01.tow"), pls.TowFilePath)
        Assert.Equal(pls.TowFilePath, GlobalProperties.FirstCombTowName)
        Dim lines = File.ReadAllLines(pls.TowFilePath)
        Assert.Equal(Path.Combine(_dir, "Out.xlsm"), lines(0))
        ' The member block: count line, then label, start, end, bolt type, group/section, codes, bolts, end.
        Dim m = Array.IndexOf(lines, "1" & PLSDesign.TitleSetEndString)
        Assert.True(m > 0)
        Assert.Equal({"M1", "N1", "N2", "B16", "'G1' 'L50x5'", "N 1 2 1 1 1", "2 2 1 L", PLSDesign.Member_GEnd.End1}, lines.Skip(m + 1).Take(8).ToArray())
        ' Fixed supports: the node and its mirrored name.
        Assert.Equal({"2", "N1", "NX"}, lines.Skip(lines.Length - 3).ToArray())
    End Sub

    <Fact>
    Public Sub AddSecondaryNodesForTOW_SortsNodesByZAndTakesTheDiaphragmOnce()
        GlobalProperties.G_FamilyManagerList.Add(New FamilyManagerPLS(1, "A", 0D))
        GlobalProperties.G_FamilyManagerList(0).Panel = New ExtensionData("E1", 4, 6, 0, 2, 2, -10)
        Dim pls = NewExporter(1)
        pls.AddSecondaryNodesForTOW(NodeSheet())

        Assert.Equal({"N1"}, GlobalProperties.G_PrimaryNodesList.Select(Function(n) n.JointLabel).ToArray())
        ' Z = 0 reaches the secondary list once although both branches take it.
        Assert.Equal({"N2", "N3"}, GlobalProperties.G_SecondaryNodesList.Select(Function(n) n.JointLabel).ToArray())
        Assert.Equal(GlobalProperties.AddStatus.InProcess, GlobalProperties.G_CommonDiaphragmStatus)
        ' The panel keeps the nodes from its EndZ up to 0; only Z = 0 is a common diaphragm node.
        Dim panel = GlobalProperties.G_FamilyManagerList(0).Panel
        Assert.Equal({"N1", "N2"}, panel.UniqueNodesList.Select(Function(n) n.JointLabel).ToArray())
        Assert.Equal({False, True}, panel.UniqueNodesList.Select(Function(n) n.IsCommonDiaNode).ToArray())
        Assert.Equal({"N1"}, panel.PrimaryNodesList.Select(Function(n) n.JointLabel).ToArray())
        ' A node whose displacement is "N" is fixed, any other is free.
        Assert.NotEqual(panel.UniqueNodesList(0).DispString, GlobalProperties.G_SecondaryNodesList(1).DispString)
    End Sub

    <Fact>
    Public Sub AddPrimaryNodesForTOW_PanelTakesNodesFromItsEndZUpToZero()
        GlobalProperties.G_FamilyManagerList.Add(New FamilyManagerPLS(1, "A", 0D))
        GlobalProperties.G_FamilyManagerList(0).Panel = New ExtensionData("E1", 4, 4, 0, 2, 2, -10)
        Dim ws = CoordinateSheet(New Object() {"P1", "AL", -1, 2, -10, "N"}, New Object() {"P2", "AL", -1, 2, 0, "N"}, New Object() {"P3", "AL", -1, 2, -11, "N"})
        NewExporter(1).AddPrimaryNodesForTOW(ws)

        Assert.Equal(3, GlobalProperties.G_PrimaryNodesList.Count)
        Dim panel = GlobalProperties.G_FamilyManagerList(0).Panel
        Assert.Equal({"P1", "P2"}, panel.UniqueNodesList.Select(Function(n) n.JointLabel).ToArray())
        Assert.Equal({"P1"}, panel.PrimaryNodesList.Select(Function(n) n.JointLabel).ToArray())
        Assert.True(panel.UniqueNodesList(1).IsCommonDiaNode)
    End Sub

    <Fact>
    Public Sub AddPrimaryNodesForTOW_LegCornersTakeTheirQuadrantUpToThePanelEndZ()
        Dim fm As New FamilyManagerPLS(1, "A", 0D) With {.Panel = New ExtensionData("E1", 4, 4, 0, 2, 2, -10), .HasLegPanel = True}
        fm.LegCorner1 = New ExtensionData("C1", 2, 2, -10, 1, 1, -20)
        fm.LegCorner2 = New ExtensionData("C2", 2, 2, -10, 1, 1, -20)
        fm.LegCorner3 = New ExtensionData("C3", 2, 2, -10, 1, 1, -20)
        fm.LegCorner4 = New ExtensionData("C4", 2, 2, -10, 1, 1, -20)
        GlobalProperties.G_FamilyManagerList.Add(fm)
        ' Q1 lies in corner 1's quadrant, Q3 in corner 3's, B at the panel's EndZ joins every corner, D is below them.
        Dim ws = CoordinateSheet(New Object() {"Q1", "AL", 1, 2, -15, "N"}, New Object() {"Q3", "AL", -1, -2, -15, "N"}, New Object() {"B", "AL", -1, 2, -10, "N"}, New Object() {"D", "AL", 1, 2, -25, "N"})
        NewExporter(1).AddPrimaryNodesForTOW(ws)

        Assert.Equal({"Q1", "B"}, fm.LegCorner1.UniqueNodesList.Select(Function(n) n.JointLabel).ToArray())
        Assert.Equal({"B"}, fm.LegCorner2.UniqueNodesList.Select(Function(n) n.JointLabel).ToArray())
        Assert.Equal({"Q3"}, fm.LegCorner3.PrimaryNodesList.Select(Function(n) n.JointLabel).ToArray())
        Assert.Equal({"B"}, fm.Panel.PrimaryNodesList.Select(Function(n) n.JointLabel).ToArray())
    End Sub

    <Fact>
    Public Sub AddAngleGroupsForTOW_LastCombinationKeepsTheFirstTowFileFromTheAnglePathOn()
        GlobalProperties.G_FamilyManagerList.AddRange({New FamilyManagerPLS(1, "A", 0D), New FamilyManagerPLS(2, "B", 3D)})
        Dim angles = _book.AddWorksheet("Angle Groups")
        Dim values As Object() = {"G1", "Leg", "L50x5", "S355", "1", "X", "1", "T", 100}
        For c As Integer = 1 To values.Length
            angles.Cell(1, c).Value = values(c - 1)
        Next
        Dim first = NewExporter(1)
        GlobalProperties.SetPLSPaths(Path.Combine(_dir, "Out.xlsm"), Path.Combine(_dir, "Input_Tower.xlsx"))
        first.AddSecondaryNodesForTOW(NodeSheet())
        first.AddAngleGroupsForTOW(angles, Nothing, 2)
        first.GetFixedSupportNodes("N1", PLSDesign.NodeSymm_LeftA)
        first.WriteTowFile(0D, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing)

        NewExporter(2).AddAngleGroupsForTOW(angles, angles, 2)
        ' The rewrite puts the first combination's angle groups back and keeps the angle path line and the fixed supports.
        Dim lines = File.ReadAllLines(GlobalProperties.FirstCombTowName)
        Assert.Equal({GlobalProperties.AngPath, "2", "N1", "NX"}, lines.Skip(lines.Length - 4).ToArray())
    End Sub

    <Fact>
    Public Sub AddAngleMembersForTOW_LaterCombinationAddsOnlyDiaphragmMembersNotYetListed()
        GlobalProperties.G_AngleMembersList.Add(New AngleMembers("M1"))
        Dim pls = NewExporter(2)
        Dim members = MemberSheet()
        pls.AddAngleMembersForTOW(members)
        Assert.Single(GlobalProperties.G_AngleMembersList)

        GlobalProperties.G_AngleMembersList.Clear()
        pls.AddAngleMembersForTOW(members)
        Assert.Equal("G1", GlobalProperties.G_AngleMembersList.Single().GroupLabel)
    End Sub

    <Fact>
    Public Sub WriteFamilyMangerTowFile_EqualExtensionTakesTheEarlierOne()
        Dim first As New FamilyManagerPLS(1, "A", 0D) With {.Panel = New ExtensionData("E1", 4, 4, 0, 2, 2, -10)}
        Dim second As New FamilyManagerPLS(2, "B", 3D) With {.Panel = New ExtensionData("E2", 4, 4, 0, 2, 2, -10)}
        GlobalProperties.G_FamilyManagerList.AddRange({first, second})
        Dim pls = NewExporter(2)
        pls.WriteFamilyMangerTowFile(2, Nothing, Nothing, Nothing, Nothing, Nothing)

        Assert.Equal("E1", second.Panel.ExtnName)
        Assert.Same(first.Panel.AngleMembersList, second.Panel.AngleMembersList)
        Dim lines = File.ReadAllLines(GlobalProperties.CommonTowName)
        Assert.Equal(Path.Combine(_dir, "User", "Tower_Legs.tow"), GlobalProperties.CommonTowName)
        Assert.Equal("2", lines(1))
    End Sub

    <Fact>
    Public Sub ExtensionData_EqualAssign_GivesTheWidthDifference()
        Dim narrow As New ExtensionData("N", 6, 10, 0, 2, 2, -10)
        narrow.EqualAssign(New ExtensionData("W", 10, 6, 0, 2, 2, -10))
        ' Halved widths: 3 against 5 gives +2; 5 against 3 gives -2.
        Assert.Equal(2.0, narrow.DiffX)
        Assert.Equal(-2.0, narrow.DiffY)
        Assert.False(New ExtensionData("A", 4, 4, 0, 2, 2, -10).IsEqual(New ExtensionData("B", 4, 4, 0, 2, 2, -11)))
    End Sub

    <Fact>
    Public Sub AddCommonNode_RenamesOnlyCommonNodesOfLevels0To3()
        Assert.Equal(PLSDesign.NodeLabel2, CreatePLS.AddCommonNode(2, True, "P7"))
        Assert.Equal("P7", CreatePLS.AddCommonNode(4, True, "P7"))
        Assert.Equal("P7", CreatePLS.AddCommonNode(0, False, "P7"))
    End Sub

    <Fact>
    Public Sub SetCommonTowName_InputNameWithoutSeparatorThrows()
        Assert.Throws(Of IndexOutOfRangeException)(Sub() GlobalProperties.SetCommonTowName(Path.Combine(_dir, "Out.xlsm"), Path.Combine(_dir, "Tower.xlsx")))
    End Sub

    <Fact>
    Public Sub UpdateLCGTowPath_ReplacesOnlyTheFirstLine()
        Dim lcg = Path.Combine(_dir, "a.lcg")
        File.WriteAllLines(lcg, {"old.tow", "keep"})
        CreatePLS.UpdateLCGTowPath(lcg, "new.tow")
        Assert.Equal({"new.tow", "keep"}, File.ReadAllLines(lcg))
    End Sub
End Class
