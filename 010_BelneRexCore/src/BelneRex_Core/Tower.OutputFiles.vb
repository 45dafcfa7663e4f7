' Turns the tower's workbooks into the export output. CreateOutputFiles runs a fixed sequence of
' steps, each wrapped in RunTimedStep so that it is timed and logged with the current TowerCombID.
' LoadWorkbooks opens the ClosedXML workbooks and binds the sheet fields. ReadSettingsFromSheet
' and LoadSheetInputs find marker rows and store them as row numbers, and BuildRowIndexes turns
' them into name-to-row maps that FindRowIndex reads. The node helpers copy a primary PLS name
' onto matching nodes in the ghost contexts, and the ghost checks only have an effect while
' _hasGhosts is set. That flag is read by IsRedundantNode, AdjustIndexForGhosts and
' HasBoundaryNodeIn.
Imports ClosedXML.Excel
Imports DecimalPoints
Imports ExternalApp
Imports AlreTor
Imports Resources

Namespace BelneRex_Core
Partial Public Class Tower

#Region "Public Functions"
    ''' <summary>
    ''' Uses StringTable.GetText37() when the arm point name is blank. A null suffix is replaced by
    ''' GetText0() before the checks. Each of the two markers found in the suffix is then folded
    ''' into the name through CombineSymmetry, GetText12 first and then GetText13, so a suffix
    ''' containing both applies both.
    ''' </summary>
    Private Shared Function ResolveNodeName(ByVal armPointName As String, ByVal pointSuffix As String) As String
        Dim result As String = If(String.IsNullOrWhiteSpace(armPointName), StringTable.GetText37(), armPointName)

        If (If(pointSuffix, StringTable.GetText0())).Contains(StringTable.GetText12()) Then
            result = CombineSymmetry(result, StringTable.GetText12())
        End If

        If (If(pointSuffix, StringTable.GetText0())).Contains(StringTable.GetText13()) Then
            result = CombineSymmetry(result, StringTable.GetText13())
        End If

        Return result
    End Function

    ''' <summary>
    ''' Names the nodes on the primary arm first. It then repeats the naming on every ghost context
    ''' that the filter accepts, finding each context's counterpart to primaryPatNode and giving it
    ''' a mirrored suffix.
    ''' </summary>
    Private Sub AssignPartNodeNames(ByVal plsArmName As ContextItem, ByVal primaryPatNode As Pat_Node, ByVal primaryPlsName As String, ByVal pointSuffix As String)
        Dim contextFilter As New ContextMatchFilter(Nothing)
        contextFilter.Context = plsArmName
        ' The filter's Context is read back after it is assigned, and the method returns before
        ' any naming when that value or the primary node is missing.
        If contextFilter.Context Is Nothing OrElse primaryPatNode Is Nothing Then Return

        ' The suffix is stripped from the node name so that the name filter can match every
        ' suffixed variant of the same point.
        Call AssignAllNodeNames(contextFilter.Context, AliasResolver.StripSuffix(primaryPatNode.Name), primaryPlsName, pointSuffix)
        For Each assemblyArm As ContextItem In _ghostContexts _
            .Where(AddressOf contextFilter.MatchesContext)

            Dim candidateNode As Pat_Node = assemblyArm.MapNode(primaryPatNode)

            ' When MapNode finds no counterpart, the method falls back to position. It takes the
            ' node at the same index in the ghost's BasicNodes, but only if that index exists
            ' there.
            If candidateNode Is Nothing Then
                Dim nodeIndex As Integer = contextFilter.Context.IndexOfNode(primaryPatNode)
                If nodeIndex >= 0 AndAlso nodeIndex < assemblyArm.BasicNodes.Count Then
                    candidateNode = assemblyArm.BasicNodes(nodeIndex)
                End If
            End If

            ' Redundant candidates are skipped. The point suffix is combined with the ghost arm's
            ' MirrorSuffix, so mirrored arms get mirrored full names.
            If candidateNode IsNot Nothing AndAlso Not IsRedundantNode(assemblyArm.BasicNodes, candidateNode) Then
                Dim assemblyPointSuffix As String = AliasResolver.ResolveSuffixPair(pointSuffix, assemblyArm.MirrorSuffix)
                Call AssignAllNodeNames(assemblyArm, AliasResolver.StripSuffix(candidateNode.Name), primaryPlsName, assemblyPointSuffix)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Gives every node in AllNodes whose name passes the converted-name filter the same PLSName.
    ''' Each node's FullPLSName adds a suffix built from pointSuffix and the node's own suffix.
    ''' </summary>
    Private Shared Sub AssignAllNodeNames(ByVal plsArmName As ContextItem, ByVal primaryNodePointName As String, ByVal primaryPlsName As String, ByVal pointSuffix As String)
        Dim nameFilter As New ConvertedNodeNameFilter(Nothing)
        nameFilter.NodeName = primaryNodePointName
        For Each candidateNode As Pat_Node In plsArmName.AllNodes.Where(AddressOf nameFilter.MatchesNodeName)

            ' Ignore member nodes
            If HasMatchingNamedNode(plsArmName.BasicNodes, candidateNode) Then Continue For

            Dim nameIn As String = AliasResolver.GetSuffix(candidateNode.Name)
            ' A node whose name has no suffix is given StringTable.GetText2() as its suffix before
            ' the pair is resolved.
            If String.IsNullOrWhiteSpace(nameIn) Then
                nameIn = StringTable.GetText2()
            End If

            candidateNode.PLSName = primaryPlsName
            candidateNode.FullPLSName = primaryPlsName & AliasResolver.ResolveSuffixPair(pointSuffix, nameIn)

        Next
    End Sub

    ''' <summary>
    ''' The three ByRef outputs are reset before any early return, so a False result always leaves
    ''' them at their defaults. The row lookup itself is done by FindNodeLabelRow.
    ''' </summary>
    Private Function TryGetNodeLocation(ByVal plsArmName As ContextItem, ByVal patNodeIn As Pat_Node, ByRef pointNameOut As String, ByRef nameOut As String, ByRef plsRowOut As IXLRow) As Boolean
        pointNameOut = StringTable.GetText0()
        nameOut = StringTable.GetText2()
        plsRowOut = Nothing

        ' Ignore missing, member, or invalid nodes
        If plsArmName Is Nothing OrElse patNodeIn Is Nothing OrElse IsRedundantNode(plsArmName.BasicNodes, patNodeIn) Then Return False

        Return FindNodeLabelRow(patNodeIn, pointNameOut, nameOut, plsRowOut)

    End Function


    ''' <summary>
    ''' Returns PostProcessedRows reduced by the number of skippable nodes at positions idx to
    ''' RowCount-1. Positions outside the list are not counted. Without ghosts the count is returned
    ''' unchanged. For example, with PostProcessedRows 10, idx 2 and RowCount 6, where only the
    ''' nodes at 3 and 5 are skippable, the result is 8.
    ''' </summary>
    Private Function AdjustIndexForGhosts(ByVal _ArrayName As IList(Of Pat_Node), ByVal RowCount As Integer, ByVal idx As Integer, ByVal PostProcessedRows As Integer) As Integer
        If Not _hasGhosts Then
            Return PostProcessedRows
        End If

        Dim TotalPostProcessedRows = 0


        For j As Integer = idx To RowCount - 1
            If j >= 0 AndAlso j < _ArrayName.Count AndAlso IsSkippableNode(_ArrayName(j)) Then
                TotalPostProcessedRows += 1

            End If
        Next

        Return PostProcessedRows - TotalPostProcessedRows
    End Function

    ''' <summary>
    ''' Checks if member is associated to a dissociated node
    ''' </summary>
    ''' <param name="member"></param>
    ''' <returns>True if member connects to dissociated node.</returns>
    Private Function HasBoundaryNodeIn(ByVal DissociatedList As IEnumerable(Of Pat_Node), ByVal member As Pat_Member) As Boolean
        ' A missing member counts as connected to a dissociated node. This holds even when there
        ' are no ghosts, because this check runs before the _hasGhosts check.
        If member Is Nothing Then Return True

        If Not _hasGhosts Then Return False

        Return IsRedundantNode(DissociatedList, member.StartNode) _
            OrElse IsRedundantNode(DissociatedList, member.EndNode)
    End Function

    ''' <summary>
    ''' Returns the full name from TowerDesigner.TryGetFullName for this code and point. It falls
    ''' back to defaultClearance when there is no designer or the lookup fails.
    ''' </summary>
    Private Function LookupOverrideValue(ByVal govingCode As Object, ByVal pointName As String, ByVal defaultClearance As String) As String
        Dim plsClearance As String = StringTable.GetText0()
        If TowerDesigner IsNot Nothing AndAlso TowerDesigner.TryGetFullName(govingCode, pointName, plsClearance) Then
            Return plsClearance
        End If

        Return defaultClearance
    End Function


    ''' <summary>
    ''' A node is skippable when it is missing, is a ghost, or is reported as promoted by the
    ''' designer. IsPromoted is only consulted when a designer exists.
    ''' </summary>
    Private Function IsSkippableNode(ByVal m_PatNode As Pat_Node) As Boolean
        Return m_PatNode Is Nothing OrElse m_PatNode.IsGhost OrElse (TowerDesigner IsNot Nothing AndAlso TowerDesigner.IsPromoted(m_PatNode))
    End Function

    Private Function IsRedundantNode(ByVal DissociatedList As IEnumerable(Of Pat_Node), ByVal m_PatNode As Pat_Node) As Boolean
        ' With no ghosts this is always False, whatever the list holds.
        Return _hasGhosts AndAlso HasMatchingNamedNode(DissociatedList, m_PatNode)
    End Function

    ''' <summary>
    ''' A ghost node always matches and a null node never does. Otherwise the node's name, with its
    ''' suffix stripped, is checked against each list entry through GhostNameScope.IsMatchingGhost.
    ''' A null list gives False.
    ''' </summary>
    Private Shared Function HasMatchingNamedNode(ByVal DissociatedList As IEnumerable(Of Pat_Node), ByVal m_PatNode As Pat_Node) As Boolean
        Dim ghostScope As New GhostNameScope()

        If m_PatNode Is Nothing Then Return False

        If m_PatNode.IsGhost Then Return True

        ghostScope.GhostName = AliasResolver.StripSuffix(m_PatNode.Name)
        Return DissociatedList IsNot Nothing AndAlso DissociatedList.Any(AddressOf ghostScope.IsMatchingGhost)
    End Function

    ''' <summary>
    ''' Runs every cell in the given columns, from row 1 to the last used row, through
    ''' TowerDesigner.ExpandToken. The expanded text is written back only when it differs by ordinal
    ''' comparison, so unchanged cells keep their original value and type.
    ''' </summary>
    Private Sub _PostProcessClearanceDefinitions(ByVal sheet As IXLWorksheet, ByVal ParamArray _Columns() As Integer)

        If TowerDesigner Is Nothing OrElse sheet Is Nothing Then Return

        Dim lastRow = sheet.LastRowUsed
        ' A sheet with no used rows has nothing to expand.
        If lastRow Is Nothing Then Return

        For j As Integer = 1 To lastRow.RowNumber
            For Each i In _Columns
                Dim originalValue As String = sheet.Cell(j, i).GetString
                Dim processedValue As String = TowerDesigner.ExpandToken(originalValue)
                If Not String.Equals(originalValue, processedValue, StringComparison.Ordinal) Then
                    sheet.Cell(j, i).Value = processedValue
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Backed by _plsExporter. It has to be set before CreateOutputFiles runs, because every step
    ''' log reads PLSData.TowerCombID and the final step writes the TOW file through it.
    ''' </summary>
    Public Property PLSData As CreatePLS
        Get
            Return _plsExporter
        End Get
        Set(value As CreatePLS)
            _plsExporter = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by _reportWorkbook, not _inputWorkbook. LoadWorkbooks reads it to decide whether to
    ''' open InputFilePath itself or to reuse this workbook as the output workbook.
    ''' </summary>
    Friend Property InputWorkbook As XLWorkbook
        Get
            Return _reportWorkbook
        End Get
        Set(value As XLWorkbook)
            _reportWorkbook = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the export pipeline in the order that later steps depend on. Workbooks and settings are
    ''' loaded first, then the panels are built, then ghost nodes are checked, then the arrays are
    ''' sized, the sheets are filled, and the workbooks are saved before the report files are
    ''' generated.
    ''' </summary>
    Public Sub CreateOutputFiles()
        Dim totalStopwatch As Stopwatch = Stopwatch.StartNew()
        ' Ghost state is cleared before loading and again in the Finally block, so a failed run
        ' does not leave ghosts behind for the next combination.
        RunTimedStep(StringTable.GetText38(), AddressOf ClearGhosts)
        Dim workbooksReleased As Boolean = False
        Try
            RunTimedStep(StringTable.GetText39(), AddressOf LoadWorkbooks)
            RunTimedStep(StringTable.GetText40(), AddressOf ReadSettingsFromSheet)
            RunTimedStep(StringTable.GetText41(), AddressOf LoadSheetInputs)
            ' The worksheet data is loaded only for clearance towers.
            If IsClearance Then
                RunTimedStep(StringTable.GetText42(), AddressOf LoadFromWorksheet)
            End If
            RunTimedStep(StringTable.GetText43(), AddressOf BuildPanels)
            RunTimedStep(StringTable.GetText44(), AddressOf BuildTowerPanels)
            RunTimedStep(StringTable.GetText45(), AddressOf CheckGhostNodes)
            LoggerHelper.CreateLogger(StringTable.GetText46()).Information(StringTable.GetText47(), _hasGhosts, PLSData.TowerCombID)
            RunTimedStep(StringTable.GetText48(),
                Sub()
                    _panelCountB = 0
                    For s As Integer = 0 To _slopes.Count - 1
                        If _panelCountB < _slopes(s).panels.Count Then
                            _panelCountB = _slopes(s).panels.Count
                        End If
                    Next
                    PanelFormulas = New String(_slopes.Count - 1, _panelCountB - 1) {}
                    PanelLabels = New String(_slopes.Count - 1, _panelCountB - 1) {}
                    PanelIndices = New Integer(_slopes.Count - 1, _panelCountB - 1) {}
                End Sub)
            ' Clearances are exported only when the OS option is on and the clearance list has
            ' entries. The same condition later gates MakeTensionAndUpliftPart.
            If ExportOptions.OS And UI_ClearanceList.Any() Then
                RunTimedStep(StringTable.GetText49(), AddressOf ExportClearances)
            End If
            RunPreparationSteps()
            RunTimedStep(StringTable.GetText50(), AddressOf FillSectionSheet)
            RunTimedStep(StringTable.GetText51(), AddressOf ExportAngleGroups)
            RunTimedStep(StringTable.GetText52(), AddressOf ExportPanelMembers)
            If ExportOptions.OS And UI_ClearanceList.Any() Then
                RunTimedStep(StringTable.GetText53(), AddressOf MakeTensionAndUpliftPart)
            End If
            ' For OptiTower runs, a common-diaphragm status still marked InProcess is marked Done
            ' once the panel members have been exported.
            If IsOptiTower AndAlso GlobalProperties.G_CommonDiaphragmStatus = GlobalProperties.AddStatus.InProcess Then
                GlobalProperties.G_CommonDiaphragmStatus = GlobalProperties.AddStatus.Done
            End If
            RunTimedStep(StringTable.GetText54(), AddressOf FillReport)
            ' The primary sheet is written only with the WithoutRed option. FinalizeWorkbooks
            ' deletes that sheet in the other case.
            If ExportOptions.WithoutRed Then
                RunTimedStep(StringTable.GetText55(), AddressOf WritePrimarySheet)
            End If
            RunTimedStep(StringTable.GetText56(), AddressOf FillOutputSheet)
            RunTimedStep(StringTable.GetText57(), AddressOf WriteReport2)
            RunTimedStep(StringTable.GetText58(), AddressOf FillPanelSheet)
            RunTimedStep(StringTable.GetText59(), AddressOf WritePanelReport)
            RunTimedStep(StringTable.GetText60(), AddressOf WriteReport)
            ' The TOW file is written only when FileCleanup.IsEligible accepts this combination.
            ' The numeric column check runs only for the first combination, with TowerCombID at 1
            ' or less. Its label is chosen the same way as in LoadWorkbooks, depending on whether
            ' the material sheet was copied in.
            If FileCleanup.IsEligible(IsOptiTower, ExportOptions.OV, ExportOptions.TowerCombCount, PLSData.TowerCombID) Then
                If PLSData.TowerCombID <= 1 Then
                    WorksheetValidator.ValidateNumericColumn(MaterialSheet, If(_boltSheet Is Nothing, StringTable.GetText62(), StringTable.GetText61()))
                End If
                RunTimedStep(StringTable.GetText63(),
                    Sub()
                        PLSData.WriteTowFile(ExtnHeight, MainSheet, _panelSheet, MaterialSheet, _rightArmSheet, _rightIPSheet, _frontIPSheet, InsulatorSheet, TensionSheet, StringSheet, _memberSheet, _memberDetailSheet, _summarySheet)
                    End Sub)
            End If
            RunTimedStep(StringTable.GetText64(), AddressOf FinalizeWorkbooks)
            ' The flag is set right after FinalizeWorkbooks has disposed the workbooks. A failure
            ' in GenerateReportFiles therefore does not make the Finally block release them a
            ' second time.
            workbooksReleased = True
            RunTimedStep(StringTable.GetText65(), AddressOf GenerateReportFiles)
        Finally
            RunTimedStep(StringTable.GetText66(), AddressOf ClearGhosts)
            ' The workbooks are released here only when the pipeline failed before
            ' FinalizeWorkbooks finished.
            If Not workbooksReleased Then
                ReleaseWorkbooks()
            End If
            totalStopwatch.Stop()
            LoggerHelper.CreateLogger(StringTable.GetText46()).Information(StringTable.GetText67(), Math.Round(totalStopwatch.Elapsed.TotalMilliseconds, 1), PLSData.TowerCombID)
        End Try
    End Sub

    ''' <summary>
    ''' Disposes the workbook opened from OutputFilePath. The other workbook is disposed only when
    ''' this class opened it (_isExporting). Otherwise it is the workbook supplied through
    ''' InputWorkbook, and only the reference is dropped.
    ''' </summary>
    Private Sub ReleaseWorkbooks()
        If _inputWorkbook IsNot Nothing Then
            _inputWorkbook.Dispose()
            _inputWorkbook = Nothing
        End If
        If _isExporting AndAlso _outputWorkbook IsNot Nothing Then
            _outputWorkbook.Dispose()
        End If
        _outputWorkbook = Nothing
    End Sub

    ''' <summary>
    ''' Writes the PLS rows before the PLS sheet is built from them.
    ''' </summary>
    Private Sub RunPreparationSteps()
        RunTimedStep(StringTable.GetText68(), AddressOf WritePlsRows)
        RunTimedStep(StringTable.GetText69(), AddressOf BuildPlsSheet)
    End Sub

    ''' <summary>
    ''' Logs the step's name, its elapsed milliseconds and a success flag even when the action
    ''' throws. The flag then stays False, and the exception continues to the caller after logging.
    ''' Steps that call RunTimedStep inside themselves produce nested log entries.
    ''' </summary>
    Private Sub RunTimedStep(ByVal stepName As String, ByVal stepAction As Action)
        Dim stepStopwatch As Stopwatch = Stopwatch.StartNew()
        Dim succeeded As Boolean
        Try
            stepAction.Invoke()
            succeeded = True
        Finally
            stepStopwatch.Stop()
            LoggerHelper.CreateLogger(StringTable.GetText46()).Information(StringTable.GetText70(), stepName, Math.Round(stepStopwatch.Elapsed.TotalMilliseconds, 1), succeeded, PLSData.TowerCombID)
        End Try
    End Sub

    ''' <summary>
    ''' Stops the caller's stopwatch and logs the formatted step name and detail together with the
    ''' five counts.
    ''' </summary>
    Private Sub LogTimedSummary(ByVal stepName As String, ByVal detail As String, ByVal stepStopwatch As Stopwatch, ByVal count1 As Integer, ByVal count2 As Integer, ByVal count3 As Integer, ByVal count4 As Integer, ByVal count5 As Integer, ByVal succeeded As Boolean)
        stepStopwatch.Stop()
        LoggerHelper.CreateLogger(StringTable.GetText46()).Information(StringTable.GetText71(), String.Format(StringTable.GetText72(), stepName, detail), Math.Round(stepStopwatch.Elapsed.TotalMilliseconds, 1), count1, count2, count3, count4, count5, succeeded, PLSData.TowerCombID)
    End Sub

    ''' <summary>
    ''' Same as RunTimedStep but with five counts attached. The counts are the values passed at call
    ''' time, before the action runs, not values measured afterwards.
    ''' </summary>
    Private Sub RunLoggedStep(ByVal stepName As String, ByVal count1 As Integer, ByVal count2 As Integer, ByVal count3 As Integer, ByVal count4 As Integer, ByVal count5 As Integer, ByVal stepAction As Action)
        Dim stepStopwatch As Stopwatch = Stopwatch.StartNew()
        Dim succeeded As Boolean
        Try
            stepAction.Invoke()
            succeeded = True
        Finally
            LogTimedSummary(stepName, StringTable.GetText73(), stepStopwatch, count1, count2, count3, count4, count5, succeeded)
        End Try
    End Sub

    Private Sub LoadWorkbooks()
        _inputWorkbook = Nothing
        _outputWorkbook = Nothing
        ' The workbook at OutputFilePath is opened into _inputWorkbook. This is the workbook that
        ' FinalizeWorkbooks later saves.
        RunTimedStep(StringTable.GetText74(), Sub() _inputWorkbook = New XLWorkbook(OutputFilePath))
        ' When no workbook was supplied through InputWorkbook, InputFilePath is opened and marked
        ' as owned so that it is disposed later. Otherwise the supplied workbook is used as the
        ' output workbook.
        If InputWorkbook Is Nothing Then
            RunTimedStep(StringTable.GetText75(), Sub() _outputWorkbook = New XLWorkbook(InputFilePath))
            _isExporting = True
        Else
            _outputWorkbook = InputWorkbook
            _isExporting = False
        End If
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText76(), _leftArmSheet)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText77(), MainSheet)
        ' If the second workbook has a sheet with the same name, MainSheet is cleared and that
        ' sheet's used range is copied in at A1. Its content then replaces MainSheet's.
        _outputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText77(), _boltDetailSheet)
        If _boltDetailSheet IsNot Nothing Then
            MainSheet.Clear(XLClearOptions.All)
            MainSheet.Cell(1, 1).Value = _boltDetailSheet.Range(_boltDetailSheet.FirstCellUsed().Address, _boltDetailSheet.LastCellUsed().Address)
        End If
        ' These two sheets are fetched with Worksheet instead of TryGetWorksheet, so both must
        ' exist in the workbook.
        _rightArmSheet = _inputWorkbook.Worksheet(StringTable.GetText78())
        _rightIPSheet = _inputWorkbook.Worksheet(StringTable.GetText79())
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText80(), MaterialSheet)
        _outputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText80(), _boltSheet)
        If _boltSheet IsNot Nothing Then
            MaterialSheet.Clear(XLClearOptions.All)
            MaterialSheet.Cell(1, 1).Value = _boltSheet.Range(_boltSheet.FirstCellUsed().Address, _boltSheet.LastCellUsed().Address)
        End If
        ' MaterialSheet is copied over the same way as MainSheet. Which label the row check uses
        ' depends on whether that copy took place.
        MaterialRow = WorksheetValidator.ValidateRows(MaterialSheet, If(_boltSheet Is Nothing, StringTable.GetText62(), StringTable.GetText61()))
        _outputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText81(), Worksheet)
        ' _hasFrontSheet holds the negation of the lookup, so it is True when that sheet is not
        ' found in the output workbook.
        _hasFrontSheet = Not _outputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText82(), _frontArmSheet)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText83(), InsulatorSheet)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText84(), TensionSheet)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText85(), StringSheet)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText86(), NodeCoordSheet)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText87(), Worksheet2)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText88(), _panelSheet)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText89(), SourceSheet)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText90(), _wireSheet)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText91(), _frontIPSheet)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText92(), _memberSheet)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText93(), _memberDetailSheet)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText94(), _summarySheet)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText95(), ArmSheet)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText96(), ReportSheet3)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText97(), _platformDetailSheet)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText98(), FrontSheet0)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText99(), FrontSheet30)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText100(), FrontSheet45)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText101(), SideSheet0)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText102(), SideSheet45)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText103(), SideSheet90)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText104(), ReportSheet)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText105(), _circuitDetailSheet)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText106(), ReportSheet2)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText107(), SecondarySheet)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText108(), NotesSheet)
        _inputWorkbook.Worksheets.TryGetWorksheet(StringTable.GetText109(), PrimarySheet)
    End Sub

    ''' <summary>
    ''' Deletes the working sheets that must not be saved and activates A1 of MainSheet. It then
    ''' saves only the workbook opened from OutputFilePath and disposes the workbooks this class
    ''' owns.
    ''' </summary>
    Private Sub FinalizeWorkbooks()
        If _leftArmSheet IsNot Nothing Then
            _leftArmSheet.Delete()
        End If
        ' PrimarySheet is kept only when WithoutRed was set, which is also the case in which
        ' WritePrimarySheet filled it.
        If Not ExportOptions.WithoutRed AndAlso PrimarySheet IsNot Nothing Then
            PrimarySheet.Delete()
        End If
        MainSheet.Cell(1, 1).SetActive(True)
        RunTimedStep(StringTable.GetText110(), Sub() _inputWorkbook.Save())
        _inputWorkbook.Dispose()
        If _isExporting Then
            _outputWorkbook.Dispose()
        End If
    End Sub

    Private Sub ReadSettingsFromSheet()
        ' The slope count comes from D2, and the row cursor starts ten rows past it. For example,
        ' 4 slopes put it at 14.
        SlopeCount = CInt(Worksheet.Cell(2, 4).Value)
        _endElevation = 0
        _rowCursor = SlopeCount + 10
        ' M4 selects the dimension type. Either of the two texts gives Relative, and anything else
        ' gives Absolute.
        _dimensionType = If(Worksheet.Cell(4, 13).Value = StringTable.GetText111() Or Worksheet.Cell(4, 13).Value = StringTable.GetText0(), DimensionType.Relative, DimensionType.Absolute)
        RowCount = Worksheet.LastRowUsed().RowNumber()
        ' _endElevation comes from column B of the first row whose column A contains the marker
        ' text, and stays 0 when no row does.
        For q As Integer = 1 To RowCount
            If InStr(CStr(Worksheet.Cell(q, 1).Value), StringTable.GetText112()) <> 0 Then
                _endElevation = CInt(Worksheet.Cell(q, 2).Value)
                Exit For
            End If
        Next
    End Sub

    Private Sub LoadSheetInputs()
        Try
            Dim lastUsedRow As IXLRow = MainSheet.LastRowUsed()
            ' _columnCursor holds MainSheet's last used row, and every label search below is
            ' bounded by it. An empty sheet stops the load here.
            _columnCursor = If(lastUsedRow Is Nothing, 0, lastUsedRow.RowNumber())
            If _columnCursor = 0 Then
                Throw New Exception(StringTable.GetText113())
            End If
            UnitSystem = Pat_Enums.UnitSystemEnum.Imperial
            Dim p, q, r, s As Integer
            For q = 1 To _columnCursor
                If MainSheet.Cell(q, 9).GetString() = StringTable.GetText114() Then
                    If [Enum].TryParse(Of Pat_Enums.UnitSystemEnum)(CStr(MainSheet.Cell(q, 11).Value), UnitSystem) Then
                        Exit For
                    End If
                    UnitSystem = Pat_Enums.UnitSystemEnum.Imperial
                    Exit For
                End If
            Next
            TowerName = Pat_Enums.GetUnit(StringTable.GetText115(), UnitSystem, True)
            TowerNumber = Pat_Enums.GetUnit(StringTable.GetText116(), UnitSystem, True)
            Grade = Pat_Enums.GetUnit(StringTable.GetText117(), UnitSystem, True)
            _inputFolder = Pat_Enums.GetUnit(StringTable.GetText118(), UnitSystem, True)
            _reportTitle = Pat_Enums.GetUnit(StringTable.GetText119(), UnitSystem, True)
            Label = Pat_Enums.GetUnit(StringTable.GetText120(), UnitSystem, True)
            Tag = Pat_Enums.GetUnit(StringTable.GetText121(), UnitSystem, True)
            r = 0
            s = 2
            _rightArmSheet.Clear(XLClearOptions.All)
            ' Walks the columns from D to the right for as long as row 2 is filled. Each column
            ' stores its row-3 yield strength under its row-2 header and adds one row of formulas
            ' to _rightArmSheet. For example, filled columns D to F produce rows 1 to 3.
            Do While MainSheet.Cell(s, 4 + r).GetString() <> StringTable.GetText0()
                YieldStrengths(MainSheet.Cell(2, 4 + r).GetString()) = CDec(MainSheet.Cell(3, 4 + r).Value)
                _rightArmSheet.Cell(r + 1, 1).FormulaA1 = String.Format(StringTable.GetText122(), GetCaseLabel(4 + r))
                _rightArmSheet.Cell(r + 1, 2).FormulaA1 = StringTable.GetText123()
                _rightArmSheet.Cell(r + 1, 3).FormulaA1 = String.Format(StringTable.GetText124(), GetCaseLabel(4 + r))
                _rightArmSheet.Cell(r + 1, 4).FormulaA1 = String.Format(StringTable.GetText125(), GetCaseLabel(4 + r))
                r += 1
            Loop
            r = 0
            s = 7
            _rightIPSheet.Clear(XLClearOptions.All)
            ' The same walk is driven by row 7 and fills _rightIPSheet. Some of the formula text
            ' switches with the unit system.
            Do While MainSheet.Cell(s, 4 + r).GetString() <> StringTable.GetText0()
                _rightIPSheet.Cell(r + 1, 1).FormulaA1 = String.Format(StringTable.GetText126(), GetCaseLabel(4 + r))
                _rightIPSheet.Cell(r + 1, 2).FormulaA1 = String.Format(StringTable.GetText127(), GetCaseLabel(4 + r), If(UnitSystem = Pat_Enums.UnitSystemEnum.Imperial, StringTable.GetText128(), StringTable.GetText0()))
                _rightIPSheet.Cell(r + 1, 3).FormulaA1 = String.Format(StringTable.GetText129(), If(UnitSystem = Pat_Enums.UnitSystemEnum.Imperial, StringTable.GetText0(), StringTable.GetText130()), r + 1, If(UnitSystem = Pat_Enums.UnitSystemEnum.Imperial, StringTable.GetText132(), StringTable.GetText131()))
                _rightIPSheet.Cell(r + 1, 4).FormulaA1 = String.Format(StringTable.GetText133(), GetCaseLabel(4 + r), GetCaseLabel(4 + r), If(UnitSystem = Pat_Enums.UnitSystemEnum.Imperial, StringTable.GetText134(), StringTable.GetText0()))
                r += 1
            Loop
            ' Each label search relies on VB leaving the loop counter at _columnCursor + 1 when
            ' the loop ends without Exit For. That value is how a missing label shows up.
            For q = 1 To _columnCursor
                If MainSheet.Cell(q, 1).GetString() = StringTable.GetText135() Then
                    Exit For
                End If
            Next
            MaxLoad = q
            For q = 1 To _columnCursor
                If MainSheet.Cell(q, 1).GetString() = StringTable.GetText136() Then
                    Exit For
                End If
            Next
            ' When the second label is missing, a row holding it is inserted below MaxLoad with
            ' default values, and AltMaxLoad points to the new row.
            If q = _columnCursor + 1 Then
                MainSheet.Row(CInt(MaxLoad)).InsertRowsBelow(1)
                MainSheet.Cell(CInt(MaxLoad) + 1, 1).Value = StringTable.GetText136()
                MainSheet.Cell(CInt(MaxLoad) + 1, 6).Value = 0
                MainSheet.Cell(CInt(MaxLoad) + 1, 7).Value = StringTable.GetText137()
                AltMaxLoad = MaxLoad + 1
            Else
                AltMaxLoad = q
            End If
            For q = 1 To _columnCursor
                If MainSheet.Cell(q, 1).GetString() = StringTable.GetText138() Then
                    Exit For
                End If
            Next
            ' The data starts on the row after the label. A label that is missing, or that sits on
            ' the last row, makes this exceed _columnCursor and throws.
            ColumnIndex = q + 1
            If ColumnIndex > _columnCursor Then
                Throw New Exception(StringTable.GetText139())
            End If
            SpanOffset = CDec(MainSheet.Cell(ColumnIndex, 3).Value)
            _dragList = New List(Of Drag)()
            ' The count in column C gives count + 1 entries, read starting three rows below the
            ' label row, and blank cells read as 0. For example, label row 20 and count 2 read
            ' rows 23 to 25.
            For p = 0 To CInt(SpanOffset)
                _dragList.Add(New Drag() With {
                    .SolidityRatio = CDbl(If(String.IsNullOrEmpty(CStr(MainSheet.Cell(q + 3 + p, 2).Value)), 0, MainSheet.Cell(q + 3 + p, 2).Value)),
                    .lx = CDbl(If(String.IsNullOrEmpty(CStr(MainSheet.Cell(q + 3 + p, 3).Value)), 0, MainSheet.Cell(q + 3 + p, 3).Value))})
            Next
            For q = 1 To _columnCursor
                If MainSheet.Cell(q, 1).GetString() = StringTable.GetText140() Then
                    Exit For
                End If
            Next
            AltColumnIndex = q + 1
            If AltColumnIndex > _columnCursor Then
                Throw New Exception(StringTable.GetText141())
            End If
            AltSpanOffset = CDec(MainSheet.Cell(AltColumnIndex, 3).Value)
            _gustList = New List(Of Gust)()
            For p = 0 To CInt(AltSpanOffset)
                _gustList.Add(New Gust() With {
                    .GustElev = CDbl(If(String.IsNullOrEmpty(CStr(MainSheet.Cell(q + 3 + p, 2).Value)), 0, MainSheet.Cell(q + 3 + p, 2).Value)),
                    .GustFac = CDbl(If(String.IsNullOrEmpty(CStr(MainSheet.Cell(q + 3 + p, 3).Value)), 0, MainSheet.Cell(q + 3 + p, 3).Value))})
            Next
            For q = 1 To _columnCursor
                If MainSheet.Cell(q, 1).GetString() = StringTable.GetText142() Then
                    Exit For
                End If
            Next
            ' Unlike the other searches, a missing label here is stored as 0 instead of
            ' _columnCursor + 1.
            If q > _columnCursor Then
                _baseWindB = 0
            Else
                _baseWindB = q
            End If
            For q = 1 To _columnCursor
                If MainSheet.Cell(q, 1).GetString() = StringTable.GetText143() Then
                    Exit For
                End If
            Next
            _baseWindA = q
            ' Columns F and L of the row found are published to GlobalProperties for the
            ' redundancy checks.
            GlobalProperties.RedundantConnectedForce = MainSheet.Cell(q, 6).GetString()
            GlobalProperties.RedundantCheckMethod = MainSheet.Cell(q, 12).GetString()
            For q = 1 To _columnCursor
                If MainSheet.Cell(q, 1).GetString() = StringTable.GetText144() Then
                    Exit For
                End If
            Next
            _windPressureA = q
            For q = 1 To _columnCursor
                ' Either of two labels is accepted. Column F of the row found supplies Density.
                If MainSheet.Cell(q, 1).GetString() = StringTable.GetText145() Or MainSheet.Cell(q, 1).GetString() = StringTable.GetText146() Then
                    Exit For
                End If
            Next
            _windPressureB = q
            Density = CDec(MainSheet.Cell(q, 6).Value)
            For q = 1 To _columnCursor
                If MainSheet.Cell(q, 1).GetString() = StringTable.GetText147() Or MainSheet.Cell(q, 1).GetString() = StringTable.GetText148() Then
                    Exit For
                End If
            Next
            _iceLoadA = q
            MinAngleWithHorz = CDec(MainSheet.Cell(q, 6).Value)
            For q = 1 To _columnCursor
                If MainSheet.Cell(q, 1).GetString() = StringTable.GetText149() Then
                    Exit For
                End If
            Next
            _iceLoadB = q
            For q = 1 To _columnCursor
                If MainSheet.Cell(q, 1).GetString() = StringTable.GetText150() Then
                    Exit For
                End If
            Next
            BaseFactor = q
            For q = 1 To _columnCursor
                If MainSheet.Cell(q, 1).GetString() = StringTable.GetText151() Then
                    Exit For
                End If
            Next
            ' Both offsets point to the row after their label, and each one throws when its label
            ' is missing. BuildRowIndexes needs both of them.
            SteelRowOffset = q + 1
            If SteelRowOffset > _columnCursor Then
                Throw New Exception(StringTable.GetText152())
            End If
            For q = 1 To _columnCursor
                If MainSheet.Cell(q, 1).GetString() = StringTable.GetText153() Then
                    Exit For
                End If
            Next
            _seismicLoadB = q + 1
            If _seismicLoadB > _columnCursor Then
                Throw New Exception(StringTable.GetText154())
            End If
            BuildRowIndexes()
        Catch ex As Exception
            ' Logs under the step's name and rethrows with Throw, which keeps the original stack
            ' trace.
            LoggerHelper.CreateLogger(StringTable.GetText41()).Debug(StringTable.GetText155())
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds three name-to-row maps from column A, and for repeated names the first row wins.
    ''' _nameIndexA covers 15 rows starting at SteelRowOffset, IndexByName runs from SteelRowOffset
    ''' to the end, and AltIndexByName covers 6 rows from _seismicLoadB. Each range stops at the
    ''' last used row.
    ''' </summary>
    Private Sub BuildRowIndexes()
        _nameIndexA.Clear()
        IndexByName.Clear()
        AltIndexByName.Clear()
        Dim lastRow As IXLRow = MainSheet.LastRowUsed()
        ' The last used row is read again here, so it includes the row that LoadSheetInputs may
        ' have inserted.
        NextIndex = If(lastRow Is Nothing, 0, lastRow.RowNumber())
        Dim steelEndRow As Integer = Math.Min(SteelRowOffset + 14, NextIndex)
        Dim altEndRow As Integer
        For rowIndex As Integer = SteelRowOffset To steelEndRow
            Dim rowName As String = MainSheet.Cell(rowIndex, 1).GetString()
            If Not _nameIndexA.ContainsKey(rowName) Then
                _nameIndexA.Add(rowName, rowIndex)
            End If
        Next
        For rowIndex As Integer = SteelRowOffset To NextIndex
            Dim rowName As String = MainSheet.Cell(rowIndex, 1).GetString()
            If Not IndexByName.ContainsKey(rowName) Then
                IndexByName.Add(rowName, rowIndex)
            End If
        Next
        altEndRow = Math.Min(CInt(_seismicLoadB) + 5, NextIndex)
        For rowIndex As Integer = CInt(_seismicLoadB) To altEndRow
            Dim rowName As String = MainSheet.Cell(rowIndex, 1).GetString()
            If Not AltIndexByName.ContainsKey(rowName) Then
                AltIndexByName.Add(rowName, rowIndex)
            End If
        Next
    End Sub

    ''' <summary>
    ''' A null name is looked up as an empty string. A name outside the 15-row window returns
    ''' SteelRowOffset + 15, the first row past that window. For example, an offset of 40 gives 55.
    ''' </summary>
    Private Function FindRowIndex(ByVal name As String) As Integer
        Dim rowIndex As Integer
        If _nameIndexA.TryGetValue(If(name, String.Empty), rowIndex) Then
            Return rowIndex
        End If

        Return SteelRowOffset + 15
    End Function

#End Region


End Class
End Namespace
