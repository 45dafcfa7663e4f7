' Gathers the clearance records attached to the tower's panel arms and turns them into plan-view
' clearance outputs, reporting each record that cannot be built instead of throwing.
' CollectClearanceEntries walks _slopes, panels and their arms and orders the records by
' _clearanceIndex. BuildClearanceResults then picks a path by TowerType: one path builds
' ClearanceSpec objects through TryReadClearance and TryBuildClearanceSpec, another builds
' ArmDrawing objects through TryBuildConductorPlan, and any other type reports every row. The
' shared helpers turn nodes into plan points scaled by 1000 and shifted by xOffset, and pick
' neighbouring panels and arms by height. Every failure goes through ReportClearanceError, which
' uses _clearanceKeys so each panel, side and record is printed once.
Imports AlreTor
Imports ClosedXML.Excel
Imports System.IO
Imports DecimalPoints
Imports Resources

Namespace BelneRex_Core
Partial Public Class Tower

    Private Function CollectClearanceEntries() As List(Of ClearanceEntry)
        Dim entries As New List(Of ClearanceEntry)
        ' Records missing from _clearanceIndex get sort orders counting up from this value, so
        ' they sort after indexed records whose orders are lower, and keep the order in which they
        ' were found.
        Dim index As Integer = 1000000

        ' With no slopes the result is an empty list, never Nothing, so callers can loop over it
        ' without a check.
        If _slopes Is Nothing Then Return entries

        For Each slope In _slopes
            If slope Is Nothing OrElse slope.panels Is Nothing Then Continue For

            For Each panel In slope.panels
                If panel Is Nothing Then Continue For

                ' Panels whose type starts with this prefix contribute their HorzBeamArm. The
                ' other four arms are added only when their With flag is set, so one panel can
                ' yield entries for several sides.
                If panel.PanelType IsNot Nothing AndAlso panel.PanelType.StartsWith(StringTable.GetText168(), StringComparison.OrdinalIgnoreCase) Then
                    AddClearanceEntries(entries, panel, panel.HorzBeamArm, StringTable.GetText171(), index)
                End If

                If panel.WithLeftCrossArm Then
                    AddClearanceEntries(entries, panel, panel.LeftArm, StringTable.GetText183(), index)
                End If

                If panel.WithRightCrossArm Then
                    AddClearanceEntries(entries, panel, panel.RightArm, StringTable.GetText184(), index)
                End If

                If panel.WithBackCrossArm Then
                    AddClearanceEntries(entries, panel, panel.BackArm, StringTable.GetText223(), index)
                End If

                If panel.WithFrontCrossArm Then
                    AddClearanceEntries(entries, panel, panel.FrontArm, StringTable.GetText235(), index)
                End If
            Next
        Next

        ' OrderBy is a stable sort, so entries that share a SourceOrder keep the order in which
        ' they were collected.
        Return entries.OrderBy(Function(x) x.SourceOrder).ToList()
    End Function

    ''' <summary>
    ''' index is passed ByRef so the fallback counter keeps increasing across all arms and panels in
    ''' one CollectClearanceEntries call, and two unindexed records never share an order.
    ''' </summary>
    Private Sub AddClearanceEntries(ByVal entries As List(Of ClearanceEntry), ByVal panel As Panel, ByVal arm As Pat_Arm, ByVal side As String, ByRef index As Integer)
        If arm Is Nothing OrElse arm.ClearanceList Is Nothing Then Return

        For Each clearanceData In arm.ClearanceList
            Dim sortOrder As Integer

            ' The null check comes first so a missing record never reaches the _clearanceIndex
            ' lookup. A missing record still gets an entry, which lets the builders report it
            ' instead of dropping it silently.
            If clearanceData Is Nothing OrElse Not _clearanceIndex.TryGetValue(clearanceData, sortOrder) Then
                sortOrder = index
                index += 1
            End If

            entries.Add(New ClearanceEntry With {.SourceOrder = sortOrder, .Panel = panel, .Arm = arm, .Side = side, .ClearanceData = clearanceData})
        Next
    End Sub

    ''' <summary>
    ''' xOffset is subtracted from every scaled x coordinate produced downstream, in ToPlanPoint.
    ''' </summary>
    Private Function BuildClearanceResults(ByVal xOffset As Decimal) As List(Of ClearanceResult)
        ' This tower type takes the ClearanceSpec path. The IsClearance check for that path is
        ' done inside BuildClearanceSpecs.
        If String.Equals(TowerType, StringTable.GetText158(), StringComparison.OrdinalIgnoreCase) Then
            Return BuildClearanceSpecs(xOffset).Cast(Of ClearanceResult)().ToList()
        End If

        Dim results As New List(Of ClearanceResult)

        ' When IsClearance is off, the result is empty and nothing is reported.
        If Not IsClearance Then Return results

        For Each clearanceRow In CollectClearanceEntries()
            ' TowerType does not change inside the loop, so either every row is attempted as a
            ' conductor plan or every row is reported with the unsupported type.
            If String.Equals(TowerType, StringTable.GetText266(), StringComparison.OrdinalIgnoreCase) Then
                Dim output As ArmDrawing = Nothing
                Dim reason As String = Nothing

                If TryBuildConductorPlan(clearanceRow, xOffset, output, reason) Then
                    results.Add(output)
                Else
                    ReportClearanceError(clearanceRow.Panel, clearanceRow.Side, clearanceRow.ClearanceData, reason)
                End If
            Else
                ' An unsupported tower type is reported once per row. Repeated panel, side and
                ' record triples are still printed only once.
                ReportClearanceError(clearanceRow.Panel, clearanceRow.Side, clearanceRow.ClearanceData, String.Format(StringTable.CachedText448(), TowerType))
            End If
        Next

        Return results
    End Function

    ''' <summary>
    ''' Panels and side arm lists are built once before the loop and shared by every entry, because
    ''' TryBuildClearanceSpec searches them for neighbours.
    ''' </summary>
    Private Function BuildClearanceSpecs(ByVal xOffset As Decimal) As List(Of ClearanceSpec)
        Dim specs As New List(Of ClearanceSpec)

        If Not IsClearance Then Return specs

        Dim panels = CollectPanels()
        Dim leftArms = CollectArmsForSide(StringTable.GetText183())
        Dim rightArms = CollectArmsForSide(StringTable.GetText184())

        ' Each row either adds one spec or produces one report, so the spec list can be shorter
        ' than the entry list.
        For Each clearanceRow In CollectClearanceEntries()
            Dim clearanceRec = clearanceRow.ClearanceData

            ' Only the two side labels used for LeftArm and RightArm entries are supported here.
            ' HorzBeamArm, BackArm and FrontArm rows are reported and skipped.
            If Not String.Equals(clearanceRow.Side, StringTable.GetText183(), StringComparison.OrdinalIgnoreCase) AndAlso
               Not String.Equals(clearanceRow.Side, StringTable.GetText184(), StringComparison.OrdinalIgnoreCase) Then

                ReportClearanceError(clearanceRow.Panel, clearanceRow.Side, clearanceRec, StringTable.CachedText449())
                Continue For
            End If

            ' The order of these checks matters: later steps read ConductorClearance, so missing
            ' data is rejected first. Records flagged UsePilot are reported rather than built.
            If clearanceRec Is Nothing Then
                ReportClearanceError(clearanceRow.Panel, clearanceRow.Side, Nothing, StringTable.CachedText450())
            ElseIf clearanceRec.ConductorClearance Is Nothing Then
                ReportClearanceError(clearanceRow.Panel, clearanceRow.Side, clearanceRec, StringTable.CachedText451())
            ElseIf clearanceRec.UsePilot Then
                ReportClearanceError(clearanceRow.Panel, clearanceRow.Side, clearanceRec, StringTable.CachedText452())
            Else
                Dim output As ClearanceSpec = Nothing
                Dim reason As String = Nothing
                ' A row from a LeftArm entry is matched only against other left arms, and every
                ' other accepted row only against right arms.
                Dim relevantArms = If(String.Equals(clearanceRow.Side, StringTable.GetText183(), StringComparison.OrdinalIgnoreCase), leftArms, rightArms)

                If TryBuildClearanceSpec(clearanceRow, panels, relevantArms, xOffset, output, reason) Then
                    specs.Add(output)
                Else
                    ReportClearanceError(clearanceRow.Panel, clearanceRow.Side, clearanceRec, reason)
                End If
            End If
        Next

        Return specs
    End Function

    ''' <summary>
    ''' Returns True with output filled, or False with reason set. Geometry failures come from the
    ''' arm node checks or from node lookups that throw InvalidDataException.
    ''' </summary>
    Private Function TryBuildClearanceSpec(ByVal entry As ClearanceEntry, ByVal panels As IEnumerable(Of Panel), ByVal sideArms As IEnumerable(Of Pat_Arm), ByVal xOffset As Decimal, ByRef output As ClearanceSpec, ByRef reason As String) As Boolean
        output = Nothing

        Dim arm As Pat_Arm = entry.Arm
        Dim clearanceRec = entry.ClearanceData

        ' Three basic nodes are required because index 2 is used below as the lower attachment of
        ' the arm.
        If arm Is Nothing OrElse arm.BasicNodes Is Nothing OrElse arm.BasicNodes.Count < 3 Then
            reason = StringTable.CachedText453()
            Return False
        End If

        Dim bundleType As String = Nothing
        Dim conductorSpacingInches As Decimal? = Nothing
        Dim conductorSpacingHeight As Decimal? = Nothing
        Dim swings As List(Of SwingPoint) = Nothing

        ' Validates the insulator and swing data before any geometry is built, so a spec is never
        ' created from invalid dimensions.
        If Not TryReadClearance(clearanceRec.ConductorClearance, bundleType, conductorSpacingInches, conductorSpacingHeight, swings, reason) Then
            Return False
        End If

        Dim attachmentPoint As Pat_Node = Nothing
        Dim secondAttachmentPoint As Pat_Node = Nothing
        ' For Istring the single attachment is named by Clearance1P. The other types use
        ' Clearance2P for the first attachment and Clearance3P for the second.
        Dim clearanceType = clearanceRec.ConductorClearance.ClearanceType

        Try
            ' The detail text and the two labels are passed to FindNodeByNameAndIndex, which is
            ' expected to include them in the InvalidDataException it throws.
            Dim detailsString = String.Format(StringTable.CachedText454(), entry.Panel?.PanelID, entry.Side.ToLowerInvariant())
            attachmentPoint = FindNodeByNameAndIndex(
                arm.BasicNodes,
                arm.AllNodes,
                If(clearanceType = Pat_Enums.ClearanceTypeEnum.Istring, clearanceRec.Clearance1P, clearanceRec.Clearance2P),
                detailsString,
                clearanceRec.ClrID,
                StringTable.CachedText455())

            If clearanceType <> Pat_Enums.ClearanceTypeEnum.Istring Then secondAttachmentPoint = FindNodeByNameAndIndex(arm.BasicNodes, arm.AllNodes, clearanceRec.Clearance3P, detailsString, clearanceRec.ClrID, StringTable.CachedText456())
        Catch ex As InvalidDataException
            ' A node that cannot be found becomes a reportable reason instead of an exception
            ' escaping the whole build.
            reason = ex.Message
            Return False
        End Try

        ' Passing False picks the lower of the arm's first two basic nodes, so the arm segment
        ' runs from node 2 to the lower end.
        Dim armCrossBranch As Pat_Node = GetArmEndNode(arm, False)
        Dim lowerAttachment As Pat_Node = arm.BasicNodes(2)
        ' The neighbouring panel is the one whose height span contains the lower arm end. Its
        ' segment may be Nothing when no panel qualifies.
        Dim panel As Panel = FindNearestPanel(panels, entry.Panel, arm, entry.Side)
        ' The nearest arm below on the same side. It gives the optional third segment, which runs
        ' from its node 2 to its higher end node.
        Dim sideArm As Pat_Arm = FindNearestArm(sideArms, arm)
        Dim firstIts As PlanSegment = PanelSegment(panel, entry.Side, xOffset)
        Dim secondIts As PlanSegment = MakeSegment(lowerAttachment, armCrossBranch, xOffset)
        Dim thirdIts As PlanSegment = Nothing

        ' FindNearestArm only returns arms with exactly three basic nodes, so index 2 is valid
        ' here.
        If sideArm IsNot Nothing Then thirdIts = MakeSegment(sideArm.BasicNodes(2), GetArmEndNode(sideArm, True), xOffset)

        ' Cannot be Nothing here, because TryReadClearance has already rejected clearance types
        ' that have no matching insulator.
        Dim insulatorRec = GetInsulator(clearanceRec.ConductorClearance)

        Dim leadComment As String = String.Format(StringTable.CachedText457(), PLSData.TowerCombID, entry.Panel?.PanelID, entry.Side, clearanceRec.ClrID)
        ' The point orientation label is chosen by side: one label for LeftArm rows and the other
        ' for all other rows.
        Dim pointOrient = If(String.Equals(entry.Side, StringTable.GetText183(), StringComparison.OrdinalIgnoreCase), StringTable.CachedText459(), StringTable.CachedText458())

        ' Insulator lengths are scaled by 1000, the same factor ToPlanPoint applies to node
        ' coordinates. AddlInsulatorLinks is always zero at this point, because TryReadClearance
        ' rejects any other value.
        output = New ClearanceSpec(leadComment, ToPlanPoint(attachmentPoint, xOffset, False), pointOrient, firstIts, secondIts, thirdIts, insulatorRec.HangarLength * 1000D, insulatorRec.MaxInsulatorLength * 1000D, insulatorRec.AddlInsulatorLinks * 1000D, bundleType, conductorSpacingInches, conductorSpacingHeight, swings)
        ' YString and VString get their own labels. Every other type, in practice Istring, gets
        ' the third label.
        output.StringType = If(clearanceType = Pat_Enums.ClearanceTypeEnum.YString, StringTable.GetText13(), If(clearanceType = Pat_Enums.ClearanceTypeEnum.VString, StringTable.GetText163(), StringTable.GetText175()))
        ' For Istring, secondAttachmentPoint stays Nothing, so this property is Nothing too.
        output.SecondAttachmentPoint = ToPlanPoint(secondAttachmentPoint, xOffset, False)

        If clearanceType = Pat_Enums.ClearanceTypeEnum.VString Then output.VerticalOffsetMillimetres = clearanceRec.ConductorClearance.VerticalVOffset * 1000D

        ' YString specs also carry the nested lower I-string insulator. It was checked to exist
        ' and to have valid lengths in TryReadClearance.
        If clearanceType = Pat_Enums.ClearanceTypeEnum.YString Then
            output.LowerHangerMillimetres = insulatorRec.YIStringInsulator.HangarLength * 1000D
            output.LowerInsulatorMillimetres = insulatorRec.YIStringInsulator.MaxInsulatorLength * 1000D
        End If

        output.GroundShield = BuildGroundShield(entry, xOffset)
        Return True
    End Function

    ''' <summary>
    ''' Maps the clearance type to the insulator object that describes it. Unknown types give
    ''' Nothing, which callers treat as invalid data.
    ''' </summary>
    Friend Shared Function GetInsulator(ByVal clearance As Pat_Arm.Clearance) As Pat_Arm.Clearance.Insulator
        Select Case clearance.ClearanceType
            Case Pat_Enums.ClearanceTypeEnum.Istring
                Return clearance.SuspensionInsulator
            Case Pat_Enums.ClearanceTypeEnum.VString
                Return clearance.VStringInsulator
            Case Pat_Enums.ClearanceTypeEnum.YString
                Return clearance.YStringInsulator
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' All ByRef outputs are reset first, so a False result never leaves values from an earlier
    ''' call behind.
    ''' </summary>
    Friend Shared Function TryReadClearance(ByVal clearance As Pat_Arm.Clearance, ByRef bundleType As String, ByRef conductorSpacingInches As Decimal?, ByRef conductorSpacingHeight As Decimal?, ByRef swings As List(Of SwingPoint), ByRef reason As String) As Boolean
        bundleType = Nothing
        conductorSpacingInches = Nothing
        conductorSpacingHeight = Nothing
        swings = Nothing
        reason = Nothing

        If clearance Is Nothing Then
            reason = StringTable.CachedText451()
            Return False
        End If

        Dim selectedInsulator = GetInsulator(clearance)

        If selectedInsulator Is Nothing Then
            reason = StringTable.CachedText460()
            Return False
        End If

        ' A hanger length of zero is allowed, but a negative one is not. The insulator length
        ' itself must be strictly positive.
        If selectedInsulator.HangarLength < 0D Then
            reason = StringTable.CachedText461()
            Return False
        End If

        If selectedInsulator.MaxInsulatorLength <= 0D Then
            reason = StringTable.CachedText462()
            Return False
        End If

        ' Any nonzero count of additional insulator links is rejected rather than being modelled.
        If selectedInsulator.AddlInsulatorLinks <> 0D Then
            reason = StringTable.CachedText463()
            Return False
        End If

        ' Only V-strings carry a vertical offset. Zero is allowed and negative values are
        ' rejected.
        If clearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.VString Then
            If clearance.VerticalVOffset < 0D Then
                reason = StringTable.CachedText464()
                Return False
            End If
        End If

        ' A Y-string is described by its upper insulator and the nested YIStringInsulator below
        ' it. The nested one must exist and follow the same length rules.
        If clearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.YString Then
            Dim yStringInsulator As Pat_Arm.Clearance.Insulator = selectedInsulator.YIStringInsulator

            If yStringInsulator Is Nothing OrElse yStringInsulator.HangarLength < 0D OrElse yStringInsulator.MaxInsulatorLength <= 0D Then
                reason = StringTable.CachedText465()
                Return False
            End If

            If yStringInsulator.AddlInsulatorLinks <> 0D Then
                reason = StringTable.CachedText466()
                Return False
            End If
        End If

        ' V-strings take the single-radius path in TryReadSwingData, while the other types need a
        ' full swing list.
        Return TryReadSwingData(clearance, bundleType, conductorSpacingInches, conductorSpacingHeight, swings, reason, clearance.ClearanceType = Pat_Enums.ClearanceTypeEnum.VString)
    End Function

    ''' <summary>
    ''' Fills the bundle type, the conductor spacing and the swing points. With bOnlyVString it
    ''' builds one swing point from VStringRadius instead of reading SwingList.
    ''' </summary>
    Friend Shared Function TryReadSwingData(ByVal clearance As Pat_Arm.Clearance, ByRef bundleType As String, ByRef conductorSpacingInches As Decimal?, ByRef conductorSpacingHeight As Decimal?, ByRef swings As List(Of SwingPoint), ByRef reason As String, Optional ByVal bOnlyVString As Boolean = False) As Boolean
        bundleType = Nothing
        conductorSpacingInches = Nothing
        conductorSpacingHeight = Nothing
        swings = Nothing
        reason = Nothing

        ' Only an unrotated conductor bundle is supported. Any nonzero angle fails the read.
        If clearance.ConductorRotationAngle <> 0 Then
            reason = StringTable.CachedText467()
            Return False
        End If

        Dim unitType = TryMapConductorType(clearance.BundleConductorType, bundleType)

        If Not unitType Then
            reason = String.Format(StringTable.CachedText468(), clearance.BundleConductorType)
            Return False
        End If


        ' The bundle type that CachedText478 maps to needs no spacing. Every other type needs a
        ' positive spacing length, and the type mapped from CachedText482 also needs a positive
        ' spacing height. The comparisons are ordinal and case sensitive.
        If Not String.Equals(bundleType, StringTable.CachedText469()) Then
            If clearance.ConductorSpacingLength <= 0D Then
                reason = StringTable.CachedText470()
                Return False
            End If

            ' For example, a spacing length of 0.45 becomes 450 after scaling.
            conductorSpacingInches = clearance.ConductorSpacingLength * 1000

            If String.Equals(bundleType, StringTable.CachedText471()) Then
                If clearance.ConductorSpacingHeight <= 0D Then
                    reason = StringTable.CachedText472()
                    Return False
                End If

                conductorSpacingHeight = clearance.ConductorSpacingHeight * 1000
            End If
        End If

        If bOnlyVString Then
            If clearance.VStringRadius <= 0D Then
                reason = StringTable.CachedText473()
                Return False
            End If

            ' The V-string swing is a single point at angle 0. For example, a radius of 0.6 gives
            ' SwingPoint(0, 600).
            swings = {New SwingPoint(0, clearance.VStringRadius * 1000D)}.ToList()
            Return True
        End If

        ' A non-V-string clearance must supply at least one swing point.
        If clearance.SwingList Is Nothing OrElse clearance.SwingList.Count = 0 Then
            reason = StringTable.CachedText474()
            Return False
        End If

        swings = New List(Of SwingPoint)

        ' One invalid item fails the whole read. For example, the list (0, 0.5), (30, 0.5) yields
        ' (0, 500), (30, 500), but adding an item with radius 0 returns False.
        For Each swing In clearance.SwingList
            If swing Is Nothing Then
                reason = StringTable.CachedText475()
                Return False
            End If

            If swing.Angle < 0D Then
                reason = StringTable.CachedText476()
                Return False
            End If

            If swing.Radius <= 0D Then
                reason = StringTable.CachedText477()
                Return False
            End If

            ' Angles are copied unchanged and only the radius is scaled by 1000.
            swings.Add(New SwingPoint(swing.Angle, swing.Radius * 1000D))
        Next

        Return True
    End Function

    ''' <summary>
    ''' Translates the stored bundle conductor type into the label used in specs. Exactly seven
    ''' inputs are recognised.
    ''' </summary>
    Friend Shared Function TryMapConductorType(ByVal input As String, ByRef output As String) As Boolean
        Select Case input
            Case StringTable.CachedText478()
                output = StringTable.CachedText469()
            Case StringTable.CachedText479()
                output = StringTable.CachedText485()
            Case StringTable.CachedText480()
                output = StringTable.CachedText486()
            Case StringTable.CachedText481()
                output = StringTable.CachedText487()
            Case StringTable.CachedText482()
                output = StringTable.CachedText471()
            Case StringTable.CachedText483()
                output = StringTable.CachedText488()
            Case StringTable.CachedText484()
                output = StringTable.CachedText489()
            ' Unrecognised inputs clear output and return False. TryReadSwingData then reports the
            ' input in its failure reason.
            Case Else
                output = Nothing
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing for a missing node, which MakeSegment and the spec properties pass on as
    ''' missing geometry.
    ''' </summary>
    Friend Shared Function ToPlanPoint(ByVal pt As Pat_Node, ByVal xOffset As Decimal, Optional ByVal bFlip As Boolean = False) As DecimalPoint
        If pt Is Nothing Then Return Nothing
        ' bFlip mirrors the node about x = 0 before scaling.
        Dim xVal As Decimal = If(bFlip = True, -pt.x, pt.x)
        ' x is scaled by 1000, rounded to 6 places and then shifted by xOffset, which is already
        ' in scaled units. z becomes the plan Y. For example, x = 1.2345 with xOffset = 500 gives
        ' 734.5, and z = 10 gives 10000.
        Return New DecimalPoint(Math.Round(xVal * 1000D, 6) - xOffset, Math.Round(pt.z * 1000D, 6))
    End Function

    Friend Shared Function MakeSegment(ByVal pt0 As Pat_Node, ByVal pt1 As Pat_Node, ByVal xOffset As Decimal) As PlanSegment
        Dim ptF0 = ToPlanPoint(pt0, xOffset)
        Dim ptF1 = ToPlanPoint(pt1, xOffset)

        ' A segment is Nothing when either end is missing or both ends round to the same point, so
        ' callers never receive a zero-length segment.
        If ptF0 Is Nothing OrElse ptF1 Is Nothing OrElse (ptF0.X = ptF1.X AndAlso ptF0.Y = ptF1.Y) Then Return Nothing
        Return New PlanSegment(ptF0, ptF1)
    End Function

    Friend Shared Function PanelSegment(ByVal comparePanel As Panel, ByVal side As String, ByVal xOffset As Decimal) As PlanSegment
        ' Uses the panel's first two basic nodes, each replaced by its counterpart on the
        ' requested side.
        If comparePanel Is Nothing OrElse comparePanel.BasicNodes Is Nothing OrElse comparePanel.BasicNodes.Count < 2 Then Return Nothing

        Dim tNode0 = FindSymmetricNode(comparePanel, comparePanel.BasicNodes(0), side)
        Dim tNode1 = FindSymmetricNode(comparePanel, comparePanel.BasicNodes(1), side)
        Dim ptF0 = ToPlanPoint(tNode0, xOffset)
        Dim ptF1 = ToPlanPoint(tNode1, xOffset)

        If ptF0 Is Nothing OrElse ptF1 Is Nothing OrElse (ptF0.X = ptF1.X AndAlso ptF0.Y = ptF1.Y) Then Return Nothing
        Return New PlanSegment(ptF0, ptF1)
    End Function

    ''' <summary>
    ''' Returns the node itself or its x-mirror, whichever lies on the requested side, or Nothing
    ''' when neither can be used.
    ''' </summary>
    Private Shared Function FindSymmetricNode(ByVal comparePanel As Panel, ByVal compareNode As Pat_Node, ByVal side As String) As Pat_Node
        If comparePanel Is Nothing OrElse compareNode Is Nothing Then Return Nothing

        Dim isLeftArmSide As Boolean = String.Equals(side, StringTable.GetText184(), StringComparison.OrdinalIgnoreCase)
        Dim isRightArmSide As Boolean = String.Equals(side, StringTable.GetText183(), StringComparison.OrdinalIgnoreCase)
        ' Any side label other than the two arm labels gives Nothing.
        If Not (isRightArmSide) AndAlso Not (isLeftArmSide) Then Return Nothing

        ' For the label used with LeftArm entries, nodes with x <= 0 are kept as they are. For the
        ' RightArm label, nodes with x >= 0 are kept. A node at x = 0 counts for both.
        If (isRightArmSide AndAlso compareNode.x <= 0) OrElse (isLeftArmSide AndAlso compareNode.x >= 0) Then Return compareNode
        ' Panels of this type, and nodes without a name, cannot be mirrored, so an off-side node
        ' yields Nothing.
        If String.Equals(comparePanel.PanelType, StringTable.GetText319(), StringComparison.OrdinalIgnoreCase) OrElse String.IsNullOrWhiteSpace(compareNode.Name) Then Return Nothing

        ' The mirror is looked up by node name on the same panel.
        Dim flippedNode = comparePanel.Get_XSymmetryNode(compareNode.Name)

        ' A mirror that is unnamed, or that still lies on the wrong side, is rejected.
        If flippedNode Is Nothing OrElse String.IsNullOrWhiteSpace(flippedNode.Name) OrElse
           (isRightArmSide AndAlso flippedNode.x > 0) OrElse (isLeftArmSide AndAlso flippedNode.x < 0) Then
            Return Nothing
        End If

        Return flippedNode
    End Function

    ''' <summary>
    ''' Chooses between the arm's first two basic nodes by height. False picks the lower node and
    ''' True picks the higher one. For example, with z values 5 and 8, False gives node 0 and True
    ''' gives node 1.
    ''' </summary>
    Friend Shared Function GetArmEndNode(ByVal arm As Pat_Arm, ByVal toSecondAttachmentNode As Boolean) As Pat_Node
        If arm Is Nothing OrElse arm.BasicNodes Is Nothing OrElse arm.BasicNodes.Count < 2 Then Return Nothing
        ' When both nodes share the same z, the choice falls back to index order: node 1 for True
        ' and node 0 for False.
        If arm.BasicNodes(0).z = arm.BasicNodes(1).z Then Return If(toSecondAttachmentNode, arm.BasicNodes(1), arm.BasicNodes(0))

        If toSecondAttachmentNode Then
            Return If(arm.BasicNodes(0).z > arm.BasicNodes(1).z, arm.BasicNodes(0), arm.BasicNodes(1))
        End If

        Return If(arm.BasicNodes(0).z < arm.BasicNodes(1).z, arm.BasicNodes(0), arm.BasicNodes(1))
    End Function

    ''' <summary>
    ''' Finds the next arm below: among the other arms with exactly three basic nodes, the one whose
    ''' node 2 is highest while still strictly below this arm's node 2.
    ''' </summary>
    Friend Shared Function FindNearestArm(ByVal armList As IEnumerable(Of Pat_Arm), ByVal arm As Pat_Arm) As Pat_Arm
        If armList Is Nothing OrElse arm Is Nothing OrElse arm.BasicNodes Is Nothing OrElse arm.BasicNodes.Count < 3 Then Return Nothing

        ' For example, if this arm's node 2 is at 20 and the candidates are at 18, 12 and 25, the
        ' one at 18 is chosen. With no candidate lower than 20, the result is Nothing.
        Dim lowerArmZ As Decimal = arm.BasicNodes(2).z

        Return (From compareArm In armList
                Where compareArm IsNot arm AndAlso compareArm.BasicNodes IsNot Nothing AndAlso
                      compareArm.BasicNodes.Count = 3 AndAlso compareArm.BasicNodes(2).z < lowerArmZ
                Order By compareArm.BasicNodes(2).z Descending).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Chooses the eligible panel whose height span contains the arm's lower end and whose two
    ''' nodes both resolve on the given side. When several qualify, the one with the highest top
    ''' wins.
    ''' </summary>
    Friend Shared Function FindNearestPanel(ByVal panelList As IEnumerable(Of Panel), ByVal panel As Panel, ByVal arm As Pat_Arm, ByVal side As String) As Panel
        If panelList Is Nothing Then Return Nothing

        Dim lowerArmZ = GetArmEndNode(arm, False)
        If lowerArmZ Is Nothing Then Return Nothing

        ' The span includes its bottom and excludes its top. For example, with a lower end at z
        ' 15, panels spanning 10 to 20 and 0 to 16 both qualify, and the 10 to 20 panel wins.
        Return (From comparePanel In panelList
                Where IsEligibleOtherPanel(comparePanel, panel) AndAlso comparePanel.BasicNodes IsNot Nothing AndAlso comparePanel.BasicNodes.Count >= 2 AndAlso
                      Math.Min(comparePanel.BasicNodes(0).z, comparePanel.BasicNodes(1).z) <= lowerArmZ.z AndAlso Math.Max(comparePanel.BasicNodes(0).z, comparePanel.BasicNodes(1).z) > lowerArmZ.z AndAlso
                      FindSymmetricNode(comparePanel, comparePanel.BasicNodes(0), side) IsNot Nothing AndAlso FindSymmetricNode(comparePanel, comparePanel.BasicNodes(1), side) IsNot Nothing
                Order By Math.Max(comparePanel.BasicNodes(0).z, comparePanel.BasicNodes(1).z) Descending).
                FirstOrDefault()
    End Function

    ''' <summary>
    ''' A panel is eligible only if it is not the arm's own panel, has at least two basic nodes and
    ''' a non-blank type, and its type passes the text filters below.
    ''' </summary>
    Private Shared Function IsEligibleOtherPanel(ByVal panel1 As Panel, ByVal panel2 As Panel) As Boolean
        If panel1 Is Nothing OrElse ReferenceEquals(panel1, panel2) OrElse panel1.BasicNodes Is Nothing OrElse panel1.BasicNodes.Count < 2 OrElse String.IsNullOrWhiteSpace(panel1.PanelType) Then Return False

        ' The type must not contain either of the two markers, must not start with the prefix that
        ' marks horizontal beam panels in CollectClearanceEntries, and must not equal the excluded
        ' type.
        Return panel1.PanelType.IndexOf(StringTable.GetText246(), StringComparison.OrdinalIgnoreCase) < 0 AndAlso
               panel1.PanelType.IndexOf(StringTable.CachedText490(), StringComparison.OrdinalIgnoreCase) < 0 AndAlso
               Not panel1.PanelType.StartsWith(StringTable.GetText168(), StringComparison.OrdinalIgnoreCase) AndAlso
               Not panel1.PanelType.Equals(StringTable.GetText260(), StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Flattens the non-null panels of every slope, keeping slope and panel order. Each call
    ''' rebuilds the list.
    ''' </summary>
    Private Function CollectPanels() As List(Of Panel)
        Dim panels As New List(Of Panel)
        If _slopes Is Nothing Then Return panels

        For Each slope In _slopes
            If slope Is Nothing OrElse slope.panels Is Nothing Then Continue For

            panels.AddRange(slope.panels.Where(Function(x) x IsNot Nothing))
        Next

        Return panels
    End Function

    ''' <summary>
    ''' Gathers the flagged, non-null arms of one side from all panels. A label other than the two
    ''' arm labels gives an empty list.
    ''' </summary>
    Private Function CollectArmsForSide(ByVal side As String) As List(Of Pat_Arm)
        Dim arms As New List(Of Pat_Arm)

        For Each comparePanel In CollectPanels()
            If String.Equals(side, StringTable.GetText183(), StringComparison.OrdinalIgnoreCase) Then
                If comparePanel.WithLeftCrossArm AndAlso comparePanel.LeftArm IsNot Nothing Then
                    arms.Add(comparePanel.LeftArm)
                End If
            ElseIf String.Equals(side, StringTable.GetText184(), StringComparison.OrdinalIgnoreCase) AndAlso comparePanel.WithRightCrossArm AndAlso comparePanel.RightArm IsNot Nothing Then
                arms.Add(comparePanel.RightArm)
            End If
        Next

        Return arms
    End Function

    ''' <summary>
    ''' Prints one console line per distinct failure instead of throwing, so a single bad record
    ''' does not stop the rest of the build.
    ''' </summary>
    Private Sub ReportClearanceError(ByVal panel As Panel, ByVal side As String, ByVal clearance As Pat_Arm.ClearanceData, ByVal reason As String)
        ' The key pairs the panel, the side (Nothing becomes a fixed default) and the record, so
        ' repeated attempts for the same combination are printed only once.
        Dim errorKey = Tuple.Create(panel, If(side, StringTable.GetText0()), clearance)

        ' Add returns False for a key that is already present, so the report stops here.
        If Not _clearanceKeys.Add(errorKey) Then Return

        Dim towerId As Object = If(PLSData Is Nothing, StringTable.GetText0(), PLSData.TowerCombID)
        Dim panelID As String = If(panel?.PanelID, StringTable.GetText0())
        ' A missing record is printed with a fixed label instead of an ID, so its line can still
        ' be told apart.
        Dim clrID As String = If(clearance Is Nothing, StringTable.CachedText491(), clearance.ClrID.ToString())

        Console.WriteLine(String.Format(StringTable.CachedText492(), towerId, panelID, side, clrID, reason))
    End Sub
End Class
End Namespace
