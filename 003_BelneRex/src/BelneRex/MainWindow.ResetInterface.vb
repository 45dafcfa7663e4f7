' Resets and rebuilds the main window's input state and supports the panel, clearance and Syleza
' workflows, with most state held in AppGlobals.ViewModel, the BlockHandlers flag and My.Settings.
' ResetInterface clears the Mirilio inputs, fly-outs, counters and view-model lists, then applies
' defaults and optionally redraws. BuildPanelLines generates body-panel geometries, keeps at most
' ten that pass proportion and leg-diagonal angle checks, and turns each into 3D line geometry.
' Other helpers clear leg and cell inputs, refill or rebuild the name and code lists, append
' clearance violations to a report, and check the Syleza job and folder settings, prompting the
' user when needed.
Imports System.Collections.ObjectModel
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports API_Interface
Imports Fluent
Imports HelixToolkit.Wpf.SharpDX
Imports AlreTor
Imports AlreTor.Pat_Enums
Imports PatGen
Imports Ookii.Dialogs.Wpf
Imports MemberTopology
Imports BelneRex.MainViewModel

Namespace BelneRex
Partial Public Class MainWindow
    Inherits RibbonWindow

    '========================================
    Private Sub ResetInterface(Optional showInputs As Boolean = True,
                               Optional redraw As Boolean = True)
        ' Mirilio inputs are reset before the fly-outs and lists so the cleared state is what the
        ' drawing shows.
        ResetMirilioInputs()
        FluentBackstage.IsOpen = False
        ' showInputs decides both whether the main input fly-out opens and whether the slopes tab
        ' is selected, so a silent reset leaves both closed.
        MainFlyOutInput.IsOpen = showInputs
        TabSlopes.IsSelected = showInputs
        FlyOutAdditionalInputs.IsOpen = False
        FlyOutTowCombInputs.IsOpen = False
        AppGlobals.ViewModel.IsSaveChanges = False
        ' The listed ribbon commands are re-enabled here, while the tower-combination button is
        ' disabled at the end of the list clearing below.
        RibBtnSlopes.IsEnabled = True
        RibBtnPanels.IsEnabled = True
        RibBtnValidate.IsEnabled = True
        RibBtnRun.IsEnabled = True
        RibBtnConsole.IsEnabled = True
        RibBtnUpload.IsEnabled = True
        RibBtnRefreshTekla.IsEnabled = True
        RibBtnRefreshSyleza.IsEnabled = True
        RibBtnTranLong.IsEnabled = True
        ' Selection indices go back to zero together with the lists they index, so no selection
        ' points into a cleared list.
        SlopeSelected = 0
        PanelSelected = 0
        ' Each count box is zeroed next to the list it governs: slopes, extension slopes and
        ' names, extension panels, leg combinations and tower combinations.
        TxtSlopes.Value = 0
        AppGlobals.ViewModel.SlopesList.Clear()
        ' PanelStackContainer holds the expanders that ClearCellBorders walks, so after this it
        ' has nothing to visit until panels are rebuilt.
        PanelStackContainer.Children.Clear()
        TxtExtnSlopes.Value = 0
        AppGlobals.ViewModel.ExtnSlopesList.Clear()
        AppGlobals.ViewModel.ExtnSlopeNamesList.Clear()
        TxtExtnPanels.Value = 0
        AppGlobals.ViewModel.ExtnPanelsList.Clear()
        TxtLegComb.Value = 0
        AppGlobals.ViewModel.LegCombsList.Clear()
        ' The leg-combination ID counter restarts at zero along with the emptied LegCombsList.
        UniqueLegCombID = 0
        TxtTowComb.Value = 0
        ' The stored tower-combination count is reset separately from TowCombsList, so both read
        ' zero after the reset.
        AppGlobals.ViewModel.nTowCombs = 0
        AppGlobals.ViewModel.TowCombsList.Clear()
        RibBtnTowerComb.Items.Clear()
        ' Detaching the grid's source stops it from showing panels of a tower combination that no
        ' longer exists.
        GridTowerCombPanels.ItemsSource = Nothing
        RibBtnTowerComb.IsEnabled = False

        ' Defaults are applied after every list is cleared, with handlers blocked so the unit radios
        ' following the default UnitSystem convert nothing.
        BlockHandlers = True
        AppGlobals.ViewModel.SetDefaultValues()
        BlockHandlers = False

        ' With redraw False the drawing is left in its cleared state and the caller chooses when
        ' to refresh it.
        If redraw Then RefreshDrawing(True, True)
    End Sub

    ''' <summary>
    ''' Scans FullBodyPanelNamesList and builds a geometry per qualifying pattern against
    ''' BasicPanel. It keeps a panel only if its height per division lies between 1 and 1.6 and both
    ''' leg diagonals meet the leg between 30 and 40 degrees. It stops after ten accepted panels,
    ''' then converts each into an AI_Panel_Data holding its name, the panel object and a line
    ''' geometry.
    ''' </summary>
    Private Function BuildPanelLines(ByVal BasicPanel As PanelGrid) As ObservableCollection(Of AI_Panel_Data)

        Dim ReturnCollection As New ObservableCollection(Of AI_Panel_Data)
        Dim FullPanelList As New List(Of PanelGrid)

        For Each item As PanelsInfo In AppGlobals.ViewModel.FullBodyPanelNamesList
            ' Only patterns of these three panel types are considered; every other entry is
            ' skipped without building geometry.
            If item.PanelType = EnumPanelType.Victroia.ToString() Or _
               item.PanelType = EnumPanelType.BeamPanel.ToString() Or _
               item.PanelType = EnumPanelType.InclinedPeak.ToString() Then
                ' Each pattern is built inside its own Try, so a pattern that fails to build is
                ' logged and the scan moves on to the next entry.
                Try
                    Dim ParentSectionPanel As New PanelGrid(String.Empty)
                    With ParentSectionPanel
                        ' The geometry is generated from the pattern and the default library path,
                        ' with BasicPanel passed in as the reference panel.
                        .CreateGeometry(item.PanelPattern, My.Settings.DefLibPath, BasicPanel, Nothing)
                        ParentSectionPanel.PanelPattern = item.PanelPattern

                        Dim SumHeights As New Integer
                        ' The division count is the node count between the first two basic nodes
                        ' minus one. Example: six nodes give 5 divisions, and a PanelHeight of 6.5
                        ' gives 1.3, which is kept.
                        SumHeights = .UpdateNodesArray(.BasicNodes(0), _
                                                       .BasicNodes(1), -1, False, False).Length - 1
                        Dim CalcHeight = .PanelHeight / SumHeights
                        ' Continue For here continues the outer name loop from inside the With and
                        ' Try blocks, so the rejected panel is never added.
                        If CalcHeight < 1 Or CalcHeight > 1.6 Then Continue For
                        ' InStr returns a position, so any match counts as True: beam panels and
                        ' inclined peaks use basic node 1 as the leg node, and other types use
                        ' node 0. The test reads the generated panel's PanelType, not the list
                        ' entry's.
                        Dim Index = If(InStr(.PanelType, _
                                                      EnumPanelType.BeamPanel.ToString) _
                                                            Or InStr(.PanelType, EnumPanelType.InclinedPeak.ToString), 1, 0)

                        Dim LegMainPanel As Pat_Member = Nothing
                        Dim LegDiaInPanel As Pat_Member = Nothing
                        Dim LegDiaOutPanel As Pat_Member = Nothing
                        ' Finds the first leg-main member, inner leg diagonal and outer leg
                        ' diagonal attached to the chosen node, using reference identity on the
                        ' nodes, and stops early once all three are found.
                        For Each m As Pat_Member In .Members
                            If (LegMainPanel IsNot Nothing And _
                                LegDiaInPanel IsNot Nothing And _
                                LegDiaOutPanel IsNot Nothing) Then Exit For
                            If LegMainPanel Is Nothing AndAlso _
                                InStr(m.MClass, EnumMemberClass.LegMain.ToString) AndAlso _
                                (m.StartNode Is .BasicNodes(Index) Or _
                                 m.EndNode Is .BasicNodes(Index)) Then LegMainPanel = m

                            If LegDiaInPanel Is Nothing AndAlso _
                                InStr(m.MClass, EnumMemberClass.LegDiaL.ToString) AndAlso _
                                (m.StartNode Is .BasicNodes(Index) Or _
                                    m.EndNode Is .BasicNodes(Index)) AndAlso _
                                        m.MemDirection = EnumDiaDirection.Inner.ToString Then LegDiaInPanel = m

                            If LegDiaOutPanel Is Nothing AndAlso _
                                InStr(m.MClass, EnumMemberClass.LegDiaL.ToString) AndAlso _
                                (m.StartNode Is .BasicNodes(Index) Or _
                                    m.EndNode Is .BasicNodes(Index)) AndAlso _
                                        m.MemDirection = EnumDiaDirection.Outer.ToString Then LegDiaOutPanel = m
                        Next
                        ' The inner and outer angles use the same leg member, node and
                        ' ElevAngle3D, and differ only in the diagonal and the final flag (True
                        ' for inner, False for outer). Results are converted to degrees.
                        Dim DiaInAngle = Pat_Math.ToDeg(Pat_Math.CalculateLegDiaAngle(LegMainPanel, _
                                                                    LegDiaInPanel, _
                                                                    .BasicNodes(Index), _
                                                                    AppGlobals.ViewModel.ElevAngle3D, True))
                        Dim DiaOutAngle = Pat_Math.ToDeg(Pat_Math.CalculateLegDiaAngle(LegMainPanel, _
                                                                     LegDiaOutPanel, _
                                                                     .BasicNodes(Index), _
                                                                     AppGlobals.ViewModel.ElevAngle3D, False))
                        ' Both angles must fall within 30 to 40 degrees inclusive. Example: 35 and
                        ' 38 pass, while 29.5 or 40.2 on either side rejects the panel.
                        If DiaInAngle < 30 Or DiaInAngle > 40 Then Continue For
                        If DiaOutAngle < 30 Or DiaOutAngle > 40 Then Continue For

                        FullPanelList.Add(ParentSectionPanel)
                        ' Exit For ends the scan of names as soon as ten panels have been
                        ' accepted, so later qualifying patterns are never built.
                        If FullPanelList.Count = 10 Then Exit For
                    End With
                Catch ex As Exception
                    ' The log entry combines the failing pattern name and the exception message
                    ' through a resource format string.
                    AppGlobals.LoggerFor(UserLoginModel).Error(ex, String.Format(My.Resources.STR_AI_Panel_Error, _
                                                              item.PanelPattern, _
                                                              ex.Message))
                End Try
            End If
        Next

        ' Second pass: each accepted panel becomes one line segment per member, from start node to
        ' end node, with coordinates narrowed to Single for SharpDX.
        For Each m As PanelGrid In FullPanelList
            Dim Builder = New LineBuilder()
            Dim ChildNode = New AI_Panel_Data
            ChildNode.PanelName = m.PanelPattern
            ChildNode.PanelObj = m
            For Each M1 In m.AllMembers
                Builder.AddLine(New SharpDX.Vector3(Convert.ToSingle(M1.StartNode.x), _
                                                    Convert.ToSingle(M1.StartNode.y), _
                                                    Convert.ToSingle(M1.StartNode.z)), _
                                New SharpDX.Vector3(Convert.ToSingle(M1.EndNode.x), _
                                                    Convert.ToSingle(M1.EndNode.y), _
                                                    Convert.ToSingle(M1.EndNode.z)))
            Next
            ' The finished line geometry is stored on the child node, which also keeps the
            ' PanelGrid itself for later use.
            ChildNode.AI_PanelLines = Builder.ToLineGeometry3D(False)

            ReturnCollection.Add(ChildNode)
        Next

        Return ReturnCollection
    End Function


    ''' <summary>
    ''' Builds the question by interleaving five resource text fragments with the panel type
    ''' (twice), the revision and boxVersion, and returns the user's Yes or No. It is Shared because
    ''' it reads no window state.
    ''' </summary>
    Private Shared Function ShowYesNoPrompt(ByVal PanelType As String, _
                                                 ByVal Revision As Integer, _
                                                 ByVal boxVersion As Integer) As MsgBoxResult
        Return MsgBox(My.Resources.STR_VersionUpdate_MsgBox1 & PanelType & _
                      My.Resources.STR_VersionUpdate_MsgBox2 & Revision & _
                      My.Resources.STR_VersionUpdate_MsgBox3 & boxVersion & _
                      My.Resources.STR_VersionUpdate_MsgBox4 & PanelType & _
                      My.Resources.STR_VersionUpdate_MsgBox5, _
                      MsgBoxStyle.Question + MsgBoxStyle.YesNo,
                      My.Resources.STR_VersionUpdate_MsgBox_Caption)
    End Function

    '=============================================
    Private Sub ClearLegInputs()
        ' Handlers are blocked for the whole clear, so resetting checkboxes, combos and text boxes
        ' does not fire the input change logic.
        BlockHandlers = True
        'LCA=============================
        ChkLCA.IsChecked = False
        ' Each arm block (L, R, B, F) clears the same fields: enable flag, name selection,
        ' inverted/mirrored/wind-load flags, dimension texts and the BWTW checkbox. A
        ' SelectedIndex of -1 leaves the combo with no selection.
        LCAName.SelectedIndex = -1
        LCAInverted.IsChecked = False
        LCAMirrored.IsChecked = False
        LCAWindLoad.IsChecked = False
        LCAProjection.Text = String.Empty
        LCAEndWidth.Text = String.Empty
        LCALength.Text = String.Empty
        LCAOLength.Text = String.Empty
        LCAHeight.Text = String.Empty
        LCAOHeight.Text = String.Empty
        LCAWidth.Text = String.Empty
        LCAOWidth.Text = String.Empty
        ChkLBWTW.IsChecked = False
        'LCAIP
        ChkLCAIP.IsChecked = False
        ' The IP sub-block of each arm clears its own flag, name, both P1/P2 selections, height
        ' and width.
        LCAIPName.SelectedIndex = -1
        CmbLCAIPP1.SelectedIndex = -1
        CmbLCAIPP2.SelectedIndex = -1
        TxtLCAIPHeight.Text = String.Empty
        TxtLCAIPWidth.Text = String.Empty


        'RCA=================================
        ChkRCA.IsChecked = False
        RCAName.SelectedIndex = -1
        RCAInverted.IsChecked = False
        RCAMirrored.IsChecked = False
        RCAWindLoad.IsChecked = False
        RCAProjection.Text = String.Empty
        RCAEndWidth.Text = String.Empty
        RCALength.Text = String.Empty
        RCAOLength.Text = String.Empty
        RCAHeight.Text = String.Empty
        RCAOHeight.Text = String.Empty
        RCAWidth.Text = String.Empty
        RCAOWidth.Text = String.Empty
        ChkRBWTW.IsChecked = False

        'RCAIP=================================================
        ChkRCAIP.IsChecked = False
        RCAIPName.SelectedIndex = -1
        CmbRCAIPP1.SelectedIndex = -1
        CmbRCAIPP2.SelectedIndex = -1
        TxtRCAIPHeight.Text = String.Empty
        TxtRCAIPWidth.Text = String.Empty

        'BCA===========================================
        ChkBCA.IsChecked = False
        BCAName.SelectedIndex = -1
        BCAInverted.IsChecked = False
        BCAMirrored.IsChecked = False
        BCAWindLoad.IsChecked = False
        BCAProjection.Text = String.Empty
        BCAEndWidth.Text = String.Empty
        BCALength.Text = String.Empty
        BCAOLength.Text = String.Empty
        BCAHeight.Text = String.Empty
        BCAOHeight.Text = String.Empty
        BCAWidth.Text = String.Empty
        BCAOWidth.Text = String.Empty
        ChkBBWTW.IsChecked = False

        'BCAIP=================================================
        ChkBCAIP.IsChecked = False
        BCAIPName.SelectedIndex = -1
        CmbBCAIPP1.SelectedIndex = -1
        CmbBCAIPP2.SelectedIndex = -1
        TxtBCAIPHeight.Text = String.Empty
        TxtBCAIPWidth.Text = String.Empty

        'FCA=========================================
        ChkFCA.IsChecked = False
        FCAName.SelectedIndex = -1
        FCAInverted.IsChecked = False
        FCAMirrored.IsChecked = False
        FCAWindLoad.IsChecked = False
        FCAProjection.Text = String.Empty
        FCAEndWidth.Text = String.Empty
        FCALength.Text = String.Empty
        FCAOLength.Text = String.Empty
        FCAHeight.Text = String.Empty
        FCAOHeight.Text = String.Empty
        FCAWidth.Text = String.Empty
        FCAOWidth.Text = String.Empty
        ChkFBWTW.IsChecked = False

        'FCAIP=================================================
        ChkFCAIP.IsChecked = False
        FCAIPName.SelectedIndex = -1
        CmbFCAIPP1.SelectedIndex = -1
        CmbFCAIPP2.SelectedIndex = -1
        TxtFCAIPHeight.Text = String.Empty
        TxtFCAIPWidth.Text = String.Empty

        ' Handlers are released only after all four arms and their IP blocks are cleared, so no
        ' handler runs against a partly cleared arm.
        BlockHandlers = False
    End Sub

    ''' <summary>
    ''' Walks the expanders in PanelStackContainer whose content is a DataGrid and removes any
    ''' border brush from the second column's cell in each row.
    ''' </summary>
    Private Sub ClearCellBorders()
        For Each itm As UIElement In PanelStackContainer.Children
            Dim Exp As Expander = TryCast(itm, Expander)
            Dim DG As DataGrid = TryCast(Exp?.Content, DataGrid)
            If DG IsNot Nothing Then
                For ic As Integer = 0 To DG.Items.Count - 1
                    ' ContainerFromIndex returns Nothing for rows whose container has not been
                    ' generated (for example virtualized rows), and those rows are skipped.
                    Dim dgRow As DataGridRow = TryCast(DG.ItemContainerGenerator.ContainerFromIndex(ic), DataGridRow)
                    If dgRow IsNot Nothing Then
                        ' The cell is reached as the parent of the column's content element; if
                        ' either step yields Nothing the row is left alone.
                        Dim dg_Cell As DataGridCell = TryCast(DG.Columns(1).GetCellContent(dgRow)?.Parent, DataGridCell)
                        If dg_Cell IsNot Nothing Then dg_Cell.BorderBrush = Nothing
                    End If
                Next
            End If
        Next
    End Sub

    '=====================
    Private Sub ReplaceItems(Of T)(ByVal boxObservable As ObservableCollection(Of T), _
                                   ByVal boxSource As IEnumerable(Of T))
        ' A Nothing target is ignored. An ObservableCollectionFast target gets the whole source
        ' through a single Reset call, with a Nothing source turned into an empty sequence so the
        ' target ends empty.
        If boxObservable Is Nothing Then Exit Sub
        Dim Fast = TryCast(boxObservable, ObservableCollectionFast(Of T))
        If Fast IsNot Nothing Then
            Dim Items = If(boxSource, Enumerable.Empty(Of T)())
            Fast.Reset(Items)
            Exit Sub
        End If

        ' For a plain ObservableCollection the items are cleared and then added one by one; a
        ' Nothing source leaves the collection empty.
        boxObservable.Clear()
        If boxSource Is Nothing Then Exit Sub

        For Each Item In boxSource
            boxObservable.Add(Item)
        Next
    End Sub

    Private Sub CopyStrings(ByVal boxObservable As ObservableCollection(Of String), _
                            ByVal boxSource As List(Of String))
        ' String-list wrapper that sends the List(Of String) through the same replace logic.
        ReplaceItems(Of String)(boxObservable, boxSource)
    End Sub

    Private Sub ClearPanelNameLists()
        ' Empties the full name lists first, then the displayed name lists.
        AppGlobals.ViewModel.FullBodyPanelNamesList.Clear()
        AppGlobals.ViewModel.FullExtensionsNamesList.Clear()
        AppGlobals.ViewModel.FullBeamPanelsNamesList.Clear()
        AppGlobals.ViewModel.FullCrossarmsNamesList.Clear()
        AppGlobals.ViewModel.FullInclinedPeakNamesList.Clear()
        AppGlobals.ViewModel.FullNonDiaPanelNames.Clear()

        AppGlobals.ViewModel.BodyPanelNamesList.Clear()
        ' ExtensionsNamesList is the only list checked for Nothing; when missing it is recreated
        ' as an ObservableCollectionFast instead of being cleared.
        If AppGlobals.ViewModel.ExtensionsNamesList Is Nothing Then
            AppGlobals.ViewModel.ExtensionsNamesList = New ObservableCollectionFast(Of String)
        Else
            AppGlobals.ViewModel.ExtensionsNamesList.Clear()
        End If
        AppGlobals.ViewModel.BeamPanelsNamesList.Clear()
        AppGlobals.ViewModel.CrossarmsNamesList.Clear()
        AppGlobals.ViewModel.InclinedPeakNamesList.Clear()
        AppGlobals.ViewModel.NonDiaPanelNames.Clear()
    End Sub

    ''' <summary>
    ''' Builds two code lists from ExtnPanelsList and LegCombsList and assigns new collections to
    ''' the view model instead of editing the existing ones.
    ''' </summary>
    Private Shared Sub RebuildCodeLists()
        Dim ExtnPanelsList As New ObservableCollection(Of String)
        For Each itm In AppGlobals.ViewModel.ExtnPanelsList
            ' Non-leg-extension panels contribute their code only when they have a type and a
            ' non-empty code. InStr returning 0 means the type does not contain the LegExtension
            ' name.
            If itm.PanelType IsNot Nothing AndAlso
                InStr(itm.PanelType, EnumPanelType.LegExtension.ToString) = 0 AndAlso
                    itm.ExtnPanelCode <> String.Empty Then

                ExtnPanelsList.Add(itm.ExtnPanelCode)
            End If
        Next

        Dim LegExtensionsCodes As New ObservableCollection(Of String)
        For Each itm In AppGlobals.ViewModel.ExtnPanelsList
            ' A panel whose type contains the LegExtension name goes into the leg list even if its
            ' code is empty.
            If itm.PanelType IsNot Nothing AndAlso
                InStr(itm.PanelType, EnumPanelType.LegExtension.ToString) Then

                LegExtensionsCodes.Add(itm.ExtnPanelCode)
            End If
        Next

        AppGlobals.ViewModel.LegExtensionsCodesList = LegExtensionsCodes

        ' Leg combination codes are appended after the extension panel codes, so AllExtnCodesList
        ' holds the panel codes first and the leg codes after them.
        For Each itm In AppGlobals.ViewModel.LegCombsList
            ExtnPanelsList.Add(itm.LegCode)
        Next

        AppGlobals.ViewModel.AllExtnCodesList = ExtnPanelsList
    End Sub

    '===========================================================
    Private Sub AppendClearanceReport(ByVal boxReport As StringBuilder,
                                      ByVal boxPanel As Pat_Panel,
                                      ByVal boxArm As Pat_Arm,
                                      ByVal boxClearanceIndex As Integer,
                                      ByVal boxPositionFilter As PanelPositionEnum,
                                      ByVal boxPanelPosition As String,
                                      ByVal boxQSafe As Decimal,
                                      ByVal boxUseMuffing As Boolean,
                                      ByRef inoutHasWarning As String)
        ' Appends one line for the worst clearance violation of a single arm clearance entry and
        ' returns silently when any input or intermediate result is missing.
        If boxReport Is Nothing OrElse boxPanel Is Nothing OrElse boxArm Is Nothing OrElse
           boxArm.ConductorCircuit Is Nothing Then Return
        ' A ground clearance of zero or less is treated as no requirement, so nothing is
        ' evaluated.
        If decimal.Compare(boxArm.ConductorCircuit.GroundClear, decimal.Zero) <= 0 Then Return
        If boxArm.ClearanceList Is Nothing OrElse
           Not (boxClearanceIndex >= 0 AndAlso boxClearanceIndex < boxArm.ClearanceList.Count) Then Return

        Dim boxClearanceData As Pat_Arm.ClearanceData = boxArm.ClearanceList(boxClearanceIndex)
        If boxClearanceData Is Nothing OrElse boxClearanceData.ConductorClearance Is Nothing Then Return

        Dim boxClearanceMode As ConductorGeometryMode?
        ' Tower type picks the method, compared without regard to case. Standard resolves
        ' conductor geometry in tension or suspension mode according to HasTension. Narrow uses
        ' the node-based check. Any other type produces no report.
        If String.Equals(AppGlobals.ViewModel.ClearanceTowerType, EnumTowerType.Standard.ToString, StringComparison.OrdinalIgnoreCase) Then
            boxClearanceMode = If(boxClearanceData.ConductorClearance.HasTension, ConductorGeometryMode.Tension, ConductorGeometryMode.Suspension)
        ElseIf String.Equals(AppGlobals.ViewModel.ClearanceTowerType, EnumTowerType.Narrow.ToString, StringComparison.OrdinalIgnoreCase) Then
            boxClearanceMode = Nothing
        Else
            Exit Sub
        End If

        ' The analysis mode text is filled only on the node path, so the conductor path passes an
        ' empty mode into the format string.
        Dim boxAnalysisMode As String = String.Empty
        Dim boxCalculatedHeight As ClearanceResult
        Dim boxClearanceName As String

        If boxClearanceMode.HasValue Then
            ' The geometry must resolve fully before conductors are evaluated, and both paths
            ' share the same ground clearance, safety, muffing height, sag and sag-error inputs.
            Dim boxGeometry = ConductorGeometryCalculator.Resolve(boxArm, boxClearanceIndex, boxPanel, boxClearanceMode.Value, boxPositionFilter)
            If boxGeometry Is Nothing OrElse Not boxGeometry.IsResolved Then Exit Sub
            boxCalculatedHeight = ClearanceCalculator.EvaluateConductors(
                                boxGeometry,
                                boxArm.ConductorCircuit.GroundClear,
                                boxQSafe,
                                AppGlobals.ViewModel.MuffingHeight,
                                boxArm.ConductorCircuit.MaxCondSag,
                                boxArm.ConductorCircuit.SagError)
        Else
            ' The node path evaluates the single clearance node found for this panel, clearance
            ' entry and position filter.
            Dim boxExtremeNode As Pat_Node = ClearanceCalculator.FindClearanceNode(boxPanel, boxClearanceData, boxPositionFilter)
            If boxExtremeNode Is Nothing Then Exit Sub
            boxAnalysisMode = My.Resources.STR_Ribbon_CaliConduct
            boxCalculatedHeight = ClearanceCalculator.EvaluateNode(
                                boxExtremeNode,
                                boxArm.ConductorCircuit.GroundClear,
                                boxQSafe,
                                AppGlobals.ViewModel.MuffingHeight,
                                boxArm.ConductorCircuit.MaxCondSag,
                                boxArm.ConductorCircuit.SagError)
        End If

        ' Only an evaluated result that has a violation and a worst candidate with a sample gets
        ' reported; passing clearances add nothing to the report.
        If boxCalculatedHeight Is Nothing OrElse Not boxCalculatedHeight.IsEvaluated OrElse
           Not boxCalculatedHeight.HasViolation OrElse boxCalculatedHeight.WorstCandidate Is Nothing OrElse
           boxCalculatedHeight.WorstCandidate.Sample Is Nothing Then Return

        ' The warning note is only ever set here and never cleared, so once a muffing violation is
        ' found it stays set for the caller.
        If boxUseMuffing Then inoutHasWarning = My.Resources.STR_ScreenNotes_Note1

        Dim boxWorstCandidate = boxCalculatedHeight.WorstCandidate
        Dim boxWorstSample = boxWorstCandidate.Sample
        boxClearanceName = boxClearanceData.ConductorClearance.ClearanceName
        boxReport.AppendLine()

        ' Tower-clearance samples get the shorter message. Other samples also report their source,
        ' role text, bundle and swing indices shown from 1, and the swing angle.
        If boxWorstSample.Source = ConductorGeometrySource.TowerClearance1P Then
            boxReport.AppendLine(String.Format(My.Resources.STR_AI_Log_Msg13,
                                             boxPanelPosition,
                                             boxClearanceName,
                                             boxWorstCandidate.CalculatedHeight,
                                             boxWorstCandidate.RequiredHeight,
                                             boxWorstCandidate.Deficit,
                                             boxAnalysisMode))
        Else
            Dim boxRoleText = If(boxWorstSample.Role = ConductorPointRole.LocalJumper,
                             My.Resources.STR_Validator_MakeChoice_3,
                             My.Resources.STR_ConsoleLogs_BetweenSeparator3)
            boxReport.AppendLine(String.Format(My.Resources.STR_AI_Log_Msg14,
                                             boxPanelPosition,
                                             boxClearanceName,
                                             boxWorstCandidate.CalculatedHeight,
                                             boxWorstCandidate.RequiredHeight,
                                             boxWorstCandidate.Deficit,
                                             boxWorstSample.Source,
                                             boxRoleText,
                                             boxWorstSample.BundleIndex + 1,
                                             boxWorstSample.SwingIndex + 1,
                                             boxWorstSample.SwingAngle))
        End If
    End Sub
    '===========================================
    Private Sub EnsureSylezaJobOpen(ByVal boxContext As String)
        ' Throws when no Syleza model is held or the job open status is not positive. The message
        ' carries the last open error, or a fallback resource text when that error is blank, plus
        ' the caller's context.
        If SylezaModel Is Nothing OrElse StartSylezaAPI.GetSylezaJobOpenStatus <= 0 Then
            Dim boxSylezaError As String = StartSylezaAPI.GetSylezaLastOpenError
            If String.IsNullOrWhiteSpace(boxSylezaError) Then boxSylezaError = My.Resources.STR_SylezaLiveSync_TowerActivation_MsgBox2_Param

            Throw New InvalidOperationException(String.Format(My.Resources.STR_SylezaLiveSync_StaleTower_MsgBox_Param, boxSylezaError, boxContext))
        End If
    End Sub

    ''' <summary>
    ''' Normalizes the saved Syleza run path and writes it back if it changed, then checks it. With
    ''' boxNoAbort True, any invalid path returns False without dialogs. Otherwise the user is asked
    ''' for a run folder and, when needed, a job folder, and both choices are saved to settings.
    ''' </summary>
    Private Function ValidateSylezaPaths(ByVal boxNoAbort As Boolean,
                                        ByRef boxJobPath As String) As Boolean
        Dim boxResolvedSylezaRunPath As String = AssemblyResolver.NormalizeSylezaRunPath(My.Settings.SylezaRunPath)
        'verify running path is correct
        If boxResolvedSylezaRunPath <> My.Settings.SylezaRunPath Then My.Settings.SylezaRunPath = boxResolvedSylezaRunPath
        If Not AssemblyResolver.IsSylezaRunFolder(boxResolvedSylezaRunPath) Then
            If boxNoAbort Then Return False
            MessageBox.Show(My.Resources.STR_AI_Syleza_RunPathInvalid,
                        My.Resources.STR_AutoConnectSyleza,
                        MessageBoxButton.OK,
                        MessageBoxImage.Information)

            Dim boxSylezaPathDialog As New VistaFolderBrowserDialog() With {
                .Description = My.Resources.STR_AI_SylezaAPI_Path,
                .UseDescriptionForTitle = True,
                .ShowNewFolderButton = False}

            If Not boxSylezaPathDialog.ShowDialog Then Return False
            ' The chosen run folder is accepted only when its path contains a specific resource
            ' substring; otherwise an error box is shown and False is returned.
            If Not boxSylezaPathDialog.SelectedPath.Contains(My.Resources.STR_Console_DISTOptions1) Then
                MsgBox(My.Resources.STR_Ribbon_SylezaGeom & vbCr & vbCr &
                       My.Resources.STR_Ribbon_ConductorCli, MsgBoxStyle.Critical, My.Resources.STR_AutoConnectSyleza)
                Return False
            Else
                My.Settings.SylezaRunPath = AssemblyResolver.NormalizeSylezaRunPath(boxSylezaPathDialog.SelectedPath)
                boxResolvedSylezaRunPath = My.Settings.SylezaRunPath
            End If
        End If

        'Second assembly probe hook
        AssemblyResolver.Hook(boxResolvedSylezaRunPath)

        'Syleza job path verification
        boxJobPath = If(AppGlobals.ViewModel.AutoConnectSyleza, My.Settings.SylezaJobPath, String.Empty)
        ' When AutoConnectSyleza is off, the job path starts empty, so this branch always runs. It
        ' then returns False in no-abort mode or asks the user for a folder.
        If boxJobPath = String.Empty OrElse Not IO.Directory.Exists(boxJobPath) Then
            If boxNoAbort Then Return False
            ' The dialog opens at the saved job path only if that folder still exists.
            Dim boxSylezaPath = New VistaFolderBrowserDialog() With {
                .Description = My.Resources.STR_AI_SylezaAPI_File,
                .UseDescriptionForTitle = True,
                .ShowNewFolderButton = False,
                .SelectedPath = If(IO.Directory.Exists(My.Settings.SylezaJobPath), My.Settings.SylezaJobPath, String.Empty)}
            ' Cancelling the dialog returns False and leaves the saved job path unchanged. A
            ' chosen folder is saved before True is returned.
            If Not boxSylezaPath.ShowDialog Then Return False
            boxJobPath = boxSylezaPath.SelectedPath
            My.Settings.SylezaJobPath = boxJobPath
        End If
        '=====================================================================

        Return True
    End Function


End Class
End Namespace
