' Builds the tower's body model from the main worksheet, one slope at a time and one panel at a
' time within each slope. Each slope row supplies base and top widths and a height, and each
' panel's widths are interpolated along that slope. The panel row then drives several optional
' parts: a body-slope, kink or beam data, left and right inner panels, four kinds of cross arm
' with their own inner panels, clearance records and wind-level rows. The method shares running
' state across iterations: `_rowCursor` points at the current panel row, `NextStartZ` and
' `SlopeStartZ` accumulate elevations, and `WindRows`, `NewWindRow` and `LastWindLevel` carry
' wind-table progress from one panel to the next. Order matters within a panel:
' `BuildPanelGeometry` must create the body panel's nodes before any arm or inner panel looks them
' up by name.
Imports ClosedXML.Excel
Imports AlreTor
Imports Resources

Namespace BelneRex_Core
Partial Public Class Tower
    ''' <summary>
    ''' Reads slope rows at fixed positions and panel rows starting from `_rowCursor`, so
    ''' `_rowCursor` must already point at the first panel row when this is called. On return it has
    ''' moved past every panel row plus four rows after each slope block.
    ''' </summary>
    Private Sub BuildPanels()
        ' Elevation of the next panel's base, summed over panel heights across every slope. It is
        ' never reset between slopes, so panel elevations run continuously up the tower.
        Dim NextStartZ As Decimal
        ' Base elevation of the current slope, summed from slope heights rather than panel
        ' heights. It agrees with `NextStartZ` at a slope boundary only when that slope's panel
        ' heights add up to its `SlopeHt`.
        Dim SlopeStartZ As Decimal
        ' Row counter for the wind table, starting at 3. Each panel moves it forward by one or two
        ' rows in the wind-level block at the end of the panel loop.
        Dim WindRows% = 3
        ' Both clearance lookups are emptied so a rebuild does not keep keys that point at
        ' ClearanceData objects from an earlier run.
        _clearanceIndex.Clear()
        _clearanceKeys.Clear()
        ' `_slopes` gets a new list rather than being cleared, so any list handed out earlier
        ' keeps its old contents.
        _slopes = New List(Of Slope)
        ' Set when the previous panel started a wind level, and cleared by the reset step. The
        ' continuation test further down needs this flag together with `LastWindLevel`.
        Dim NewWindRow As Boolean = False
        ' Starts as the same text the reset step assigns, so the first panel is handled as if a
        ' reset had just happened.
        Dim LastWindLevel$ = StringTable.GetText0()

        'Create slope panels, slope by slope
        For SlopeIndex = 0 To SlopeCount - 1
            ' Columns 2 to 7 of the slope row give base and top widths in X and Y, the slope
            ' height and the number of panels. The slope's base elevation is the running
            ' `SlopeStartZ`.
            Dim S As Slope = New Slope With {
                    .BaseWidthX = Worksheet.Cell(SlopeIndex + 6, 2).Value,
                    .TopWidthX = Worksheet.Cell(SlopeIndex + 6, 3).Value,
                    .BaseWidthY = Worksheet.Cell(SlopeIndex + 6, 4).Value,
                    .TopWidthY = Worksheet.Cell(SlopeIndex + 6, 5).Value,
                    .SlopeHt = Worksheet.Cell(SlopeIndex + 6, 6).Value,
                    .nPanels = Worksheet.Cell(SlopeIndex + 6, 7).Value,
                    .BaseElev = SlopeStartZ}
            ' For example, with slope heights 10 and 8, the first slope spans 0 to 10 and the
            ' second starts at 10 and tops out at 18.
            S.TopElev = S.BaseElev + S.SlopeHt
            SlopeStartZ += S.SlopeHt
            ' Height already used inside this slope, measured up from the slope base. It is reset
            ' for every slope and drives the width interpolation below.
            Dim SlopeUK As Double = 0.0#
            ' Panels are read from consecutive rows at `_rowCursor`, one row per panel, as many as
            ' the slope row's panel count. A count of 0 skips the panel loop but still advances
            ' `_rowCursor` by 4 after the slope.
            For PanelIndex = 0 To S.nPanels - 1
                ' `P2`, `P4`, `BackCrossIPNode_Base` and `BackCrossIPNode_Tip` start as `Nothing`
                ' because the right and front arm blocks compare against them only after checking
                ' that the matching left or back arm was built.
                Dim P2 As Pat_Node = Nothing    'Left cross arm base
                Dim P4 As Pat_Node = Nothing    'Left cross arm tip
                Dim P3 As Pat_Node    'Right cross arm base
                Dim P1 As Pat_Node    'Right cross arm tip
                Dim BackCrossIPNode_Base As Pat_Node = Nothing
                Dim BackCrossIPNode_Tip As Pat_Node = Nothing
                Dim FrontCrossIPNode_Base As Pat_Node
                Dim FrontCrossIPNode_Tip As Pat_Node
                Dim LeftCrossArm As Pat_Arm = Nothing
                Dim RightCrossArm As Pat_Arm
                Dim BackCrossArm As Pat_Arm = Nothing
                Dim FrontCrossArm As Pat_Arm
                ' The panel row at `_rowCursor` supplies the constructor arguments from columns 2
                ' and 3. The ID joins two fixed texts with the 1-based slope and panel numbers,
                ' e.g. slope index 0 and panel index 2 give the numbers 1 and 3.
                Dim P As New Panel(Worksheet.Cell(_rowCursor, 2).Value, Worksheet.Cell(_rowCursor, 3).Value) With {.PanelID = StringTable.GetText159() & CStr(SlopeIndex + 1) & StringTable.GetText160() & CStr(PanelIndex + 1),
                                .PanelType = Worksheet.Cell(_rowCursor, 4).GetString}

                ' Linear interpolation between slope top and base widths at height `SlopeUK` above
                ' the slope base: width = Top + (Base − Top)·(SlopeHt − h)/SlopeHt. With Base 10,
                ' Top 6, SlopeHt 20 and h = 0, the result is 10.
                P.BaseWidthX = S.TopWidthX + (S.BaseWidthX - S.TopWidthX) * (S.SlopeHt - SlopeUK) / S.SlopeHt
                P.BaseWidthY = S.TopWidthY + (S.BaseWidthY - S.TopWidthY) * (S.SlopeHt - SlopeUK) / S.SlopeHt
                ' Panels stack on the running elevation, not on `S.BaseElev`, so the body stays
                ' continuous even if a slope's panel heights do not add up to its height.
                P.BaseHeightZ = NextStartZ
                P.TopHeightZ = NextStartZ + P.PanelHeight
                ' `SlopeUK` is advanced before the top widths are computed, so the same formula
                ' gives widths at the panel top. Continuing the example, a 5-unit panel gives h =
                ' 5 and a top width of 6 + 4·15/20 = 9.
                SlopeUK += P.PanelHeight

                P.TopWidthX = S.TopWidthX + (S.BaseWidthX - S.TopWidthX) * (S.SlopeHt - SlopeUK) / S.SlopeHt
                P.TopWidthY = S.TopWidthY + (S.BaseWidthY - S.TopWidthY) * (S.SlopeHt - SlopeUK) / S.SlopeHt

                ' Column 28 is copied into `UnequalPeak` unless it holds the `GetText161` marker,
                ' in which case the panel keeps its default. The inner-panel code below looks
                ' inside this text for side markers.
                If Worksheet.Cell(_rowCursor, 28).GetString <> StringTable.GetText161() Then P.UnequalPeak = Worksheet.Cell(_rowCursor, 28).Value
                ' Column 18 is kept as text and later searched for the digit strings 11 to 15 to
                ' set `WindLoadAtTip` on the inner panels and arms.
                Dim TempWindLevel$ = Worksheet.Cell(_rowCursor, 18).GetString
                'Add body slope above base IP
                If (Worksheet.Cell(_rowCursor, 4).Value = StringTable.GetText162() Or Worksheet.Cell(_rowCursor, 4).Value = StringTable.GetText163()) AndAlso Worksheet.Cell(_rowCursor, 114).Value = StringTable.GetText164() Then
                    P.IsBodySlopeAdded = True
                    P.BodySlopeNode = Worksheet.Cell(_rowCursor, 115).Value
                    P.BodySlopeFaceNode = StringTable.GetText0()
                    P.BodySlopeWidTran = Worksheet.Cell(_rowCursor, 116).Value
                    P.BodySlopeHgtTran = Worksheet.Cell(_rowCursor, 117).Value
                    P.BodySlopeWidLong = Worksheet.Cell(_rowCursor, 118).Value
                    P.BodySlopeHgtLong = Worksheet.Cell(_rowCursor, 119).Value
                End If
                'Compute Horizontal beam data
                If InStr(Worksheet.Cell(_rowCursor, 4).Value, StringTable.GetText165()) Then
                    'Horizontal beam/kink
                    If Worksheet.Cell(_rowCursor, 27).GetString <> StringTable.GetText0() Then
                        ' Two values joined by the `GetText1` separator set height and width. For
                        ' example, "2.5" and "1.2" joined by the separator give `KinkHeight` 2.5
                        ' and `KinkWidth` 1.2, and a part equal to the `GetText161` marker leaves
                        ' that value unchanged.
                        If Worksheet.Cell(_rowCursor, 27).GetString.Contains(StringTable.GetText1()) Then
                            'Double kink (P1P2)
                            If Split(Worksheet.Cell(_rowCursor, 27).Value, StringTable.GetText1())(0) <> StringTable.GetText161() Then P.KinkHeight = Split(Worksheet.Cell(_rowCursor, 27).Value, StringTable.GetText1())(0)
                            If Split(Worksheet.Cell(_rowCursor, 27).Value, StringTable.GetText1())(1) <> StringTable.GetText161() Then P.KinkWidth = Split(Worksheet.Cell(_rowCursor, 27).Value, StringTable.GetText1())(1)
                        Else
                            ' A single value sets only the height, and the width is forced to
                            ' zero.
                            If Worksheet.Cell(_rowCursor, 27).GetString <> StringTable.GetText161() Then P.KinkHeight = Worksheet.Cell(_rowCursor, 27).Value

                            P.KinkWidth = 0.0#
                        End If
                        ' A blank column 107 defaults the panel to the long direction; otherwise
                        ' the cell value is used as is.
                        P.IsLongDirection = If(Worksheet.Cell(_rowCursor, 107).GetString <> StringTable.GetText0(), Worksheet.Cell(_rowCursor, 107).Value, True)
                    End If
                End If

                ' Scratch height shared by the left and right inner-panel width calculations
                ' below.
                Dim SlopeHtX As Double
                'Other panels
                If InStr(Worksheet.Cell(_rowCursor, 4).Value, StringTable.GetText166()) Then
                    ' Column 29 uses the same pair or single-value parsing as the horizontal-beam
                    ' kink in column 27.
                    If Worksheet.Cell(_rowCursor, 29).GetString <> StringTable.GetText0() Then
                        If Worksheet.Cell(_rowCursor, 29).GetString.Contains(StringTable.GetText1()) Then
                            'Double kink (P1P2)
                            If Split(Worksheet.Cell(_rowCursor, 29).Value, StringTable.GetText1())(0) <> StringTable.GetText161() Then P.KinkHeight = Split(Worksheet.Cell(_rowCursor, 29).Value, StringTable.GetText1())(0)
                            If Split(Worksheet.Cell(_rowCursor, 29).Value, StringTable.GetText1())(1) <> StringTable.GetText161() Then P.KinkWidth = Split(Worksheet.Cell(_rowCursor, 29).Value, StringTable.GetText1())(1)
                        Else
                            If Worksheet.Cell(_rowCursor, 29).GetString <> StringTable.GetText161() Then P.KinkHeight = Worksheet.Cell(_rowCursor, 29).Value
                            P.KinkWidth = 0.0#
                        End If
                    End If
                ElseIf InStr(Worksheet.Cell(_rowCursor, 4).Value, StringTable.GetText167()) Or InStr(Worksheet.Cell(_rowCursor, 4).Value, StringTable.GetText168()) Then
                    ' Both beam-type panels read `BWTLen` and `BMHShift`. Only the type containing
                    ' `GetText168` also gets P4 data, a beam height and a horizontal beam arm with
                    ' clearances.
                    P.BWTLen = Worksheet.Cell(_rowCursor, 30).Value
                    ' `BWTHgt` takes the cell's text form, while the other fields here take its
                    ' value.
                    If Worksheet.Cell(_rowCursor, 31).GetString <> StringTable.GetText0() Then P.BWTHgt = Worksheet.Cell(_rowCursor, 31).GetString
                    If InStr(Worksheet.Cell(_rowCursor, 4).Value, StringTable.GetText168()) Then
                        P.P4Length = Worksheet.Cell(_rowCursor, 32).Value                            'Length of P4
                        ' `P4Height` stays at its default when column 33 is blank or holds the
                        ' `GetText161` marker.
                        If Worksheet.Cell(_rowCursor, 33).GetString <> StringTable.GetText0() And Worksheet.Cell(_rowCursor, 33).GetString <> StringTable.GetText161() Then P.P4Height = Worksheet.Cell(_rowCursor, 33).Value
                        P.BMHeight = Worksheet.Cell(_rowCursor, 34).Value
                        'Circuit of the horizontal beam

                        P.HorzBeamArm = New Pat_Arm
                        ' A circuit ID in column 108 is looked up by `FirstOrDefault`, which
                        ' yields `Nothing` when no circuit has that ID. A blank cell takes the
                        ' first circuit, and `First` throws when `UI_CircuitList` is empty.
                        If Worksheet.Cell(_rowCursor, 108).GetString <> StringTable.GetText0() Then
                            P.HorzBeamArm.ConductorCircuit = UI_CircuitList.FirstOrDefault(Function(c) c.ID = Worksheet.Cell(_rowCursor, 108).Value)
                        Else
                            P.HorzBeamArm.ConductorCircuit = UI_CircuitList.First   'Always return 1st circuit UI_CircuitList(0)
                        End If
                        ' Scans every data row of `_frontArmSheet` from row 2 down. Several rows
                        ' can match one panel, each adding its own ClearanceData in sheet order.
                        For J = 2 To _frontArmSheet.LastRowUsed.RowNumber
                            ' Per-iteration copy for the lambda below. The lambda runs at once
                            ' inside `FirstOrDefault`, so it reads the current row.
                            Dim ClearanceCriteriaRow As Integer = J
                            ' Cells are addressed by a column letter from `StringTable` joined to
                            ' the row number. A row matches when its slope and panel numbers equal
                            ' the 1-based indexes and its arm-type cell equals the beam-arm text.
                            If _frontArmSheet.Cell(StringTable.GetText162() & J).Value = SlopeIndex + 1 And _frontArmSheet.Cell(StringTable.GetText169() & J).Value = PanelIndex + 1 And _frontArmSheet.Cell(StringTable.GetText170() & J).Value = StringTable.GetText171() Then    'Slope ID, Panel ID and arm type are matched
                                ' The conductor clearance is looked up by the ID in the
                                ' `GetText10` column unless that cell is blank or holds
                                ' `GetText173`; those cases fall back to the first entry of
                                ' `UI_ClearanceList`. An unknown ID gives `Nothing` rather than
                                ' the fallback.
                                P.HorzBeamArm.ClearanceList.Add(New Pat_Arm.ClearanceData With {.ClrID = CInt(_frontArmSheet.Cell(StringTable.GetText172() & J).Value), .ConductorClearance = If(_frontArmSheet.Cell(StringTable.GetText10() & J).GetString <> StringTable.GetText0() And _frontArmSheet.Cell(StringTable.GetText10() & J).GetString <> StringTable.GetText173(), UI_ClearanceList.FirstOrDefault(Function(cl) cl.ID = _frontArmSheet.Cell(StringTable.GetText10() & ClearanceCriteriaRow).Value), UI_ClearanceList(0)), .UsePilot = _frontArmSheet.Cell(StringTable.GetText174() & J).Value, .Clearance1P = _frontArmSheet.Cell(StringTable.GetText175() & J).Value, .Clearance2P = _frontArmSheet.Cell(StringTable.GetText176() & J).Value, .MinUpliftLoad = _frontArmSheet.Cell(StringTable.GetText177() & J).Value, .VStringLength = _frontArmSheet.Cell(StringTable.GetText178() & J).Value, .VStringAngle = _frontArmSheet.Cell(StringTable.GetText179() & J).Value, .Clearance3P = _frontArmSheet.Cell(StringTable.GetText180() & J).Value, .YStringLength = _frontArmSheet.Cell(StringTable.GetText181() & J).Value, .YStringAngle = _frontArmSheet.Cell(StringTable.GetText2() & J).Value})
                                ' Maps the ClearanceData object just added to the clearance-sheet
                                ' row it came from. The key is the object itself, so code that
                                ' holds the object can find its source row J.
                                _clearanceIndex(P.HorzBeamArm.ClearanceList(P.HorzBeamArm.ClearanceList.Count - 1)) = J
                            End If
                        Next
                    End If

                    P.BMHShift = Worksheet.Cell(_rowCursor, 35).Value
                End If

                ' The body panel's nodes must exist before anything below runs. The inner-panel P4
                ' rule reads `P.BasicNodes(3)`, and every arm block resolves its attachment nodes
                ' in `P.BasicNodes` and `P.AllNodes`.
                BuildPanelGeometry(P, StringTable.GetText0())
                'Add left inner panel
                If Worksheet.Cell(_rowCursor, 36).Value <> StringTable.GetText0() And Worksheet.Cell(_rowCursor, 36).Value <> StringTable.GetText37() Then
                    Dim LIP As New Panel(Worksheet.Cell(_rowCursor, 37).Value, Worksheet.Cell(_rowCursor, 36).Value) With {.PanelID = P.PanelID & StringTable.GetText182()}
                    ' The inner panel starts at the parent's top width, unless `UnequalPeak` moves
                    ' the peak to one side. The left and right inner panels test the two side
                    ' markers in opposite order.
                    LIP.BaseWidthX = P.TopWidthX 'Default same as panel Top
                    If InStr(P.UnequalPeak, StringTable.GetText183()) Then
                        ' For example, with `P.TopWidthX` 4 and a first `UnequalPeak` part of 1.5,
                        ' this marker gives a base width of 2·1.5 = 3. The other marker gives 2·(4
                        ' − 1.5) = 5.
                        LIP.BaseWidthX = 2 * Split(P.UnequalPeak, StringTable.GetText1())(0)
                    ElseIf InStr(P.UnequalPeak, StringTable.GetText184()) Then
                        LIP.BaseWidthX = 2 * (CDbl(P.TopWidthX) - Split(P.UnequalPeak, StringTable.GetText1())(0))
                    End If
                    LIP.BaseWidthY = P.TopWidthY
                    LIP.BaseHeightZ = P.TopHeightZ
                    ' An explicit half-width in column 38 wins and is doubled. Otherwise the top
                    ' width is extrapolated along a line, chosen by whether `UnequalPeak` is set.
                    If Worksheet.Cell(_rowCursor, 38).GetString <> StringTable.GetText161() Then
                        LIP.TopWidthX = 2 * CDbl(Worksheet.Cell(_rowCursor, 38).Value)
                    ElseIf P.UnequalPeak <> StringTable.GetText0() Then    'Use same slope as the body
                        ' Extends the line from the parent's base width through the inner panel's
                        ' base width upward by the inner panel's height. For example, parent base
                        ' 5, inner base 3, parent height 2 and inner height 1 give 3 + 2·(2 − 3)/2
                        ' = 2.
                        SlopeHtX = LIP.PanelHeight + P.PanelHeight
                        LIP.TopWidthX = LIP.BaseWidthX + (P.BaseWidthX - LIP.BaseWidthX) * (CDbl(P.PanelHeight) - SlopeHtX) / CDbl(P.PanelHeight)
                    Else
                        ' `SlopeUK` already includes the parent panel, so this continues the
                        ' slope's own width line to the inner panel's top. With slope base 10, top
                        ' 6, height 20, `SlopeUK` 5 and inner height 2: 6 + 4·(20 − 7)/20 = 8.6.
                        SlopeHtX = LIP.PanelHeight + SlopeUK
                        LIP.TopWidthX = S.TopWidthX + (S.BaseWidthX - S.TopWidthX) * (S.SlopeHt - SlopeHtX) / S.SlopeHt
                    End If
                    ' The inner panel narrows to zero width in Y at its top.
                    LIP.TopWidthY = 0.0#

                    LIP.TopHeightZ = LIP.BaseHeightZ + CDbl(Worksheet.Cell(_rowCursor, 37).Value)
                    ' The inner panel carries the parent's P4 length; its P4 height comes from the
                    ' parent by the rule described just below.
                    LIP.P4Length = P.P4Length
                    ' The If operator evaluates only the chosen branch. BasicNodes(3) is read only
                    ' when P.P4Height is 0 and P has at least four basic nodes. Otherwise the
                    ' value is P.PanelHeight - P.P4Height, e.g. 3 - 1 = 2. Both branches use the
                    ' parent panel's height, not the inner panel's.
                    LIP.P4Height = If(P.P4Height <> 0 Or (P.P4Height = 0 And P.BasicNodes.Count < 4), P.PanelHeight - P.P4Height, P.PanelHeight - (P.BasicNodes(3).z - P.BaseHeightZ))
                    ' The inner panel's wind flag is set when the column-18 text contains "11";
                    ' the arms test "12" to "15" the same way.
                    LIP.WindLoadAtTip = TempWindLevel.Contains(CStr(11))
                    ' The panel is attached to the parent before its geometry is built, and it is
                    ' built with the side marker `GetText183`. The right inner panel uses
                    ' `GetText184`.
                    P.LeftIP = LIP
                    BuildPanelGeometry(P.LeftIP, StringTable.GetText183())
                End If

                ' Mirror of the left inner panel. It uses columns 39 to 41 and tests the two
                ' `UnequalPeak` side markers in swapped order.
                If Worksheet.Cell(_rowCursor, 39).Value <> StringTable.GetText0() And Worksheet.Cell(_rowCursor, 39).Value <> StringTable.GetText37() Then
                    'Add right inner panel
                    Dim RIP As New Panel(Worksheet.Cell(_rowCursor, 40).Value, Worksheet.Cell(_rowCursor, 39).Value) With {.PanelID = P.PanelID & StringTable.GetText185()}
                    RIP.BaseWidthX = P.TopWidthX 'Default same as panel Top
                    If InStr(P.UnequalPeak, StringTable.GetText184()) Then
                        RIP.BaseWidthX = 2 * Split(P.UnequalPeak, StringTable.GetText1())(0)
                    ElseIf InStr(P.UnequalPeak, StringTable.GetText183()) Then
                        RIP.BaseWidthX = 2 * (CDbl(P.TopWidthX) - Split(P.UnequalPeak, StringTable.GetText1())(0))
                    End If
                    RIP.BaseWidthY = P.TopWidthY
                    RIP.BaseHeightZ = P.TopHeightZ
                    If Worksheet.Cell(_rowCursor, 41).GetString <> StringTable.GetText161() Then
                        RIP.TopWidthX = 2 * CDbl(Worksheet.Cell(_rowCursor, 41).Value)
                    ElseIf P.UnequalPeak <> StringTable.GetText0() Then   'Use same slope as the body
                        SlopeHtX = RIP.PanelHeight + P.PanelHeight
                        RIP.TopWidthX = RIP.BaseWidthX + (P.BaseWidthX - RIP.BaseWidthX) * (CDbl(P.PanelHeight) - SlopeHtX) / CDbl(P.PanelHeight)
                    Else
                        SlopeHtX = RIP.PanelHeight + SlopeUK
                        RIP.TopWidthX = S.TopWidthX + (S.BaseWidthX - S.TopWidthX) * (S.SlopeHt - SlopeHtX) / S.SlopeHt
                    End If
                    RIP.TopWidthY = 0.0#

                    RIP.TopHeightZ = RIP.BaseHeightZ + CDbl(Worksheet.Cell(_rowCursor, 40).Value)
                    RIP.P4Length = P.P4Length
                    ' Same P4 rule as for the left inner panel, taken from the parent panel.
                    RIP.P4Height = If(P.P4Height <> 0 Or (P.P4Height = 0 And P.BasicNodes.Count < 4), P.PanelHeight - P.P4Height, P.PanelHeight - (P.BasicNodes(3).z - P.BaseHeightZ))
                    RIP.WindLoadAtTip = TempWindLevel.Contains(CStr(11))
                    P.RightIP = RIP
                    BuildPanelGeometry(P.RightIP, StringTable.GetText184())
                End If

                ' The left cross arm is read from columns 5 to 9, 15, 19 to 22, 42, 46 to 50, 58,
                ' 60 and 109 of the panel row.
                If Worksheet.Cell(_rowCursor, 5).GetString = StringTable.GetText164() Then    'With Left Cross Arm
                    P.WithLeftCrossArm = True
                    'Create new left cross arm
                    Dim NewArm As Pat_Arm = New Pat_Arm With {.PanelName = P.PanelID & StringTable.GetText186(), .PanelPattern = Worksheet.Cell(_rowCursor, 8).Value, .PanelType = Worksheet.Cell(_rowCursor, 9).Value, .Projection = Worksheet.Cell(_rowCursor, 7).Value}
                    With NewArm
                        ' Only arm types starting with `GetText187` get an end width: the first
                        ' part of column 15 split on the separator. Every other type gets 0.
                        .EndWidth = If(.PanelType.StartsWith(StringTable.GetText187()), Split(Worksheet.Cell(_rowCursor, 15).Value, StringTable.GetText1())(0), 0)
                    End With
                    LeftCrossArm = NewArm
                    ' Column 58 names the two body nodes the arm hangs from, joined by the
                    ' separator. Without a separator the two default node names are used and the
                    ' cell is otherwise ignored.
                    If InStr(Worksheet.Cell(_rowCursor, 58).GetString, StringTable.GetText1()) <> 0 Then
                        P.LeftCABody1P = Split(Worksheet.Cell(_rowCursor, 58).Value, StringTable.GetText1())(0)
                        P.LeftCABody2P = Split(Worksheet.Cell(_rowCursor, 58).Value, StringTable.GetText1())(1)
                    Else
                        P.LeftCABody1P = StringTable.GetText188()
                        P.LeftCABody2P = StringTable.GetText189()

                    End If
                    ' Both names are resolved against the body panel built above. The fourth
                    ' argument is text formatted with the panel ID.
                    P2 = FindNodeByName(P.BasicNodes, P.AllNodes, P.LeftCABody1P, String.Format(StringTable.GetText190(), P.PanelID))
                    P4 = FindNodeByName(P.BasicNodes, P.AllNodes, P.LeftCABody2P, String.Format(StringTable.GetText191(), P.PanelID))


                    Dim reverse As Integer = 1
                    ' When the base node sits above the tip node, the arm is flagged as reversed
                    ' and `reverse` becomes −1. That sign is applied to the tip height and slope
                    ' heights entered in the sheet, so an entered 1.2 is stored as −1.2.
                    If P2.z > P4.z Then
                        LeftCrossArm.IsReversed = True
                        reverse = -1
                    End If

                    'A1P tip height
                    If Worksheet.Cell(_rowCursor, 60).GetString <> StringTable.GetText0() Then
                        LeftCrossArm.TipHeight = reverse * Worksheet.Cell(_rowCursor, 60).Value
                    End If

                    ' Clearance data is attached only when `IsClearance` is set. When
                    ' `_hasFrontSheet` is False, matching rows of `_frontArmSheet` are scanned;
                    ' when it is True, one record is built from the main sheet row.
                    If IsClearance Then
                        'Computing clearance
                        If Not _hasFrontSheet Then
                            ' The circuit is picked the same way as for the horizontal beam, here
                            ' from column 109.
                            If Worksheet.Cell(_rowCursor, 109).GetString <> StringTable.GetText0() Then
                                LeftCrossArm.ConductorCircuit = UI_CircuitList.FirstOrDefault(Function(c) c.ID = Worksheet.Cell(_rowCursor, 109).Value)
                            Else
                                LeftCrossArm.ConductorCircuit = UI_CircuitList.First   'Always return 1st circuit UI_CircuitList(0)
                            End If


                            For J = 2 To _frontArmSheet.LastRowUsed.RowNumber
                                Dim ClearanceCriteriaRow As Integer = J
                                ' Same row match as the beam arm, but the arm-type cell must equal
                                ' the left-arm text `GetText183`.
                                If _frontArmSheet.Cell(StringTable.GetText162() & J).Value = SlopeIndex + 1 And _frontArmSheet.Cell(StringTable.GetText169() & J).Value = PanelIndex + 1 And _frontArmSheet.Cell(StringTable.GetText170() & J).Value = StringTable.GetText183() Then    'Left Arm
                                    LeftCrossArm.ClearanceList.Add(New Pat_Arm.ClearanceData With {.ClrID = CInt(_frontArmSheet.Cell(StringTable.GetText172() & J).Value), .ConductorClearance = If(_frontArmSheet.Cell(StringTable.GetText10() & J).GetString <> StringTable.GetText0() And _frontArmSheet.Cell(StringTable.GetText10() & J).GetString <> StringTable.GetText173(), UI_ClearanceList.FirstOrDefault(Function(cl) cl.ID = _frontArmSheet.Cell(StringTable.GetText10() & ClearanceCriteriaRow).Value), UI_ClearanceList(0)), .UsePilot = _frontArmSheet.Cell(StringTable.GetText174() & J).Value, .Clearance1P = _frontArmSheet.Cell(StringTable.GetText175() & J).Value, .Clearance2P = _frontArmSheet.Cell(StringTable.GetText176() & J).Value, .MinUpliftLoad = _frontArmSheet.Cell(StringTable.GetText177() & J).Value, .VStringLength = _frontArmSheet.Cell(StringTable.GetText178() & J).Value, .VStringAngle = _frontArmSheet.Cell(StringTable.GetText179() & J).Value, .Clearance3P = _frontArmSheet.Cell(StringTable.GetText180() & J).Value, .YStringLength = _frontArmSheet.Cell(StringTable.GetText181() & J).Value, .YStringAngle = _frontArmSheet.Cell(StringTable.GetText2() & J).Value})
                                    _clearanceIndex(LeftCrossArm.ClearanceList(LeftCrossArm.ClearanceList.Count - 1)) = J
                                End If
                            Next
                        Else
                            'Apply one clearance for all panel
                            LeftCrossArm.ConductorCircuit = UI_CircuitList.First   'Always return 1st circuit UI_CircuitList(0)

                            ' A single record with ClrID 1, read from main-sheet cells addressed
                            ' by column letter and `_rowCursor`. Blank cells default `UsePilot` to
                            ' False, the clearances to `GetText0` and `MinUpliftLoad` to
                            ' `GetText197`. The V- and Y-string fields are not set.
                            LeftCrossArm.ClearanceList.Add(New Pat_Arm.ClearanceData With {.ClrID = 1, .ConductorClearance = If(Worksheet.Cell(StringTable.GetText192() & _rowCursor).GetString <> StringTable.GetText0() And Worksheet.Cell(StringTable.GetText192() & _rowCursor).GetString <> StringTable.GetText173(), UI_ClearanceList.FirstOrDefault(Function(cl) cl.ID = Worksheet.Cell(StringTable.GetText192() & _rowCursor).Value), UI_ClearanceList(0)), .UsePilot = If(Worksheet.Cell(StringTable.GetText193() & _rowCursor).GetString <> StringTable.GetText0(), Worksheet.Cell(StringTable.GetText193() & _rowCursor).Value, False), .Clearance1P = If(Worksheet.Cell(StringTable.GetText194() & _rowCursor).GetString <> StringTable.GetText0(), Worksheet.Cell(StringTable.GetText194() & _rowCursor).Value, StringTable.GetText0()), .Clearance2P = If(Worksheet.Cell(StringTable.GetText195() & _rowCursor).GetString <> StringTable.GetText0(), Worksheet.Cell(StringTable.GetText195() & _rowCursor).Value, StringTable.GetText0()), .Clearance3P = StringTable.GetText0(), .MinUpliftLoad = If(Worksheet.Cell(StringTable.GetText196() & _rowCursor).GetString <> StringTable.GetText0(), Worksheet.Cell(StringTable.GetText196() & _rowCursor).Value, StringTable.GetText197())})
                        End If
                    End If

                    'Left cross arm inverted or mirrored
                    If InStr(Worksheet.Cell(_rowCursor, 6).GetString, StringTable.GetText1()) <> 0 Then
                        ' Column 6 holds two flags joined by the separator, each compared with
                        ' `GetText164`. A single value sets only the inverted flag and leaves the
                        ' arm not mirrored.
                        LeftCrossArm.IsInverted = Split(Worksheet.Cell(_rowCursor, 6).GetString, StringTable.GetText1())(0) = StringTable.GetText164()
                        LeftCrossArm.IsMirrored = Split(Worksheet.Cell(_rowCursor, 6).GetString, StringTable.GetText1())(1) = StringTable.GetText164()
                    Else
                        LeftCrossArm.IsInverted = Worksheet.Cell(_rowCursor, 6).GetString = StringTable.GetText164()
                        LeftCrossArm.IsMirrored = False
                    End If

                    'yes that mean there are 2 slopes
                    If Worksheet.Cell(_rowCursor, 19).Value = StringTable.GetText164() Then   'Cross arm has 2 slopes
                        LeftCrossArm.WithDoubleSlope = True
                        If InStr(Worksheet.Cell(_rowCursor, 20).Value, StringTable.GetText1()) Then
                            LeftCrossArm.OArmSlope.SlopeBotLength = Split(Worksheet.Cell(_rowCursor, 20).Value, StringTable.GetText1())(0)
                            LeftCrossArm.OArmSlope.SlopeTopLength = Split(Worksheet.Cell(_rowCursor, 20).Value, StringTable.GetText1())(1)
                        Else
                            LeftCrossArm.OArmSlope.SlopeBotLength = Worksheet.Cell(_rowCursor, 20).Value
                            LeftCrossArm.OArmSlope.SlopeTopLength = LeftCrossArm.OArmSlope.SlopeBotLength
                        End If
                        ' A blank column 21 leaves height shift and height at the slope object's
                        ' defaults. The `GetText161` marker in the height position turns on auto
                        ' slope height instead of setting a value.
                        If Worksheet.Cell(_rowCursor, 21).GetString <> StringTable.GetText0() Then
                            If InStr(Worksheet.Cell(_rowCursor, 21).Value, StringTable.GetText1()) Then
                                ' The height shift and the slope height take the arm's reverse
                                ' sign, like the tip height.
                                LeftCrossArm.OArmSlope.SlopeHeightShift = reverse * Split(Worksheet.Cell(_rowCursor, 21).Value, StringTable.GetText1())(0)
                                If Split(Worksheet.Cell(_rowCursor, 21).GetString, StringTable.GetText1())(1) <> StringTable.GetText161() Then LeftCrossArm.OArmSlope.SlopeHeight = reverse * Split(Worksheet.Cell(_rowCursor, 21).Value, StringTable.GetText1())(1) Else LeftCrossArm.OArmSlope.IsAutoSlopeHeight = True
                            Else
                                ' A single value means no height shift.
                                LeftCrossArm.OArmSlope.SlopeHeightShift = 0.0#
                                If Worksheet.Cell(_rowCursor, 21).GetString <> StringTable.GetText161() Then LeftCrossArm.OArmSlope.SlopeHeight = reverse * Worksheet.Cell(_rowCursor, 21).Value Else LeftCrossArm.OArmSlope.IsAutoSlopeHeight = True
                            End If
                        End If


                        ' Column 22 widths: in a pair, a `GetText161` part leaves that width
                        ' unchanged, while a single value sets the bottom width and zeroes the top
                        ' width.
                        If Worksheet.Cell(_rowCursor, 22).GetString <> StringTable.GetText0() Then
                            If InStr(Worksheet.Cell(_rowCursor, 22).Value, StringTable.GetText1()) Then
                                If Split(Worksheet.Cell(_rowCursor, 22).GetString, StringTable.GetText1())(0) <> StringTable.GetText161() Then LeftCrossArm.OArmSlope.SlopeBotWidth = Split(Worksheet.Cell(_rowCursor, 22).Value, StringTable.GetText1())(0)
                                If Split(Worksheet.Cell(_rowCursor, 22).GetString, StringTable.GetText1())(1) <> StringTable.GetText161() Then LeftCrossArm.OArmSlope.SlopeTopWidth = Split(Worksheet.Cell(_rowCursor, 22).Value, StringTable.GetText1())(1)
                            Else
                                If Worksheet.Cell(_rowCursor, 22).GetString <> StringTable.GetText161() Then LeftCrossArm.OArmSlope.SlopeBotWidth = Worksheet.Cell(_rowCursor, 22).Value
                                LeftCrossArm.OArmSlope.SlopeTopWidth = 0.0#
                            End If
                        End If

                        ' Only filled in when column 42 is non-blank.
                        If Worksheet.Cell(_rowCursor, 42).GetString <> StringTable.GetText0() Then LeftCrossArm.OArmSlope.BotWbasedonTopW = Worksheet.Cell(_rowCursor, 42).Value

                    End If
                    LeftCrossArm.WindLoadAtTip = TempWindLevel.Contains(CStr(12))
                    P.LeftArm = LeftCrossArm
                    'Three end number needs to use ABS (right maybe positive) coz when right cross arm goes to minus, use for output, better to use positive numbers
                    BuildArmPanels(P.LeftArm, Math.Abs(2 * P2.x), Math.Abs(2 * P2.y), P2.z, Math.Abs(2 * P4.x), Math.Abs(2 * P4.y), P4.z, False)
                    ' Left arms go to `_leftArms`; right arms go to `_leftArmsBackup`, back arms
                    ' to `_rightArms` and front arms to `_rightArmsBackup`.
                    _leftArms.Add(P.LeftArm)
                    'Creating the CA IP
                    If Worksheet.Cell(_rowCursor, 46).Value <> StringTable.GetText0() And Worksheet.Cell(_rowCursor, 46).Value <> StringTable.GetText37() Then
                        Dim LAIP As New Panel(Worksheet.Cell(_rowCursor, 47).Value, Worksheet.Cell(_rowCursor, 46).Value) With {.PanelID = P.PanelID & StringTable.GetText198()}
                        Dim IPNode1P As Pat_Node
                        ' The 1P and 3P names in columns 49 and 50 are looked up among the left
                        ' arm's nodes, not the body's.
                        IPNode1P = FindNodeByName(P.LeftArm.BasicNodes, P.LeftArm.AllNodes, Worksheet.Cell(_rowCursor, 49).GetString, String.Format(StringTable.GetText199(), P.PanelID))
                        LAIP.IPCA1P = IPNode1P.Name
                        Dim IPNode3P As Pat_Node
                        IPNode3P = FindNodeByName(P.LeftArm.BasicNodes, P.LeftArm.AllNodes, Worksheet.Cell(_rowCursor, 50).GetString, String.Format(StringTable.GetText200(), P.PanelID))
                        LAIP.IPCA3P = IPNode3P.Name
                        ' For the left arm the inner panel is reversed when node 1P lies at larger
                        ' x than node 3P. The right arm tests smaller x, the back arm smaller y
                        ' and the front arm larger y.
                        LAIP.IsIPReversed = If(IPNode1P.x > IPNode3P.x, True, False)
                        ' The base is centred on node 1P: its coordinates are doubled and made
                        ' positive, the same way the arm ends are passed to `BuildArmPanels`.
                        LAIP.BaseWidthX = Math.Abs(2 * IPNode1P.x)
                        LAIP.BaseWidthY = Math.Abs(2 * IPNode1P.y)
                        LAIP.BaseHeightZ = IPNode1P.z
                        LAIP.TopWidthX = 2 * CDbl(Worksheet.Cell(_rowCursor, 48).Value)
                        LAIP.TopWidthY = 0.0#
                        LAIP.TopHeightZ = LAIP.BaseHeightZ + CDbl(Worksheet.Cell(_rowCursor, 47).Value)
                        ' For arm inner panels `P4Length`, `BWTLen` and `P4Height` hold node 3P's
                        ' absolute x, absolute y and raw z. The z is an elevation, not a height
                        ' above the panel base as for body inner panels.
                        LAIP.P4Length = Math.Abs(IPNode3P.x)
                        LAIP.BWTLen = Math.Abs(IPNode3P.y)
                        LAIP.P4Height = IPNode3P.z
                        LAIP.UnequalPeak = StringTable.GetText173()
                        LAIP.WindLoadAtTip = TempWindLevel.Contains(CStr(13))
                        'Apply the three point faces rule (5.2.1.bc)
                        Dim bf = Pat_Panel.GetCAIPThreePointFace(IPNode1P, IPNode3P, CType(3, Pat_Enums.PanelPositionEnum))
                        LAIP.ApplyThreePointMode(CType(3, Pat_Enums.PanelPositionEnum), bf)

                        P.LeftIP_Arm = LAIP
                        ' The three-point mode is applied before `BuildPanelGeometry` runs on this
                        ' inner panel.
                        BuildPanelGeometry(P.LeftIP_Arm, StringTable.GetText183())
                    End If
                End If

                ' The right cross arm mirrors the left, using columns 10 to 16, 23 to 26, 43, 51
                ' to 55, 59, 61 and 110.
                If Worksheet.Cell(_rowCursor, 10).GetString = StringTable.GetText164() Then 'With right cross arm
                    P.WithRightCrossArm = True
                    'Create new right cross arm
                    Dim NewArm As Pat_Arm = New Pat_Arm With {.PanelName = P.PanelID & StringTable.GetText201(), .PanelPattern = Worksheet.Cell(_rowCursor, 13).Value, .PanelType = Worksheet.Cell(_rowCursor, 14).Value, .Projection = Worksheet.Cell(_rowCursor, 12).Value}
                    With NewArm
                        .EndWidth = If(.PanelType.StartsWith(StringTable.GetText187()), Split(Worksheet.Cell(_rowCursor, 16).Value, StringTable.GetText1())(0), 0)
                    End With
                    RightCrossArm = NewArm

                    If InStr(Worksheet.Cell(_rowCursor, 59).GetString, StringTable.GetText1()) <> 0 Then
                        P.RightCABody1P = Split(Worksheet.Cell(_rowCursor, 59).Value, StringTable.GetText1())(0)
                        P.RightCABody2P = Split(Worksheet.Cell(_rowCursor, 59).Value, StringTable.GetText1())(1)
                    Else
                        ' Without a node pair in column 59, the first node has a fixed default and
                        ' the second depends on the panel type.
                        P.RightCABody1P = StringTable.GetText202()
                        If P.PanelType = StringTable.GetText203() Then
                            P.RightCABody2P = StringTable.GetText204()
                        ElseIf P.PanelType = StringTable.GetText205() Or P.PanelType.Contains(StringTable.GetText206()) And Not P.IsLongDirection Then
                            P.RightCABody2P = StringTable.GetText189()
                        ElseIf P.PanelType = StringTable.GetText207() Then
                            P.RightCABody2P = StringTable.GetText208()
                        Else
                            P.RightCABody2P = StringTable.GetText209()
                        End If
                    End If
                    P3 = FindNodeByName(P.BasicNodes, P.AllNodes, P.RightCABody1P, String.Format(StringTable.GetText210(), P.PanelID))
                    P1 = FindNodeByName(P.BasicNodes, P.AllNodes, P.RightCABody2P, String.Format(StringTable.GetText211(), P.PanelID))
                    Dim Reverse As Integer = 1
                    ' Same reversal rule as the left arm, using the right arm's own body nodes.
                    If P3.z > P1.z Then
                        RightCrossArm.IsReversed = True
                        Reverse = -1
                    End If
                    'If the same left cross arm
                    If P.WithLeftCrossArm AndAlso (P2.NID = P3.NID And P4.NID = P1.NID) Then LeftCrossArm.SameArmNodes = True

                    'C1P tip height
                    If Worksheet.Cell(_rowCursor, 61).GetString <> StringTable.GetText0() Then
                        ' A blank column 61 leaves `TipHeight` at its default, just as column 60
                        ' does for the left arm.
                        RightCrossArm.TipHeight = Reverse * Worksheet.Cell(_rowCursor, 61).Value
                    End If


                    If IsClearance Then
                        'Computing clearance
                        If Not _hasFrontSheet Then
                            If Worksheet.Cell(_rowCursor, 110).GetString <> StringTable.GetText0() Then
                                RightCrossArm.ConductorCircuit = UI_CircuitList.FirstOrDefault(Function(c) c.ID = Worksheet.Cell(_rowCursor, 110).Value)
                            Else
                                RightCrossArm.ConductorCircuit = UI_CircuitList.First   'Always return 1st circuit UI_CircuitList(0)
                            End If


                            For J = 2 To _frontArmSheet.LastRowUsed.RowNumber
                                Dim ClearanceCriteriaRow As Integer = J
                                ' The arm-type cell must equal the right-arm text `GetText184`.
                                If _frontArmSheet.Cell(StringTable.GetText162() & J).Value = SlopeIndex + 1 And _frontArmSheet.Cell(StringTable.GetText169() & J).Value = PanelIndex + 1 And _frontArmSheet.Cell(StringTable.GetText170() & J).Value = StringTable.GetText184() Then     'Right Arm
                                    RightCrossArm.ClearanceList.Add(New Pat_Arm.ClearanceData With {.ClrID = CInt(_frontArmSheet.Cell(StringTable.GetText172() & J).Value), .ConductorClearance = If(_frontArmSheet.Cell(StringTable.GetText10() & J).GetString <> StringTable.GetText0() And _frontArmSheet.Cell(StringTable.GetText10() & J).GetString <> StringTable.GetText173(), UI_ClearanceList.FirstOrDefault(Function(cl) cl.ID = _frontArmSheet.Cell(StringTable.GetText10() & ClearanceCriteriaRow).Value), UI_ClearanceList(0)), .UsePilot = _frontArmSheet.Cell(StringTable.GetText174() & J).Value, .Clearance1P = _frontArmSheet.Cell(StringTable.GetText175() & J).Value, .Clearance2P = _frontArmSheet.Cell(StringTable.GetText176() & J).Value, .MinUpliftLoad = _frontArmSheet.Cell(StringTable.GetText177() & J).Value, .VStringLength = _frontArmSheet.Cell(StringTable.GetText178() & J).Value, .VStringAngle = _frontArmSheet.Cell(StringTable.GetText179() & J).Value, .Clearance3P = _frontArmSheet.Cell(StringTable.GetText180() & J).Value, .YStringLength = _frontArmSheet.Cell(StringTable.GetText181() & J).Value, .YStringAngle = _frontArmSheet.Cell(StringTable.GetText2() & J).Value})
                                    _clearanceIndex(RightCrossArm.ClearanceList(RightCrossArm.ClearanceList.Count - 1)) = J
                                End If
                            Next
                        Else
                            'Apply one clearance for all panel
                            RightCrossArm.ConductorCircuit = UI_CircuitList.First   'Always return 1st circuit UI_CircuitList(0)


                            ' Same single-record defaults as the left arm, read from the right
                            ' arm's own column letters.
                            RightCrossArm.ClearanceList.Add(New Pat_Arm.ClearanceData With {.ClrID = 1, .ConductorClearance = If(Worksheet.Cell(StringTable.GetText212() & _rowCursor).GetString <> StringTable.GetText0() And Worksheet.Cell(StringTable.GetText212() & _rowCursor).GetString <> StringTable.GetText173(), UI_ClearanceList.FirstOrDefault(Function(cl) cl.ID = Worksheet.Cell(StringTable.GetText212() & _rowCursor).Value), UI_ClearanceList(0)), .UsePilot = If(Worksheet.Cell(StringTable.GetText213() & _rowCursor).GetString <> StringTable.GetText0(), Worksheet.Cell(StringTable.GetText213() & _rowCursor).Value, False), .Clearance1P = If(Worksheet.Cell(StringTable.GetText214() & _rowCursor).GetString <> StringTable.GetText0(), Worksheet.Cell(StringTable.GetText214() & _rowCursor).Value, StringTable.GetText0()), .Clearance2P = If(Worksheet.Cell(StringTable.GetText215() & _rowCursor).GetString <> StringTable.GetText0(), Worksheet.Cell(StringTable.GetText215() & _rowCursor).Value, StringTable.GetText0()), .Clearance3P = StringTable.GetText0(), .MinUpliftLoad = If(Worksheet.Cell(StringTable.GetText216() & _rowCursor).GetString <> StringTable.GetText0(), Worksheet.Cell(StringTable.GetText216() & _rowCursor).Value, StringTable.GetText197())})
                        End If
                    End If

                    'Right cross arm inverted or mirror
                    If InStr(Worksheet.Cell(_rowCursor, 11).GetString, StringTable.GetText1()) <> 0 Then
                        RightCrossArm.IsInverted = Split(Worksheet.Cell(_rowCursor, 11).GetString, StringTable.GetText1())(0) = StringTable.GetText164()
                        RightCrossArm.IsMirrored = Split(Worksheet.Cell(_rowCursor, 11).GetString, StringTable.GetText1())(1) = StringTable.GetText164()
                    Else
                        RightCrossArm.IsInverted = Worksheet.Cell(_rowCursor, 11).GetString = StringTable.GetText164()
                        RightCrossArm.IsMirrored = False
                    End If

                    'yes that mean there are 2 slopes
                    If Worksheet.Cell(_rowCursor, 23).Value = StringTable.GetText164() Then   'Cross arm has 2 slopes
                        RightCrossArm.WithDoubleSlope = True

                        If InStr(Worksheet.Cell(_rowCursor, 24).Value, StringTable.GetText1()) Then
                            RightCrossArm.OArmSlope.SlopeBotLength = Split(Worksheet.Cell(_rowCursor, 24).Value, StringTable.GetText1())(0)
                            RightCrossArm.OArmSlope.SlopeTopLength = Split(Worksheet.Cell(_rowCursor, 24).Value, StringTable.GetText1())(1)
                        Else
                            RightCrossArm.OArmSlope.SlopeBotLength = Worksheet.Cell(_rowCursor, 24).Value
                            RightCrossArm.OArmSlope.SlopeTopLength = RightCrossArm.OArmSlope.SlopeBotLength
                        End If
                        If Worksheet.Cell(_rowCursor, 25).GetString <> StringTable.GetText0() Then
                            If InStr(Worksheet.Cell(_rowCursor, 25).Value, StringTable.GetText1()) Then
                                RightCrossArm.OArmSlope.SlopeHeightShift = Reverse * Split(Worksheet.Cell(_rowCursor, 25).Value, StringTable.GetText1())(0)
                                ' Same pair parsing as the left arm's column 21, using the right
                                ' arm's reverse sign.
                                If Split(Worksheet.Cell(_rowCursor, 25).GetString, StringTable.GetText1())(1) <> StringTable.GetText161() Then RightCrossArm.OArmSlope.SlopeHeight = Reverse * Split(Worksheet.Cell(_rowCursor, 25).Value, StringTable.GetText1())(1) Else RightCrossArm.OArmSlope.IsAutoSlopeHeight = True
                            Else
                                RightCrossArm.OArmSlope.SlopeHeightShift = 0.0#
                                If Worksheet.Cell(_rowCursor, 25).GetString <> StringTable.GetText161() Then RightCrossArm.OArmSlope.SlopeHeight = Reverse * Worksheet.Cell(_rowCursor, 25).Value Else RightCrossArm.OArmSlope.IsAutoSlopeHeight = True
                            End If
                        End If

                        If Worksheet.Cell(_rowCursor, 26).GetString <> StringTable.GetText0() Then
                            If InStr(Worksheet.Cell(_rowCursor, 26).Value, StringTable.GetText1()) Then
                                If Split(Worksheet.Cell(_rowCursor, 26).GetString, StringTable.GetText1())(0) <> StringTable.GetText161() Then RightCrossArm.OArmSlope.SlopeBotWidth = Split(Worksheet.Cell(_rowCursor, 26).Value, StringTable.GetText1())(0)
                                If Split(Worksheet.Cell(_rowCursor, 26).GetString, StringTable.GetText1())(1) <> StringTable.GetText161() Then RightCrossArm.OArmSlope.SlopeTopWidth = Split(Worksheet.Cell(_rowCursor, 26).Value, StringTable.GetText1())(1)
                            Else
                                If Worksheet.Cell(_rowCursor, 26).GetString <> StringTable.GetText161() Then RightCrossArm.OArmSlope.SlopeBotWidth = Worksheet.Cell(_rowCursor, 26).Value
                                RightCrossArm.OArmSlope.SlopeTopWidth = 0.0#
                            End If
                        End If
                        If Worksheet.Cell(_rowCursor, 43).GetString <> StringTable.GetText0() Then RightCrossArm.OArmSlope.BotWbasedonTopW = Worksheet.Cell(_rowCursor, 43).Value
                    End If

                    RightCrossArm.WindLoadAtTip = TempWindLevel.Contains(CStr(12))
                    P.RightArm = RightCrossArm
                    'Three end number needs to use ABS (right maybe positive) coz when right cross arm goes to minus, use for output, better to use positive numbers
                    BuildArmPanels(P.RightArm, Math.Abs(2 * P3.x), Math.Abs(2 * P3.y), P3.z, Math.Abs(2 * P1.x), Math.Abs(2 * P1.y), P1.z, True)
                    _leftArmsBackup.Add(P.RightArm)
                    If P.WithLeftCrossArm Then
                        ' `SameArm` is stored only on the left arm. `And` and `AndAlso` share one
                        ' precedence level and group left to right, so `Object_Equals` on the
                        ' second slopes runs only when every earlier comparison is True.
                        P.LeftArm.SameArm = LeftCrossArm.SameArmNodes And RightCrossArm.PanelType = LeftCrossArm.PanelType And RightCrossArm.PanelPattern = LeftCrossArm.PanelPattern And RightCrossArm.IsInverted = LeftCrossArm.IsInverted And RightCrossArm.Projection = LeftCrossArm.Projection And RightCrossArm.TipHeight = LeftCrossArm.TipHeight And RightCrossArm.EndWidth = LeftCrossArm.EndWidth And RightCrossArm.WithDoubleSlope = LeftCrossArm.WithDoubleSlope AndAlso RightCrossArm.OArmSlope.Object_Equals(LeftCrossArm.OArmSlope)
                    End If

                    'Creating the CA IP
                    If Worksheet.Cell(_rowCursor, 51).Value <> StringTable.GetText0() And Worksheet.Cell(_rowCursor, 51).Value <> StringTable.GetText37() Then
                        ' Right-arm inner panel from columns 51 to 55, with nodes looked up on the
                        ' right arm.
                        Dim RAIP As New Panel(Worksheet.Cell(_rowCursor, 52).Value, Worksheet.Cell(_rowCursor, 51).Value) With {.PanelID = P.PanelID & StringTable.GetText217()}
                        Dim IPNode1P As Pat_Node
                        IPNode1P = FindNodeByName(P.RightArm.BasicNodes, P.RightArm.AllNodes, Worksheet.Cell(_rowCursor, 54).GetString, String.Format(StringTable.GetText218(), P.PanelID))
                        RAIP.IPCA1P = IPNode1P.Name
                        Dim IPNode3P As Pat_Node
                        IPNode3P = FindNodeByName(P.RightArm.BasicNodes, P.RightArm.AllNodes, Worksheet.Cell(_rowCursor, 55).GetString, String.Format(StringTable.GetText219(), P.PanelID))
                        RAIP.IPCA3P = IPNode3P.Name
                        ' Reversal here uses the opposite x test from the left arm's inner panel.
                        RAIP.IsIPReversed = If(IPNode1P.x < IPNode3P.x, True, False)
                        RAIP.BaseWidthX = Math.Abs(2 * IPNode1P.x)
                        RAIP.BaseWidthY = Math.Abs(2 * IPNode1P.y)
                        RAIP.BaseHeightZ = IPNode1P.z
                        RAIP.TopWidthX = 2 * CDbl(Worksheet.Cell(_rowCursor, 53).Value)
                        RAIP.TopWidthY = 0.0#
                        RAIP.TopHeightZ = RAIP.BaseHeightZ + CDbl(Worksheet.Cell(_rowCursor, 52).Value)
                        RAIP.P4Length = Math.Abs(IPNode3P.x)
                        RAIP.BWTLen = Math.Abs(IPNode3P.y)
                        RAIP.P4Height = IPNode3P.z
                        RAIP.UnequalPeak = StringTable.GetText173()


                        RAIP.WindLoadAtTip = TempWindLevel.Contains(CStr(13))

                        'Apply the three point faces rule (5.2.1.bc)
                        Dim bf = Pat_Panel.GetCAIPThreePointFace(IPNode1P, IPNode3P, CType(6, Pat_Enums.PanelPositionEnum))
                        RAIP.ApplyThreePointMode(CType(6, Pat_Enums.PanelPositionEnum), bf)

                        P.RightIP_Arm = RAIP
                        BuildPanelGeometry(P.RightIP_Arm, StringTable.GetText184())
                        ' `SameIP_Arm` is set on the left arm's inner panel, and only when both
                        ' inner panels exist: all eleven listed properties must be equal. A left
                        ' inner panel with no right counterpart keeps its default flag.
                        If P.LeftIP_Arm IsNot Nothing Then P.LeftIP_Arm.SameIP_Arm = (P.LeftIP_Arm.PanelPattern = P.RightIP_Arm.PanelPattern) And (P.LeftIP_Arm.PanelHeight = P.RightIP_Arm.PanelHeight) And (P.LeftIP_Arm.BaseWidthX = P.RightIP_Arm.BaseWidthX) And (P.LeftIP_Arm.BaseWidthY = P.RightIP_Arm.BaseWidthY) And (P.LeftIP_Arm.BaseHeightZ = P.RightIP_Arm.BaseHeightZ) And (P.LeftIP_Arm.TopWidthX = P.RightIP_Arm.TopWidthX) And (P.LeftIP_Arm.TopWidthY = P.RightIP_Arm.TopWidthY) And (P.LeftIP_Arm.TopHeightZ = P.RightIP_Arm.TopHeightZ) And (P.LeftIP_Arm.P4Length = P.RightIP_Arm.P4Length) And (P.LeftIP_Arm.BWTLen = P.RightIP_Arm.BWTLen) And (P.LeftIP_Arm.P4Height = P.RightIP_Arm.P4Height)
                    End If
                End If


                ' The back cross arm is marked auxiliary and read from columns 65 to 83 and 111.
                ' Unlike the side arms it has no single-value fallbacks.
                If Worksheet.Cell(_rowCursor, 65).GetString = StringTable.GetText164() Then   'with back cross arm
                    P.WithBackCrossArm = True
                    'Create new back arm
                    Dim NewArm As Pat_Arm = New Pat_Arm With {.IsAuxilary = True, .PanelName = P.PanelID & StringTable.GetText220(), .PanelPattern = Worksheet.Cell(_rowCursor, 67).Value, .PanelType = Worksheet.Cell(_rowCursor, 68).Value, .Projection = Worksheet.Cell(_rowCursor, 69).Value}
                    With NewArm
                        .EndWidth = If(.PanelType.StartsWith(StringTable.GetText187()), Split(Worksheet.Cell(_rowCursor, 70).Value, StringTable.GetText1())(0), 0)
                    End With
                    BackCrossArm = NewArm
                    Dim Reverse As Integer = 1
                    ' Column 83 must hold two node names joined by the separator. Without one,
                    ' element 1 of the split does not exist and an exception is thrown, and the
                    ' same holds for columns 66 and 73 to 75.
                    P.BackCABody1P = Split(Worksheet.Cell(_rowCursor, 83).Value, StringTable.GetText1())(0)
                    P.BackCABody2P = Split(Worksheet.Cell(_rowCursor, 83).Value, StringTable.GetText1())(1)
                    BackCrossIPNode_Base = FindNodeByName(P.BasicNodes, P.AllNodes, P.BackCABody1P, String.Format(StringTable.GetText221(), P.PanelID))
                    BackCrossIPNode_Tip = FindNodeByName(P.BasicNodes, P.AllNodes, P.BackCABody2P, String.Format(StringTable.GetText222(), P.PanelID))
                    ' Same reversal rule, using the back arm's base and tip body nodes.
                    If BackCrossIPNode_Base.z > BackCrossIPNode_Tip.z Then
                        BackCrossArm.IsReversed = True
                        Reverse = -1
                    End If
                    ' Unlike the side arms, the tip height is assigned without a blank check.
                    BackCrossArm.TipHeight = Reverse * Worksheet.Cell(_rowCursor, 71).Value
                    If IsClearance Then
                        'Computing clearance
                        If Not _hasFrontSheet Then
                            If Worksheet.Cell(_rowCursor, 111).GetString <> StringTable.GetText0() Then
                                BackCrossArm.ConductorCircuit = UI_CircuitList.FirstOrDefault(Function(c) c.ID = Worksheet.Cell(_rowCursor, 111).Value)
                            Else
                                BackCrossArm.ConductorCircuit = UI_CircuitList.First   'Always return 1st circuit UI_CircuitList(0)
                            End If


                            For J = 2 To _frontArmSheet.LastRowUsed.RowNumber
                                Dim ClearanceCriteriaRow As Integer = J
                                ' The arm-type cell must equal the back-arm text `GetText223`.
                                If _frontArmSheet.Cell(StringTable.GetText162() & J).Value = SlopeIndex + 1 And _frontArmSheet.Cell(StringTable.GetText169() & J).Value = PanelIndex + 1 And _frontArmSheet.Cell(StringTable.GetText170() & J).Value = StringTable.GetText223() Then  'Back cross arm
                                    BackCrossArm.ClearanceList.Add(New Pat_Arm.ClearanceData With {.ClrID = CInt(_frontArmSheet.Cell(StringTable.GetText172() & J).Value), .ConductorClearance = If(_frontArmSheet.Cell(StringTable.GetText10() & J).GetString <> StringTable.GetText0() And _frontArmSheet.Cell(StringTable.GetText10() & J).GetString <> StringTable.GetText173(), UI_ClearanceList.FirstOrDefault(Function(cl) cl.ID = _frontArmSheet.Cell(StringTable.GetText10() & ClearanceCriteriaRow).Value), UI_ClearanceList(0)), .UsePilot = _frontArmSheet.Cell(StringTable.GetText174() & J).Value, .Clearance1P = _frontArmSheet.Cell(StringTable.GetText175() & J).Value, .Clearance2P = _frontArmSheet.Cell(StringTable.GetText176() & J).Value, .MinUpliftLoad = _frontArmSheet.Cell(StringTable.GetText177() & J).Value, .VStringLength = _frontArmSheet.Cell(StringTable.GetText178() & J).Value, .VStringAngle = _frontArmSheet.Cell(StringTable.GetText179() & J).Value, .Clearance3P = _frontArmSheet.Cell(StringTable.GetText180() & J).Value, .YStringLength = _frontArmSheet.Cell(StringTable.GetText181() & J).Value, .YStringAngle = _frontArmSheet.Cell(StringTable.GetText2() & J).Value})
                                    _clearanceIndex(BackCrossArm.ClearanceList(BackCrossArm.ClearanceList.Count - 1)) = J
                                End If
                            Next
                        Else
                            'Apply one clearance for all panel
                            BackCrossArm.ConductorCircuit = UI_CircuitList.First   'Always return 1st circuit UI_CircuitList(0)


                            ' Same single-record defaults as the side arms, using the back arm's
                            ' column letters.
                            BackCrossArm.ClearanceList.Add(New Pat_Arm.ClearanceData With {.ClrID = 1, .ConductorClearance = If(Worksheet.Cell(StringTable.GetText224() & _rowCursor).GetString <> StringTable.GetText0() And Worksheet.Cell(StringTable.GetText224() & _rowCursor).GetString <> StringTable.GetText173(), UI_ClearanceList.FirstOrDefault(Function(cl) cl.ID = Worksheet.Cell(StringTable.GetText224() & _rowCursor).Value), UI_ClearanceList(0)), .UsePilot = If(Worksheet.Cell(StringTable.GetText225() & _rowCursor).GetString <> StringTable.GetText0(), Worksheet.Cell(StringTable.GetText225() & _rowCursor).Value, False), .Clearance1P = If(Worksheet.Cell(StringTable.GetText226() & _rowCursor).GetString <> StringTable.GetText0(), Worksheet.Cell(StringTable.GetText226() & _rowCursor).Value, StringTable.GetText0()), .Clearance2P = If(Worksheet.Cell(StringTable.GetText227() & _rowCursor).GetString <> StringTable.GetText0(), Worksheet.Cell(StringTable.GetText227() & _rowCursor).Value, StringTable.GetText0()), .Clearance3P = StringTable.GetText0(), .MinUpliftLoad = If(Worksheet.Cell(StringTable.GetText228() & _rowCursor).GetString <> StringTable.GetText0(), Worksheet.Cell(StringTable.GetText228() & _rowCursor).Value, StringTable.GetText197())})
                        End If
                    End If
                    'Back arm inverted or mirrored?
                    BackCrossArm.IsInverted = Split(Worksheet.Cell(_rowCursor, 66).GetString, StringTable.GetText1())(0) = StringTable.GetText164()
                    BackCrossArm.IsMirrored = Split(Worksheet.Cell(_rowCursor, 66).GetString, StringTable.GetText1())(1) = StringTable.GetText164()
                    'yes that mean there are 2 slopes
                    If Worksheet.Cell(_rowCursor, 72).Value = StringTable.GetText164() Then   'Cross arm has 2 slopes
                        BackCrossArm.WithDoubleSlope = True
                        BackCrossArm.OArmSlope.SlopeBotLength = Split(Worksheet.Cell(_rowCursor, 73).Value, StringTable.GetText1())(0)
                        BackCrossArm.OArmSlope.SlopeTopLength = Split(Worksheet.Cell(_rowCursor, 73).Value, StringTable.GetText1())(1)
                        ' The height shift always takes the first part and the reverse sign. A
                        ' `GetText161` second part switches to auto slope height.
                        BackCrossArm.OArmSlope.SlopeHeightShift = Reverse * Split(Worksheet.Cell(_rowCursor, 74).Value, StringTable.GetText1())(0)
                        If Split(Worksheet.Cell(_rowCursor, 74).GetString, StringTable.GetText1())(1) <> StringTable.GetText161() Then BackCrossArm.OArmSlope.SlopeHeight = Reverse * Split(Worksheet.Cell(_rowCursor, 74).Value, StringTable.GetText1())(1) Else BackCrossArm.OArmSlope.IsAutoSlopeHeight = True

                        If Split(Worksheet.Cell(_rowCursor, 75).GetString, StringTable.GetText1())(0) <> StringTable.GetText161() Then BackCrossArm.OArmSlope.SlopeBotWidth = Split(Worksheet.Cell(_rowCursor, 75).Value, StringTable.GetText1())(0)
                        If Split(Worksheet.Cell(_rowCursor, 75).GetString, StringTable.GetText1())(1) <> StringTable.GetText161() Then BackCrossArm.OArmSlope.SlopeTopWidth = Split(Worksheet.Cell(_rowCursor, 75).Value, StringTable.GetText1())(1)
                        If Worksheet.Cell(_rowCursor, 76).GetString <> StringTable.GetText0() Then BackCrossArm.OArmSlope.BotWbasedonTopW = Worksheet.Cell(_rowCursor, 76).Value
                    End If
                    ' The back and front arms both test for "14", and their inner panels both test
                    ' for "15".
                    BackCrossArm.WindLoadAtTip = TempWindLevel.Contains(CStr(14))
                    P.BackArm = BackCrossArm
                    'Three end number needs to use ABS (right maybe positive) coz when right cross arm goes to minus, use for output, better to use positive numbers
                    BuildArmPanels(P.BackArm, Math.Abs(2 * BackCrossIPNode_Base.x), Math.Abs(2 * BackCrossIPNode_Base.y), BackCrossIPNode_Base.z, Math.Abs(2 * BackCrossIPNode_Tip.x), Math.Abs(2 * BackCrossIPNode_Tip.y), BackCrossIPNode_Tip.z, False)
                    _rightArms.Add(P.BackArm)
                    'Creating the CA IP
                    If Worksheet.Cell(_rowCursor, 77).Value <> StringTable.GetText0() And Worksheet.Cell(_rowCursor, 77).Value <> StringTable.GetText37() Then
                        ' Back-arm inner panel from columns 77 to 81, with nodes looked up on the
                        ' back arm.
                        Dim BAIP As New Panel(Worksheet.Cell(_rowCursor, 78).Value, Worksheet.Cell(_rowCursor, 77).Value) With {.PanelID = P.PanelID & StringTable.GetText229()}
                        Dim IPNode1P As Pat_Node
                        IPNode1P = FindNodeByName(P.BackArm.BasicNodes, P.BackArm.AllNodes, Worksheet.Cell(_rowCursor, 80).GetString, String.Format(StringTable.GetText230(), P.PanelID))
                        BAIP.IPCA1P = IPNode1P.Name
                        Dim IPNode3P As Pat_Node
                        IPNode3P = FindNodeByName(P.BackArm.BasicNodes, P.BackArm.AllNodes, Worksheet.Cell(_rowCursor, 81).GetString, String.Format(StringTable.GetText231(), P.PanelID))
                        BAIP.IPCA3P = IPNode3P.Name
                        BAIP.IsIPReversed = If(IPNode1P.y < IPNode3P.y, True, False)
                        BAIP.BaseWidthX = Math.Abs(2 * IPNode1P.x)
                        BAIP.BaseWidthY = Math.Abs(2 * IPNode1P.y)
                        BAIP.BaseHeightZ = IPNode1P.z
                        ' Back and front inner panels taper in the other plane from the side ones:
                        ' X is zero at the top and column 79 gives the half-width in Y.
                        BAIP.TopWidthX = 0.0#
                        BAIP.TopWidthY = 2 * CDbl(Worksheet.Cell(_rowCursor, 79).Value)
                        BAIP.TopHeightZ = BAIP.BaseHeightZ + CDbl(Worksheet.Cell(_rowCursor, 78).Value)
                        BAIP.P4Length = Math.Abs(IPNode3P.x)
                        BAIP.BWTLen = Math.Abs(IPNode3P.y)
                        BAIP.P4Height = IPNode3P.z
                        BAIP.UnequalPeak = StringTable.GetText173()
                        BAIP.WindLoadAtTip = TempWindLevel.Contains(CStr(15))
                        'Apply the three point faces rule (5.2.1.bc)
                        Dim bf = Pat_Panel.GetCAIPThreePointFace(IPNode1P, IPNode3P, CType(8, Pat_Enums.PanelPositionEnum))
                        BAIP.ApplyThreePointMode(CType(8, Pat_Enums.PanelPositionEnum), bf)

                        P.BackIP_Arm = BAIP
                        BuildPanelGeometry(P.BackIP_Arm, StringTable.GetText223())
                    End If
                End If

                ' The front cross arm is marked auxiliary and read from columns 86 to 104 and 112.
                ' It pairs with the back arm the way the right arm pairs with the left.
                If Worksheet.Cell(_rowCursor, 86).GetString = StringTable.GetText164() Then 'with front cross arm
                    P.WithFrontCrossArm = True
                    Dim NewArm As Pat_Arm = New Pat_Arm With {.IsAuxilary = True, .PanelName = P.PanelID & StringTable.GetText232(), .PanelPattern = Worksheet.Cell(_rowCursor, 88).Value, .PanelType = Worksheet.Cell(_rowCursor, 89).Value, .Projection = Worksheet.Cell(_rowCursor, 90).Value}
                    With NewArm
                        .EndWidth = If(.PanelType.StartsWith(StringTable.GetText187()), Split(Worksheet.Cell(_rowCursor, 91).Value, StringTable.GetText1())(0), 0)
                    End With
                    FrontCrossArm = NewArm
                    Dim Reverse As Integer = 1
                    P.FrontCABody1P = Split(Worksheet.Cell(_rowCursor, 104).Value, StringTable.GetText1())(0)
                    P.FrontCABody2P = Split(Worksheet.Cell(_rowCursor, 104).Value, StringTable.GetText1())(1)
                    FrontCrossIPNode_Base = FindNodeByName(P.BasicNodes, P.AllNodes, P.FrontCABody1P, String.Format(StringTable.GetText233(), P.PanelID))
                    FrontCrossIPNode_Tip = FindNodeByName(P.BasicNodes, P.AllNodes, P.FrontCABody2P, String.Format(StringTable.GetText234(), P.PanelID))
                    If FrontCrossIPNode_Base.z > FrontCrossIPNode_Tip.z Then
                        FrontCrossArm.IsReversed = True
                        Reverse = -1
                    End If
                    'If the same back cross arm
                    If P.WithBackCrossArm AndAlso (BackCrossIPNode_Base.NID = FrontCrossIPNode_Base.NID And BackCrossIPNode_Tip.NID = FrontCrossIPNode_Tip.NID) Then BackCrossArm.SameArmNodes = True

                    FrontCrossArm.TipHeight = Reverse * Worksheet.Cell(_rowCursor, 92).Value
                    If IsClearance Then
                        'Computing clearance
                        If Not _hasFrontSheet Then
                            If Worksheet.Cell(_rowCursor, 112).GetString <> StringTable.GetText0() Then
                                FrontCrossArm.ConductorCircuit = UI_CircuitList.FirstOrDefault(Function(c) c.ID = Worksheet.Cell(_rowCursor, 112).Value)
                            Else
                                FrontCrossArm.ConductorCircuit = UI_CircuitList.First   'Always return 1st circuit UI_CircuitList(0)
                            End If

                            For J = 2 To _frontArmSheet.LastRowUsed.RowNumber
                                Dim ClearanceCriteriaRow As Integer = J
                                ' The arm-type cell must equal the front-arm text `GetText235`.
                                If _frontArmSheet.Cell(StringTable.GetText162() & J).Value = SlopeIndex + 1 And _frontArmSheet.Cell(StringTable.GetText169() & J).Value = PanelIndex + 1 And _frontArmSheet.Cell(StringTable.GetText170() & J).Value = StringTable.GetText235() Then  'Front cross arm
                                    FrontCrossArm.ClearanceList.Add(New Pat_Arm.ClearanceData With {.ClrID = CInt(_frontArmSheet.Cell(StringTable.GetText172() & J).Value), .ConductorClearance = If(_frontArmSheet.Cell(StringTable.GetText10() & J).GetString <> StringTable.GetText0() And _frontArmSheet.Cell(StringTable.GetText10() & J).GetString <> StringTable.GetText173(), UI_ClearanceList.FirstOrDefault(Function(cl) cl.ID = _frontArmSheet.Cell(StringTable.GetText10() & ClearanceCriteriaRow).Value), UI_ClearanceList(0)), .UsePilot = _frontArmSheet.Cell(StringTable.GetText174() & J).Value, .Clearance1P = _frontArmSheet.Cell(StringTable.GetText175() & J).Value, .Clearance2P = _frontArmSheet.Cell(StringTable.GetText176() & J).Value, .MinUpliftLoad = _frontArmSheet.Cell(StringTable.GetText177() & J).Value, .VStringLength = _frontArmSheet.Cell(StringTable.GetText178() & J).Value, .VStringAngle = _frontArmSheet.Cell(StringTable.GetText179() & J).Value, .Clearance3P = _frontArmSheet.Cell(StringTable.GetText180() & J).Value, .YStringLength = _frontArmSheet.Cell(StringTable.GetText181() & J).Value, .YStringAngle = _frontArmSheet.Cell(StringTable.GetText2() & J).Value})
                                    _clearanceIndex(FrontCrossArm.ClearanceList(FrontCrossArm.ClearanceList.Count - 1)) = J
                                End If
                            Next
                        Else
                            'Apply one clearance for all panel
                            FrontCrossArm.ConductorCircuit = UI_CircuitList.First   'Always return 1st circuit UI_CircuitList(0)
                            ' Same single-record defaults as the other arms, using the front arm's
                            ' column letters.
                            FrontCrossArm.ClearanceList.Add(New Pat_Arm.ClearanceData With {.ClrID = 1, .ConductorClearance = If(Worksheet.Cell(StringTable.GetText236() & _rowCursor).GetString <> StringTable.GetText0() And Worksheet.Cell(StringTable.GetText236() & _rowCursor).GetString <> StringTable.GetText173(), UI_ClearanceList.FirstOrDefault(Function(cl) cl.ID = Worksheet.Cell(StringTable.GetText236() & _rowCursor).Value), UI_ClearanceList(0)), .UsePilot = If(Worksheet.Cell(StringTable.GetText237() & _rowCursor).GetString <> StringTable.GetText0(), Worksheet.Cell(StringTable.GetText237() & _rowCursor).Value, False), .Clearance1P = If(Worksheet.Cell(StringTable.GetText238() & _rowCursor).GetString <> StringTable.GetText0(), Worksheet.Cell(StringTable.GetText238() & _rowCursor).Value, StringTable.GetText0()), .Clearance2P = If(Worksheet.Cell(StringTable.GetText239() & _rowCursor).GetString <> StringTable.GetText0(), Worksheet.Cell(StringTable.GetText239() & _rowCursor).Value, StringTable.GetText0()), .Clearance3P = StringTable.GetText0(), .MinUpliftLoad = If(Worksheet.Cell(StringTable.GetText240() & _rowCursor).GetString <> StringTable.GetText0(), Worksheet.Cell(StringTable.GetText240() & _rowCursor).Value, StringTable.GetText197())})
                        End If
                    End If
                    'Front arm inverted or mirrored?
                    FrontCrossArm.IsInverted = Split(Worksheet.Cell(_rowCursor, 87).GetString, StringTable.GetText1())(0) = StringTable.GetText164()
                    FrontCrossArm.IsMirrored = Split(Worksheet.Cell(_rowCursor, 87).GetString, StringTable.GetText1())(1) = StringTable.GetText164()

                    If Worksheet.Cell(_rowCursor, 93).Value = StringTable.GetText164() Then   'Cross arm has 2 slopes
                        FrontCrossArm.WithDoubleSlope = True
                        FrontCrossArm.OArmSlope.SlopeBotLength = Split(Worksheet.Cell(_rowCursor, 94).Value, StringTable.GetText1())(0)
                        FrontCrossArm.OArmSlope.SlopeTopLength = Split(Worksheet.Cell(_rowCursor, 94).Value, StringTable.GetText1())(1)
                        FrontCrossArm.OArmSlope.SlopeHeightShift = Reverse * Split(Worksheet.Cell(_rowCursor, 95).Value, StringTable.GetText1())(0)
                        If Split(Worksheet.Cell(_rowCursor, 95).GetString, StringTable.GetText1())(1) <> StringTable.GetText161() Then FrontCrossArm.OArmSlope.SlopeHeight = Reverse * Split(Worksheet.Cell(_rowCursor, 95).Value, StringTable.GetText1())(1) Else FrontCrossArm.OArmSlope.IsAutoSlopeHeight = True

                        If Split(Worksheet.Cell(_rowCursor, 96).GetString, StringTable.GetText1())(0) <> StringTable.GetText161() Then FrontCrossArm.OArmSlope.SlopeBotWidth = Split(Worksheet.Cell(_rowCursor, 96).Value, StringTable.GetText1())(0)
                        If Split(Worksheet.Cell(_rowCursor, 96).GetString, StringTable.GetText1())(1) <> StringTable.GetText161() Then FrontCrossArm.OArmSlope.SlopeTopWidth = Split(Worksheet.Cell(_rowCursor, 96).Value, StringTable.GetText1())(1)
                        If Worksheet.Cell(_rowCursor, 97).GetString <> StringTable.GetText0() Then FrontCrossArm.OArmSlope.BotWbasedonTopW = Worksheet.Cell(_rowCursor, 97).Value
                    End If
                    FrontCrossArm.WindLoadAtTip = TempWindLevel.Contains(CStr(14))
                    P.FrontArm = FrontCrossArm
                    'Three end number needs to use ABS (right maybe positive) coz when right cross arm goes to minus, use for output, better to use positive numbers
                    BuildArmPanels(P.FrontArm, Math.Abs(2 * FrontCrossIPNode_Base.x), Math.Abs(2 * FrontCrossIPNode_Base.y), FrontCrossIPNode_Base.z, Math.Abs(2 * FrontCrossIPNode_Tip.x), Math.Abs(2 * FrontCrossIPNode_Tip.y), FrontCrossIPNode_Tip.z, True)
                    _rightArmsBackup.Add(P.FrontArm)
                    If P.WithBackCrossArm Then
                        ' Same comparison as for the left and right arms, stored on the back arm.
                        P.BackArm.SameArm = BackCrossArm.SameArmNodes And FrontCrossArm.PanelType = BackCrossArm.PanelType And FrontCrossArm.PanelPattern = BackCrossArm.PanelPattern And FrontCrossArm.IsInverted = BackCrossArm.IsInverted And FrontCrossArm.Projection = BackCrossArm.Projection And FrontCrossArm.TipHeight = BackCrossArm.TipHeight And FrontCrossArm.EndWidth = BackCrossArm.EndWidth And FrontCrossArm.WithDoubleSlope = BackCrossArm.WithDoubleSlope AndAlso FrontCrossArm.OArmSlope.Object_Equals(BackCrossArm.OArmSlope)
                    End If
                    'Creating the CA IP
                    If Worksheet.Cell(_rowCursor, 98).Value <> StringTable.GetText0() And Worksheet.Cell(_rowCursor, 98).Value <> StringTable.GetText37() Then
                        ' Front-arm inner panel from columns 98 to 102, with nodes looked up on
                        ' the front arm.
                        Dim FAIP As New Panel(Worksheet.Cell(_rowCursor, 99).Value, Worksheet.Cell(_rowCursor, 98).Value) With {.PanelID = P.PanelID & StringTable.GetText241()}
                        Dim IPNode1P As Pat_Node
                        IPNode1P = FindNodeByName(P.FrontArm.BasicNodes, P.FrontArm.AllNodes, Worksheet.Cell(_rowCursor, 101).GetString, String.Format(StringTable.GetText242(), P.PanelID))
                        FAIP.IPCA1P = IPNode1P.Name
                        Dim IPNode3P As Pat_Node
                        IPNode3P = FindNodeByName(P.FrontArm.BasicNodes, P.FrontArm.AllNodes, Worksheet.Cell(_rowCursor, 102).GetString, String.Format(StringTable.GetText243(), P.PanelID))
                        FAIP.IPCA3P = IPNode3P.Name
                        ' Reversal here uses the opposite y test from the back arm's inner panel.
                        FAIP.IsIPReversed = If(IPNode1P.y > IPNode3P.y, True, False)
                        FAIP.BaseWidthX = Math.Abs(2 * IPNode1P.x)
                        FAIP.BaseWidthY = Math.Abs(2 * IPNode1P.y)
                        FAIP.BaseHeightZ = IPNode1P.z
                        FAIP.TopWidthX = 0.0#
                        FAIP.TopWidthY = 2 * CDbl(Worksheet.Cell(_rowCursor, 100).Value)
                        FAIP.TopHeightZ = FAIP.BaseHeightZ + CDbl(Worksheet.Cell(_rowCursor, 99).Value)
                        FAIP.P4Length = Math.Abs(IPNode3P.x)
                        FAIP.BWTLen = Math.Abs(IPNode3P.y)
                        FAIP.P4Height = IPNode3P.z
                        FAIP.UnequalPeak = StringTable.GetText173()
                        FAIP.WindLoadAtTip = TempWindLevel.Contains(CStr(15))

                        'Apply the three point faces rule (5.2.1.bc)
                        Dim bf = Pat_Panel.GetCAIPThreePointFace(IPNode1P, IPNode3P, CType(10, Pat_Enums.PanelPositionEnum))
                        FAIP.ApplyThreePointMode(CType(10, Pat_Enums.PanelPositionEnum), bf)

                        P.FrontIP_Arm = FAIP
                        BuildPanelGeometry(P.FrontIP_Arm, StringTable.GetText235())
                        ' Same eleven-property comparison as for the side arm inner panels, stored
                        ' on the back arm's inner panel.
                        If P.BackIP_Arm IsNot Nothing Then P.BackIP_Arm.SameIP_Arm = (P.BackIP_Arm.PanelPattern = P.FrontIP_Arm.PanelPattern) And (P.BackIP_Arm.PanelHeight = P.FrontIP_Arm.PanelHeight) And (P.BackIP_Arm.BaseWidthX = P.FrontIP_Arm.BaseWidthX) And (P.BackIP_Arm.BaseWidthY = P.FrontIP_Arm.BaseWidthY) And (P.BackIP_Arm.BaseHeightZ = P.FrontIP_Arm.BaseHeightZ) And (P.BackIP_Arm.TopWidthX = P.FrontIP_Arm.TopWidthX) And (P.BackIP_Arm.TopWidthY = P.FrontIP_Arm.TopWidthY) And (P.BackIP_Arm.TopHeightZ = P.FrontIP_Arm.TopHeightZ) And (P.BackIP_Arm.P4Length = P.FrontIP_Arm.P4Length) And (P.BackIP_Arm.BWTLen = P.FrontIP_Arm.BWTLen) And (P.BackIP_Arm.P4Height = P.FrontIP_Arm.P4Height)
                    End If
                End If


                ' A non-blank column 17 normally starts a wind level. When the previous panel
                ' started one with text `GetText244` and this row has `GetText245`, the row is
                ' treated like a blank one and goes through the reset step instead.
                If Worksheet.Cell(_rowCursor, 17).Value <> StringTable.GetText0() Then
                    'If Wind case is the same as the previous case
                    If NewWindRow And LastWindLevel = StringTable.GetText244() And Worksheet.Cell(_rowCursor, 17).Value = StringTable.GetText245() Then GoTo ResetWindLevel

                    'Load new wind cases (for continuous and/or new wind case)
                    '1. Add wind case into panel's level
                    P.HasWindLevel = True
                    NewWindRow = True

                    'Add this tower level
                    P.WindLoadLevel = Worksheet.Cell(_rowCursor, 17).Value


                    'Record the last wind level
                    LastWindLevel = Worksheet.Cell(_rowCursor, 17).Value
                    ' With text `GetText245` the level sits at the panel base and takes the
                    ' current row, then two rows are used. For example, `WindRows` 3 gives WRow 3
                    ' and leaves 5. Any other text sits at the panel top, skips one row first and
                    ' then uses one more, so 3 gives WRow 4 and also leaves 5.
                    Dim NewWind As WindLevel = New WindLevel
                    If Worksheet.Cell(_rowCursor, 17).Value = StringTable.GetText245() Then  'New row, add the row before in the next Z in wind column
                        NewWind.ELev = P.BaseHeightZ
                        NewWind.WRow = WindRows
                        WindRows += 2   'Add new Z and leave 1 blank row below new z
                    Else
                        NewWind.ELev = P.TopHeightZ
                        WindRows += 1
                        'Write next WindWow in 2 rows bellow the same Z's row
                        NewWind.WRow = WindRows
                        WindRows += 1    ' blank row
                    End If
                    ' `WindLevels` is appended to but not cleared in this method, so it keeps any
                    ' entries added before this call.
                    WindLevels.Add(NewWind)
                    ' Only the very first panel of the tower sets the active wind level, and only
                    ' when its row starts a wind level.
                    If SlopeIndex = 0 And PanelIndex = 0 Then _activeWindLevel = LastWindLevel
                    ' Jumps past the reset so `NewWindRow` and `LastWindLevel` carry into the next
                    ' panel, where they feed the continuation test.
                    GoTo WindLevelDone
                End If
                ' A blank column 17 on a `GetText246` panel skips the reset: the wind state
                ' carries over unchanged and `WindRows` does not move.
                If P.PanelType = StringTable.GetText246() Then GoTo WindLevelDone
' Reached by blank rows of other types and by the continuation case. It clears the wind state and
' advances the wind table by one row.
ResetWindLevel:
                'Previous wind cases
                NewWindRow = False
                LastWindLevel = StringTable.GetText0()
                WindRows += 1
WindLevelDone:
                ' The centre of gravity is computed after every inner panel and arm has been
                ' attached to the panel.
                P.ComputeCG()

                ' The same panel object goes into both the tower's flat list and its slope's list.
                TowerPanels.Add(P)
                S.panels.Add(P)
                ' Advances one row per panel; after the last panel of a slope, four more rows are
                ' skipped below.
                _rowCursor += 1     'Use this as a pointer to where the panel information located in MainSheet
                ' Accumulates panel heights, so the next panel's base follows on from this panel's
                ' top.
                NextStartZ += P.PanelHeight
            Next PanelIndex
            ' The slope's centre of gravity is computed only after all of its panels have been
            ' added.
            S.ComputeCG()
            _slopes.Add(S)
            _rowCursor += 4
        Next
        ' Equals the number of wind levels held once every panel has been processed.
        SpecialLevelIndex = WindLevels.Count
        ' The scale is the top elevation of the last panel of the last slope. This indexing needs
        ' at least one slope and a last slope whose panel list holds `nPanels` entries; a last
        ' slope with zero panels makes the index −1 and throws.
        _scaleFactor = _slopes(SlopeCount - 1).panels(_slopes(SlopeCount - 1).nPanels - 1).TopHeightZ
    End Sub

End Class
End Namespace
