Imports System.IO
Imports ClosedXML.Excel

' The members of CreatePLS that the output program (010) calls: the
' output and tower paths, the tower (.tow) file of one combination with its companion libraries,
' and the family-manager tower file of all combinations.
Partial Public Class CreatePLS

    ''' <summary>The .tow file of this combination (set by SetTowPath).</summary>
    Public ReadOnly Property TowFilePath As String

    ''' <summary>Same test as AlreTor's Pat_Math.EqualApprox: the tolerance grows to 0.02 above 100.</summary>
    Public Shared Function EqualApprox(ByVal srcValue As Decimal, ByVal compValue As Decimal, Optional ByVal factor As Decimal = 0.00002D) As Boolean
        If factor = 0.00002D AndAlso Math.Abs(srcValue) > 100 AndAlso Math.Abs(compValue) > 100 Then factor *= 1000
        Return Math.Abs(srcValue - compValue) <= factor
    End Function

    ''' <summary>The output workbook of the run: the first line of the LCG file points at it.</summary>
    Public Sub SetOutputPath(ByVal outputFilePath As String)
        TG_OutputFilePath = outputFilePath
    End Sub

    ''' <summary>
    ''' The .tow file sits beside the family-manager file (GlobalProperties.CommonTowName, so
    ''' SetCommonTowName runs first); with tower combinations its name takes the combination number:
    ''' User\Tower_TC_02.tow. The first combination's file is the one the angle groups are rewritten in.
    ''' </summary>
    Public Sub SetTowPath(ByVal hasTowComb As Boolean)
        Dim baseName As String = Path.GetFileName(GlobalProperties.CommonTowName)
        If baseName.EndsWith(modPLSConstants.LegsFile_Extn, StringComparison.OrdinalIgnoreCase) Then baseName = baseName.Substring(0, baseName.Length - modPLSConstants.LegsFile_Extn.Length)
        _TowFilePath = Path.Combine(Path.GetDirectoryName(GlobalProperties.CommonTowName), baseName & If(hasTowComb, "_TC_" & TowerCombID.ToString("00"), "") & modPLSConstants.TowFile_Extn)
        If TowerCombID <= 1 Then GlobalProperties.FirstCombTowName = _TowFilePath
    End Sub

    ''' <summary>
    ''' Reads the primary nodes of the node sheet (column 1 name, 2 symmetry, 3 to 5 X, Y, Z, 6
    ''' displacement). The first combination lists them all; every combination adds to its body
    ''' extension those from its EndZ up to 0, the same range AddSecondaryNodesForTOW takes, with the
    ''' Z = 0 nodes marked as common diaphragm nodes and kept out of the primary list. With leg panels
    ''' each leg corner takes, as there, its quadrant's nodes from its EndZ up to the extension's
    ''' EndZ (where every corner joins) and lists its fixed supports.
    ''' </summary>
    Public Sub AddPrimaryNodesForTOW(ByVal _xlPrimaryNodes As IXLWorksheet)
        Dim lastRow As Integer = If(_xlPrimaryNodes.LastRowUsed Is Nothing, 0, _xlPrimaryNodes.LastRowUsed.RowNumber)
        For i As Integer = 1 To lastRow
            Dim z As Decimal = CDec(_xlPrimaryNodes.Cell(i, 5).Value)
            Dim node As New PrimaryNodes(CStr(_xlPrimaryNodes.Cell(i, 1).Value), CStr(_xlPrimaryNodes.Cell(i, 2).Value), CDec(_xlPrimaryNodes.Cell(i, 3).Value),
                                         CDec(_xlPrimaryNodes.Cell(i, 4).Value), z, CStr(_xlPrimaryNodes.Cell(i, 6).Value), PLSDesign.EmptyIntString, PLSDesign.EmptyIntString) With {.IsCommonDiaNode = (z = 0)}
            If TowerCombID = 1 Then GlobalProperties.G_PrimaryNodesList.Add(node)
            If TowerCombID < 1 OrElse TowerCombID > GlobalProperties.G_FamilyManagerList.Count Then Continue For
            Dim fm As FamilyManagerPLS = GlobalProperties.G_FamilyManagerList(TowerCombID - 1)
            Dim panel As ExtensionData = fm.Panel
            Dim corners As ExtensionData() = If(panel IsNot Nothing AndAlso fm.HasLegPanel, {fm.LegCorner1, fm.LegCorner2, fm.LegCorner3, fm.LegCorner4}, New ExtensionData() {})
            For c As Integer = 0 To corners.Length - 1
                If z > panel.EndZ OrElse z < corners(c).EndZ OrElse Not (EqualApprox(z, panel.EndZ) OrElse (node.X * If(c < 2, 1, -1) >= 0 AndAlso node.Y * If(c = 0 OrElse c = 3, 1, -1) >= 0)) Then Continue For
                corners(c).UniqueNodesList.Add(node)
                If z < panel.EndZ Then corners(c).PrimaryNodesList.Add(node)
                If CStr(_xlPrimaryNodes.Cell(i, 6).Value) <> StringTable.GetString55() Then fm.FixedSupportNodesFm.Add(node.JointLabel & StringTable.GetString39())
            Next
            If panel Is Nothing OrElse z > 0 OrElse z < panel.EndZ Then Continue For
            panel.UniqueNodesList.Add(node)
            If z < 0 Then panel.PrimaryNodesList.Add(node)
        Next
    End Sub

    ''' <summary>
    ''' Writes this combination's .tow file from the node, member and angle-group blocks built by
    ''' AddSecondaryNodesForTOW, AddAngleMembersForTOW and AddAngleGroupsForTOW, the angle library
    ''' path (the line AddAngleGroupsForTOW keeps from when it rewrites the angle groups), then the
    ''' fixed supports. The first combination also writes the companion files (angle, steel and bolt
    ''' libraries, cables, insulators, equipment, cans, LCG and LCA) when the PLS paths are set.
    ''' </summary>
    Public Sub WriteTowFile(ByVal ExtnHeight As Decimal, ByVal MainSheet As IXLWorksheet, ByVal PanelSheet As IXLWorksheet, ByVal MaterialSheet As IXLWorksheet,
                            ByVal RightArmSheet As IXLWorksheet, ByVal RightIPSheet As IXLWorksheet, ByVal FrontIPSheet As IXLWorksheet,
                            ByVal InsulatorSheet As IXLWorksheet, ByVal TensionSheet As IXLWorksheet, ByVal StringSheet As IXLWorksheet,
                            ByVal MemberSheet As IXLWorksheet, ByVal MemberDetailSheet As IXLWorksheet, ByVal SummarySheet As IXLWorksheet)
        If TowerCombID <= 1 Then GlobalProperties.FirstCombExtnHeight = ExtnHeight
        Directory.CreateDirectory(Path.GetDirectoryName(TowFilePath))
        Using writer As New StreamWriter(TowFilePath, False)
            writer.WriteLine(TG_OutputFilePath)
            writer.WriteLine(CellConverter.NumeralFormat(ExtnHeight))
            writer.WriteLine(GlobalProperties.RedundantConnectedForce & PLSDesign.WhiteSpace & GlobalProperties.RedundantCheckMethod)
            If _nodeReport IsNot Nothing Then writer.Write(_nodeReport.ToString())
            If _outputBuilder IsNot Nothing Then writer.Write(_outputBuilder.ToString())
            If _angleReport IsNot Nothing Then writer.Write(_angleReport.ToString())
            writer.WriteLine(GlobalProperties.AngPath)
            writer.WriteLine(_nodeNames.Count)
            For Each name As String In _nodeNames
                writer.WriteLine(name)
            Next
        End Using

        If TowerCombID > 1 OrElse GlobalProperties.AngPath Is Nothing Then Return
        If MaterialSheet IsNot Nothing Then WritePlsFile(MaterialSheet)
        If MainSheet IsNot Nothing Then WriteSmpFile(MainSheet)
        If MemberDetailSheet IsNot Nothing Then WriteBltFile(MemberDetailSheet)
        WriteCabFile()
        If MainSheet IsNot Nothing AndAlso InsulatorSheet IsNot Nothing AndAlso TensionSheet IsNot Nothing AndAlso StringSheet IsNot Nothing Then
            WriteInlineReport(MainSheet, InsulatorSheet, TensionSheet, StringSheet)
        End If
        WriteEqpReport()
        WriteCanReport()
        UpdateLcgFile()
    End Sub

    ''' <summary>
    ''' Writes the family-manager tower file (GlobalProperties.CommonTowName): one section for the
    ''' body extension of each combination and one for each leg corner. An extension equal to an
    ''' earlier combination's takes that one's data (EqualAssign) and is written with flag 1. The
    ''' insulators are taken from the first combination's sheets, and the LCG file is kept pointing
    ''' at the output.
    ''' </summary>
    Public Sub WriteFamilyMangerTowFile(ByVal TowerCombCount As Integer, ByVal LoadsInput As IXLWorksheet, ByVal ProjectSpecs As IXLWorksheet,
                                        ByVal SuspInsl As IXLWorksheet, ByVal TensInsl As IXLWorksheet, ByVal VStringInsl As IXLWorksheet)
        Dim managers As List(Of FamilyManagerPLS) = GlobalProperties.G_FamilyManagerList
        Directory.CreateDirectory(Path.GetDirectoryName(GlobalProperties.CommonTowName))
        Using writer As New StreamWriter(GlobalProperties.CommonTowName, False)
            writer.WriteLine(TG_OutputFilePath)
            writer.WriteLine(TowerCombCount)
            For index As Integer = 0 To Math.Min(TowerCombCount, managers.Count) - 1
                Dim fm As FamilyManagerPLS = managers(index)
                Dim heightDiff As Decimal = fm.ExtensionHeight - GlobalProperties.FirstCombExtnHeight
                If fm.Panel IsNot Nothing Then
                    Dim flag As Integer = 0
                    For earlier As Integer = 0 To index - 1
                        If managers(earlier).Panel IsNot Nothing AndAlso fm.Panel.IsEqual(managers(earlier).Panel) Then
                            fm.Panel.EqualAssign(managers(earlier).Panel)
                            flag = 1
                            Exit For
                        End If
                    Next
                    WriteExtensionSection(writer, fm.Panel, flag, heightDiff)
                End If
                If fm.HasLegPanel Then
                    For Each corner As ExtensionData In {fm.LegCorner1, fm.LegCorner2, fm.LegCorner3, fm.LegCorner4}
                        If corner IsNot Nothing Then WriteExtensionSection(writer, corner, 0, heightDiff)
                    Next
                End If
                writer.WriteLine(fm.FixedSupportNodesFm.Count)
                For Each name As String In fm.FixedSupportNodesFm
                    writer.WriteLine(name)
                Next
            Next
        End Using

        If GlobalProperties.InlPath IsNot Nothing AndAlso ProjectSpecs IsNot Nothing AndAlso SuspInsl IsNot Nothing AndAlso TensInsl IsNot Nothing AndAlso VStringInsl IsNot Nothing Then
            WriteInlineReport(ProjectSpecs, SuspInsl, TensInsl, VStringInsl)
        End If
        If GlobalProperties.LcgPath IsNot Nothing Then UpdateLcgFile()
    End Sub
End Class
