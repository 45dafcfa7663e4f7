' Rebuilds the panel geometry of every tower combination by walking its levels in list order. Each
' level's panel code and slope ID are resolved against the view model's extension lists, and the
' level gets either one body panel or four corner leg panels. A per-combination
' ExtensionPlacementState carries elevation and girder widths from level to level, so levels must
' be processed in order, and the state is recreated for each combination. A leg combination that
' is followed by populated levels and whose four corners do not share one height clears every
' later level of that combination. ReportUnsupportedLegCombs then warns about that same condition
' once per distinct case.
Imports System.ComponentModel
Imports System.Text
Imports System.Windows
Imports System.Windows.Ink
Imports ClosedXML.Excel
Imports KeyCabinet
Imports MemberTopology
Imports AlreTor
Imports BelneRex.MainViewModel
Imports Serilog

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    ' Apply panel/slope propagation for all tower combs.
    Private Sub RebuildGeometry(Optional ByVal Refresh As Boolean = True)
        ' When the list is empty nothing is rebuilt, but the unsupported-leg report and the
        ' optional redraw below still run. SlopesList must hold at least one entry, since its
        ' first entry seeds the placement state and supplies default slope values.
        If AppGlobals.ViewModel.TowCombsList.Any Then
            ' Panel propagation loop for all rows of the TowerKeyCode table grid
            For Each _twCGrd As TowCombGrid In AppGlobals.ViewModel.TowCombsList

                ' Reset basic properties for stack propagation
                Dim extnPlacementState As ExtensionPlacementState = New ExtensionPlacementState(CDec(AppGlobals.ViewModel.SlopesList(0).BottomWebThickness), CDec(AppGlobals.ViewModel.SlopesList(0).BottomWebLength))
                ' ExtensionsHeight is reset for each combination and rewritten after each resolved
                ' level, so after the loop it holds the elevation reached in the last combination
                ' processed, or 0 if that one resolved no level.
                ExtensionsHeight = 0
                ' Once set it stays True for the rest of this combination, so every later level is
                ' cleared instead of built.
                Dim isLegCombIncomplete As Boolean = False
                ' Counts only levels whose slope resolved, so blank or unresolved levels do not
                ' use up a number; the count feeds the generated panel IDs.
                Dim towerCounter As Integer = 0

                ' Loop per tower code panel and slope element grid
                For _lvl As Integer = 0 To _twCGrd.TowCPanelsList.Count - 1
                    Dim _twCPGrid As TowCombPanelsGrid = _twCGrd.TowCPanelsList(_lvl)

                    ' Clear the rendering once an incomplete legged combination was rendered in a previous level
                    If isLegCombIncomplete Then
                        ' Unlike the other clearing branches, the pending girder is left as it is
                        ' here.
                        ClearPanelGeometry(_twCPGrid)
                    ElseIf String.IsNullOrWhiteSpace(_twCPGrid.TowPanel) OrElse String.IsNullOrWhiteSpace(_twCPGrid.TowSlope) Then
                        ' Clear rendering if some data from the level is missing
                        ClearPanelGeometry(_twCPGrid)
                        ' A blank level breaks the girder hand-off, so a girder recorded by the
                        ' body level above is not carried past it.
                        extnPlacementState.ClearPendingGirder()
                    Else
                        ' Slope IDs are matched by exact string equality, and the first matching
                        ' extension slope wins when IDs repeat.
                        Dim _slpGrd As SlopeGrid = AppGlobals.ViewModel.ExtnSlopesList.FirstOrDefault(Function(s) s.ID = _twCPGrid.TowSlope)

                        ' An ID with no matching extension slope is handled like blank input.
                        If _slpGrd Is Nothing Then
                            ClearPanelGeometry(_twCPGrid)
                            extnPlacementState.ClearPendingGirder()
                        Else
                            ' Copy the slope from the extension slope list to avoid modifying the original element
                            _twCPGrid.SlopeObj = CType(_slpGrd.Clone(), SlopeGrid)
                            ' The slope ID must contain a space or indexing the split throws; the
                            ' second segment is the slope number, so "ESlope 2" gives "2".
                            Dim curSlopeNumber As String = Split(_twCPGrid.SlopeObj.ID, " ")(1)
                            ' Incremented before the panel kind is known and before the panel
                            ' lookup can fail, so leg and body levels share one running count;
                            ' e.g. the third resolved level gets 3 whatever its kind.
                            towerCounter += 1

                            ' Only the bottom web thickness text is tested; when it equals
                            ' VR(1932), all five dimensions are taken from the first SlopesList
                            ' entry and written to the clone, not to the extension slope.
                            If _twCPGrid.SlopeObj.BwtText = VR(1932) Then
                                _twCPGrid.SlopeObj.BwtText = CStr(AppGlobals.ViewModel.SlopesList(0).BottomWebThickness)
                                _twCPGrid.SlopeObj.BwlText = CStr(AppGlobals.ViewModel.SlopesList(0).BottomWebLength)
                                _twCPGrid.SlopeObj.TwtText = CStr(AppGlobals.ViewModel.SlopesList(0).TopWebThickness)
                                _twCPGrid.SlopeObj.TwlText = CStr(AppGlobals.ViewModel.SlopesList(0).TopWebLength)
                                _twCPGrid.SlopeObj.seHeight = CStr(AppGlobals.ViewModel.SlopesList(0).Height)
                            End If

                            ' The panel code is tried as a leg combination code first, so a code
                            ' present in both lists is treated as a leg combination.
                            Dim legCombGrid As LegCombGrid = AppGlobals.ViewModel.LegCombsList.FirstOrDefault(Function(l) l.LegCode = _twCPGrid.TowPanel)

                            ' Render rest of the combination
                            If legCombGrid IsNot Nothing Then
                                ' Render the leg panel code since the selected key code represent a leg slope
                                _twCPGrid.PanelObj = Nothing
                                ' Always receives exactly four entries, one per corner, including
                                ' corners that are not rendered.
                                _twCPGrid.LegPanelsList = New List(Of PanelGrid)

                                ' Entries 0 to 3 are corners 1 to 4, with Nothing for corner codes
                                ' that match no extension panel.
                                Dim planInGrid = GetLegPanels(legCombGrid)
                                ' Both halves are read from the placement state before
                                ' ConsumePendingGirder is called with them, and all four corners
                                ' share these widths; e.g. a CurrentWidthTran of 0.8 gives 0.4.
                                Dim WidthOfGirderTran As Decimal = extnPlacementState.CurrentWidthTran / 2
                                Dim WidthOfGirderLong As Decimal = extnPlacementState.CurrentWidthLong / 2
                                extnPlacementState.ConsumePendingGirder(WidthOfGirderTran, WidthOfGirderLong)
                                ' Ends up as the corner outer dimension with the lowest BElev,
                                ' which decides the advance unless the combination is simple and
                                ' followed by later levels.
                                Dim MainPanelOuterDimForAdvance As Pat_Structure = Nothing
                                Dim ShouldAlignWithTowerBottom As Boolean
                                Dim ShouldAlignWithExtensionTop As Boolean

                                ' Render the rest of the panel codes by slope propagation
                                For j As Integer = 0 To 3
                                    ' Corner index j maps to Corner(j + 1); a missing corner gets
                                    ' a placeholder with the VR(265) pattern, so it is still added
                                    ' but skipped below.
                                    Dim _lGrd As PanelGrid = planInGrid(j)
                                    If _lGrd Is Nothing Then
                                        _lGrd = New PanelGrid(VR(265))
                                    End If
                                    ' A new grid is built instead of reusing the extension panel,
                                    ' so geometry and render flags set here do not change the
                                    ' shared ExtnPanelsList entry.
                                    Dim _lvlPanelGrd As PanelGrid = New PanelGrid(VR(265)) With {
                                            .PanelPattern = _lGrd.PanelPattern,
                                            .PanelHeight = _lGrd.PanelHeight,
                                            .StrPanelHeight = _lGrd.StrPanelHeight,
                                            .ExtnPanelCode = _lGrd.ExtnPanelCode
                                        }
                                    _twCPGrid.LegPanelsList.Add(_lvlPanelGrd)

                                    ' Corners with the VR(265) pattern or a height of zero or less
                                    ' stay in the list but are not rendered and take no part in
                                    ' the advance.
                                    If _lvlPanelGrd.PanelPattern = VR(265) OrElse _lvlPanelGrd.PanelHeight <= 0D Then
                                        _lvlPanelGrd.Render = False
                                        Continue For
                                    End If

                                    ' Re-Calculate the '[Slope]' Outer dim based on (iheight) and (slopes)
                                    _lvlPanelGrd.OuterDim = extnPlacementState.CreateStructure(CDec(_twCPGrid.SlopeObj.BwtText), CDec(_twCPGrid.SlopeObj.BwlText), CDec(_twCPGrid.SlopeObj.TwtText), CDec(_twCPGrid.SlopeObj.TwlText), CDec(_twCPGrid.SlopeObj.seHeight), _lvlPanelGrd.PanelHeight)

                                    ' Strict less-than keeps the first corner among equal values;
                                    ' e.g. BElev values -3, -5, -5 keep the second corner's
                                    ' dimension.
                                    If MainPanelOuterDimForAdvance Is Nothing OrElse _lvlPanelGrd.OuterDim.BElev < MainPanelOuterDimForAdvance.BElev Then
                                        MainPanelOuterDimForAdvance = _lvlPanelGrd.OuterDim
                                    End If

                                    _lvlPanelGrd.WidthOfGirderTran = WidthOfGirderTran
                                    _lvlPanelGrd.WidthOfGirderLong = WidthOfGirderLong

                                    Try
                                        Dim SldNode As String = If(_lGrd.IsBodySlopeAdded, _lGrd.BodySlopeNode, VR(265))
                                        ' Values equal to either VR text become zero, and anything
                                        ' else is converted to Decimal inside the Try, so
                                        ' non-numeric text ends in the Catch below.
                                        Dim SldWidthTran As Decimal = If(_lGrd.BodySlopeWidTran = VR(1932) Or _lGrd.BodySlopeWidTran = VR(265), 0, _lGrd.BodySlopeWidTran)
                                        Dim SldHgtTran As Decimal = If(_lGrd.BodySlopeHgtTran = VR(1932) Or _lGrd.BodySlopeHgtTran = VR(265), 0, _lGrd.BodySlopeHgtTran)
                                        ' The longitudinal width is derived from the outer
                                        ' dimension and the transverse width rather than read from
                                        ' the panel.
                                        Dim SldWidthLong As Decimal = Pat_Math.GetSlopeLongWidth(_lvlPanelGrd.OuterDim, SldWidthTran)
                                        Dim SldHgtLong As Decimal = If(_lGrd.BodySlopeHgtLong = VR(1932) Or _lGrd.BodySlopeHgtLong = VR(265), 0, _lGrd.BodySlopeHgtLong)

                                        ' The ID combines the slope number, the running level
                                        ' count and the 1-based corner; e.g. slope "ESlope 2",
                                        ' count 3, corner 4 feed 2, 3 and 4 into the VR(3401)
                                        ' format.
                                        _lvlPanelGrd.PanelID = String.Format(VR(3401), curSlopeNumber, towerCounter, j + 1)

                                        ' The corner number j + 1 is passed where the body path
                                        ' passes 0, and the redundant-member flag passed is the
                                        ' inverse of WithRedundants.
                                        _lvlPanelGrd.CreateGeometry(
                                                    _lvlPanelGrd.PanelPattern, My.Settings.DefLibPath,
                                                    CDec(_lvlPanelGrd.OuterDim.BWT), CDec(_lvlPanelGrd.OuterDim.BWL),
                                                    CDec(_lvlPanelGrd.OuterDim.TWT), CDec(_lvlPanelGrd.OuterDim.TWL),
                                                    CDec(_lvlPanelGrd.OuterDim.BElev), CDec(_lvlPanelGrd.OuterDim.TElev),
                                                    _lvlPanelGrd.WidthOfGirderTran, _lvlPanelGrd.WidthOfGirderLong, j + 1, 0D, 0D, False, VR(265), 0D,
                                                    VR(1932), 0D, 0D, 0D, 0D,
                                                    SldNode, SldWidthTran, SldHgtTran, SldWidthLong, SldHgtLong,
                                                    Nothing, Not AppGlobals.ViewModel.WithRedundants, False)

                                        ' Render is switched on only after CreateGeometry returns
                                        ' without throwing.
                                        _lvlPanelGrd.Render = True

                                    Catch ex As Exception

                                        ' A failing corner is reported and blanked, but the
                                        ' remaining corners and levels are still processed.
                                        ResetGhostBodySlope(_lGrd, ex)

                                        Dim _msg As String = String.Format(VR(3403),
                                                                       _twCPGrid.SlopeObj.ID,
                                                                       _twCPGrid.TowPanelID, j + 1,
                                                                       _lvlPanelGrd.PanelPattern,
                                                                       VR(1857), VR(1857), ex.Message)
                                        AppGlobals.LoggerFor(VR(2040)).Error(ex, _msg)
                                        ' MsgBox blocks until dismissed, so each failing corner
                                        ' shows its own dialog during one rebuild.
                                        MsgBox(_msg, MsgBoxStyle.Critical, VR(16))

                                        ' Setting the VR(265) pattern leaves this corner in the
                                        ' same state as one skipped at the pattern check.
                                        _lvlPanelGrd.PanelPattern = VR(265)
                                        _lvlPanelGrd.Render = False
                                    End Try
                                Next

                                ' These are the same two tests ReportUnsupportedLegCombs applies,
                                ' so a level that stops this combination is one that the report
                                ' also considers.
                                ShouldAlignWithTowerBottom = HasLaterPanels(_twCGrd, _lvl)
                                ShouldAlignWithExtensionTop = IsSimpleLegComb(legCombGrid)

                                ' If no corner got an outer dimension, the elevation does not
                                ' advance for this level.
                                If MainPanelOuterDimForAdvance IsNot Nothing Then
                                    ' First cannot fail here, because a non-Nothing
                                    ' MainPanelOuterDimForAdvance means at least one corner got an
                                    ' outer dimension.
                                    If ShouldAlignWithTowerBottom AndAlso ShouldAlignWithExtensionTop Then
                                        extnPlacementState.AdvanceToBottom(_twCPGrid.LegPanelsList.First(Function(p) p.OuterDim IsNot Nothing).OuterDim)
                                    Else
                                        extnPlacementState.AdvanceToBottom(MainPanelOuterDimForAdvance)
                                    End If
                                End If

                                ' This level is still built and advanced, but every later level of
                                ' the combination is cleared; e.g. corner heights 3, 3, 4, 3 with
                                ' a populated level after it set the flag.
                                If ShouldAlignWithTowerBottom AndAlso Not ShouldAlignWithExtensionTop Then
                                    isLegCombIncomplete = True
                                End If
                            Else
                                ' Render the body/stub panel code since the selected key code represent a main/brace panel
                                Dim _lGrd As PanelGrid = AppGlobals.ViewModel.ExtnPanelsList.FirstOrDefault(Function(p) p.ExtnPanelCode = _twCPGrid.TowPanel)

                                ' The Continue skips the ExtensionsHeight update and the
                                ' StubLegsList reset below, though the level count was already
                                ' incremented.
                                If _lGrd Is Nothing Then
                                    ClearPanelGeometry(_twCPGrid)
                                    extnPlacementState.ClearPendingGirder()
                                    Continue For
                                End If

                                ' Set to Nothing here, whereas ClearPanelGeometry leaves an empty
                                ' list, so code reading LegPanelsList sees both forms.
                                _twCPGrid.LegPanelsList = Nothing

                                ' Render starts False and is switched on only after geometry
                                ' succeeds, so every early exit below leaves the panel hidden;
                                ' StrPanelHeight is rebuilt from the numeric height.
                                _twCPGrid.PanelObj = New PanelGrid(VR(265)) With {
                                    .PanelPattern = _lGrd.PanelPattern,
                                    .PanelHeight = _lGrd.PanelHeight,
                                    .StrPanelHeight = CStr(_lGrd.PanelHeight),
                                    .ExtnPanelCode = _lGrd.ExtnPanelCode,
                                    .Render = False
                                }

                                If _twCPGrid.PanelObj.PanelPattern <> VR(265) Then
                                    ' Panels of type VR(1928) are built even with a height of zero
                                    ' or less.
                                    If _twCPGrid.PanelObj.PanelHeight > 0D OrElse _lGrd.PanelType = VR(1928) Then

                                        ' Panels whose type contains VR(3537) are built only when
                                        ' both girder widths are positive; when this test fails,
                                        ' no outer dimension is set and the elevation does not
                                        ' advance.
                                        If InStr(_lGrd.PanelType, VR(3537)) = 0 OrElse (_lGrd.WidthOfGirderTran > 0D AndAlso _lGrd.WidthOfGirderLong > 0D) Then
                                            ' Re-Calculate the '[Slope]' Outer dim based on (IHeight) and (slopes)
                                            _twCPGrid.PanelObj.OuterDim = extnPlacementState.CreateStructure(CDec(_twCPGrid.SlopeObj.BwtText), CDec(_twCPGrid.SlopeObj.BwlText), CDec(_twCPGrid.SlopeObj.TwtText), CDec(_twCPGrid.SlopeObj.TwlText), CDec(_twCPGrid.SlopeObj.seHeight), _twCPGrid.PanelObj.PanelHeight)
                                            ' The advance happens before CreateGeometry, so the
                                            ' elevation moves even when geometry creation fails in
                                            ' the Try.
                                            extnPlacementState.AdvanceToBottom(_twCPGrid.PanelObj.OuterDim)

                                            Try
                                                Dim SldNode As String = If(_lGrd.IsBodySlopeAdded, _lGrd.BodySlopeNode, VR(265))
                                                Dim SldWidthTran As Decimal = If(_lGrd.BodySlopeWidTran = VR(1932) Or _lGrd.BodySlopeWidTran = VR(265), 0, _lGrd.BodySlopeWidTran)
                                                Dim SldHgtTran As Decimal = If(_lGrd.BodySlopeHgtTran = VR(1932) Or _lGrd.BodySlopeHgtTran = VR(265), 0, _lGrd.BodySlopeHgtTran)
                                                Dim SldWidthLong As Decimal = Pat_Math.GetSlopeLongWidth(_twCPGrid.PanelObj.OuterDim, SldWidthTran)
                                                Dim SldHgtLong As Decimal = If(_lGrd.BodySlopeHgtLong = VR(1932) Or _lGrd.BodySlopeHgtLong = VR(265), 0, _lGrd.BodySlopeHgtLong)

                                                ' Body IDs carry no corner number; e.g. "ESlope 2"
                                                ' at count 1 feeds 2 and 1 into the VR(3402) format.
                                                _twCPGrid.PanelObj.PanelID = String.Format(VR(3402), curSlopeNumber, towerCounter)

                                                ' Unlike the leg path, the girder widths come
                                                ' straight from the extension panel rather than
                                                ' being halved from the placement state.
                                                _twCPGrid.PanelObj.CreateGeometry(
                                                            _twCPGrid.PanelObj.PanelPattern, My.Settings.DefLibPath,
                                                            CDec(_twCPGrid.PanelObj.OuterDim.BWT), CDec(_twCPGrid.PanelObj.OuterDim.BWL),
                                                            CDec(_twCPGrid.PanelObj.OuterDim.TWT), CDec(_twCPGrid.PanelObj.OuterDim.TWL),
                                                            CDec(_twCPGrid.PanelObj.OuterDim.BElev), CDec(_twCPGrid.PanelObj.OuterDim.TElev),
                                                            _lGrd.WidthOfGirderTran, _lGrd.WidthOfGirderLong, 0, 0D, 0D, False, VR(265), 0D,
                                                            VR(1932), 0D, 0D, 0D, 0D,
                                                            SldNode, SldWidthTran, SldHgtTran, SldWidthLong, SldHgtLong,
                                                            Nothing, Not AppGlobals.ViewModel.WithRedundants, False)

                                                _twCPGrid.PanelObj.Render = True

                                            Catch ex As Exception

                                                ResetGhostBodySlope(_lGrd, ex)

                                                ' This message names the combination where the
                                                ' leg-path message names the slope.
                                                Dim _msg As String = String.Format(VR(3405),
                                                                               _twCGrd.TCName, _twCPGrid.TowPanelID,
                                                                               _twCPGrid.PanelObj.PanelPattern,
                                                                               VR(1857), VR(1857), ex.Message)
                                                AppGlobals.LoggerFor(VR(2040)).Error(ex, _msg)
                                                MsgBox(_msg, MsgBoxStyle.Critical, VR(16))

                                                _twCPGrid.PanelObj.PanelPattern = VR(265)
                                                _twCPGrid.PanelObj.Render = False
                                            End Try
                                        End If
                                    End If
                                End If

                                ' This is decided from the extension panel alone, whether or not
                                ' geometry was built. Only a panel whose type contains VR(3537)
                                ' with both widths positive leaves a pending girder; any other
                                ' body panel clears it.
                                If (InStr(_lGrd.PanelType, VR(3537)) <> 0) AndAlso (_lGrd.WidthOfGirderTran > 0D AndAlso _lGrd.WidthOfGirderLong > 0D) Then
                                    extnPlacementState.SetPendingGirder(_lGrd.WidthOfGirderTran, _lGrd.WidthOfGirderLong)
                                Else
                                    extnPlacementState.ClearPendingGirder()
                                End If
                            End If

                            ' Updated after every resolved level, leg or body, so it tracks the
                            ' placement state as it advances.
                            ExtensionsHeight = extnPlacementState.CurrentElevation
                            ' Replaced with a new empty list on every resolved level, so each such
                            ' level leaves it empty.
                            AppGlobals.ViewModel.StubLegsList = New List(Of Pat_IFC_Member)
                        End If
                    End If
                Next _lvl
                ' Stored with the sign flipped; e.g. a final elevation of -12.5 gives an
                ' ExtnHeight of 12.5.
                _twCGrd.ExtnHeight = -extnPlacementState.CurrentElevation
            Next
        End If

        ' Runs even with no combinations; the stored warning keys are then replaced by an empty
        ' set, unless a file is opening.
        ReportUnsupportedLegCombs()

        If Refresh Then
            ' With Refresh False the panels are rebuilt but not redrawn.
            RefreshDrawing(True, True)
        End If

    End Sub

    ''' <summary>
    ''' Hides and detaches a level's geometry, and ignores a Nothing grid. Render flags are switched
    ''' off before the references are dropped, so any other holder of those objects sees them
    ''' hidden. The level ends with PanelObj Nothing and an empty, non-Nothing LegPanelsList.
    ''' </summary>
    Private Shared Sub ClearPanelGeometry(grid As TowCombPanelsGrid)
        If grid Is Nothing Then
            Return
        End If

        If grid.PanelObj IsNot Nothing Then
            grid.PanelObj.Render = False
        End If

        If grid.LegPanelsList IsNot Nothing Then
            For Each pnlGrd In grid.LegPanelsList
                If pnlGrd IsNot Nothing Then
                    pnlGrd.Render = False
                End If
            Next
        End If

        grid.PanelObj = Nothing
        grid.LegPanelsList = New List(Of PanelGrid)
    End Sub

    ''' <summary>
    ''' Always returns four entries in corner order 1 to 4. Each entry is Nothing when the
    ''' combination is Nothing or its corner code matches no extension panel; otherwise it is the
    ''' first matching panel.
    ''' </summary>
    Private Shared Function GetLegPanels(legCombGrid As LegCombGrid) As List(Of PanelGrid)
        If legCombGrid Is Nothing Then
            Return New List(Of PanelGrid) From {Nothing, Nothing, Nothing, Nothing}
        End If

        Return New List(Of PanelGrid) From {
            AppGlobals.ViewModel.ExtnPanelsList.FirstOrDefault(Function(p) p.ExtnPanelCode = legCombGrid.Corner1),
            AppGlobals.ViewModel.ExtnPanelsList.FirstOrDefault(Function(p) p.ExtnPanelCode = legCombGrid.Corner2),
            AppGlobals.ViewModel.ExtnPanelsList.FirstOrDefault(Function(p) p.ExtnPanelCode = legCombGrid.Corner3),
            AppGlobals.ViewModel.ExtnPanelsList.FirstOrDefault(Function(p) p.ExtnPanelCode = legCombGrid.Corner4)
        }
    End Function

    ''' <summary>
    ''' True only when all four corners resolve and share the first corner's height; e.g. 3, 3, 3, 3
    ''' passes, 3, 3, 4, 3 fails, and one unmatched corner fails whatever the heights. Patterns are
    ''' not checked, so a corner with the VR(265) pattern still counts.
    ''' </summary>
    Private Shared Function IsSimpleLegComb(legCombGrid As LegCombGrid) As Boolean
        Dim planInGrid As List(Of PanelGrid) = GetLegPanels(legCombGrid)

        Return planInGrid.Count = 4 AndAlso
               Not planInGrid.Any(Function(panel) panel Is Nothing) AndAlso
               planInGrid.Skip(1).All(Function(panel) panel.PanelHeight = planInGrid(0).PanelHeight)
    End Function

    ''' <summary>
    ''' True when any level after the given index has both a panel code and a slope ID that are not
    ''' blank, without checking that they resolve; e.g. codes leg, blank, body checked at level 0
    ''' give True. A Nothing combination or list gives False.
    ''' </summary>
    Private Shared Function HasLaterPanels(towerCombGrid As TowCombGrid, level As Integer) As Boolean
        If towerCombGrid?.TowCPanelsList Is Nothing Then
            Return False
        End If

        Return towerCombGrid.TowCPanelsList.
            Skip(level + 1).
            Any(Function(panel) panel IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(panel.TowPanel) AndAlso Not String.IsNullOrWhiteSpace(panel.TowSlope))
    End Function

    ''' <summary>
    ''' Scans from the end for the last level with a non-blank panel code and reports whether that
    ''' code is a leg combination code; the slope is not looked at. E.g. codes A, L, blank with L a
    ''' leg code give True, and L, A give False.
    ''' </summary>
    Private Shared Function HasLegCombPanel(towerCombGrid As TowCombGrid) As Boolean
        If towerCombGrid?.TowCPanelsList Is Nothing Then
            Return False
        End If

        For level As Integer = towerCombGrid.TowCPanelsList.Count - 1 To 0 Step -1
            Dim towerPanel As TowCombPanelsGrid = towerCombGrid.TowCPanelsList(level)

            If towerPanel IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(towerPanel.TowPanel) Then
                Return AppGlobals.ViewModel.LegCombsList.Any(Function(leg) leg.LegCode = towerPanel.TowPanel)
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Combines the combination name, the level's panel ID, the leg code, the four corner codes,
    ''' the corner summary and the codes of later populated levels, so a change in any of these
    ''' gives a new key and a fresh warning. legCombGrid must not be Nothing, and level must be in
    ''' range.
    ''' </summary>
    Private Shared Function BuildWarningKey(towerCombGrid As TowCombGrid,
                                            level As Integer,
                                            legCombGrid As LegCombGrid) As String
        ' Later levels use the same populated test as HasLaterPanels and are joined in list order
        ' with VR(2044).
        Dim upperPanels As String = String.Join(VR(2044),
                                               towerCombGrid.TowCPanelsList.
                                                   Skip(level + 1).
                                                   Where(Function(panel) panel IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(panel.TowPanel) AndAlso Not String.IsNullOrWhiteSpace(panel.TowSlope)).
                                                   Select(Function(panel) panel.TowPanel))
        Dim planSummary As String = DescribePanels(legCombGrid)

        Return String.Format(VR(2042),
                             towerCombGrid.TCName,
                             towerCombGrid.TowCPanelsList(level).TowPanelID,
                             legCombGrid.LegCode,
                             legCombGrid.Corner1,
                             legCombGrid.Corner2,
                             legCombGrid.Corner3,
                             legCombGrid.Corner4,
                             planSummary,
                             upperPanels)
    End Function

    ''' <summary>
    ''' Adds one part per corner with its 1-based number. Resolved corners also add their code and
    ''' height, while unmatched ones use the VR(3987) format; the parts are joined with VR(2038).
    ''' </summary>
    Private Shared Function DescribePanels(legCombGrid As LegCombGrid) As String
        Dim planInGrid As List(Of PanelGrid) = GetLegPanels(legCombGrid)
        Dim parts As New List(Of String)()

        For idx As Integer = 0 To planInGrid.Count - 1
            Dim panelGrid As PanelGrid = planInGrid(idx)

            If panelGrid Is Nothing Then
                parts.Add(String.Format(VR(3987), idx + 1))
            Else
                parts.Add(String.Format(VR(3988), idx + 1, panelGrid.ExtnPanelCode, panelGrid.PanelHeight))
            End If
        Next

        Return String.Join(VR(2038), parts)
    End Function

    ''' <summary>
    ''' Warns about leg combinations that are followed by populated levels but are not simple, which
    ''' is where RebuildGeometry stops building. Each distinct case is shown once while it persists,
    ''' and keys not seen in a pass are dropped, so a case that disappears and returns warns again.
    ''' </summary>
    Private Sub ReportUnsupportedLegCombs()
        ' While a file is opening nothing is checked, and the stored keys are left untouched.
        If IsOpeningFile OrElse AppGlobals.ViewModel?.TowCombsList Is Nothing Then
            Return
        End If

        Dim currentWarningKeys As New HashSet(Of String)()
        Dim currentWarnings As New List(Of String)()

        For Each towerCombGrid As TowCombGrid In AppGlobals.ViewModel.TowCombsList
            If towerCombGrid?.TowCPanelsList Is Nothing Then
                Continue For
            End If

            For level As Integer = 0 To towerCombGrid.TowCPanelsList.Count - 1
                Dim towerPanel As TowCombPanelsGrid = towerCombGrid.TowCPanelsList(level)

                If towerPanel Is Nothing OrElse String.IsNullOrWhiteSpace(towerPanel.TowPanel) Then
                    Continue For
                End If

                ' Every level is checked, whether or not its slope resolves or an earlier level
                ' already stopped the combination, so one combination can give several warnings.
                Dim legCombGrid As LegCombGrid = AppGlobals.ViewModel.LegCombsList.
                    FirstOrDefault(Function(leg) leg.LegCode = towerPanel.TowPanel)

                If legCombGrid Is Nothing Then
                    Continue For
                End If

                If Not HasLaterPanels(towerCombGrid, level) OrElse
                   IsSimpleLegComb(legCombGrid) Then
                    Continue For
                End If

                Dim warningKey As String = BuildWarningKey(towerCombGrid, level, legCombGrid)
                currentWarningKeys.Add(warningKey)

                ' Compared against the keys from the previous call, so only cases not already
                ' reported are added to the message.
                If Not _UnsupportedNonTerminalLegCombWarningKeys.Contains(warningKey) Then
                    currentWarnings.Add(String.Format(VR(2041),
                                                      towerCombGrid.TCName,
                                                      towerPanel.TowPanelID,
                                                      legCombGrid.LegCode,
                                                      DescribePanels(legCombGrid)))
                End If
            Next
        Next

        ' The set is replaced rather than merged, so after this call it holds exactly the keys
        ' found in this pass.
        _UnsupportedNonTerminalLegCombWarningKeys.Clear()

        For Each warningKey In currentWarningKeys
            _UnsupportedNonTerminalLegCombWarningKeys.Add(warningKey)
        Next

        If currentWarnings.Count = 0 Then
            Return
        End If

        ' All new warnings share one dialog, joined by VR(1857) after the VR(2043) header.
        MessageBox.Show(VR(2043) & String.Join(VR(1857), currentWarnings),
                        VR(50),
                        MessageBoxButton.OK,
                        MessageBoxImage.Warning)
    End Sub

    ''' <summary>
    ''' Routes an error line to one of two builders and can set warningMsg through ByRef. It returns
    ''' True only when rowMode and includeWarning are both set, and then nothing is appended; every
    ''' other case appends a blank line and errorMsg and returns False. When includeWarning is
    ''' False, warningMsg is left unchanged.
    ''' </summary>
    Private Shared Function AppendWarningLine(ByVal rowMode As Boolean, ByVal includeWarning As Boolean, ByRef warningMsg As String,
                                              ByVal txtTowerKeyCode As StringBuilder, ByVal txtAllCalC As StringBuilder, ByVal errorMsg As String) As Boolean
        If rowMode Then
            If includeWarning Then
                warningMsg = VR(16)
                Return True
            End If
            txtTowerKeyCode.AppendLine()
            txtTowerKeyCode.AppendLine(errorMsg)
        Else
            ' Outside row mode the warning text is set and the line is still appended.
            If includeWarning Then warningMsg = VR(2045)
            txtAllCalC.AppendLine()
            txtAllCalC.AppendLine(errorMsg)
        End If

        Return False

    End Function

End Class
End Namespace
