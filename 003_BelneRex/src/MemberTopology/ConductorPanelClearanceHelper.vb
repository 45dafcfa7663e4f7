' Turns slope grids and comb rows into stacked RasterProfile bands of millimetre levels and
' half-widths, and checks cable sample heights against a required release height. BuildBands
' stacks the slope bands, where each slope starts at the last level of the one before, then
' appends the comb bands. Flat comb rows do not become bands; they are kept as level markers and
' merged into the nearest comb bands by row index. Problems are reported by adding messages to a
' shared warnings list rather than by throwing. ClearanceCalculator keeps the lowest adjusted
' sample height and reports it as a finding only when it falls below the required height.
Imports AlreTor
Imports Resources2
Imports BelneRex

Namespace MemberTopology
    Friend Module TowBandBuilder

        ''' <summary>
        ''' Grid values are multiplied by this factor, so every level and half-width in a band is in
        ''' millimetres.
        ''' </summary>
        Private Const MillimetresPerMetre = 1000.0
        ''' <summary>
        ''' Used both on millimetre values (AreClose, IsUsablePanel, flat-row detection) and on
        ''' unscaled metre values (the slope height mismatch check), so its effective size differs
        ''' between those checks.
        ''' </summary>
        Private Const Tolerance = 0.001

        ''' <summary>
        ''' Slope bands come first in the result, and comb bands follow in row order; a Nothing comb
        ''' simply yields the slope bands alone.
        ''' </summary>
        Friend Function BuildBands(ByVal slopes As IEnumerable(Of MainViewModel.SlopeGrid),
                                   ByVal comb As MainViewModel.TowCombGrid, ByVal topWidth As Double,
                                   ByVal warnings As List(Of String)) As List(Of RasterProfile)
            Dim bands = BuildSlopeBands(slopes, topWidth, warnings)

            If comb Is Nothing Then Return bands

            bands.AddRange(BuildCombBands(comb, warnings))
            Return bands
        End Function

        ''' <summary>
        ''' Slopes are stacked bottom to top in list order, with each slope starting at the last
        ''' level of the previous one.
        ''' </summary>
        Private Function BuildSlopeBands(ByVal slopes As IEnumerable(Of MainViewModel.SlopeGrid), ByVal topWidth As Double,
                                         ByVal warnings As List(Of String)) As List(Of RasterProfile)
            Dim bands As New List(Of RasterProfile)

            If slopes Is Nothing Then
                AddWarning(warnings, ResourceStrings.NoSlopeGridsWarning)
                Return bands
            End If

            Dim slopeList = slopes.ToList
            If Not slopeList.Any Then
                AddWarning(warnings, ResourceStrings.NoSlopeGridsWarning)
                Return bands
            End If

            ' Running base level in millimetres; it only advances for slopes that produce a band,
            ' so a skipped slope adds no height.
            Dim baseLevel = 0.0
            For index = 0 To slopeList.Count - 1
                Dim slope = slopeList(index)
                Dim rasterName = String.Format(ResourceStrings.SlopeRasterNameFormat, index + 1)
                If slope Is Nothing Then
                    AddWarning(warnings, String.Format(ResourceStrings.EmptySlopeGridWarning, rasterName))
                    Continue For
                End If

                ' Fewer than two levels means no height span, for example a slope with zero height
                ' and no panels, whose single base level survives deduplication.
                Dim levels = BuildSlopeLevels(slope, rasterName, warnings, baseLevel)
                If levels.Count < 2 Then
                    AddWarning(warnings, String.Format(ResourceStrings.SlopeLevelsMissingWarning, rasterName))
                    Continue For
                End If

                Dim lastPanel = If(slope.PanelsList Is Nothing, Nothing, slope.PanelsList.LastOrDefault)
                ' A last panel whose type matches TopPanelType exactly (ordinal, case-sensitive)
                ' replaces both top half-widths with topWidth.
                Dim hasTopPanel = (Not lastPanel Is Nothing AndAlso String.Equals(lastPanel.PanelType, ResourceStrings.TopPanelType, StringComparison.Ordinal))

                bands.Add(New RasterProfile With {
                      .RasterName = rasterName,
                      .XBottomHalfWidth = CDbl(slope.BottomWebThickness) * MillimetresPerMetre / 2,
                      .XTopHalfWidth = If(hasTopPanel, topWidth / 2, CDbl(slope.TopWebThickness) * MillimetresPerMetre / 2),
                      .YBottomHalfWidth = CDbl(slope.BottomWebLength) * MillimetresPerMetre / 2,
                      .YTopHalfWidth = If(hasTopPanel, topWidth / 2, CDbl(slope.TopWebLength) * MillimetresPerMetre / 2),
                      .Levels = levels})

                ' levels is sorted ascending, so Last is the highest level and becomes the next
                ' slope's base.
                baseLevel = levels.Last
            Next

            Return bands
        End Function

        ''' <summary>
        ''' Returns cumulative panel tops above baseLevel, e.g. base 0 with panels 2.0 and 3.0 m
        ''' gives 0, 2000, 5000.
        ''' </summary>
        Private Function BuildSlopeLevels(ByVal slope As MainViewModel.SlopeGrid, ByVal rasterName As String,
                                          ByVal warnings As List(Of String), ByVal baseLevel As Double) As List(Of Double)
            Dim levels As New List(Of Double) From {baseLevel}
            Dim panelHeightSum = 0.0
            Dim slopeHeight = slope.Height
            Dim topLevel = baseLevel + (slopeHeight * MillimetresPerMetre)

            If slope.PanelsList IsNot Nothing Then
                For Each panel In slope.PanelsList
                    ' Null panels and panels with zero or negative height add nothing to the
                    ' running sum.
                    If (panel Is Nothing) OrElse panel.PanelHeight <= 0 Then Continue For
                    panelHeightSum += CDbl(panel.PanelHeight)
                    levels.Add(baseLevel + (panelHeightSum * MillimetresPerMetre))
                Next
            End If

            ' With no usable panels, the slope's own height supplies the single top level.
            If levels.Count = 1 Then
                AddWarning(warnings, String.Format(ResourceStrings.SlopeWithoutPanelsWarning, rasterName))
                levels.Add(topLevel)
            ElseIf Math.Abs(panelHeightSum - slopeHeight) > Tolerance Then
                AddWarning(warnings, String.Format(ResourceStrings.SlopeHeightMismatchWarning, rasterName, panelHeightSum * MillimetresPerMetre, topLevel))
                levels.Add(topLevel)
            End If

            ' Negative levels are dropped here because stacked slopes never go below zero.
            Return NormalizeLevels(levels, False)
        End Function

        ''' <summary>
        ''' Each comb row becomes a band, becomes a marker when it has no height, or is skipped with
        ''' a warning.
        ''' </summary>
        Private Function BuildCombBands(ByVal comb As MainViewModel.TowCombGrid, ByVal warnings As List(Of String)) As List(Of RasterProfile)
            Dim bands As New List(Of RasterProfile)
            Dim markers As New List(Of LevelMarker)

            ' A comb without a panel list yields no bands and no warnings.
            If comb.TowCPanelsList Is Nothing Then Return bands

            For index = 0 To comb.TowCPanelsList.Count - 1
                Dim combPanel = comb.TowCPanelsList(index)
                ' The name is built before the null check so that the warning for an empty row can
                ' still name it.
                Dim rasterName = BuildCombRasterName(comb, combPanel, index)

                If combPanel Is Nothing Then
                    AddWarning(warnings, String.Format(ResourceStrings.EmptyCombPanelWarning, rasterName))
                    Continue For
                End If

                If String.IsNullOrWhiteSpace(combPanel.TowSlope) OrElse
                   String.IsNullOrWhiteSpace(combPanel.TowPanel) Then
                    AddWarning(warnings, String.Format(ResourceStrings.CombPanelIncompleteWarning, rasterName))
                    Continue For
                End If

                Dim band As RasterProfile = Nothing
                Dim marker As LevelMarker = Nothing
                ' A row is treated as a leg row if its type is the leg type (case-insensitive) or
                ' if it carries any leg list at all, even one with the wrong count.
                If String.Equals(combPanel.TowPanelType, ResourceStrings.LegPanelType, StringComparison.OrdinalIgnoreCase) OrElse
                   (Not combPanel.LegPanelsList Is Nothing) Then
                    If Not TryBuildLegBand(combPanel, index, rasterName, band, marker, warnings) Then Continue For
                Else
                    If Not TryBuildPanelBand(combPanel.PanelObj, index, rasterName, band, marker, warnings) Then Continue For
                End If

                ' A successful build sets either band or marker, depending on whether the row had
                ' height.
                If Not band Is Nothing Then bands.Add(band)
                If Not marker Is Nothing Then markers.Add(marker)
            Next

            ' Markers attach only to bands built from this comb; slope bands are not passed in.
            MergeLevelMarkers(bands, markers, warnings)

            ' Rows are visited in index order, so this sort keeps that order explicit after
            ' merging; OrderBy is stable for equal indices.
            Return bands.OrderBy(Function(item) item.ExtensionRowIndex).ToList
        End Function

        ''' <summary>
        ''' Returns False only for an unusable panel; a flat panel still succeeds but yields a
        ''' marker instead of a band.
        ''' </summary>
        Private Function TryBuildPanelBand(ByVal panel As MainViewModel.PanelGrid, ByVal rowIndex As Integer, ByVal rasterName As String,
                                           ByRef band As RasterProfile, ByRef marker As LevelMarker, ByVal warnings As List(Of String)) As Boolean
            If Not IsUsablePanel(panel, False) Then
                AddWarning(warnings, String.Format(ResourceStrings.InvalidCombPanelWarning, rasterName))
                Return False
            End If

            Dim baseLevel = CDbl(panel.BaseHeightZ) * MillimetresPerMetre
            Dim topLevel = CDbl(panel.TopHeightZ) * MillimetresPerMetre

            ' Base and top within 0.001 mm are treated as one level, which is recorded for
            ' MergeLevelMarkers.
            If Math.Abs(topLevel - baseLevel) < Tolerance Then
                marker = New LevelMarker With {
                    .RasterName = rasterName,
                    .RowIndex = rowIndex,
                    .Level = baseLevel}
                Return True
            End If

            ' When the base is not below the top, the width pairs are swapped so that the bottom
            ' half-widths always belong to the lower level.
            Dim rising = (baseLevel < topLevel)
            band = New RasterProfile With {
                .RasterName = rasterName,
                .XBottomHalfWidth = CDbl(If(rising, panel.BaseWidthX, panel.TopWidthX)) * MillimetresPerMetre / 2,
                .XTopHalfWidth = CDbl(If(rising, panel.TopWidthX, panel.BaseWidthX)) * MillimetresPerMetre / 2,
                .YBottomHalfWidth = CDbl(If(rising, panel.BaseWidthY, panel.TopWidthY)) * MillimetresPerMetre / 2,
                .YTopHalfWidth = CDbl(If(rising, panel.TopWidthY, panel.BaseWidthY)) * MillimetresPerMetre / 2,
                .Levels = NormalizeLevels(New List(Of Double) From {baseLevel, topLevel}, True),
                .ExtensionRowIndex = rowIndex}
            Return True
        End Function

        ''' <summary>
        ''' Accepts only exactly four usable leg panels that share one top; anything else gives
        ''' InvalidLegPanelsWarning, or LegPanelsMismatchWarning if only the tops differ.
        ''' </summary>
        Private Function TryBuildLegBand(ByVal combPanel As MainViewModel.TowCombPanelsGrid, ByVal rowIndex As Integer, ByVal rasterName As String,
                                         ByRef band As RasterProfile, ByRef marker As LevelMarker, ByVal warnings As List(Of String)) As Boolean
            If combPanel.LegPanelsList IsNot Nothing AndAlso combPanel.LegPanelsList.Count = 4 AndAlso
               Not combPanel.LegPanelsList.Any(Function(leg) Not IsUsablePanel(leg, True)) Then
                Dim referenceLeg = combPanel.LegPanelsList(0)
                ' Tops must agree in height and both top widths (within Tolerance in millimetres)
                ' because the band uses a single top taken from the first leg.
                If combPanel.LegPanelsList.Skip(1).Any(Function(leg) Not HaveSameTop(referenceLeg, leg)) Then
                    AddWarning(warnings, String.Format(ResourceStrings.LegPanelsMismatchWarning, rasterName))
                    Return False
                End If

                ' Supplies the bottom half-widths; OrderBy is stable, so the first of several
                ' equally low legs wins.
                Dim lowestLeg = combPanel.LegPanelsList.OrderBy(Function(leg) leg.BaseHeightZ).First
                Dim levels = combPanel.LegPanelsList.
                        Select(Function(leg) CDbl(leg.BaseHeightZ) * MillimetresPerMetre).ToList

                ' The four bases plus the shared top collapse to distinct sorted levels, e.g.
                ' bases 10, 10, 12, 12 m and top 20 m give 10000, 12000, 20000.
                levels.Add(CDbl(referenceLeg.TopHeightZ) * MillimetresPerMetre)
                levels = NormalizeLevels(levels, True)
                ' Only happens when every base coincides with the top, so the row is flat and
                ' becomes a marker.
                If levels.Count < 2 Then
                    marker = New LevelMarker With {
                        .RasterName = rasterName,
                        .RowIndex = rowIndex,
                        .Level = levels.FirstOrDefault}
                    Return True
                End If

                band = New RasterProfile With {
                    .RasterName = rasterName,
                    .XBottomHalfWidth = CDbl(lowestLeg.BaseWidthX) * MillimetresPerMetre / 2,
                    .XTopHalfWidth = CDbl(referenceLeg.TopWidthX) * MillimetresPerMetre / 2,
                    .YBottomHalfWidth = CDbl(lowestLeg.BaseWidthY) * MillimetresPerMetre / 2,
                    .YTopHalfWidth = CDbl(referenceLeg.TopWidthY) * MillimetresPerMetre / 2,
                    .Levels = levels,
                    .ExtensionRowIndex = rowIndex}
                Return True
            End If

            AddWarning(warnings, String.Format(ResourceStrings.InvalidLegPanelsWarning, rasterName))
            Return False
        End Function

        ''' <summary>
        ''' Rejects null, non-rendered, dimensionless, unnamed or zero-width panels, and panels
        ''' whose base lies above the top by more than Tolerance in millimetres; with requireLeg it
        ''' also demands the leg panel type.
        ''' </summary>
        Private Function IsUsablePanel(ByVal panel As MainViewModel.PanelGrid, ByVal requireLeg As Boolean) As Boolean
            Return Not ((panel Is Nothing) OrElse (Not panel.Render) OrElse (panel.OuterDim Is Nothing) OrElse
                        String.IsNullOrWhiteSpace(panel.PanelPattern) OrElse
                        String.IsNullOrWhiteSpace(panel.PanelID) OrElse
                        (CDbl(panel.BaseWidthX) <= 0) OrElse
                        (CDbl(panel.BaseWidthY) <= 0) OrElse
                        (CDbl(panel.TopWidthX) <= 0) OrElse
                        (CDbl(panel.TopWidthY) <= 0) OrElse
                        ((CDbl(panel.BaseHeightZ) * MillimetresPerMetre) > ((CDbl(panel.TopHeightZ) * MillimetresPerMetre) + Tolerance)) OrElse
                        (requireLeg AndAlso Not String.Equals(panel.PanelType, ResourceStrings.LegPanelType, StringComparison.OrdinalIgnoreCase)))
        End Function

        ''' <summary>
        ''' Compared in millimetres so that the same Tolerance applies as in level deduplication.
        ''' </summary>
        Private Function HaveSameTop(ByVal first As MainViewModel.PanelGrid, ByVal second As MainViewModel.PanelGrid) As Boolean
            Return (AreClose(CDbl(first.TopHeightZ) * MillimetresPerMetre, CDbl(second.TopHeightZ) * MillimetresPerMetre) AndAlso
            AreClose(CDbl(first.TopWidthX) * MillimetresPerMetre, CDbl(second.TopWidthX) * MillimetresPerMetre) AndAlso
            AreClose(CDbl(first.TopWidthY) * MillimetresPerMetre, CDbl(second.TopWidthY) * MillimetresPerMetre))
        End Function

        ''' <summary>
        ''' Adds each flat row's level to the nearest band below it and the nearest band above it by
        ''' row index, so neighbouring bands meet at that level.
        ''' </summary>
        Private Sub MergeLevelMarkers(ByVal bands As List(Of RasterProfile), ByVal markers As List(Of LevelMarker), ByVal warnings As List(Of String))
            For Each marker In markers
                ' Row 1 flat at 6000 between bands on rows 0 and 2 adds 6000 to both; a level
                ' already present within Tolerance is not added again.
                Dim lowerBand = bands.Where(Function(band) band.ExtensionRowIndex < marker.RowIndex).OrderByDescending(
                        Function(band) band.ExtensionRowIndex).FirstOrDefault
                Dim upperBand = bands.Where(Function(band) band.ExtensionRowIndex > marker.RowIndex).OrderBy(
                        Function(band) band.ExtensionRowIndex).FirstOrDefault

                ' A marker with no band on either side cannot be placed, so it is reported and
                ' dropped.
                If (lowerBand Is Nothing) AndAlso (upperBand Is Nothing) Then
                    AddWarning(warnings, String.Format(ResourceStrings.UnattachedLevelWarning, marker.RasterName))
                    Continue For
                End If

                If Not lowerBand Is Nothing Then AddDistinctLevel(lowerBand.Levels, marker.Level)
                If Not upperBand Is Nothing Then AddDistinctLevel(upperBand.Levels, marker.Level)
            Next

            ' Appended levels may be out of order, so each band is re-sorted and deduplicated;
            ' negatives are kept for comb bands.
            For Each band In bands
                band.Levels = NormalizeLevels(band.Levels, True)
            Next
        End Sub

        ''' <summary>
        ''' Fills gaps with defaults so a name can be built even for a null row: comb ID 0 if not
        ''' positive, a numbered slope name if blank, and the 1-based row number if the panel ID is
        ''' not positive.
        ''' </summary>
        Private Function BuildCombRasterName(ByVal comb As MainViewModel.TowCombGrid, ByVal combPanel As MainViewModel.TowCombPanelsGrid,
                                             ByVal index As Integer) As String
            Dim combId = If(comb.ID > 0, comb.ID, 0)
            Dim slopeName = If(combPanel Is Nothing OrElse String.IsNullOrWhiteSpace(combPanel.TowSlope), String.Format(ResourceStrings.CombSlopeNameFormat, index + 1), combPanel.TowSlope.Trim)
            Dim panelId = If(combPanel Is Nothing OrElse combPanel.TowPanelID <= 0, index + 1, combPanel.TowPanelID)
            Return String.Format(ResourceStrings.CombRasterNameFormat, combId, slopeName, panelId)
        End Function

        ''' <summary>
        ''' Sorting first means that, within a cluster of close values, the lowest is kept. For 0,
        ''' 0.0006, 0.0012, the middle one is dropped, while 0.0012 stays because it is compared
        ''' with 0, not with the dropped value.
        ''' </summary>
        Private Function NormalizeLevels(ByVal levels As IEnumerable(Of Double), ByVal allowNegative As Boolean) As List(Of Double)
            Dim result As New List(Of Double)
            If levels Is Nothing Then Return result

            For Each level In levels.OrderBy(Function(value) value)
                If allowNegative OrElse Not (level < 0) Then AddDistinctLevel(result, level)
            Next

            Return result
        End Function

        ''' <summary>
        ''' Checks against every existing value, not only the last one, so it works on unsorted
        ''' lists during marker merging.
        ''' </summary>
        Private Sub AddDistinctLevel(ByVal levels As List(Of Double), ByVal level As Double)
            If (levels Is Nothing) OrElse levels.Any(Function(existing) AreClose(existing, level)) Then Return
            levels.Add(level)
        End Sub

        Private Function AreClose(ByVal first As Double, ByVal second As Double) As Boolean
            Return Math.Abs(first - second) < Tolerance
        End Function

        ''' <summary>
        ''' A Nothing warnings list turns every warning into a no-op, so callers can pass Nothing to
        ''' ignore warnings.
        ''' </summary>
        Private Sub AddWarning(ByVal warnings As List(Of String), ByVal message As String)
            If warnings Is Nothing Then Return
            warnings.Add(message)
        End Sub

        ''' <summary>
        ''' Holds the level of a flat comb row until bands exist to attach it to.
        ''' </summary>
        Private Class LevelMarker
            Public Property RasterName As String
            Public Property RowIndex As Integer
            Public Property Level As Double
        End Class

    End Module

    ''' <summary>
    ''' Stores one targeted cable-sample evaluation with explicitly auditable release-height subterms.
    ''' </summary>
    Friend NotInheritable Class ConductorClearance
        Friend ReadOnly Property Sample As ConductorGeometrySample
            Get
                Return _sample
            End Get
        End Property

        Friend ReadOnly Property CalculatedHeight As Decimal
            Get
                Return _calculatedHeight
            End Get
        End Property

        Friend ReadOnly Property RequiredHeight As Decimal
            Get
                Return _requiredHeight
            End Get
        End Property

        ''' <summary>
        ''' Positive when the sample is below the required height, e.g. required 10 and calculated
        ''' 9.4 give 0.6; zero or negative means the sample clears.
        ''' </summary>
        Friend ReadOnly Property Deficit As Decimal
            Get
                Return _deficit
            End Get
        End Property

        ''' <summary>
        ''' Holds the combined ground and additional offset passed in by EvaluateConductors, not the
        ''' ground offset alone.
        ''' </summary>
        Friend ReadOnly Property GroundOffset As Decimal
            Get
                Return _groundOffset
            End Get
        End Property

        Friend ReadOnly Property AppliedSag As Decimal
            Get
                Return _appliedSag
            End Get
        End Property

        ''' <summary>
        ''' Deficit is fixed here once, so the object cannot change after construction.
        ''' </summary>
        Friend Sub New(ByVal sample As ConductorGeometrySample, ByVal calculatedHeight As Decimal, ByVal requiredHeight As Decimal,
                       ByVal groundOffset As Decimal, ByVal appliedSag As Decimal)
            _sample = sample
            _calculatedHeight = calculatedHeight
            _requiredHeight = requiredHeight
            _deficit = requiredHeight - calculatedHeight
            _groundOffset = groundOffset
            _appliedSag = appliedSag
        End Sub

        Private _sample As ConductorGeometrySample
        Private _calculatedHeight As Decimal
        Private _requiredHeight As Decimal
        Private _deficit As Decimal
        Private _groundOffset As Decimal
        Private _appliedSag As Decimal
    End Class

    ''' <summary>
    ''' Represents the evaluated state of one panel-level release-clearance check.
    ''' </summary>
    Friend NotInheritable Class ClearanceResult
        ''' <summary>
        ''' False when nothing could be checked, so WorstCandidate and Finding are both Nothing and
        ''' HasViolation is False.
        ''' </summary>
        Friend ReadOnly Property IsEvaluated As Boolean
            Get
                Return _isEvaluated
            End Get
        End Property

        Friend ReadOnly Property WorstCandidate As ConductorClearance
            Get
                Return _worstCandidate
            End Get
        End Property

        Friend ReadOnly Property Finding As ConductorClearance
            Get
                Return _finding
            End Get
        End Property

        ''' <summary>
        ''' Derived from Finding, which EvaluateConductors sets only when the worst height is below
        ''' the required height.
        ''' </summary>
        Friend ReadOnly Property HasViolation As Boolean
            Get
                Return Not Me.Finding Is Nothing
            End Get
        End Property

        Friend Sub New(ByVal isEvaluated As Boolean, ByVal worstCandidate As ConductorClearance, ByVal finding As ConductorClearance)
            _isEvaluated = isEvaluated
            _worstCandidate = worstCandidate
            _finding = finding
        End Sub

        Private _isEvaluated As Boolean
        Private _worstCandidate As ConductorClearance
        Private _finding As ConductorClearance
    End Class

    ''' <summary>
    ''' Evaluates cable sample positions against panel release height and ground clearance rules.
    ''' </summary>
    Friend NotInheritable Class ClearanceCalculator

        ''' <summary>
        ''' The private constructor leaves only the shared functions in use.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Evaluates a geometry result against the minimum release height plus panel ground clearance.
        ''' </summary>
        Friend Shared Function EvaluateConductors(ByVal geometry As ConductorGeometryResult,
                                                  ByVal requiredHeight As Decimal, ByVal groundOffset As Decimal,
                                                  ByVal additionalOffset As Decimal,
                                                  ByVal sag As Decimal, ByVal sagAllowance As Decimal) As ClearanceResult
            ' A non-positive required height, or missing or unresolved geometry, gives an
            ' unevaluated result rather than a pass.
            If requiredHeight <= 0 OrElse geometry Is Nothing OrElse Not geometry.IsResolved Then
                Return New ClearanceResult(False, Nothing, Nothing)
            End If

            Dim samples = geometry.GetAllSamples
            If samples Is Nothing OrElse samples.Count = 0 Then
                Return New ClearanceResult(False, Nothing, Nothing)
            End If

            ' The same offset raises every sample, and the sum is what each ConductorClearance
            ' records as GroundOffset.
            Dim totalOffset As Decimal = groundOffset + additionalOffset
            Dim worst As ConductorClearance = Nothing

            For Each sample In samples
                ' Null samples and samples with non-finite Z are skipped; if every sample is
                ' skipped, the result is unevaluated.
                If sample Is Nothing OrElse Double.IsNaN(sample.Position.Z) OrElse
                    Double.IsInfinity(sample.Position.Z) Then
                    Continue For
                End If

                ' Only span-attachment samples are lowered by sag; other roles are taken at their
                ' raw height.
                Dim appliedSag As Decimal = If(sample.Role = ConductorPointRole.SpanAttachment,
                                               sag + sagAllowance, 0D)
                ' E.g. Z 8.5, ground 1.0, additional 0.5, sag 0.3 and allowance 0.2 on a span
                ' attachment give 8.5 + 1.5 - 0.5 = 9.5.
                Dim height = CDec(sample.Position.Z) + totalOffset - appliedSag

                ' The strict comparison keeps the earliest of several samples with equally low
                ' heights.
                If worst Is Nothing OrElse height < worst.CalculatedHeight Then
                    worst = New ConductorClearance(sample, height, requiredHeight, totalOffset, appliedSag)
                End If
            Next

            If worst Is Nothing Then
                Return New ClearanceResult(False, Nothing, Nothing)
            End If

            ' A worst height below the required height counts as a finding unless EqualApprox with
            ' 0.00002 treats them as equal; 9.5 against 10 gives a finding with Deficit 0.5.
            Dim finding = If(worst.CalculatedHeight < requiredHeight AndAlso
                             Not AlreTor.Pat_Math.EqualApprox(worst.CalculatedHeight, requiredHeight, 0.00002D),
                             worst, Nothing)

            Return New ClearanceResult(True, worst, finding)
        End Function

        ''' <summary>
        ''' Returns the phase-1 clearance node of a panel for panel positions that carry phases.
        ''' </summary>
        Friend Shared Function FindClearanceNode(ByVal panel As AlreTor.Pat_Panel,
                                                 ByVal clearance As Pat_Arm.ClearanceData,
                                                 ByVal position As AlreTor.Pat_Enums.PanelPositionEnum) As AlreTor.Pat_Node
            ' Returns Nothing for a missing panel, clearance data or node collection, so callers
            ' can pass the result straight to EvaluateNode.
            If panel Is Nothing OrElse clearance Is Nothing OrElse panel.AllNodes Is Nothing Then
                Return Nothing
            End If

            ' Only the five listed positions look up a node; every other position returns Nothing.
            Select Case position
                Case Pat_Enums.PanelPositionEnum.PhaseOnly,
                     Pat_Enums.PanelPositionEnum.NeutralOff_PhaseOnly,
                     Pat_Enums.PanelPositionEnum.NeutralOn_PhaseOnly,
                     Pat_Enums.PanelPositionEnum.Single_AllPhase,
                     Pat_Enums.PanelPositionEnum.Single_NeutralOn_PhaseOnly
                Case Else
                    Return Nothing
            End Select

            Dim node As AlreTor.Pat_Node = Nothing
            ' OrElse short-circuits, so IsGhost is read only after the lookup found a node; ghost
            ' nodes are treated as absent.
            If Not panel.TryFindNode(clearance.Clearance1P, node, Pat_Enums.NodeNameEnum.DefaultName,
                                     False) OrElse node.IsGhost Then
                Return Nothing
            End If
            Return node
        End Function

        ''' <summary>
        ''' Evaluates one panel-level phase-1 node against the minimum release and ground clearance.
        ''' </summary>
        Friend Shared Function EvaluateNode(ByVal node As AlreTor.Pat_Node,
                                            ByVal requiredHeight As Decimal,
                                            ByVal groundOffset As Decimal,
                                            ByVal additionalOffset As Decimal,
                                            ByVal sag As Decimal, ByVal sagAllowance As Decimal) As ClearanceResult
            If node Is Nothing Then
                Return New ClearanceResult(False, Nothing, Nothing)
            End If

            ' The node is wrapped as a single resolved sample so that it goes through the same
            ' offset, sag and tolerance rules as conductor samples.
            Dim geometry As New ConductorGeometryResult With {.IsResolved = True}
            geometry.Samples.Add(New ConductorGeometrySample With {
                         .Position = New System.Windows.Media.Media3D.Vector3D(CDbl(node.x), CDbl(node.y), CDbl(node.z)),
                         .Role = ConductorPointRole.SpanAttachment,
                         .BundleIndex = -1,
                         .SwingIndex = -1,
                         .Source = ConductorGeometrySource.TowerClearance1P})
            Return EvaluateConductors(geometry, requiredHeight, groundOffset, additionalOffset, sag, sagAllowance)
        End Function

    End Class

    ''' <summary>
    ''' Stores the missing upward projection for one horizontal side of the slab-under-wire rule.
    ''' </summary>
    Friend NotInheritable Class ProjectionState
        ''' <summary>
        ''' Values are stored as given, with no check on side or on how the two projections compare.
        ''' </summary>
        Friend Sub New(ByVal side As String, ByVal currentProjection As Decimal, ByVal requiredProjection As Decimal)
            _side = side
            _currentProjection = currentProjection
            _requiredProjection = requiredProjection
        End Sub

        Friend ReadOnly Property Side As String
            Get
                Return _side
            End Get
        End Property

        Friend ReadOnly Property CurrentProjection As Decimal
            Get
                Return _currentProjection
            End Get
        End Property

        Friend ReadOnly Property RequiredProjection As Decimal
            Get
                Return _requiredProjection
            End Get
        End Property

        Private _side As String
        Private _currentProjection As Decimal
        Private _requiredProjection As Decimal
    End Class

End Namespace
