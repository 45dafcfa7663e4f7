' Builds and labels the geometry of tower panels and arms. It matches nodes to rows of the node
' coordinate sheet, assigns their PLS names, stores leg corner dimensions in the family manager
' list, and sets each member's steel code and slenderness limit. When the Os export option is on,
' it also picks angle profiles from the material sheet. AssignPlsNames tries FindNodeLabelRow
' first and only then falls back to names already set on coincident nodes in the panels of
' _slopes, so panels named earlier feed later ones. BuildPanelGeometry and BuildArmPanels run the
' same member loop, and both only ever raise MaxHalfBaseWidthX/Y, so those values grow across
' every panel and arm built.
Option Explicit On

Imports ClosedXML.Excel
Imports DecimalPoints
Imports ExternalApp
Imports AlreTor
Imports Resources

Namespace BelneRex_Core
Partial Public Class Tower
#Region "Module Level Variables"

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Looks up the node coordinate sheet row whose coordinates, under one of the allowed corner
    ''' reflections, match the node. On success it returns True and fills the base name, the corner
    ''' label and the row. The outputs are reset first, so a False result leaves the defaults and a
    ''' Nothing row.
    ''' </summary>
    Private Function FindNodeLabelRow(nodePoint As Pat_Node, ByRef BName As String, ByRef corner As String, ByRef baseRow As IXLRow) As Boolean
        BName = StringTable.GetText0()
        corner = StringTable.GetText2()
        baseRow = Nothing

        If nodePoint Is Nothing Then Return False

        ' The sheet's X column is compared with the node's negated y, and its Y column with the
        ' node's x. Example: sheet X=3, Y=2, Z=10 with the GetText13 label in the position text
        ' gives the candidate (-3, 2), which matches a node at x=2, y=3, z=10.
        Dim nodeY = Convert.ToDouble(-nodePoint.y)
        Dim nodeX = Convert.ToDouble(nodePoint.x)
        Dim nodeZ = Convert.ToDouble(nodePoint.z)

        For Each row In NodeCoordSheet.RowsUsed()
            Dim baseName As String = row.Cell(1).GetString()
            If String.IsNullOrWhiteSpace(baseName) Then Continue For
            Dim baseX As Double
            Dim baseY As Double
            Dim baseZ As Double
            ' Rows with no base name, or with any coordinate cell that does not parse as a number,
            ' are skipped rather than failing the lookup.
            If Not Double.TryParse(row.Cell(3).Value.ToString(), baseX) OrElse
               Not Double.TryParse(row.Cell(4).Value.ToString(), baseY) OrElse
               Not Double.TryParse(row.Cell(5).Value.ToString(), baseZ) Then Continue For

            Dim position As String = row.Cell(2).GetString()
            ' The GetText2 corner is always a candidate. Each corner label found in the position
            ' text adds a reflected copy of the row's coordinates, so a single sheet row can stand
            ' for up to four symmetric nodes.
            Dim possibleCorners = New Dictionary(Of String, Tuple(Of Double, Double)) From {
                {StringTable.GetText2(), Tuple.Create(baseX, baseY)}
            }

            If position.Contains(StringTable.GetText12()) Then possibleCorners(StringTable.GetText12()) = Tuple.Create(baseX, -baseY)
            If position.Contains(StringTable.GetText13()) Then possibleCorners(StringTable.GetText13()) = Tuple.Create(-baseX, baseY)
            If position.Contains(StringTable.GetText11()) Then possibleCorners(StringTable.GetText11()) = Tuple.Create(-baseX, -baseY)

            For Each pair In possibleCorners
                ' Every axis must match within 0.00002. The first row and corner that match end
                ' the search, so duplicate coordinates in the sheet resolve to the earlier row.
                If Pat_Math.EqualApprox(New Decimal(nodeY), New Decimal(pair.Value.Item1), 0.00002D) AndAlso
                   Pat_Math.EqualApprox(New Decimal(nodeX), New Decimal(pair.Value.Item2), 0.00002D) AndAlso
                   Pat_Math.EqualApprox(New Decimal(nodeZ), New Decimal(baseZ), 0.00002D) Then
                    BName = baseName
                    corner = pair.Key
                    baseRow = row
                    Return True
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Resolves the PLS name and foot corner for a candidate node and writes them onto the node and
    ''' the panel through SetFullPLSName. Null inputs and nodes that IsRedundantNode flags for the
    ''' panel's basic nodes return False with the default outputs.
    ''' </summary>
    Private Function AssignPlsNames(ByVal panel As Panel, ByVal candidateNode As Pat_Node,
                       ByRef PLSName As String, ByRef FootNode As String) As Boolean
        PLSName = StringTable.GetText0()
        FootNode = StringTable.GetText2()

        If panel Is Nothing OrElse candidateNode Is Nothing Then Return False
        If Me.IsRedundantNode(panel.BasicNodes, candidateNode) Then Return False

        Dim baseRow As IXLRow = Nothing
        ' The sheet lookup wins. On a match, FullPLSName is the base name with the corner label
        ' appended.
        If FindNodeLabelRow(candidateNode, PLSName, FootNode, baseRow) Then
            candidateNode.PLSName = PLSName
            candidateNode.FullPLSName = PLSName & FootNode
            panel.SetFullPLSName(candidateNode, Nothing, Nothing)
            Return True
        End If

        ' Fallback: scan every node of every panel on each slope for one at the same position that
        ' already has a FullPLSName different from the GetText0 text, and take its name.
        For Each sl In Me._slopes
            For Each pnl In sl.panels
                If pnl Is Nothing Then Continue For
                For Each Node In pnl.AllNodes
                    If Node Is Nothing OrElse Me.IsRedundantNode(pnl.BasicNodes, Node) OrElse
                       Node.FullPLSName = StringTable.GetText0() Then Continue For

                    ' Coordinates are compared after rounding to 2 decimals, not by distance. For
                    ' example, 1.234 and 1.226 both become 1.23 and match, while 1.234 and 1.236
                    ' become 1.23 and 1.24 and do not.
                    If Math.Round(candidateNode.x, 2) = Math.Round(Node.x, 2) AndAlso
                       Math.Round(candidateNode.y, 2) = Math.Round(Node.y, 2) AndAlso
                       Math.Round(candidateNode.z, 2) = Math.Round(Node.z, 2) Then

                        ' SplitFirstToken fills the base token and the corner suffix from the
                        ' matched node's name. They are used to find the panel name in the panel's
                        ' dict.
                        Dim nodeBaseName As String = StringTable.GetText0(), tempCorner As String = StringTable.GetText0()
                        SplitFirstToken(Node.Name, nodeBaseName, tempCorner)

                        Dim panelName As String = StringTable.GetText0()
                        If nodeBaseName <> StringTable.GetText0() AndAlso pnl.dict.ContainsKey(nodeBaseName) Then
                            panelName = pnl.dict(nodeBaseName)
                        End If

                        ' If the dict lookup fails, the node's own PLSName is used. If that also
                        ' fails, the corner suffix is stripped from the end of FullPLSName.
                        If panelName = StringTable.GetText0() AndAlso Node.PLSName <> StringTable.GetText0() Then
                            panelName = Node.PLSName
                        End If

                        If panelName = StringTable.GetText0() AndAlso Node.FullPLSName <> StringTable.GetText0() AndAlso
                           tempCorner <> StringTable.GetText0() AndAlso Node.FullPLSName.EndsWith(tempCorner) Then
                            panelName = Node.FullPLSName.Substring(0, Node.FullPLSName.Length - tempCorner.Length)
                        End If

                        If panelName <> StringTable.GetText0() Then
                            ' The corner is whatever follows the panel name in FullPLSName. It
                            ' falls back to the GetText2 corner when FullPLSName does not start
                            ' with the panel name or nothing follows it.
                            Dim potentialCorner As String = If(Node.FullPLSName.StartsWith(panelName, StringComparison.Ordinal), Node.FullPLSName.Substring(panelName.Length), StringTable.GetText2())
                            If potentialCorner = StringTable.GetText0() Then potentialCorner = StringTable.GetText2()

                            ' Only the four known corner labels are accepted. Any other remainder
                            ' skips this node and the scan goes on.
                            If potentialCorner = StringTable.GetText2() OrElse potentialCorner = StringTable.GetText12() OrElse potentialCorner = StringTable.GetText13() OrElse potentialCorner = StringTable.GetText11() Then
                                PLSName = panelName
                                FootNode = potentialCorner
                                candidateNode.PLSName = PLSName
                                ' The candidate copies the matched node's full name as it stands
                                ' instead of rebuilding it from PLSName and FootNode.
                                candidateNode.FullPLSName = Node.FullPLSName
                                panel.SetFullPLSName(candidateNode, Nothing, Nothing)
                                Return True
                            End If
                        End If
                    End If
                Next
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Records a leg's top and base dimensions under a name built from TowerCombID and the leg
    ''' number. TowerCombID is used 1-based to index G_FamilyManagerList, and only leg numbers 1 to
    ''' 4 are stored; any other number builds the data and drops it.
    ''' </summary>
    Private Sub SetLegCorner(legNo As Integer, dependentPanel As Panel)
        Dim legCorner = New ExtensionData(StringTable.GetText264() & CStr(PLSData.TowerCombID) & StringTable.GetText160() & CStr(legNo),
                                          Convert.ToDouble(dependentPanel.TopWidthX),
                                          Convert.ToDouble(dependentPanel.TopWidthY),
                                          Convert.ToDouble(dependentPanel.TopHeightZ),
                                          Convert.ToDouble(dependentPanel.BaseWidthX),
                                          Convert.ToDouble(dependentPanel.BaseWidthY),
                                          Convert.ToDouble(dependentPanel.BaseHeightZ))
        Select Case legNo
            Case 1
                GlobalProperties.G_FamilyManagerList(PLSData.TowerCombID - 1).LegCorner1 = legCorner
            Case 2
                GlobalProperties.G_FamilyManagerList(PLSData.TowerCombID - 1).LegCorner2 = legCorner
            Case 3
                GlobalProperties.G_FamilyManagerList(PLSData.TowerCombID - 1).LegCorner3 = legCorner
            Case 4
                GlobalProperties.G_FamilyManagerList(PLSData.TowerCombID - 1).LegCorner4 = legCorner
            Case Else ' Do nothing
        End Select
    End Sub

    ''' <summary>
    ''' Creates a panel's geometry and applies the requested mirror. It then sets each member's
    ''' steel code, slenderness limit and angle, and widens MaxHalfBaseWidthX/Y to cover the panel's
    ''' base and member ends.
    ''' </summary>
    Private Sub BuildPanelGeometry(whatPanel As Panel, Optional mirror As String = "")
        whatPanel.WithoutRed = ExportOptions.WithoutRed
        ' The mirror flag passed to CreateGeometry is True for the GetText223 and GetText235
        ' modes, but not for GetText184.
        whatPanel.CreateGeometry(LibraryPath, mirror = StringTable.GetText223() Or mirror = StringTable.GetText235())
        If whatPanel.BaseWidthX / 2 > MaxHalfBaseWidthX Then MaxHalfBaseWidthX = whatPanel.BaseWidthX / 2
        If whatPanel.BaseWidthY / 2 > MaxHalfBaseWidthY Then MaxHalfBaseWidthY = whatPanel.BaseWidthY / 2

        Dim iRow As Integer
        Dim j As Integer

        ' GetText184 negates every node's x and GetText235 negates every y. Both also flip the
        ' direction of the default views so that they still face the mirrored panel.
        If mirror = StringTable.GetText184() Then
            For j = 0 To whatPanel.AllNodes.Count - 1
                whatPanel.AllNodes(j).x = -whatPanel.AllNodes(j).x
            Next
            For j = 0 To whatPanel.Views.Count - 1
                If whatPanel.Views(j).IsDefault Then
                    whatPanel.Views(j).ReverseDirection = Not whatPanel.Views(j).ReverseDirection
                End If
            Next
        ElseIf mirror = StringTable.GetText235() Then
            For j = 0 To whatPanel.AllNodes.Count - 1
                whatPanel.AllNodes(j).y = -whatPanel.AllNodes(j).y
            Next

            For j = 0 To whatPanel.Views.Count - 1
                If whatPanel.Views(j).IsDefault Then
                    whatPanel.Views(j).ReverseDirection = Not whatPanel.Views(j).ReverseDirection
                End If
            Next
        End If

        For iRow = 0 To whatPanel.Members.Count - 1
            With whatPanel.Members(iRow)
                ' The member class selects a row of MainSheet. The steel code is read from column
                ' 9 only when that row is at most 14 past SteelRowOffset.
                j = FindRowIndex(.MClass)
                If j <= SteelRowOffset + 14 Then .SteelCode = MainSheet.Cell(j, 9).GetString()

                Dim idx As Integer
                ' Column 4 of the class row names an alternate row whose column 3 holds the
                ' maximum slenderness ratio. MaxLR keeps its previous value when TryGetAltIndex
                ' fails.
                If Me.TryGetAltIndex(MainSheet.Cell(j, 4).GetString(), idx) Then
                    .MaxLR = CInt(MainSheet.Cell(idx, 3).Value)
                End If
                ' The angle must be computed before the Os block, because the wind check below
                ' reads AngleWithHorz.
                .ComputeAngleWithHorizontal()

                ' Member end coordinates also count, so a member reaching past the panel's nominal
                ' base width still widens the maxima.
                If Math.Abs(.StartNode.x) > MaxHalfBaseWidthX Then MaxHalfBaseWidthX = Math.Abs(.StartNode.x)
                If Math.Abs(.StartNode.y) > MaxHalfBaseWidthY Then MaxHalfBaseWidthY = Math.Abs(.StartNode.y)
                If Math.Abs(.EndNode.x) > MaxHalfBaseWidthX Then MaxHalfBaseWidthX = Math.Abs(.EndNode.x)
                If Math.Abs(.EndNode.y) > MaxHalfBaseWidthY Then MaxHalfBaseWidthY = Math.Abs(.EndNode.y)

                If ExportOptions.Os Then

                    Dim maxL_RX, maxL_RY, MaxL_RMin As Decimal
                    Dim minGrossAreaGammaTowOneMember As Double = 0.0
                    Dim WindPresr As Double = 0.0

                    ' The member starts with the profile in material row 2. It is replaced by a
                    ' sub-member's profile only when a larger gross area is found.
                    .KL_R_Profile.AngleType = CStr(MaterialSheet.Cell(2, 1).Value)
                    .KL_R_Profile.AngleSize = CStr(MaterialSheet.Cell(2, 2).Value)
                    .KL_R_Profile.GrossArea = CDec(MaterialSheet.Cell(2, 7).Value)

                    For Each submember In .SubMembers
                        ' WindPresr is computed only for members flatter than MinAngleWithHorz.
                        ' Because it is declared outside this loop, a later sub-member keeps the
                        ' value from an earlier one. YieldStrengths must contain the member's
                        ' SteelCode.
                        If whatPanel.Members(iRow).AngleWithHorz < CDec(MinAngleWithHorz) Then
                            WindPresr = CDbl(CDec(CDbl(Density) * 9.81 * submember.Length3D * submember.Bendlenfac *
                                        Math.Cos(CDbl(AlreTor.Pat_Math.ToRad(.AngleWithHorz))) / 4) / YieldStrengths(.SteelCode))
                        End If

                        ' Material rows are tried in order from row 2, and the first row that
                        ' passes is taken. Example: Length3D 3, Rxfac 1 and a column 10 value of 2
                        ' give 3×1×100/2 = 150, which passes against a MaxLR of 200.
                        For jcount As Integer = 2 To MaterialRow
                            maxL_RX = CDec(submember.Length3D * submember.Rxfac * 100 / MaterialSheet.Cell(jcount, 10).Value)
                            maxL_RY = CDec(submember.Length3D * submember.Ryfac * 100 / MaterialSheet.Cell(jcount, 11).Value)
                            MaxL_RMin = CDec(submember.Length3D * submember.Rminfac * 100 / MaterialSheet.Cell(jcount, 12).Value)

                            ' All three ratios must be strictly below MaxLR, and the column 18
                            ' value must exceed WindPresr. A sub-member that passes no row keeps
                            ' its current profile.
                            If (maxL_RX < .MaxLR And maxL_RY < .MaxLR And MaxL_RMin < .MaxLR) And MaterialSheet.Cell(jcount, 18).Value > WindPresr Then
                                submember.KL_R_Profile.AngleType = CStr(MaterialSheet.Cell(jcount, 1).Value)
                                submember.KL_R_Profile.AngleSize = CStr(MaterialSheet.Cell(jcount, 2).Value)
                                submember.KL_R_Profile.GrossArea = CDec(MaterialSheet.Cell(jcount, 7).Value)

                                ' The member takes the profile with the largest gross area among
                                ' its sub-members, so its heaviest sub-member governs.
                                If minGrossAreaGammaTowOneMember < submember.KL_R_Profile.GrossArea Then
                                    minGrossAreaGammaTowOneMember = CDbl(submember.KL_R_Profile.GrossArea)
                                    .KL_R_Profile.AngleType = submember.KL_R_Profile.AngleType
                                    .KL_R_Profile.AngleSize = submember.KL_R_Profile.AngleSize
                                    .KL_R_Profile.GrossArea = submember.KL_R_Profile.GrossArea
                                End If
                                Exit For
                            End If
                        Next
                    Next
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Builds an arm's panel from its pattern and the arm and leg dimensions, copies the geometry
    ''' onto the arm, and mirrors it if asked. It then processes the members as BuildPanelGeometry
    ''' does and appends them to the arm's member lists.
    ''' </summary>
    Private Sub BuildArmPanels(ByVal Arm1 As Pat_Arm, ByVal ArmX As Decimal, ByVal ArmY As Decimal,
                                        ByVal ArmZ As Decimal, ByVal LegX As Decimal, ByVal LegY As Decimal,
                                        ByVal LegZ As Decimal, ByVal isMirror As Boolean)

        Dim j As Integer
        Dim MRow As Integer
        Dim ArmPanel As New Pat_Panel
        ' Only the arm and leg sizes are given. The remaining dimension, offset and name arguments
        ' are passed as zeros or fixed text.
        ArmPanel.CreateGeometry(Arm1.PanelPattern, LibraryPath, ArmX, ArmY, LegX,
                        LegY, ArmZ, LegZ, 0, 0, 0, 0, 0, False,
                        CStr(0), 0, CStr(0), 0, 0, 0, 0, StringTable.GetText0(), 0, 0, 0, 0, Arm1, ExportOptions.WithoutRed, Arm1.IsAuxilary)
        Arm1.PanelType = DirectCast(ArmPanel, PanelsInfo).PanelType

        Arm1.Views = ArmPanel.Views
        Arm1.BasicNodes = ArmPanel.BasicNodes
        Arm1.AllNodes = ArmPanel.AllNodes

        ' Auxiliary arms mirror across y and other arms across x. The IFC member endpoints are
        ' negated to match the nodes, so both stay consistent.
        If isMirror Then
            If Arm1.IsAuxilary Then
                For MRow = 0 To Arm1.AllNodes.Count - 1
                    With Arm1.AllNodes(MRow)
                        .y *= -1
                    End With
                Next
                For MRow = 0 To ArmPanel.IFC_Members.Count - 1
                    With ArmPanel.IFC_Members(MRow)
                        .StartY *= -1
                        .EndY *= -1
                    End With
                Next
            Else
                For MRow = 0 To Arm1.AllNodes.Count - 1
                    With Arm1.AllNodes(MRow)
                        .x *= -1
                    End With
                Next
                For MRow = 0 To ArmPanel.IFC_Members.Count - 1
                    With ArmPanel.IFC_Members(MRow)
                        .StartX *= -1
                        .EndX *= -1
                    End With
                Next
            End If
        End If

        For MRow = 0 To ArmPanel.Members.Count - 1
            With ArmPanel.Members(MRow)
                j = FindRowIndex(.MClass)
                If j <= SteelRowOffset + 14 Then .SteelCode = MainSheet.Cell(j, 9).GetString()

                Dim idx As Integer
                If Me.TryGetAltIndex(MainSheet.Cell(j, 4).GetString(), idx) Then
                    .MaxLR = CInt(MainSheet.Cell(idx, 3).Value)
                End If

                .ComputeAngleWithHorizontal()

                If Math.Abs(.StartNode.x) > MaxHalfBaseWidthX Then MaxHalfBaseWidthX = Math.Abs(.StartNode.x)
                If Math.Abs(.StartNode.y) > MaxHalfBaseWidthY Then MaxHalfBaseWidthY = Math.Abs(.StartNode.y)
                If Math.Abs(.EndNode.x) > MaxHalfBaseWidthX Then MaxHalfBaseWidthX = Math.Abs(.EndNode.x)
                If Math.Abs(.EndNode.y) > MaxHalfBaseWidthY Then MaxHalfBaseWidthY = Math.Abs(.EndNode.y)

                If ExportOptions.Os Then

                    Dim maxL_RX, maxL_RY, MaxL_RMin As Decimal
                    Dim minGrossAreaGammaTowOneMember As Double = 0.0
                    Dim WindPresr As Double = 0.0

                    .KL_R_Profile.AngleType = CStr(MaterialSheet.Cell(2, 1).Value)
                    .KL_R_Profile.AngleSize = CStr(MaterialSheet.Cell(2, 2).Value)
                    .KL_R_Profile.GrossArea = CDec(MaterialSheet.Cell(2, 7).Value)
                    ' This block matches the sub-member profile selection in BuildPanelGeometry,
                    ' including WindPresr carrying over between sub-members. A change to one
                    ' normally needs the same change in the other.
                    For J1 As Integer = 0 To .SubMembers.Count - 1
                        If .AngleWithHorz < CDec(MinAngleWithHorz) Then WindPresr = CDbl(CDec(CDbl(Density) * 9.81 * .SubMembers(J1).Length3D *
                                                                            .SubMembers(J1).Bendlenfac * Math.Cos(CDbl(AlreTor.Pat_Math.ToRad(.AngleWithHorz))) / 4) / YieldStrengths(.SteelCode))
                        For jcount As Integer = 2 To MaterialRow

                            maxL_RX = CDec(.SubMembers(J1).Length3D * .SubMembers(J1).Rxfac * 100 / MaterialSheet.Cell(jcount, 10).Value)
                            maxL_RY = CDec(.SubMembers(J1).Length3D * .SubMembers(J1).Ryfac * 100 / MaterialSheet.Cell(jcount, 11).Value)
                            MaxL_RMin = CDec(.SubMembers(J1).Length3D * .SubMembers(J1).Rminfac * 100 / MaterialSheet.Cell(jcount, 12).Value)

                            If (maxL_RX < .MaxLR And maxL_RY < .MaxLR And MaxL_RMin < .MaxLR) And MaterialSheet.Cell(jcount, 18).Value > WindPresr Then
                                .SubMembers(J1).KL_R_Profile.AngleType = CStr(MaterialSheet.Cell(jcount, 1).Value)
                                .SubMembers(J1).KL_R_Profile.AngleSize = CStr(MaterialSheet.Cell(jcount, 2).Value)
                                .SubMembers(J1).KL_R_Profile.GrossArea = CDec(MaterialSheet.Cell(jcount, 7).Value)

                                If minGrossAreaGammaTowOneMember < .SubMembers(J1).KL_R_Profile.GrossArea Then
                                    minGrossAreaGammaTowOneMember = CDbl(.SubMembers(J1).KL_R_Profile.GrossArea)
                                    .KL_R_Profile.AngleType = .SubMembers(J1).KL_R_Profile.AngleType
                                    .KL_R_Profile.AngleSize = .SubMembers(J1).KL_R_Profile.AngleSize
                                    .KL_R_Profile.GrossArea = .SubMembers(J1).KL_R_Profile.GrossArea
                                End If
                                Exit For
                            End If
                        Next
                    Next
                End If
            End With
            ' Each member is appended to the arm only after its steel code, limit and profile are
            ' set. The arm's lists are added to, not replaced, so calling this twice for one arm
            ' adds the members twice.
            Arm1.Members.Add(ArmPanel.Members(MRow))
        Next

        For MRow = 0 To ArmPanel.AllMembers.Count - 1
            Arm1.Allmembers.Add(ArmPanel.AllMembers(MRow))
        Next

        For MRow = 0 To ArmPanel.AllSubMembers.Count - 1
            Arm1.AllSubMembers.Add(ArmPanel.AllSubMembers(MRow))
        Next

        For MRow = 0 To ArmPanel.IFC_Members.Count - 1
            Arm1.IFC_Members.Add(ArmPanel.IFC_Members(MRow))
        Next
    End Sub

#End Region

End Class
End Namespace
