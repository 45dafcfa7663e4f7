Imports Resources2
Imports RuleCatalog
Imports AlreTor
Imports System.Collections.ObjectModel
Imports System.Windows.Input
Imports MemberTopology
Imports HelixToolkit.Wpf.SharpDX

Namespace BelneRex
''' <summary>
''' Members of MainWindow that its callers use.
''' </summary>
Partial Public Class MainWindow

    ''' <summary>
    ''' The binding object of MainWindow.xaml's clearance rows ({x:Static Helper:MainWindow.BO}):
    ''' the central view model, which holds the insulator node lists they show.
    ''' </summary>
    Public Shared ReadOnly Property BO As MainViewModel
        Get
            Return AppGlobals.ViewModel
        End Get
    End Property

    ''' <summary>The sheet cursor LoadCircuitsAndClearances moves over the clearance sheet.</summary>
    Partial Friend NotInheritable Class ExcelDataLoader
        Public FirstRow As Integer
        Public FirstColumn As Integer
        Public IsExported As Boolean
    End Class

    ''' <summary>
    ''' Owner of the TowerPanelFilter predicates: they read the panel heights of its window.
    ''' </summary>
    Friend NotInheritable Class NodeZRangeFilter
        Public OwnerWindow As MainWindow
    End Class

    ''' <summary>
    ''' Asks to save unsaved changes before a command that drops the current input. Yes saves and
    ''' waits for the save to finish, No goes on without saving, Cancel stops (False).
    ''' </summary>
    Private Async Function HandleUnsavedChanges() As Task(Of Boolean)
        If AppGlobals.ViewModel Is Nothing OrElse AppGlobals.ViewModel.IsSaveChanges Then Return True
        Select Case MsgBox(M.SaveMSG, MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question, AppGlobals.Title)
            Case MsgBoxResult.Cancel
                Return False
            Case MsgBoxResult.Yes
                ApplicationCommands.Save.Execute(Nothing, Me)
                While SaveProgress.IsBusy
                    Await Task.Delay(100)
                End While
                Return AppGlobals.ViewModel.IsSaveChanges
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Browse: picks an input file, starting in the last folder used, and opens it through the
    ''' Open command (a path as parameter skips the Open dialog).
    ''' </summary>
    Private Sub BrowseForInputFile()
        Dim Dialog As New Microsoft.Win32.OpenFileDialog() With {
            .Title = M.DataSourceSelect,
            .InitialDirectory = If(IO.Directory.Exists(My.Settings.OpenInputPath), My.Settings.OpenInputPath, M.None),
            .Filter = M.InputDBPath_Filter,
            .Multiselect = False,
            .RestoreDirectory = True
        }
        If Dialog.ShowDialog(Me) = True Then ApplicationCommands.Open.Execute(Dialog.FileName, Me)
    End Sub

    ''' <summary>
    ''' Update: runs the updater through its command (CmdFileUpdate_Executed), which saves first
    ''' when the update is allowed.
    ''' </summary>
    Private Sub UpdatesManager(interactive As Boolean)
        RibbonCommands.CmdFileUpdate.Execute(interactive, Me)
    End Sub

    ''' <summary>
    ''' Text of a readable message key (menu headers, prompts): the string resource of that name,
    ''' else the key itself.
    ''' </summary>
    ''' <summary>The tower member a connection names (same panel and member number); Nothing when none.</summary>
    Private Shared Function FindTowerMember(connection As IFCMemConnect) As Pat_IFC_Member
        If connection Is Nothing OrElse AppGlobals.ViewModel Is Nothing OrElse AppGlobals.ViewModel.TowerIFCMembers Is Nothing Then Return Nothing
        Return AppGlobals.ViewModel.TowerIFCMembers.FirstOrDefault(Function(o) o.MemberNum = connection.MemberNum AndAlso o.PanelID = connection.PanelID)
    End Function

    Private Shared Function GetMsg(key As String) As String
        Dim text As String = My.Resources.ResourceManager.GetString(key, My.Resources.Culture)
        Return If(text, key)
    End Function

    ''' <summary>The value a readable placeholder key stands for: "NONE" is the empty selection an unset point holds (C_NONE); any other key is itself.</summary>
    Private Overloads Function GetValue(key As String) As String
        Return If(key = "NONE", C_NONE, key)
    End Function

    ''' <summary>
    ''' Draws the tower in the main 3D view from the view model. drawModel or withCombination redraws
    ''' the members of every rendered panel of the slopes and, with withCombination, of the selected
    ''' tower combination, in the colours of ModelColor: Default puts the slopes' panels in
    ''' PanelsGeometryModel3D and the combination's in SlopesGeometryModel3D, Banded every other panel
    ''' in AlternatePanelLines, BmTr the beam panels in PanelBeamLines and the others in
    ''' PanelTrussLines, PatGen every member in AlternatePanelLines in its class colour. Each panel's
    ''' box goes to PanelBounds for the highlight, and the slope angle labels are redrawn. The
    ''' clearance model is redrawn in every case (both False is the light redraw of the clearance
    ''' inputs). A panel's rendered cross-arm, inclined-peak and cross-arm-peak grids are drawn with
    ''' it, and a leg level of the combination by its four corner panels (LegPanelsList).
    ''' </summary>
    Friend Sub RefreshDrawing(drawModel As Boolean, Optional withCombination As Boolean = True)
        Dim vm = AppGlobals.ViewModel
        If vm Is Nothing OrElse PanelsGeometryModel3D Is Nothing Then Return
        If drawModel OrElse withCombination Then
            LoadTowerPanels() ' TowerPanels follows the slopes and the selected combination.
            Dim panels = vm.SlopesList.Where(Function(s) s?.PanelsList IsNot Nothing).SelectMany(Function(s) s.PanelsList).ToList()
            Dim bodyCount As Integer = panels.Count
            If withCombination AndAlso vm.TowCombSelected IsNot Nothing Then panels.AddRange(vm.TowCombSelected.TowCPanelsList.SelectMany(Function(l) If(l.LegPanelsList, New List(Of MainViewModel.PanelGrid) From {l.PanelObj})))
            ' Slopes, combination, alternate (coloured per vertex), beam and truss lines.
            Dim lines = Enumerable.Range(0, 5).Select(Function(i) New LineBuilder()).ToArray()
            Dim colors As New Color4Collection()
            PanelBounds.Clear()
            PanelLookup.Clear()
            For i As Integer = 0 To panels.Count - 1
                Dim panel = panels(i)
                If panel Is Nothing OrElse Not panel.Render OrElse panel.AllMembers Is Nothing Then Continue For
                UpdatePanelBounds(panel)
                Dim slot As Integer = If(i < bodyCount, 0, 1)
                Select Case vm.ModelColor
                    Case ModelColorBanded : slot = If(i Mod 2 = 0, 0, 2)
                    Case ModelColorBmTr : slot = If(InStr(panel.PanelType, EnumPanelType.BeamPanel.ToString) > 0, 3, 4)
                    Case ModelColorPatGen : slot = 2
                End Select
                For Each member In RenderedGrids(panel).Where(Function(g) g.AllMembers IsNot Nothing).SelectMany(Function(g) g.AllMembers)
                    If member?.StartNode Is Nothing OrElse member.EndNode Is Nothing Then Continue For
                    lines(slot).AddLine(New SharpDX.Vector3(CSng(member.StartNode.x), CSng(member.StartNode.y), CSng(member.StartNode.z)),
                                        New SharpDX.Vector3(CSng(member.EndNode.x), CSng(member.EndNode.y), CSng(member.EndNode.z)))
                    If slot = 2 Then colors.AddRange(Enumerable.Repeat(If(vm.ModelColor = ModelColorPatGen, MemberColor(member), BandColor), 2))
                Next
            Next
            PanelsGeometryModel3D.Geometry = lines(0).ToLineGeometry3D()
            SlopesGeometryModel3D.Geometry = lines(1).ToLineGeometry3D()
            Dim alternate = lines(2).ToLineGeometry3D()
            alternate.Colors = colors
            vm.AlternatePanelLines = alternate
            vm.PanelBeamLines = lines(3).ToLineGeometry3D()
            vm.PanelTrussLines = lines(4).ToLineGeometry3D()
            DrawAngleLabels()
        End If
        DrawClearanceModel()
    End Sub

    ''' <summary>The panel and those of its arm, inclined-peak and cross-arm-peak grids that are drawn.</summary>
    Private Shared Function RenderedGrids(panel As MainViewModel.PanelGrid) As IEnumerable(Of Pat_Panel)
        Return New Pat_Panel() {panel, panel.LeftCrossArmGrid, panel.RightCrossArmGrid, panel.BackCrossArmGrid, panel.FrontCrossArmGrid, panel.LeftIPGrid, panel.RightIPGrid, panel.LeftCAIPGrid, panel.RightCAIPGrid, panel.BackCAIPGrid, panel.FrontCAIPGrid}.Where(Function(g) g IsNot Nothing AndAlso g.Render)
    End Function

    ''' <summary>Colour of the alternate bands of the Banded scheme.</summary>
    Private Shared ReadOnly BandColor As New SharpDX.Color4(0F, 0.5F, 0F, 1.0F)

    ''' <summary>
    ''' PatGen colour of a member: the "R,G,B" of its class in MemColorList (as the IFC export reads
    ''' it), else the text colour.
    ''' </summary>
    Private Function MemberColor(member As Pat_Member) As SharpDX.Color4
        Dim value As String = Nothing
        If member.MClass IsNot Nothing Then MemColorList.TryGetValue(member.MClass, value)
        Dim rgb As String() = Split(If(value, String.Empty), ",")
        Return If(rgb.Length < 3, GetTextColor(), New SharpDX.Color4(CSng(Val(rgb(0)) / 255), CSng(Val(rgb(1)) / 255), CSng(Val(rgb(2)) / 255), 1.0F))
    End Function

    ''' <summary>
    ''' The transverse/longitudinal model's labels (ShowTranLongModel): each slope's TranSlopeAngle
    ''' beside its panels on the transverse face and its LongSlopeAngle on the longitudinal face;
    ''' ViewPort_CameraChanged shows the ones the view looks at. Empty while the model is off.
    ''' </summary>
    Private Sub DrawAngleLabels()
        Dim tranText As New BillboardText3D()
        Dim longText As New BillboardText3D()
        For Each slope In If(AppGlobals.ViewModel.ShowTranLongModel, AppGlobals.ViewModel.SlopesList, Enumerable.Empty(Of MainViewModel.SlopeGrid)())
            Dim boxes = slope.PanelsList.Where(Function(p) p?.PanelID IsNot Nothing AndAlso PanelBounds.ContainsKey(p.PanelID)).Select(Function(p) PanelBounds(p.PanelID)).ToList()
            If Not boxes.Any() Then Continue For
            Dim box = boxes.Aggregate(Function(a, b) SharpDX.BoundingBox.Merge(a, b))
            Dim midZ As Single = (box.Minimum.Z + box.Maximum.Z) / 2
            tranText.TextInfo.Add(New TextInfo With {.Text = Pat_Math.ToDeg(slope.TranSlopeAngle).ToString("0.00") & ChrW(176), .Origin = New SharpDX.Vector3(box.Maximum.X, box.Minimum.Y, midZ), .Foreground = GetTextColor()})
            longText.TextInfo.Add(New TextInfo With {.Text = Pat_Math.ToDeg(slope.LongSlopeAngle).ToString("0.00") & ChrW(176), .Origin = New SharpDX.Vector3(box.Minimum.X, box.Maximum.Y, midZ), .Foreground = GetTextColor()})
        Next
        AppGlobals.ViewModel.TranAnglesText = tranText
        AppGlobals.ViewModel.LongAnglesText = longText
    End Sub

    ''' <summary>
    ''' The clearance model (ShowClearanceModel): every clearance of every cross arm, from its nodes
    ''' (FindClearanceNodes), is drawn into the clearance builders by the drawer of the tower type, the
    ''' arm's direction (Left and Right along X) and the clearance type; each part then fills its view
    ''' model geometry while its Show flag is set. The sides are named as UpdateClearanceNodes reads them.
    ''' </summary>
    Private Sub DrawClearanceModel()
        Dim vm = AppGlobals.ViewModel
        HangarLB = New LineBuilder()
        StrainPlateLB = New LineBuilder()
        InsulatorTubeMB = New MeshBuilder()
        ConductorMB = New MeshBuilder()
        GoodSwingMB = New MeshBuilder()
        BadSwingMB = New MeshBuilder()
        Dim tension As Boolean = vm.ClearanceTowerType = ResourceStrings.TensionTowerType
        For s As Integer = 0 To If(vm.ShowClearanceModel, vm.SlopesList.Count - 1, -1)
            For p As Integer = 0 To vm.SlopesList(s).PanelsList.Count - 1
                Dim panel = vm.SlopesList(s).PanelsList(p)
                Dim arms = {panel.LeftArm, panel.RightArm, panel.BackArm, panel.FrontArm}
                Dim grids = {panel.LeftCrossArmGrid, panel.RightCrossArmGrid, panel.BackCrossArmGrid, panel.FrontCrossArmGrid}
                Dim withArms = {panel.WithLeftCrossArm, panel.WithRightCrossArm, panel.WithBackCrossArm, panel.WithFrontCrossArm}
                Dim planes = {New List(Of Polygon3D) From {panel.LArmBotPlane, panel.LDArmBotPlane, panel.LArmTopPlane, panel.LDArmTopPlane},
                              New List(Of Polygon3D) From {panel.RArmBotPlane, panel.RDArmBotPlane, panel.RArmTopPlane, panel.RDArmTopPlane},
                              New List(Of Polygon3D) From {panel.BArmBotPlane, panel.BDArmBotPlane, panel.BArmTopPlane, panel.BDArmTopPlane},
                              New List(Of Polygon3D) From {panel.FArmBotPlane, panel.FDArmBotPlane, panel.FArmTopPlane, panel.FDArmTopPlane}}
                For a As Integer = 0 To 3
                    If Not withArms(a) OrElse arms(a) Is Nothing OrElse grids(a) Is Nothing Then Continue For
                    Dim side As String = CType(a, Pat_Enums.CrossArmTypes).ToString()
                    Dim alongX As Boolean = a < 2
                    For k As Integer = 0 To arms(a).ClearanceList.Count - 1
                        Dim n1, n2, n3 As Pat_Node
                        FindClearanceNodes(grids(a), arms(a).ClearanceList(k), n1, n2, n3)
                        If n1.Name Is Nothing Then Continue For
                        Dim type = arms(a).ClearanceList(k).ConductorClearance.ClearanceType
                        If tension AndAlso alongX Then
                            DrawInsulatorSwings(s, p, arms(a), k, n1, n2, n3, planes(a), side)
                        ElseIf tension Then
                            DrawTensionClearance(s, p, arms(a), k, n1, n2, n3, planes(a), side)
                        ElseIf type = Pat_Enums.ClearanceTypeEnum.Vstring Then
                            If alongX Then BuildVStringXZ(s, p, arms(a), k, n2, n3, planes(a), side) Else BuildVStringYZ(s, p, arms(a), k, n2, n3, planes(a), side)
                        ElseIf type = Pat_Enums.ClearanceTypeEnum.Ystring Then
                            BuildYStringSwings(s, p, arms(a), k, n2, n3, planes(a), side)
                        ElseIf type = Pat_Enums.ClearanceTypeEnum.Istring Then
                            If alongX Then DrawSuspensionSwingX(s, p, arms(a), k, n1, planes(a), side) Else DrawSuspensionSwingY(s, p, arms(a), k, n1, planes(a), side)
                        End If
                    Next
                Next
            Next
        Next
        vm.HangarLines = If(vm.ShowHangarLines, HangarLB.ToLineGeometry3D(), Nothing)
        vm.StrainPlateLines = If(vm.ShowStrainPlateLines, StrainPlateLB.ToLineGeometry3D(), Nothing)
        vm.InsulatorLines = If(vm.ShowInsulatorLines, InsulatorTubeMB.ToMeshGeometry3D(), Nothing)
        vm.ConductorGeometry = If(vm.ShowConductorGeometry, ConductorMB.ToMeshGeometry3D(), Nothing)
        vm.GoodSpheres = If(vm.ShowSwingSpheres, GoodSwingMB.ToMeshGeometry3D(), Nothing)
        vm.BadSpheres = If(vm.ShowSwingSpheres, BadSwingMB.ToMeshGeometry3D(), Nothing)
    End Sub

    ''' <summary>The drawing steps of ReadTowerWorkbook (run on the UI thread while a workbook loads).</summary>
    Private Sub DrawImagePlane()
        ' A new workbook starts from an empty view.
        PanelsGeometryModel3D.Geometry = New HelixToolkit.Wpf.SharpDX.LineBuilder().ToLineGeometry3D()
        SlopesGeometryModel3D.Geometry = New HelixToolkit.Wpf.SharpDX.LineBuilder().ToLineGeometry3D()
    End Sub

    Private Sub DrawFV()
        RefreshDrawing(True, False)
    End Sub

    Private Sub Draw_Mast()
        RefreshDrawing(True, True)
    End Sub

    ''' <summary>
    ''' Validate: checks that the tower has slopes with filled-in panels and tower combinations with
    ''' a slope and a panel on every level. Returns True when something is reported; result is
    ''' VALIDATIONWARNINGSTR when there are only warnings. Outside a run the findings are shown.
    ''' </summary>
    Private Function ValidateUI(isRun As Boolean, ByRef result As String) As Boolean
        Dim errors As New List(Of String)
        Dim warnings As New List(Of String)
        Dim vm = AppGlobals.ViewModel
        If vm Is Nothing OrElse Not vm.SlopesList.Any() Then
            errors.Add(Configuration.Cash.SIncompleteInputs)
        Else
            For Each slope In vm.SlopesList
                If slope.PanelsList Is Nothing OrElse Not slope.PanelsList.Any() Then
                    errors.Add(String.Format("Slope {0}: {1}", slope.ID, Configuration.Cash.SFillOutThisPanel))
                    Continue For
                End If
                For Each panel In slope.PanelsList
                    If panel Is Nothing OrElse String.IsNullOrWhiteSpace(panel.PanelType) Then
                        errors.Add(String.Format("Slope {0}, panel {1}: {2}", slope.ID, If(panel Is Nothing, String.Empty, panel.Location), Configuration.Cash.SFillOutThisPanel))
                    End If
                Next
            Next
            If Not vm.TowCombsList.Any() Then warnings.Add(IGlobal.TowerCombString & ": " & Configuration.Cash.SIncompleteInputs)
            For Each comb In vm.TowCombsList
                For Each level In comb.TowCPanelsList
                    If String.IsNullOrWhiteSpace(level.TowSlope) OrElse String.IsNullOrWhiteSpace(level.TowPanel) Then
                        warnings.Add(String.Format("{0} {1}, level {2}: {3}", IGlobal.TowerCombString, comb.ID, level.TowPanelID, Configuration.Cash.SIncompleteInputs))
                    End If
                Next
            Next
        End If
        result = If(errors.Any(), "Error", If(warnings.Any(), VALIDATIONWARNINGSTR, BLANKSTR))
        If Not isRun Then
            If errors.Any() OrElse warnings.Any() Then
                Dim win As New ValidationsWindow With {.Owner = Me}
                win.SetValidationResults(String.Join(Environment.NewLine, errors), String.Join(Environment.NewLine, warnings))
                win.Show()
            Else
                MsgBox("No problems found.", MsgBoxStyle.Information, AppGlobals.Title)
            End If
        End If
        Return errors.Any() OrElse warnings.Any()
    End Function

    ''' <summary>
    ''' The Save worker (SaveProgress.DoWork): the tower workbook is staged and copied to
    ''' InputFileNameFull through MemberTopology.SaveWorkflow, which checks the copy and keeps a
    ''' recovery copy. The prefix of the parameter (A.NFTC, A.OFTC, A.FC, SaveRemarkForString)
    ''' names the command that continues after a successful save.
    ''' </summary>
    Private Sub ProgressDialog_DoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dim argument As String = If(TryCast(e.Argument, String), String.Empty)
        Dim continuation As String = AppSettingNames.ActionContinueWorking
        If argument.StartsWith(A.NFTC, StringComparison.Ordinal) Then
            continuation = AppSettingNames.ActionStartNew
        ElseIf argument.StartsWith(A.OFTC, StringComparison.Ordinal) Then
            continuation = AppSettingNames.ActionSelectInput
        ElseIf argument.StartsWith(A.FC, StringComparison.Ordinal) Then
            continuation = AppSettingNames.ActionClose
        ElseIf argument.StartsWith(SaveRemarkForString, StringComparison.Ordinal) Then
            continuation = AppSettingNames.ActionRunCalculator
        End If

        SaveProgress.ReportProgress(10, FunctionNames.SaveInputFileBGWTitle, argument)
        Dim report = SaveWorkflow.CreateSaveRequest(SaveWorkflow.CreateRunId(), InputFileNameFull)
        Try
            ' The stage starts from the current input workbook (the Save As source while a Save As
            ' is pending), or from the empty template for a new tower.
            Dim stageSource As String = If(String.IsNullOrWhiteSpace(_pendingMirilioSaveAsTargetTgiPath), InputFileNameFull, _pendingMirilioSaveAsSourceTgiPath)
            If IO.File.Exists(stageSource) Then
                IO.File.Copy(stageSource, report.StageFilePath, True)
            Else
                IO.File.WriteAllBytes(report.StageFilePath, My.Resources.Empty_Excel_File)
            End If
        Catch ex As Exception
            e.Result = SaveWorkflow.BuildFailureResult(report, continuation, ex)
            Return
        End Try
        SaveProgress.ReportProgress(60, FunctionNames.SaveInputFileBGWTitle, argument)
        e.Result = SaveWorkflow.SaveToTarget(report, continuation, False)
        SaveProgress.ReportProgress(100, FunctionNames.SaveInputFileBGWTitle, argument)
    End Sub

    ''' <summary>Reports one step of a long job through its callback, scaled into [min, max].</summary>
    Private Shared Sub MainWindowShowProgress(callback As Action(Of Integer, String, String), min As Integer, max As Integer,
                                              percent As Integer, title As String, text As String)
        If callback Is Nothing Then Return
        Dim value As Integer = If(max > min, min + CInt(Math.Round((max - min) * percent / 100.0)), percent)
        callback(value, title, text)
    End Sub

    ''' <summary>Ends a body-node pick: the picked nodes go into the two combos and the pick closes.</summary>
    Private Sub CompleteDimensionBodyNodeSelection()
        Dim session = _BodyNodePickSession
        If session Is Nothing Then Return
        session.IsCompleting = True
        If session.Combo1 IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(session.SelectedNode1) Then session.Combo1.Text = session.SelectedNode1
        If session.Combo2 IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(session.SelectedNode2) Then session.Combo2.Text = session.SelectedNode2
        EndBodyNodePick()
    End Sub

    ''' <summary>Shows the message of the readable key for the two nodes of a failed pick.</summary>
    Private Sub ShowIDBeamDialogDimensionError(key As String, node1 As String, node2 As String)
        ShowNotification(String.Format(GetMsg(key) & " ({0}, {1})", node1, node2), TimeSpan.FromSeconds(2.5))
    End Sub

    Partial Private Class BodyNodePickSession
        ''' <summary>How many first nodes are held (0 or 1).</summary>
        Public ReadOnly Property SelectedNode1Count As Integer
            Get
                Return If(String.IsNullOrWhiteSpace(SelectedNode1), 0, 1)
            End Get
        End Property
    End Class

    ''' <summary>The arm and its panel grid at one cross-arm position of a panel.</summary>
    Private Shared Sub GetArmAndGrid(panel As MainViewModel.PanelGrid, position As Pat_Enums.PanelPositionEnum, ByRef arm As Pat_Arm, ByRef grid As Pat_Panel)
        arm = Nothing : grid = Nothing
        If panel Is Nothing Then Return
        Select Case position
            Case Pat_Enums.PanelPositionEnum.LCA, Pat_Enums.PanelPositionEnum.LCA, Pat_Enums.PanelPositionEnum.LCA
                arm = panel.LeftArm : grid = panel.LeftCrossArmGrid
            Case Pat_Enums.PanelPositionEnum.RCA, Pat_Enums.PanelPositionEnum.RCA, Pat_Enums.PanelPositionEnum.RCA
                arm = panel.RightArm : grid = panel.RightCrossArmGrid
            Case Pat_Enums.PanelPositionEnum.BCA, Pat_Enums.PanelPositionEnum.BCA, Pat_Enums.PanelPositionEnum.BCA
                arm = panel.BackArm : grid = panel.BackCrossArmGrid
            Case Pat_Enums.PanelPositionEnum.FCA, Pat_Enums.PanelPositionEnum.FCA, Pat_Enums.PanelPositionEnum.FCA
                arm = panel.FrontArm : grid = panel.FrontCrossArmGrid
            Case Pat_Enums.PanelPositionEnum.LCAIP, Pat_Enums.PanelPositionEnum.LCAIP
                arm = panel.LeftArm : grid = panel.LeftCAIPGrid
            Case Pat_Enums.PanelPositionEnum.RCAIP, Pat_Enums.PanelPositionEnum.RCAIP
                arm = panel.RightArm : grid = panel.RightCAIPGrid
            Case Pat_Enums.PanelPositionEnum.BCAIP, Pat_Enums.PanelPositionEnum.BCAIP
                arm = panel.BackArm : grid = panel.BackCAIPGrid
            Case Pat_Enums.PanelPositionEnum.FCAIP, Pat_Enums.PanelPositionEnum.FCAIP
                arm = panel.FrontArm : grid = panel.FrontCAIPGrid
            Case Pat_Enums.PanelPositionEnum.LIP, Pat_Enums.PanelPositionEnum.LIP
                grid = panel.LeftIPGrid
            Case Pat_Enums.PanelPositionEnum.RIP, Pat_Enums.PanelPositionEnum.RIP
                grid = panel.RightIPGrid
        End Select
    End Sub

    ''' <summary>Gives the cross arm at the position the wind-load-at-tip choice and redraws.</summary>
    Private Sub RefreshArmWindLoad(panel As MainViewModel.PanelGrid, position As Pat_Enums.PanelPositionEnum, atTip As Boolean)
        Dim arm As Pat_Arm = Nothing, grid As Pat_Panel = Nothing
        GetArmAndGrid(panel, position, arm, grid)
        If arm IsNot Nothing Then arm.WindLoadAtTip = atTip
        If grid IsNot Nothing Then grid.WindLoadAtTip = atTip
        RefreshDrawing(True)
    End Sub

    ''' <summary>Gives the cross-arm inclined peak at the position the wind-load-at-tip choice and redraws.</summary>
    Private Sub ApplyCAIPWindLoad(panel As MainViewModel.PanelGrid, position As Pat_Enums.PanelPositionEnum, atTip As Boolean)
        Dim arm As Pat_Arm = Nothing, grid As Pat_Panel = Nothing
        GetArmAndGrid(panel, position, arm, grid)
        If grid IsNot Nothing Then grid.WindLoadAtTip = atTip
        RefreshDrawing(True)
    End Sub

    ''' <summary>Sets the wind load of the panel's left or right inclined peak and rebuilds its grid at once.</summary>
    Private Sub AddIPGrid(panel As MainViewModel.PanelGrid, side As Pat_Enums.PanelPositionEnum, atTip As Boolean)
        Dim arm As Pat_Arm = Nothing, grid As Pat_Panel = Nothing
        GetArmAndGrid(panel, side, arm, grid)
        If grid Is Nothing Then Return
        grid.WindLoadAtTip = atTip
        UpdateInnerPanels(panel, AppGlobals.ViewModel.SlopesList(SlopeSelected), True)
    End Sub

    ''' <summary>Redraws after an inner panel (inclined peak) was rebuilt.</summary>
    Private Sub RefreshInnerPanel(panel As MainViewModel.PanelGrid, position As Pat_Enums.PanelPositionEnum)
        RefreshDrawing(True)
    End Sub

    ''' <summary>
    ''' After a cross-arm inclined peak is rebuilt the side's CAIP point list stays the arm grid's
    ''' nodes its fillers put there, so the two picked arm points stay on offer.
    ''' </summary>
    Private Sub UpdateCAIPSheet(panel As MainViewModel.PanelGrid, position As Pat_Enums.PanelPositionEnum)
    End Sub

    ''' <summary>
    ''' Fills the node list the pick buttons of a side offer: the panel's own nodes on that side for
    ''' the body and inclined peaks; a cross-arm inclined peak keeps the arm grid's nodes the flyout put there.
    ''' </summary>
    Private Sub GetBtnLeftNodeList(panel As MainViewModel.PanelGrid, position As Pat_Enums.PanelPositionEnum)
        If panel?.AllNodes Is Nothing Then Return
        Dim bodyNodes = panel.AllNodes.Where(Function(n) n IsNot Nothing AndAlso Not n.IsGhost)
        Select Case position
            Case Pat_Enums.PanelPositionEnum.LIP, Pat_Enums.PanelPositionEnum.LCA
                AppGlobals.ViewModel.CmbLeftBodyNodes = New ObservableCollection(Of Pat_Node)(bodyNodes.Where(Function(n) n.x <= 0))
            Case Pat_Enums.PanelPositionEnum.RIP, Pat_Enums.PanelPositionEnum.RCA
                AppGlobals.ViewModel.CmbRightBodyNodes = New ObservableCollection(Of Pat_Node)(bodyNodes.Where(Function(n) n.x >= 0))
            Case Pat_Enums.PanelPositionEnum.BCA
                AppGlobals.ViewModel.CmbBackBodyNodes = New ObservableCollection(Of Pat_Node)(bodyNodes.Where(Function(n) n.y <= 0))
            Case Pat_Enums.PanelPositionEnum.FCA
                AppGlobals.ViewModel.CmbFrontBodyNodes = New ObservableCollection(Of Pat_Node)(bodyNodes.Where(Function(n) n.y >= 0))
        End Select
    End Sub

    ''' <summary>
    ''' After BuildCrossArms made the arm's panel grid, the arm takes the grid's nodes and members as
    ''' its own.
    ''' </summary>
    Private Shared Sub BuildArmMembers(panel As MainViewModel.PanelGrid, position As Pat_Enums.PanelPositionEnum)
        Dim arm As Pat_Arm = Nothing, grid As Pat_Panel = Nothing
        GetArmAndGrid(panel, position, arm, grid)
        If arm Is Nothing OrElse grid Is Nothing Then Return
        arm.BasicNodes = New List(Of Pat_Node)(If(grid.BasicNodes, New List(Of Pat_Node)))
        arm.AllNodes = New List(Of Pat_Node)(If(grid.AllNodes, New List(Of Pat_Node)))
        arm.Members = New List(Of Pat_Member)(If(grid.Members, New List(Of Pat_Member)))
        arm.Allmembers = New List(Of Pat_Member)(If(grid.AllMembers, New List(Of Pat_Member)))
        arm.AllSubMembers = New List(Of Pat_Member)(If(grid.AllSubMembers, New List(Of Pat_Member)))
        If grid.Views IsNot Nothing Then arm.Views = New List(Of Pat_View)(grid.Views)
    End Sub

    Partial Private Class SylezaProjectOpener
        ''' <summary>
        ''' Opens the Syleza job at ProjectPath on the UI thread through the window's own
        ''' TryOpenSylezaRun (run folder, arguments, job checks; it sets the window's SylezaModel),
        ''' silent when KeepOpen (the ribbon's no-dialog flag, as ValidateSylezaPaths got it).
        ''' Item1: opened; Item2: an information (not an error) result; Item3: the project path;
        ''' Item4: the host's last open error.
        ''' </summary>
        Public Function OpenProject() As Tuple(Of Boolean, Boolean, String, String)
            Dim opened As Boolean = Window.TryOpenSylezaRun(KeepOpen, ProjectPath)
            Return Tuple.Create(opened, False, ProjectPath, If(opened, String.Empty, StartSylezaAPI.GetSylezaLastOpenError()))
        End Function
    End Class

    Private Sub CmbWindLoad_GotFocus(sender As Object, e As RoutedEventArgs)
        ' The focused wind-load combo leaves the selected panel (SlopeSelected/PanelSelected, the
        ' flyout's) to PanelButtonClick.
    End Sub

    Private Sub cmbWindLoad_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' The binding stores the level; a user's choice marks the tower changed, redraws and, when
        ' the combo's panel is the one the flyout has open, decides again which of its arms and
        ' peaks take wind, with the handlers blocked as PanelButtonClick does.
        If BlockHandlers OrElse AppGlobals.ViewModel Is Nothing OrElse e.RemovedItems.Count = 0 Then Return
        AppGlobals.ViewModel.IsSaveChanges = False
        RefreshDrawing(True)
        Dim panel = TryCast(TryCast(sender, FrameworkElement)?.DataContext, MainViewModel.PanelGrid)
        If Not FlyOutAdditionalInputs.IsOpen OrElse panel IsNot AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected) Then Return
        BlockHandlers = True
        SetPanelWithWind(panel)
        BlockHandlers = False
    End Sub

    ''' <summary>Collects the error stream of the run (RunProcessInBackground) and echoes it to the console.</summary>
    Private NotInheritable Class OutputCapture
        Public LogBuilder As System.Text.StringBuilder

        Public Sub New(source As OutputCapture)
            If source IsNot Nothing Then LogBuilder = source.LogBuilder
        End Sub

        Public Sub OnOutputReceived(sender As Object, e As DataReceivedEventArgs)
            ' Nothing marks the end of the stream.
            If e.Data Is Nothing Then Return
            SyncLock LogBuilder
                LogBuilder.AppendLine(e.Data)
            End SyncLock
            ConsoleOutputManager.AppendLine(e.Data)
        End Sub
    End Class

    ''' <summary>Shows a failed run's message on the UI thread.</summary>
    Private NotInheritable Class ErrorMessageDisplay
        Public ErrorText As String

        Public Sub New(source As ErrorMessageDisplay)
            If source IsNot Nothing Then ErrorText = source.ErrorText
        End Sub

        Public Sub ShowErrorBox()
            MessageBox.Show(ErrorText, AppGlobals.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Sub
    End Class

    ''' <summary>Shows the message of a run that could not start or ended abnormally, on the UI thread.</summary>
    Private NotInheritable Class CriticalMessageDisplay
        Public CriticalText As String

        Public Sub New(source As CriticalMessageDisplay)
            If source IsNot Nothing Then CriticalText = source.CriticalText
        End Sub

        Public Sub ShowCriticalBox()
            MessageBox.Show(CriticalText, AppGlobals.Title, MessageBoxButton.OK, MessageBoxImage.Stop)
        End Sub
    End Class

    ' The small state objects of MainWindow's methods (their lambdas and captured values), which no
    ' piece defines; each holds what its method stores in it and does what its name says.

    ''' <summary>Members of an incremental calculation; a changed member expands to its design group.</summary>
    Private NotInheritable Class CalculationState
        Public Members As List(Of Pat_IFC_Member)

        Public Function FilterByDesignGroup(member As Pat_IFC_Member) As IEnumerable(Of Pat_IFC_Member)
            If member Is Nothing Then Return Enumerable.Empty(Of Pat_IFC_Member)()
            If member.DesignGroupData Is Nothing OrElse Members Is Nothing Then Return {member}
            Return Members.Where(Function(m) m IsNot Nothing AndAlso m.DesignGroupData Is member.DesignGroupData)
        End Function
    End Class

    ''' <summary>The window and the progress callback of a model rebuild.</summary>
    Private NotInheritable Class LogContext
        Public _window As MainWindow
        Public _logger As Action(Of Integer, String, String)
    End Class

    ''' <summary>The resolver of a model rebuild; the offset solver's geometry pass and member order come from it.</summary>
    Private NotInheritable Class RebuildScope
        Public _context As LogContext
        Public _scope As ConnectionResolver

        Public Function Resolve(report As ProgressReport) As PassResult
            Return _context._window.RefreshIFCGeometry(_scope, report, _context._logger)
        End Function

        Public Function GetOrderedMembers(members As IEnumerable(Of Pat_IFC_Member)) As List(Of Pat_IFC_Member)
            Return _scope.OrderedActiveMembers
        End Function
    End Class

    ''' <summary>The resolver and the member set a dependency graph is built over.</summary>
    Private NotInheritable Class GraphBuildScope
        Public _source As ConnectionResolver
        Public _visited As HashSet(Of Pat_IFC_Member)

        Public Sub New(previous As GraphBuildScope)
            If previous IsNot Nothing Then
                _source = previous._source
                _visited = previous._visited
            End If
        End Sub

        Public Function IsVisited(member As Pat_IFC_Member) As Boolean
            Return member IsNot Nothing AndAlso _visited IsNot Nothing AndAlso _visited.Contains(member)
        End Function

        ''' <summary>The connections the resolver finds at one end of a member (the form Pat_IFC_Member.FindJoinedMemberGroups groups by).</summary>
        Public Function ConnectionsAtEnd(member As Pat_IFC_Member, isStart As Boolean) As IEnumerable(Of IFCMemConnect)
            If member Is Nothing OrElse _source Is Nothing Then Return Enumerable.Empty(Of IFCMemConnect)()
            Return _source.GetConnections(member, isStart)
        End Function

        ''' <summary>The members the resolver finds at both ends of a member.</summary>
        Public Function ConnectionsOf(member As Pat_IFC_Member) As IEnumerable(Of Pat_IFC_Member)
            If member Is Nothing OrElse _source Is Nothing Then Return Enumerable.Empty(Of Pat_IFC_Member)()
            Return _source.GetConnections(member, True).Concat(_source.GetConnections(member, False)) _
                .Select(Function(connection) _source.FindMemberByConnection(connection)) _
                .Where(Function(found) found IsNot Nothing AndAlso Not ReferenceEquals(found, member))
        End Function
    End Class

    ''' <summary>The member whose offset source is looked up in its panel's source panel.</summary>
    Private NotInheritable Class OffsetScope
        Public _member As Pat_IFC_Member

        Public Sub New(previous As OffsetScope)
            If previous IsNot Nothing Then _member = previous._member
        End Sub

        Public Function PanelIdContains(panel As MainViewModel.PanelGrid) As Boolean
            Return panel IsNot Nothing AndAlso Not String.IsNullOrEmpty(panel.PanelID) AndAlso
                   _member?.PanelID IsNot Nothing AndAlso _member.PanelID.Contains(panel.PanelID)
        End Function

        ''' <summary>The source panel's member in the same place (same member number).</summary>
        Public Function IsSameSideMember(candidate As Pat_IFC_Member) As Boolean
            Return candidate IsNot Nothing AndAlso String.Equals(candidate.MemberNum, _member?.MemberNum, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>Result node id to the source node ids of its replayed transform.</summary>
    Private NotInheritable Class LookupContext
        Public PanelsByType As Dictionary(Of String, List(Of String))

        Public Sub New(previous As LookupContext)
            If previous IsNot Nothing Then PanelsByType = previous.PanelsByType
        End Sub
    End Class

    ''' <summary>The node ids that depend on one replayed source.</summary>
    Private NotInheritable Class ExclusionFilter
        Public PanelTypeIndex As LookupContext
        Public PanelTypeNames As HashSet(Of String)

        Public Sub New(previous As ExclusionFilter)
            If previous IsNot Nothing Then
                PanelTypeIndex = previous.PanelTypeIndex
                PanelTypeNames = previous.PanelTypeNames
            End If
        End Sub

        Public Function MatchesAnyName(nodeID As String) As Boolean
            Return PanelTypeNames IsNot Nothing AndAlso nodeID IsNot Nothing AndAlso PanelTypeNames.Contains(nodeID)
        End Function
    End Class

    ''' <summary>
    ''' A queued topology replay: the live member inputs of the replay state, carried through the
    ''' replayed operations, are put back on the members (run inside RunWithOffsetRestore).
    ''' </summary>
    Private NotInheritable Class LoadClosure
        Public _owner As MainWindow
        Public _replayState As LiveReplayState
        Public _members As IEnumerable(Of Pat_IFC_Member)
        Public _key As CanonicalMemberSet

        Public Sub ApplyMembers()
            Dim snapshots = _replayState?.LiveInputSnapshots
            If snapshots Is Nothing OrElse snapshots.Count = 0 Then Return
            Dim seeds = PropagateReplayedSettings(snapshots, _replayState.TopologySnapshot, snapshots.Keys)
            ApplyNodeSettingsToMembers(seeds, _members)
        End Sub
    End Class

    ''' <summary>The member whose PLS name is looked up in the member infos.</summary>
    Private NotInheritable Class MemberInfoMatch
        Public _target As Pat_IFC_Member

        Public Sub New(previous As MemberInfoMatch)
            If previous IsNot Nothing Then _target = previous._target
        End Sub

        Public Function MatchesMemberInfo(info As MainViewModel.MemberInfo) As Boolean
            Return info IsNot Nothing AndAlso String.Equals(info.PanelID, _target.PanelID, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(info.MemberNum, _target.MemberNum, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>The same member in the side panel's other variant: the panel id without the side key A.</summary>
        Public Function MatchesPanelVariantA(info As MainViewModel.MemberInfo) As Boolean
            Return MatchesVariant(info, ResourceStrings.SidePanelKeyA())
        End Function

        Public Function MatchesPanelVariantB(info As MainViewModel.MemberInfo) As Boolean
            Return MatchesVariant(info, ResourceStrings.SidePanelKeyB())
        End Function

        Private Function MatchesVariant(info As MainViewModel.MemberInfo, sideKey As String) As Boolean
            If info Is Nothing OrElse String.IsNullOrEmpty(sideKey) Then Return False
            Return String.Equals(info.PanelID, _target.PanelID.Replace(sideKey, String.Empty), StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(info.MemberNum, _target.MemberNum, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    ''' <summary>
    ''' The geometry step of an IFC pass (BuildIFCGeometryItems): every active member in scope (all of
    ''' them without a scope) becomes the resolver's current member and takes one segment on its present
    ''' ends with its default ordered path, unless it holds a several-segment path or a kept user topology
    ''' path; its direction and flange corners are then synced from its ends. Progress runs through
    ''' [progressStart, progressEnd].
    ''' With preserveUserTopologyPaths the caller has already skipped the pass reset, so the members
    ''' keep their user topology paths.
    ''' </summary>
    Private Sub BuildMemberGeometry(progress As Action(Of Integer, String, String), header As String, progressStart As Integer, progressEnd As Integer,
                                    members As List(Of Pat_IFC_Member), model As ConnectionResolver, scope As ISet(Of Pat_IFC_Member),
                                    preserveUserTopologyPaths As Boolean)
        If members Is Nothing Then Return
        Dim inScope = members.Where(Function(m) m IsNot Nothing AndAlso (scope Is Nothing OrElse scope.Contains(m))).ToList()
        For i As Integer = 0 To inScope.Count - 1
            Dim member = inScope(i)
            model?.SetCurrentMember(member)
            If Not (preserveUserTopologyPaths AndAlso member.HasUserTopologyPath) AndAlso member.IFCSegments.Count <= 1 Then
                member.SetIFCSegments(New List(Of Point3) From {New Point3(member.StartX, member.StartY, member.StartZ, TV.Null_Pat_String), New Point3(member.EndX, member.EndY, member.EndZ, TV.Null_Pat_String)}, Nothing)
                member.IFCOrderedPath = member.IFCSegments.Select(Function(segment) New IFCMemberSegmentTraversal(segment)).ToList
            End If
            member.SyncMemberFromEndpoints()
            progress?.Invoke(progressStart + CInt(Math.Floor((i + 1) * CDec(progressEnd - progressStart) / Math.Max(1, inScope.Count))), header, member.Name)
        Next
    End Sub

End Class
End Namespace
