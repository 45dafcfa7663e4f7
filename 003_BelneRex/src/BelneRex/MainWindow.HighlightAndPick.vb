' Keeps one highlighted row in each of three data grids in step with a chosen panel or leg
' combination, builds per-panel bounding boxes from node coordinates, turns a mouse position into
' a 3D picking ray, and sends the clearance-attachment pick buttons on to StartBodyNodePick. Each
' highlight method scrolls if asked and forces a layout pass so the row container exists. It then
' clears the background of the row it marked last time and paints the new one, so each grid has
' its own pair of row and item fields. PanelBounds and PanelLookup are written together under the
' same PanelID key. The three button handlers share one pattern: check guards, map the sender's
' Name to combo boxes, a node collection, a panel position and label strings, then start the pick.
Imports System.Linq
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media.Media3D
Imports System.Windows.Threading
Imports SharpDX
Imports AlreTor

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Private methods"

    ''' <summary>
    ''' The row is found in ExtnPanelsList by ExtnPanelCode rather than by reference, so a panel
    ''' object from elsewhere that carries the same code still marks the grid's own item. If the
    ''' grid, view model, panel or code is missing, or no item matches, nothing changes and the
    ''' previous highlight stays.
    ''' </summary>
    Private Sub HighlightPanelRow(panel As MainViewModel.PanelGrid, scrollIntoView As Boolean)
        If ExtnPanelsGrid IsNot Nothing AndAlso Global.MemberTopology.AppGlobals.ViewModel IsNot Nothing AndAlso panel IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(panel.ExtnPanelCode) Then
            ' FirstOrDefault takes the first match, so when codes are duplicated only the first
            ' row is highlighted. The null-conditional gives Nothing when the list itself is
            ' Nothing.
            Dim panelRow As MainViewModel.PanelGrid = Global.MemberTopology.AppGlobals.ViewModel.ExtnPanelsList?.FirstOrDefault(Function(A) A.ExtnPanelCode = panel.ExtnPanelCode)
            If panelRow IsNot Nothing Then
                If scrollIntoView Then
                    ExtnPanelsGrid.ScrollIntoView(panelRow)
                End If
                ' UpdateLayout forces the grid to generate containers now. Without it,
                ' ContainerFromItem can return Nothing for an item that was just scrolled to.
                ExtnPanelsGrid.UpdateLayout()

                ' When the row is not realised, for example because it is off screen and
                ' scrollIntoView was False, the cast yields Nothing and the old highlight is left
                ' in place.
                Dim myDataGridRow = TryCast(ExtnPanelsGrid.ItemContainerGenerator.ContainerFromItem(panelRow), DataGridRow)
                If myDataGridRow IsNot Nothing Then
                    ' Reset previous highlighted row (clear inline Background)
                    If HighlightedExtnRow IsNot Nothing AndAlso Not Object.ReferenceEquals(HighlightedExtnRow, myDataGridRow) Then
                        ' ClearValue removes only the local value, so the row falls back to the
                        ' background from its style or template instead of being given a fixed
                        ' brush.
                        HighlightedExtnRow.ClearValue(Control.BackgroundProperty)
                    End If
                    myDataGridRow.Background = PanelHighlightBrush
                    ' The container and the data item are stored as a pair: the container is what
                    ' the next call clears, and the item records which object is currently marked.
                    HighlightedExtnRow = myDataGridRow
                    HighlightedExtnItem = panelRow
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same highlight flow as HighlightPanelRow, but there is no lookup by key. legComb is passed
    ''' straight to ScrollIntoView and ContainerFromItem, so it must be the same object that sits in
    ''' GridLegComb's items.
    ''' </summary>
    Private Sub HighlightLegCombRow(legComb As MainViewModel.LegCombGrid, scrollIntoView As Boolean)
        If GridLegComb IsNot Nothing AndAlso legComb IsNot Nothing Then
            If scrollIntoView Then
                GridLegComb.ScrollIntoView(legComb)
            End If
            GridLegComb.UpdateLayout()

            Dim myDataGridRow = TryCast(GridLegComb.ItemContainerGenerator.ContainerFromItem(legComb), DataGridRow)
            If myDataGridRow IsNot Nothing Then
                ' Reset previous highlighted row (clear inline Background)
                If HighlightedLegCombRow IsNot Nothing AndAlso Not Object.ReferenceEquals(HighlightedLegCombRow, myDataGridRow) Then
                    HighlightedLegCombRow.ClearValue(Control.BackgroundProperty)
                End If
                myDataGridRow.Background = PanelHighlightBrush
                HighlightedLegCombRow = myDataGridRow
                HighlightedLegCombItem = legComb
            End If
        End If
    End Sub

    ''' <summary>
    ''' Highlights the row of the selected tower combination's panel list whose TowPanel equals
    ''' either the leg code or the panel code. It returns early when the grid, view model or
    ''' selected combination is missing.
    ''' </summary>
    Private Sub HighlightTowCombRow(panel As MainViewModel.PanelGrid, legComb As MainViewModel.LegCombGrid, scrollIntoView As Boolean)
        If GridTowerCombPanels Is Nothing OrElse Global.MemberTopology.AppGlobals.ViewModel Is Nothing OrElse Global.MemberTopology.AppGlobals.ViewModel.TowCombSelected Is Nothing Then
            Return
        End If

        ' A leg combination takes priority over the panel. For example, legComb with LegCode "L1"
        ' plus a panel with code "P3" searches for "L1", while legComb Nothing with the same panel
        ' searches for "P3". When both are Nothing the key is Nothing and the next check returns.
        Dim searchKey As String = If(legComb Is Nothing, panel?.ExtnPanelCode, legComb.LegCode)
        If String.IsNullOrWhiteSpace(searchKey) Then
            Return
        End If

        Dim panelRow As MainViewModel.TowCombPanelsGrid = Global.MemberTopology.AppGlobals.ViewModel.TowCombSelected.TowCPanelsList?.FirstOrDefault(Function(A) A.TowPanel = searchKey)
        If panelRow Is Nothing Then
            Return
        End If

        If scrollIntoView Then
            GridTowerCombPanels.ScrollIntoView(panelRow)
        End If
        GridTowerCombPanels.UpdateLayout()

        ' The row highlight is swapped the same way as in the other two grids, using this grid's
        ' own pair of HighlightedTowComb fields.
        Dim myDataGridRow = TryCast(GridTowerCombPanels.ItemContainerGenerator.ContainerFromItem(panelRow), DataGridRow)
        If myDataGridRow IsNot Nothing Then
            If HighlightedTowCombRow IsNot Nothing AndAlso Not Object.ReferenceEquals(HighlightedTowCombRow, myDataGridRow) Then
                HighlightedTowCombRow.ClearValue(Control.BackgroundProperty)
            End If
            myDataGridRow.Background = PanelHighlightBrush
            HighlightedTowCombRow = myDataGridRow
            HighlightedTowCombItem = panelRow
        End If
    End Sub

    ''' <summary>
    ''' Computes an axis-aligned box around the panel's nodes, skipping any node whose
    ''' NoBraceBwConnecting is True. For example, the nodes (0,0,0), (2,5,1) and (1,-3,4) give a
    ''' minimum of (0,-3,0) and a maximum of (2,5,4). If there are no nodes, or every node is
    ''' excluded, nothing is written and any earlier entry for that PanelID stays as it was.
    ''' </summary>
    Private Sub UpdatePanelBounds(panel As MainViewModel.PanelGrid)
        If PanelBounds IsNot Nothing AndAlso panel IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(panel.PanelID) Then
            If panel.AllNodes IsNot Nothing AndAlso panel.AllNodes.Any() Then
                Dim nodes = panel.AllNodes.Where(Function(A) A.NoBraceBwConnecting = False).ToList()
                If nodes.Any() Then
                    ' Each axis is reduced on its own, so the minimum and maximum corners need not
                    ' be actual nodes.
                    Dim minX = nodes.Min(Function(A) A.X)
                    Dim minY = nodes.Min(Function(A) A.Y)
                    Dim minZ = nodes.Min(Function(A) A.Z)
                    Dim maxX = nodes.Max(Function(A) A.X)
                    Dim maxY = nodes.Max(Function(A) A.Y)
                    Dim maxZ = nodes.Max(Function(A) A.Z)
                    ' Convert.ToSingle narrows the coordinates to the single-precision Vector3
                    ' that SharpDX's BoundingBox uses, so very large coordinates lose some
                    ' precision.
                    PanelBounds(panel.PanelID) = New BoundingBox(New Vector3(Convert.ToSingle(minX), Convert.ToSingle(minY), Convert.ToSingle(minZ)),
                                                                 New Vector3(Convert.ToSingle(maxX), Convert.ToSingle(maxY), Convert.ToSingle(maxZ)))
                    ' PanelLookup is written only when a box is written, so for panels handled
                    ' here both maps hold the same PanelID keys.
                    PanelLookup(panel.PanelID) = panel
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The test is inclusive on all six faces, so a point lying exactly on a face counts as inside.
    ''' With the box above, (2,0,4) returns True and (2.1,0,4) returns False.
    ''' </summary>
    Private Shared Function IsPointInBox(box As BoundingBox, point As Vector3) As Boolean
        Return point.X >= box.Minimum.X AndAlso point.X <= box.Maximum.X AndAlso
                   point.Y >= box.Minimum.Y AndAlso point.Y <= box.Maximum.Y AndAlso
                   point.Z >= box.Minimum.Z AndAlso point.Z <= box.Maximum.Z
    End Function
    ''' <summary>
    ''' Unprojects the cursor into a world-space ray running from the near plane towards the far
    ''' plane. It returns Nothing when there is no camera, when the direction has zero length, or on
    ''' any exception, so callers must treat Nothing as meaning no ray.
    ''' </summary>
    Private Function ScreenToRay(e As MouseEventArgs) As Ray?
        Try
            If MainView3D?.CameraCore Is Nothing Then
                Return Nothing
            End If

            Dim screen = e.GetPosition(MainView3D)
            ' Clamping the size to at least 1 avoids division by zero when the view has not been
            ' laid out yet and its ActualWidth or ActualHeight is 0.
            Dim w = Math.Max(1.0, MainView3D.ActualWidth)
            Dim h = Math.Max(1.0, MainView3D.ActualHeight)

            ' Build view/projection/unproject from HelixCamera's current matrices
            Dim view = MainView3D.CameraCore.CreateViewMatrix()
            Dim proj = MainView3D.CameraCore.CreateProjectionMatrix(CSng(w / h))
            ' SharpDX uses row vectors, so view times projection maps world to clip space, and its
            ' inverse maps clip coordinates back to world space.
            Dim invVP = Matrix.Invert(Matrix.Multiply(view, proj))

            ' Pixels are mapped to normalised device coordinates in the range -1 to 1. With w=800
            ' and X=200, ndcX = 400/800 - 1 = -0.5.
            Dim ndcX = CSng((2.0 * screen.X / w) - 1.0)
            ' Y is flipped because screen Y grows downward. With h=600 and Y=150, ndcY = 1 -
            ' 300/600 = 0.5.
            Dim ndcY = CSng(1.0 - (2.0 * screen.Y / h))

            ' Depths 0 and 1 are the near and far planes in Direct3D's depth range.
            ' TransformCoordinate divides by w, which gives true world points even under
            ' perspective.
            Dim near = Vector3.TransformCoordinate(New Vector3(ndcX, ndcY, 0S), invVP)
            Dim far = Vector3.TransformCoordinate(New Vector3(ndcX, ndcY, 1S), invVP)
            Dim dir = far - near
            ' If the near and far points coincide, no direction can be normalised, so no ray is
            ' returned.
            If dir.LengthSquared() = 0S Then
                Return Nothing
            End If
            dir.Normalize()
            Return New Ray(near, dir)
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Picks body nodes for one clearance side. The clicked button's Name selects the side's two
    ''' combo boxes, its node list, its panel position and its slope label.
    ''' </summary>
    Private Sub BtnPickCABodyNodes_Click(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Or Global.MemberTopology.AppGlobals.ViewModel Is Nothing Then
            Return
        End If
        ' A pick is only offered once at least one slope exists.
        If Not Global.MemberTopology.AppGlobals.ViewModel.SlopesList.Any Then
            Return
        End If
        Dim b = TryCast(sender, Button)
        If b Is Nothing Then
            Return
        End If
        Dim CBP1 As ComboBox = Nothing
        Dim CBP2 As ComboBox = Nothing
        Dim nodes As ObjectModel.ObservableCollection(Of Pat_Node) = Nothing
        ' Assigning Nothing to the enum gives its zero value. The value is only passed on when a
        ' case below has matched.
        Dim panelPos As Pat_Enums.PanelPositionEnum = Nothing
        Dim slope As String = ClearanceAttachments.slope
        ' A Name that matches no case leaves the combo boxes and nodes as Nothing, and the check
        ' below then returns without starting a pick.
        Select Case b.Name
            Case ClearanceAttachments.btnleftbud
                CBP1 = CmbLCABP1
                CBP2 = CmbLCABP2
                nodes = Global.MemberTopology.AppGlobals.ViewModel.CmbLeftBodyNodes
                panelPos = Pat_Enums.PanelPositionEnum.LCA
                slope = ClearanceAttachments.leftslope
            Case ClearanceAttachments.btnrightbud
                CBP1 = CmbRCABP1
                CBP2 = CmbRCABP2
                nodes = Global.MemberTopology.AppGlobals.ViewModel.CmbRightBodyNodes
                panelPos = Pat_Enums.PanelPositionEnum.RCA
                slope = ClearanceAttachments.rightslope
            Case ClearanceAttachments.btnbackbud
                CBP1 = CmbBCABP1
                CBP2 = CmbBCABP2
                nodes = Global.MemberTopology.AppGlobals.ViewModel.CmbBackBodyNodes
                panelPos = Pat_Enums.PanelPositionEnum.BCA
                slope = ClearanceAttachments.backslope
            Case ClearanceAttachments.btnfrontbud
                CBP1 = CmbFCABP1
                CBP2 = CmbFCABP2
                nodes = Global.MemberTopology.AppGlobals.ViewModel.CmbFrontBodyNodes
                panelPos = Pat_Enums.PanelPositionEnum.FCA
                slope = ClearanceAttachments.frontslope
        End Select
        If CBP1 Is Nothing OrElse CBP2 Is Nothing OrElse nodes Is Nothing Then
            Return
        End If

        ' The label arguments are formatted with the side's slope text, so the prompts name the
        ' side being picked.
        StartBodyNodePick(nodes, CBP1, CBP2, panelPos, slope, ClearanceAttachments.Body, ClearanceAttachments.node1, ClearanceAttachments.node2, String.Format(ClearanceAttachments.Body1, slope), String.Format(ClearanceAttachments.Body2, slope))
    End Sub
    ''' <summary>
    ''' Same flow as BtnPickCABodyNodes_Click, but it uses the IP node lists, the IP combo boxes and
    ''' the IP label formats.
    ''' </summary>
    Private Sub BtnPickCAIPNodes_Click(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Or Global.MemberTopology.AppGlobals.ViewModel Is Nothing Then
            Return
        End If
        If Not Global.MemberTopology.AppGlobals.ViewModel.SlopesList.Any Then
            Return
        End If
        Dim b = TryCast(sender, Button)
        If b Is Nothing Then
            Return
        End If
        Dim CBP1 As ComboBox = Nothing
        Dim CBP2 As ComboBox = Nothing
        Dim nodes As ObjectModel.ObservableCollection(Of Pat_Node) = Nothing
        Dim panelPos As Pat_Enums.PanelPositionEnum = Nothing
        Dim slope As String = ClearanceAttachments.slope
        Select Case b.Name
            Case ClearanceAttachments.btnLeftIP
                CBP1 = CmbLCAIPP1
                CBP2 = CmbLCAIPP2
                nodes = Global.MemberTopology.AppGlobals.ViewModel.CmbLCAIPNodes
                panelPos = Pat_Enums.PanelPositionEnum.LCAIP
                slope = ClearanceAttachments.leftIPslope
            Case ClearanceAttachments.btnRightIP
                CBP1 = CmbRCAIPP1
                CBP2 = CmbRCAIPP2
                nodes = Global.MemberTopology.AppGlobals.ViewModel.CmbRCAIPNodes
                panelPos = Pat_Enums.PanelPositionEnum.RCAIP
                slope = ClearanceAttachments.rightIPslope
            Case ClearanceAttachments.btnBackIP
                CBP1 = CmbBCAIPP1
                CBP2 = CmbBCAIPP2
                nodes = Global.MemberTopology.AppGlobals.ViewModel.CmbBCAIPNodes
                panelPos = Pat_Enums.PanelPositionEnum.BCAIP
                slope = ClearanceAttachments.backIPslope
            Case ClearanceAttachments.btnFrontIP
                CBP1 = CmbFCAIPP1
                CBP2 = CmbFCAIPP2
                nodes = Global.MemberTopology.AppGlobals.ViewModel.CmbFCAIPNodes
                panelPos = Pat_Enums.PanelPositionEnum.FCAIP
                slope = ClearanceAttachments.frontIPslope
        End Select
        If CBP1 Is Nothing OrElse CBP2 Is Nothing OrElse nodes Is Nothing Then
            Return
        End If
        ' Arguments are passed in the same order as the body-node pick, with the IP label and IP
        ' node texts in place of the body ones.
        StartBodyNodePick(nodes, CBP1, CBP2, panelPos, slope, ClearanceAttachments.IP, ClearanceAttachments.ipnode1, ClearanceAttachments.ipnode2, String.Format(ClearanceAttachments.IP1, slope), String.Format(ClearanceAttachments.IP2, slope))
    End Sub

    ''' <summary>
    ''' Picks insulator or conductor clearance nodes. The button selects which combo boxes and
    ''' labels to use, and for second-conductor buttons the arm's current clearance type decides
    ''' between the Y and V insulator node lists.
    ''' </summary>
    Private Sub BtnPickCAClearanceNodes_Click(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Or Global.MemberTopology.AppGlobals.ViewModel Is Nothing Then
            Return
        End If
        If Not Global.MemberTopology.AppGlobals.ViewModel.SlopesList.Any Then
            Return
        End If
        Dim b = TryCast(sender, Button)
        If b Is Nothing Then
            Return
        End If
        ' The currently selected slope and panel supply the arm clearance data that the
        ' second-conductor cases read.
        Dim panel = Global.MemberTopology.AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
        If panel Is Nothing Then
            Return
        End If
        Dim CBP_C1 As ComboBox = Nothing
        Dim CBP_C2 As ComboBox = Nothing
        Dim nodes As ObjectModel.ObservableCollection(Of Pat_Node) = Nothing
        Dim panelPos As Pat_Enums.PanelPositionEnum = Nothing
        ' These defaults survive for single-combo cases, so C2Lbl and C3Lbl keep the default text
        ' whenever CBP_C2 stays Nothing.
        Dim tab As String = ClearanceAttachments.slope
        Dim C1Lbl As String = ClearanceAttachments.slope
        Dim C2Lbl As String = ClearanceAttachments.slope
        Dim C3Lbl As String = ClearanceAttachments.slope
        Dim C3Block As String = ClearanceAttachments.slope
        Dim msg As String = ClearanceAttachments.slope
        Select Case b.Name
            Case ClearanceAttachments.btnHzC1
                CBP_C1 = CmbHzC1
                nodes = Global.MemberTopology.AppGlobals.ViewModel.CmbHorzInsulatorNodes
                panelPos = Pat_Enums.PanelPositionEnum.Horz
                tab = ClearanceAttachments.Horz
                C1Lbl = GetTextBlockLabel(LblHzC1)
                C3Block = String.Format(ClearanceAttachments.conductorC2, tab)
                msg = String.Format(ClearanceAttachments.insulatorC3, tab)
            Case ClearanceAttachments.btnHzC2
                ' CSelectedID is one-based, so subtracting 1 gives the list index; for example,
                ' CSelectedID 2 reads ClearanceList(1). A Ystring type selects the Y insulator
                ' nodes, and every other type selects the V nodes.
                Dim type As Pat_Enums.ClearanceTypeEnum = panel.HorzBeamArm.ClearanceList(panel.HorzBeamArm.CSelectedID - 1).ConductorClearance.ClearanceType
                CBP_C1 = CmbHzC2
                nodes = If(type = Pat_Enums.ClearanceTypeEnum.Ystring,
                    Global.MemberTopology.AppGlobals.ViewModel.CmbHorzYInsulatorNodes,
                    Global.MemberTopology.AppGlobals.ViewModel.CmbHorzVInsulatorNodes)
                ' The horizontal second-conductor case fills only one combo box, unlike the arm
                ' cases, which also fill CBP_C2.
                panelPos = Pat_Enums.PanelPositionEnum.Horz
                tab = ClearanceAttachments.Horz
                C1Lbl = GetTextBlockLabel(LblHzC2)
                C3Block = String.Format(ClearanceAttachments.conductorC2, tab)
                msg = String.Format(ClearanceAttachments.insulatorC3, tab)
            Case ClearanceAttachments.btnleftC
                CBP_C1 = CmbLCAC1
                nodes = Global.MemberTopology.AppGlobals.ViewModel.CmbLCAInsulatorNodes
                panelPos = Pat_Enums.PanelPositionEnum.LCA
                tab = ClearanceAttachments.left
                C1Lbl = GetTextBlockLabel(LblLCAC1)
                C3Block = String.Format(ClearanceAttachments.conductorC2, tab)
                msg = String.Format(ClearanceAttachments.insulatorC3, tab)
            Case ClearanceAttachments.btnleftC2
                Dim type As Pat_Enums.ClearanceTypeEnum = panel.LeftArm.ClearanceList(panel.LeftArm.CSelectedID - 1).ConductorClearance.ClearanceType
                CBP_C1 = CmbLCAC2
                CBP_C2 = CmbLCAC3
                nodes = If(type = Pat_Enums.ClearanceTypeEnum.Ystring,
                    Global.MemberTopology.AppGlobals.ViewModel.CmbLCAYInsulatorNodes,
                    Global.MemberTopology.AppGlobals.ViewModel.CmbLCAVInsulatorNodes)
                panelPos = Pat_Enums.PanelPositionEnum.LCA
                tab = ClearanceAttachments.left
                C1Lbl = GetTextBlockLabel(LblLCAC2)
                C2Lbl = GetTextBlockLabel(LblLCAC3)
                ' The third label joins the two conductor labels in reverse order: the C3 text
                ' first, then the C2 text.
                C3Lbl = String.Format(ClearanceAttachments.insulator, GetTextBlockLabel(LblLCAC3), GetTextBlockLabel(LblLCAC2))
                C3Block = String.Format(ClearanceAttachments.Body1, tab)
                msg = String.Format(ClearanceAttachments.insulatorC2, tab)
            Case ClearanceAttachments.btnrightC
                CBP_C1 = CmbRCAC1
                nodes = Global.MemberTopology.AppGlobals.ViewModel.CmbRCAInsulatorNodes
                panelPos = Pat_Enums.PanelPositionEnum.RCA
                tab = ClearanceAttachments.right
                C1Lbl = GetTextBlockLabel(LblRCAC1)
                C3Block = String.Format(ClearanceAttachments.conductorC2, tab)
                msg = String.Format(ClearanceAttachments.insulatorC3, tab)
            Case ClearanceAttachments.btnrightC2
                Dim type As Pat_Enums.ClearanceTypeEnum = panel.RightArm.ClearanceList(panel.RightArm.CSelectedID - 1).ConductorClearance.ClearanceType
                CBP_C1 = CmbRCAC2
                CBP_C2 = CmbRCAC3
                nodes = If(type = Pat_Enums.ClearanceTypeEnum.Ystring,
                    Global.MemberTopology.AppGlobals.ViewModel.CmbRCAYInsulatorNodes,
                    Global.MemberTopology.AppGlobals.ViewModel.CmbRCAVInsulatorNodes)
                panelPos = Pat_Enums.PanelPositionEnum.RCA
                tab = ClearanceAttachments.right
                C1Lbl = GetTextBlockLabel(LblRCAC2)
                C2Lbl = GetTextBlockLabel(LblRCAC3)
                C3Lbl = String.Format(ClearanceAttachments.insulator, GetTextBlockLabel(LblRCAC3), GetTextBlockLabel(LblRCAC2))
                C3Block = String.Format(ClearanceAttachments.Body1, tab)
                msg = String.Format(ClearanceAttachments.insulatorC2, tab)
            Case ClearanceAttachments.btnbackC
                CBP_C1 = CmbBCAC1
                nodes = Global.MemberTopology.AppGlobals.ViewModel.CmbBCAInsulatorNodes
                panelPos = Pat_Enums.PanelPositionEnum.BCA
                tab = ClearanceAttachments.back
                C1Lbl = GetTextBlockLabel(LblBCAC1)
                C3Block = String.Format(ClearanceAttachments.conductorC2, tab)
                msg = String.Format(ClearanceAttachments.insulatorC3, tab)
            Case ClearanceAttachments.btnbackC2
                Dim type As Pat_Enums.ClearanceTypeEnum = panel.BackArm.ClearanceList(panel.BackArm.CSelectedID - 1).ConductorClearance.ClearanceType
                CBP_C1 = CmbBCAC2
                CBP_C2 = CmbBCAC3
                nodes = If(type = Pat_Enums.ClearanceTypeEnum.Ystring,
                    Global.MemberTopology.AppGlobals.ViewModel.CmbBCAYInsulatorNodes,
                    Global.MemberTopology.AppGlobals.ViewModel.CmbBCAVInsulatorNodes)
                panelPos = Pat_Enums.PanelPositionEnum.BCA
                tab = ClearanceAttachments.back
                C1Lbl = GetTextBlockLabel(LblBCAC2)
                C2Lbl = GetTextBlockLabel(LblBCAC3)
                C3Lbl = String.Format(ClearanceAttachments.insulator, GetTextBlockLabel(LblBCAC3), GetTextBlockLabel(LblBCAC2))
                C3Block = String.Format(ClearanceAttachments.Body1, tab)
                msg = String.Format(ClearanceAttachments.insulatorC2, tab)
            Case ClearanceAttachments.btnFrontC
                CBP_C1 = CmbFCAC1
                nodes = Global.MemberTopology.AppGlobals.ViewModel.CmbFCAInsulatorNodes
                panelPos = Pat_Enums.PanelPositionEnum.FCA
                tab = ClearanceAttachments.front
                C1Lbl = GetTextBlockLabel(LblFCAC1)
                C3Block = String.Format(ClearanceAttachments.conductorC2, tab)
                msg = String.Format(ClearanceAttachments.insulatorC3, tab)
            Case ClearanceAttachments.btnFrontC2
                Dim type As Pat_Enums.ClearanceTypeEnum = panel.FrontArm.ClearanceList(panel.FrontArm.CSelectedID - 1).ConductorClearance.ClearanceType
                CBP_C1 = CmbFCAC2
                CBP_C2 = CmbFCAC3
                nodes = If(type = Pat_Enums.ClearanceTypeEnum.Ystring,
                    Global.MemberTopology.AppGlobals.ViewModel.CmbFCAYInsulatorNodes,
                    Global.MemberTopology.AppGlobals.ViewModel.CmbFCAVInsulatorNodes)
                panelPos = Pat_Enums.PanelPositionEnum.FCA
                tab = ClearanceAttachments.front
                C1Lbl = GetTextBlockLabel(LblFCAC2)
                C2Lbl = GetTextBlockLabel(LblFCAC3)
                C3Lbl = String.Format(ClearanceAttachments.insulator, GetTextBlockLabel(LblFCAC3), GetTextBlockLabel(LblFCAC2))
                C3Block = String.Format(ClearanceAttachments.Body1, tab)
                msg = String.Format(ClearanceAttachments.insulatorC2, tab)
        End Select
        ' Visibility is an enum used as a Boolean here. Visible is 0 and converts to False, while
        ' Hidden and Collapsed convert to True. So the notification is shown and the pick is
        ' refused whenever a target combo box is not Visible.
        If CBP_C1 IsNot Nothing AndAlso nodes IsNot Nothing Then
            If CBP_C1.Visibility Then
                ShowNotification(String.Format(ClearanceAttachments.c1Block, tab), TimeSpan.FromSeconds(2.5), False)
                Return
            End If
            ' The second combo box, when there is one, has to be Visible as well before the pick
            ' can start.
            If CBP_C2 IsNot Nothing AndAlso CBP_C2.Visibility Then
                ShowNotification(String.Format(ClearanceAttachments.c1Block, tab), TimeSpan.FromSeconds(2.5), False)
                Return
            End If
            ' tab takes the place of the slope argument, and the computed labels, C3Block and msg
            ' fill the label and message positions that the other two handlers fill.
            StartBodyNodePick(nodes, CBP_C1, CBP_C2, panelPos, tab, C1Lbl, C2Lbl, C3Lbl, C3Block, msg)
        End If
    End Sub

#End Region

End Class
End Namespace
