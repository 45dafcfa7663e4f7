' Gathers panel patterns from the view model's slopes and extension panels and writes a panel
' library file by looking each pattern up in PanelLibraryCache. It also walks tower panels to find
' a neighbouring panel and a matching node on it, and offers Excel, vector, number and file-lock
' helpers. The bolt parameter section loads the bolt library and resolves parameters onto design
' groups and IFC members. A library refresh runs in a fixed order: OnRefreshLibraryClicked calls
' InitializeBoltParameters, then opens the progress dialog, whose worker calls
' RebuildWithProgress; OnRefreshCompleted then reloads the rule catalog. The settings window
' passes from the click handler to the completion handler through _MirilioLibraryRefreshSettings.
#Region "Imports"

Imports Fluent
Imports BelneRex.MainWindow
Imports System.IO
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Interop
Imports Ookii.Dialogs.Wpf
Imports Tekla.Structures.Model
Imports Tekla.Structures.Solid
Imports System.Xml.Serialization
Imports System.Drawing.Drawing2D
Imports System.Web.Script.Serialization
Imports System.Windows.Media.Media3D
Imports SharpDX
Imports System.Windows.Threading
Imports System.Threading.Timer
Imports System.Threading.Tasks
Imports Microsoft.Office.Interop.Excel
Imports Color = System.Windows.Media.Color
Imports UserControl = System.Windows.Controls.UserControl
Imports Binding = System.Windows.Data.Binding
Imports Pen = System.Windows.Media.Pen
Imports Point = System.Windows.Point
Imports MessageBox = System.Windows.MessageBox
Imports Orientation = System.Windows.Controls.Orientation
Imports Rectangle = System.Drawing.Rectangle
Imports System.Drawing
Imports System.ComponentModel
Imports Brush = System.Windows.Media.Brush
Imports AlreTor
Imports MemberTopology
Imports BoltExport
Imports BelneRex.DwgPlacer
Imports BelneRex.VectorConverter

#End Region ' Imports

Namespace BelneRex
Partial Public Class MainWindow
    Inherits RibbonWindow

#Region "IFC Member Topology Library"

#Region "IFC Member Topology Library Helpers"

    ''' <summary>
    ''' Walks every slope's panels and takes each panel's own pattern, the patterns of its arm,
    ''' cross-arm, IP and CAIP sub-grids, and its LeftIPName and RightIPName values; after that it
    ''' takes each extension panel's own pattern. Null slopes and panels are skipped. A missing
    ''' sub-grid passes WC(), the same value AddUniquePattern compares against before adding. The
    ''' result keeps the order in which patterns are first seen.
    ''' </summary>
    Private Function GetPanelPatterns() As List(Of String)
        Dim panelPatterns As New List(Of String)
        ' Deduplication ignores case, so "P1" and "p1" count once, and the spelling met first is
        ' the one kept.
        Dim seenPatterns As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        If AppGlobals.ViewModel.SlopesList IsNot Nothing Then
            For Each slope As MainViewModel.SlopeGrid In AppGlobals.ViewModel.SlopesList
                If slope?.PanelsList IsNot Nothing Then
                    For Each panel As MainViewModel.PanelGrid In slope.PanelsList
                        If panel Is Nothing Then Continue For
                        AddUniquePattern(panelPatterns, seenPatterns, panel.PanelPattern)
                        AddUniquePattern(panelPatterns, seenPatterns, If(panel.LeftArm Is Nothing, WC(), panel.LeftArm.PanelPattern))
                        AddUniquePattern(panelPatterns, seenPatterns, If(panel.LeftCrossArmGrid Is Nothing, WC(), panel.LeftCrossArmGrid.PanelPattern))
                        AddUniquePattern(panelPatterns, seenPatterns, If(panel.RightArm Is Nothing, WC(), panel.RightArm.PanelPattern))
                        AddUniquePattern(panelPatterns, seenPatterns, If(panel.RightCrossArmGrid Is Nothing, WC(), panel.RightCrossArmGrid.PanelPattern))
                        AddUniquePattern(panelPatterns, seenPatterns, If(panel.BackArm Is Nothing, WC(), panel.BackArm.PanelPattern))
                        AddUniquePattern(panelPatterns, seenPatterns, If(panel.BackCrossArmGrid Is Nothing, WC(), panel.BackCrossArmGrid.PanelPattern))
                        AddUniquePattern(panelPatterns, seenPatterns, If(panel.FrontArm Is Nothing, WC(), panel.FrontArm.PanelPattern))
                        AddUniquePattern(panelPatterns, seenPatterns, If(panel.FrontCrossArmGrid Is Nothing, WC(), panel.FrontCrossArmGrid.PanelPattern))
                        AddUniquePattern(panelPatterns, seenPatterns, panel.LeftIPName)
                        AddUniquePattern(panelPatterns, seenPatterns, If(panel.LeftIPGrid Is Nothing, WC(), panel.LeftIPGrid.PanelPattern))
                        AddUniquePattern(panelPatterns, seenPatterns, panel.RightIPName)
                        AddUniquePattern(panelPatterns, seenPatterns, If(panel.RightIPGrid Is Nothing, WC(), panel.RightIPGrid.PanelPattern))
                        AddUniquePattern(panelPatterns, seenPatterns, If(panel.LeftCAIPGrid Is Nothing, WC(), panel.LeftCAIPGrid.PanelPattern))
                        AddUniquePattern(panelPatterns, seenPatterns, If(panel.RightCAIPGrid Is Nothing, WC(), panel.RightCAIPGrid.PanelPattern))
                        AddUniquePattern(panelPatterns, seenPatterns, If(panel.BackCAIPGrid Is Nothing, WC(), panel.BackCAIPGrid.PanelPattern))
                        AddUniquePattern(panelPatterns, seenPatterns, If(panel.FrontCAIPGrid Is Nothing, WC(), panel.FrontCAIPGrid.PanelPattern))
                    Next
                End If
            Next
        End If

        If AppGlobals.ViewModel.ExtnPanelsList IsNot Nothing Then
            For Each panel As MainViewModel.PanelGrid In AppGlobals.ViewModel.ExtnPanelsList
                If panel Is Nothing Then Continue For
                AddUniquePattern(panelPatterns, seenPatterns, panel.PanelPattern)
            Next
        End If

        Return panelPatterns
    End Function

    ''' <summary>
    ''' Null becomes WC() before Trim, so Trim never runs on null, and padding is removed before the
    ''' duplicate check, so " P1 " and "P1" collapse. HashSet.Add returns False for a value already
    ''' present, so the list only receives first occurrences. The set makes lookups fast while the
    ''' list keeps the order.
    ''' </summary>
    Private Shared Sub AddUniquePattern(panelPatterns As List(Of String), seenPatterns As HashSet(Of String), panelPattern As String)
        panelPattern = If(panelPattern, WC()).Trim()
        If panelPattern = WC() Then Return
        If seenPatterns.Add(panelPattern) Then panelPatterns.Add(panelPattern)
    End Sub

    ''' <summary>
    ''' Fails with InvalidOperationException when there are no patterns or the output path is blank.
    ''' For each pattern found in the cache it writes a WR() line, then the panel's stored lines,
    ''' then a WC() line. If any pattern is missing, the method throws before anything is written.
    ''' The return value is the number of requested patterns, which equals the number of blocks
    ''' written because any miss throws.
    ''' </summary>
    Private Shared Function WritePanelLibraryFile(panelDataCsvPath As String, panelPatterns As List(Of String), outputCsvPath As String) As Integer
        If panelPatterns Is Nothing OrElse panelPatterns.Count = 0 Then
            Throw New InvalidOperationException(WQ())
        End If

        If String.IsNullOrWhiteSpace(outputCsvPath) Then
            Throw New InvalidOperationException(WB())
        End If

        ' The cache is reloaded before the lookups so that they reflect the current contents of
        ' panelDataCsvPath, not an earlier load.
        PanelLibraryCache.Reload(panelDataCsvPath)

        Dim lines As New List(Of String)
        Dim missingPatterns As New List(Of String)

        For Each panelPattern As String In panelPatterns
            Dim panelPatternData() As String = Nothing
            ' A pattern whose cache entry is null or empty counts as missing, just like one that
            ' is not found.
            If PanelLibraryCache.TryGetPanel(panelDataCsvPath, panelPattern, panelPatternData) AndAlso panelPatternData IsNot Nothing AndAlso panelPatternData.Length > 0 Then
                lines.Add(WR())
                lines.AddRange(panelPatternData)
                ' The WC() line is added only when the block does not already end with that value,
                ' so two of them never stack up at the end of a block.
                If lines(lines.Count - 1) <> WC() Then lines.Add(WC())
            Else
                missingPatterns.Add(panelPattern)
            End If
        Next

        ' All misses are collected first, so the message lists every missing pattern and not just
        ' the first one.
        If missingPatterns.Count > 0 Then
            Throw New InvalidOperationException(String.Format(WA(), Resources2.ResourceStrings.aV(), String.Join(Resources2.ResourceStrings.aV(), missingPatterns)))
        End If

        If lines.Count = 0 Then
            Throw New InvalidOperationException(WH())
        End If

        ' For a bare file name GetDirectoryName gives an empty result, so no directory is created
        ' and the file goes to the current directory.
        Dim outputDirectory As String = Path.GetDirectoryName(outputCsvPath)
        If Not String.IsNullOrWhiteSpace(outputDirectory) AndAlso Not Directory.Exists(outputDirectory) Then
            Directory.CreateDirectory(outputDirectory)
        End If

        ' WriteAllLines replaces any existing file at this path.
        File.WriteAllLines(outputCsvPath, lines)
        Return panelPatterns.Count
    End Function

    ''' <summary>
    ''' Works in two stages. First it finds orig in the selected tower combination, either as an
    ''' entry's PanelObj or inside an entry's LegPanelsList, and walks from there toward lower
    ''' indices (previous=True) or higher ones. If that gives no result, or orig is not in the
    ''' combination, it searches TowerPanels instead.
    ''' </summary>
    Private Function FindAdjacentPanel(orig As MainViewModel.PanelGrid, previous As Boolean, Optional preferredCrossArmIndex As Integer = -1) As MainViewModel.PanelGrid
        If orig Is Nothing Then Return Nothing

        ' -1 means not found, and the later checks test for that value.
        Dim origIndx As Integer = -1
        Dim origLegIndx As Integer = -1
        If AppGlobals.ViewModel.TowCombSelected?.TowCPanelsList IsNot Nothing Then
            For i = 0 To AppGlobals.ViewModel.TowCombSelected.TowCPanelsList.Count - 1
                Dim towPanelC As MainViewModel.TowCombPanelsGrid = AppGlobals.ViewModel.TowCombSelected.TowCPanelsList(i)
                ' Matching is by reference identity, so a different PanelGrid instance with equal
                ' data will not match.
                If towPanelC.PanelObj Is orig Then
                    origIndx = i
                    Exit For
                End If
                If towPanelC.LegPanelsList IsNot Nothing Then
                    For j = 0 To towPanelC.LegPanelsList.Count - 1
                        If towPanelC.LegPanelsList(j) Is orig Then
                            origIndx = i
                            origLegIndx = j
                            Exit For
                        End If
                    Next
                    ' The inner Exit For only leaves the leg loop, so this check stops the outer
                    ' loop once orig is found among the legs.
                    If origIndx >= 0 Then Exit For
                End If
            Next
        End If

        If origIndx >= 0 Then
            Dim toNextTowPanel As Integer = If(previous, -1, 1)
            ' When orig is already at the end being walked toward, the range is empty and the loop
            ' runs zero times, so control passes to the TowerPanels fallback.
            For i = origIndx + toNextTowPanel To If(previous, 0, AppGlobals.ViewModel.TowCombSelected.TowCPanelsList.Count - 1) Step toNextTowPanel
                Dim towPanelC As MainViewModel.TowCombPanelsGrid = AppGlobals.ViewModel.TowCombSelected.TowCPanelsList(i)
                Dim nextPanelInThisTowCombo = towPanelC.PanelObj
                ' An entry's own panel wins only if it is rendered and its PanelType differs from
                ' WJ(); otherwise the entry's legs are tried.
                If nextPanelInThisTowCombo IsNot Nothing AndAlso nextPanelInThisTowCombo.Render AndAlso nextPanelInThisTowCombo.PanelType <> WJ() Then
                    Return nextPanelInThisTowCombo
                ElseIf towPanelC.LegPanelsList IsNot Nothing AndAlso towPanelC.LegPanelsList.Any(Function(x) x.Render) Then
                    ' Leg choice: the caller's preferredCrossArmIndex if given, else orig's own
                    ' leg index, else 1. Example: orig is leg 2 of entry 3, and previous is False
                    ' with no preference. Entry 4's PanelObj is unrendered but some of its legs
                    ' are rendered, so leg 2 is returned if rendered, otherwise the first rendered
                    ' leg.
                    Dim target As Integer = If(preferredCrossArmIndex >= 0, preferredCrossArmIndex, If(origLegIndx >= 0, origLegIndx, 1))
                    Dim preferredCrossArm = If(target >= 0 AndAlso target < towPanelC.LegPanelsList.Count,
                                               towPanelC.LegPanelsList(target),
                                               Nothing)
                    If preferredCrossArm IsNot Nothing AndAlso preferredCrossArm.Render Then
                        Return preferredCrossArm
                    End If
                    Return towPanelC.LegPanelsList.FirstOrDefault(Function(x) x.Render)
                End If
            Next
        End If

        ' Fallback path: orig's position in TowerPanels. If it is not there, there is no
        ' neighbour.
        Dim origIndxInTownPanelsList = TowerPanels.FindIndex(Function(panel) panel Is orig)
        If origIndxInTownPanelsList < 0 Then
            Return Nothing
        End If

        ' The step sign here is the reverse of the combination walk: previous=True moves toward
        ' higher TowerPanels indices.
        Dim toNext As Integer = If(previous, 1, -1)
        For i = origIndxInTownPanelsList + toNext To If(previous, TowerPanels.Count - 1, 0) Step toNext
            Dim nextPanel = TowerPanels(i)
            If nextPanel IsNot Nothing AndAlso nextPanel.Render Then
                ' Two consecutive IncExcBaseLines panels are not treated as neighbours, so the
                ' search carries on past them.
                If Not (orig.PanelType = PanelsInfo.IncExcBaseLines AndAlso nextPanel.PanelType = PanelsInfo.IncExcBaseLines) Then
                    Return nextPanel
                End If
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Picks the node on the next panel that is nearest in role to prev: index 1 of the next
    ''' panel's BasicNodes when previous is set, otherwise index 0. It returns Nothing if prev has
    ''' no nodes or the next panel's list is absent or too short. For an IncExcBaseLines panel that
    ''' node is returned as is. Otherwise its x and y are mirrored into the quadrant chosen below,
    ''' and the panel is searched for a node there.
    ''' </summary>
    Private Shared Function FindNeighborNode(prev As MainViewModel.PanelGrid, [next] As MainViewModel.PanelGrid, previous As Boolean, Optional variantIndex As Integer = -1) As AlreTor.Pat_Node
        If prev?.BasicNodes Is Nothing OrElse prev.BasicNodes.Count = 0 OrElse [next]?.BasicNodes Is Nothing Then
            Return Nothing
        End If

        Dim nextPanelNodeIndx = If(previous, 1, 0)
        If [next].BasicNodes.Count <= nextPanelNodeIndx Then
            Return Nothing
        End If

        Dim nextNode = [next].BasicNodes(nextPanelNodeIndx)

        If [next].PanelType = PanelsInfo.IncExcBaseLines Then
            Return nextNode
        End If

        Dim origNode = prev.BasicNodes(0)
        ' With a variantIndex the quadrant is fixed: 0 gives (+x, -y), 1 gives (-x, -y), 2 gives
        ' (-x, +y), 3 gives (+x, +y), and any higher index gives (-x, -y). Without one, the signs
        ' follow prev's first node, and zero counts as positive.
        Dim isPositiveX As Boolean = If(variantIndex >= 0, variantIndex = 0 OrElse variantIndex = 3, origNode.x >= 0)
        Dim isPositiveY As Boolean = If(variantIndex >= 0, variantIndex = 2 OrElse variantIndex = 3, origNode.y >= 0)
        Dim nextX As Decimal = If(isPositiveX, Math.Abs(nextNode.x), -Math.Abs(nextNode.x))
        Dim nextY As Decimal = If(isPositiveY, Math.Abs(nextNode.y), -Math.Abs(nextNode.y))

        ' Example: the next node is (-1.5, 2.0, 10) and variantIndex is 3, so FindNode looks at
        ' (1.5, 2.0, 10). If nothing is there, the unmirrored node is returned.
        Return If([next].FindNode(nextX, nextY, nextNode.z), nextNode)
    End Function

    ''' <summary>
    ''' Returns the panel that follows the first TowerPanels entry with this pattern, not the
    ''' matching panel itself. When nothing matches, FindAdjacentPanel receives Nothing and returns
    ''' Nothing.
    ''' </summary>
    Private Function FindPanelByPattern(panelPattern As String) As MainViewModel.PanelGrid
        Dim origPanel As MainViewModel.PanelGrid = TowerPanels.FirstOrDefault(Function(panel) panel IsNot Nothing AndAlso panel.PanelPattern = panelPattern)
        Return FindAdjacentPanel(origPanel, False)
    End Function

    ''' <summary>
    ''' Opens the file for exclusive read. Any exception, including a missing file or denied access,
    ''' is reported as locked. The answer can change as soon as the stream is closed.
    ''' </summary>
    Private Shared Function IsFileLocked(filePath As String) As Boolean
        Try
            Using stream = File.Open(filePath, FileMode.Open, FileAccess.Read, FileShare.None)
                stream.Close()
            End Using
            Return False
        Catch ex As Exception
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Scans the heading row from column 1 to the column of the sheet's last used cell. An exact
    ''' case-insensitive match is returned at once. Otherwise the first column whose trimmed text
    ''' matches the trimmed heading is kept and used only if no exact match exists. Example:
    ''' searching "Name" with " Name" in column 2 and "name" in column 5 returns 5. Convert.ToString
    ''' turns an empty cell into an empty string, so Trim is safe.
    ''' </summary>
    Private Shared Function FindColumnIndex(worksheet As Worksheet, headingName As String, Optional headingRowIndex As Integer = 1) As Integer
        Dim lastUsedColumn As Integer = worksheet.Cells.SpecialCells(XlCellType.xlCellTypeLastCell).Column
        Dim trimmedHeadingName As String = headingName.Trim()
        Dim trimmedMatchColumn As Integer

        For columnIndex = 1 To lastUsedColumn
            Dim cellValue As String = Convert.ToString(worksheet.Cells(headingRowIndex, columnIndex).Value)

            If String.Equals(cellValue, headingName, StringComparison.OrdinalIgnoreCase) Then Return columnIndex

            If trimmedMatchColumn = 0 AndAlso String.Equals(cellValue.Trim(), trimmedHeadingName, StringComparison.OrdinalIgnoreCase) Then
                trimmedMatchColumn = columnIndex
            End If
        Next

        If trimmedMatchColumn > 0 Then Return trimmedMatchColumn

        ' No exact or trimmed match in the heading row is an error, not a zero or -1 result.
        Throw New Exception(String.Format(WP(), worksheet.Name, headingName))
    End Function

    ''' <summary>
    ''' Compares the workbookName argument with each sheet's name. Sheets that do not match are
    ''' released at once. The matching sheet is handed back through worSht without being released,
    ''' so the caller owns it. The Sheets collection is released in Finally on every path, including
    ''' exceptions.
    ''' </summary>
    Private Shared Function TryFindWorksheet(ByVal workbookName As String, ByVal XLBook As Workbook, Optional ByRef worSht As Worksheet = Nothing) As Boolean
        Dim workSheets As Sheets = Nothing

        Try
            workSheets = XLBook.Worksheets
            For Each sheet As Worksheet In workSheets
                If sheet.Name = workbookName Then
                    worSht = sheet
                    Return True
                Else
                    Runtime.InteropServices.Marshal.ReleaseComObject(sheet)
                End If
            Next
            Return False
        Finally
            If Not (workSheets Is Nothing) Then Runtime.InteropServices.Marshal.ReleaseComObject(workSheets)
        End Try
    End Function

    Private Shared Function ToApiVector3D(nv As System.Windows.Media.Media3D.Vector3D) As API_Interface.Geometry.Vector3D
        Return New API_Interface.Geometry.Vector3D(nv.X, nv.Y, nv.Z)
    End Function

    Private Shared Function ToWpfVector3D(nv As SharpDX.Vector3) As System.Windows.Media.Media3D.Vector3D
        Return New System.Windows.Media.Media3D.Vector3D(nv.X, nv.Y, nv.Z)
    End Function

    ''' <summary>
    ''' Each Double component narrows to Single, so precision beyond float range and digits is lost.
    ''' </summary>
    Private Shared Function ToSharpDXVector3(nv As System.Windows.Media.Media3D.Vector3D) As SharpDX.Vector3
        Return New SharpDX.Vector3(CSng(nv.X), CSng(nv.Y), CSng(nv.Z))
    End Function

    ''' <summary>
    ''' Nothing, or text equal to WC(), gives 0. Any conversion failure, such as "abc", is caught
    ''' and also gives 0. CDec parses strings with the current culture.
    ''' </summary>
    Private Function ToDecimalOrZero(o As Object) As Decimal
        Try
            Return If(o Is Nothing OrElse o.ToString = WC(), 0, CDec(o))
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Any value CBool cannot convert, such as "maybe", gives False instead of an exception.
    ''' </summary>
    Private Function ToBooleanOrFalse(o As Object) As Boolean
        Try
            Return CBool(o)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Trailing zeros are trimmed only when the text contains the culture's decimal separator, so
    ''' whole numbers keep their zeros. Examples: 12.500D gives "12.5", 3.000D gives "3" after the
    ''' bare separator is trimmed, and 100D stays "100".
    ''' </summary>
    Private Shared Function FormatDecimalTrimmed(number As Decimal) As String
        Dim sep = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
        Dim numStr = number.ToString(Globalization.CultureInfo.CurrentCulture)
        If numStr.Contains(sep) Then
            Return numStr.TrimEnd(CChar("0")).TrimEnd(sep.ToCharArray)
        End If
        Return numStr
    End Function

    ''' <summary>
    ''' True only when the text parses and CStr of the parsed value gives back exactly the same
    ''' text. So "1.50" and " 5" return False, because they come back as "1.5" and "5". Both steps
    ''' use the current culture.
    ''' </summary>
    Private Shared Function IsNumericText(str As String) As Boolean
        Dim doubleVal As Double
        If Double.TryParse(str, doubleVal) Then
            Return str = CStr(doubleVal)
        End If
        Return False
    End Function

#End Region ' IFC Member Topology Library Helpers

#Region "Dynamic Bolt Sets"

    ''' <summary>
    ''' Creates the parameter file if absent and loads it. Failures are logged and shown to the user
    ''' but not rethrown, so the caller goes on with whatever the library held before.
    ''' </summary>
    Private Sub LoadParameterLibrary()
        Try
            BoltParameterFile.EnsureFileExists(FP())
            AppGlobals.ViewModel.BoltParameterLibrary.LoadFromFile(FP())
        Catch ex As Exception
            AppGlobals.LoggerFor(Resources2.ResourceStrings.Sa()).[Error](ex, FQ())
            MessageBox.Show(Me, FR() & Environment.NewLine & ex.Message, FS(), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The order matters: members are reset, then the bolt library is loaded before any Resolve
    ''' call. The backmark groups and splice library load next, then each design group resolves
    ''' parameters from its BoltDia. Finally the resolved values are pushed onto tower IFC members
    ''' and the cached canonical and replay members for every variant. Unlike LoadParameterLibrary,
    ''' this method does not catch exceptions; OnRefreshLibraryClicked handles them.
    ''' </summary>
    Friend Sub InitializeBoltParameters()
        ResetIfcMembers()
        BoltParameterFile.EnsureFileExists(FP())
        AppGlobals.ViewModel.BoltParameterLibrary.LoadFromFile(FP())
        LoadAngleBackmarkGroups(BG(), True)
        LoadSpliceConnectionLibraryFromFile(IJ(), True)
        If AppGlobals.ViewModel.DesignGroupsList IsNot Nothing Then
            For Each designGroupGrid As DesignGroup In AppGlobals.ViewModel.DesignGroupsList
                If designGroupGrid Is Nothing Then Continue For
                designGroupGrid.BoltParameters = AppGlobals.ViewModel.BoltParameterLibrary.Resolve(designGroupGrid.BoltDia)
            Next
        End If

        ApplyBoltParameters(AppGlobals.ViewModel.TowerIFCMembers)
        For Each canonicalMembers In _ifcMemberTopologyCanonicalMembersByVariant.Values
            ApplyBoltParameters(canonicalMembers)
        Next
        For Each replayMemberByPath In _ifcMemberTopologyReplayMembersByVariant.Values
            ApplyBoltParameters(replayMemberByPath.Values)
        Next
    End Sub

    Friend Sub ResetIfcMembers()
        ResetMirilioContext(FT())
    End Sub

    ''' <summary>
    ''' Members that are null or have no design group are skipped. The rest get parameters resolved
    ''' from their own group's BoltDia.
    ''' </summary>
    Private Sub ApplyBoltParameters(panelMembers As IEnumerable(Of Pat_IFC_Member))
        If panelMembers Is Nothing Then Return

        For Each panelMember As Pat_IFC_Member In panelMembers
            If panelMember?.DesignGroupData Is Nothing Then Continue For
            panelMember.ApplyBoltParameters(AppGlobals.ViewModel.BoltParameterLibrary.Resolve(panelMember.DesignGroupData.BoltDia))
        Next
    End Sub

    ''' <summary>
    ''' Ignores senders that are not a MirilioSettingsWindow, and returns while the progress worker
    ''' is busy, so two refreshes never overlap. InitializeBoltParameters runs on the UI thread
    ''' before the dialog opens. On any exception the members are reset, the stored window is
    ''' cleared, and the error is logged and shown.
    ''' </summary>
    Private Sub OnRefreshLibraryClicked(sender As Object, e As EventArgs)
        Dim mirilioSettingsWindow = TryCast(sender, MirilioSettingsWindow)
        If mirilioSettingsWindow Is Nothing OrElse _MirilioLibraryRefreshProgress.IsBusy Then Return

        mirilioSettingsWindow.SetRefreshState(True, FU())

        Try
            InitializeBoltParameters()
            ' When Pat_IFC_Member.ToMemberList yields no members, the refresh ends here and the progress
            ' dialog is never shown.
            If Not Pat_IFC_Member.ToMemberList(AppGlobals.ViewModel.TowerIFCMembers).Any() Then
                mirilioSettingsWindow.SetRefreshState(False, FV())
                Return
            End If

            ' Stored for OnRefreshCompleted, which has no other way to reach the window that
            ' started the refresh.
            _MirilioLibraryRefreshSettings = mirilioSettingsWindow
            ' The handlers are removed before being added so repeated refreshes do not attach them
            ' twice and run the rebuild twice.
            RemoveHandler _MirilioLibraryRefreshProgress.DoWork, AddressOf OnRefreshProgressDoWork
            RemoveHandler _MirilioLibraryRefreshProgress.RunWorkerCompleted, AddressOf OnRefreshCompleted
            AddHandler _MirilioLibraryRefreshProgress.DoWork, AddressOf OnRefreshProgressDoWork
            AddHandler _MirilioLibraryRefreshProgress.RunWorkerCompleted, AddressOf OnRefreshCompleted
            _MirilioLibraryRefreshProgress.ShowDialog(mirilioSettingsWindow)
        Catch ex As Exception
            ResetIfcMembers()
            _MirilioLibraryRefreshSettings = Nothing
            mirilioSettingsWindow.SetRefreshState(False, FW())
            AppGlobals.LoggerFor(Resources2.ResourceStrings.Se()).[Error](ex, FX())
            MessageBox.Show(mirilioSettingsWindow, FY() & Environment.NewLine & ex.Message, FZ(), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker thread and forwards each progress step from RebuildWithProgress to the
    ''' dialog.
    ''' </summary>
    Private Sub OnRefreshProgressDoWork(sender As Object, e As DoWorkEventArgs)
        RebuildWithProgress(Sub(percentProgress, taskName, taskStatus) _MirilioLibraryRefreshProgress.ReportProgress(percentProgress, taskName, taskStatus))
    End Sub

    ''' <summary>
    ''' Takes and clears the stored window first, so a later completion cannot act on a stale
    ''' window. On error or cancellation, members are reset and the user is told, with Ga() text
    ''' standing in when there is no exception. On success the rule catalog is reloaded before the
    ''' window's refresh state is cleared.
    ''' </summary>
    Private Sub OnRefreshCompleted(sender As Object, e As RunWorkerCompletedEventArgs)
        Dim mirilioSettingsWindow = _MirilioLibraryRefreshSettings
        _MirilioLibraryRefreshSettings = Nothing
        If mirilioSettingsWindow Is Nothing Then Return

        If e.[Error] IsNot Nothing OrElse e.Cancelled Then
            ResetIfcMembers()
            mirilioSettingsWindow.SetRefreshState(False, FW())

            Dim errorMessage As String = If(e.[Error]?.GetBaseException().Message, Ga())
            AppGlobals.LoggerFor(Resources2.ResourceStrings.SH()).[Error](e.[Error], Gb(), errorMessage)
            MessageBox.Show(mirilioSettingsWindow, FY() & Environment.NewLine & errorMessage, FZ(), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        AppGlobals.ViewModel.LoadRuleCatalog()
        mirilioSettingsWindow.SetRefreshState(False, Gc())
    End Sub

#End Region ' Dynamic Bolt Sets

#End Region ' IFC Member Topology Library

End Class
End Namespace
