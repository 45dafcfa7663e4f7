' Rescales every stored length, area and force in the open tower model when the user switches the
' unit-system radio buttons, then redraws the model. One Checked handler picks three factors
' (length, area, force) and multiplies them into the view model in a fixed order: global heights,
' circuits, clearances and their insulators, slopes, panels and their cross arms, then extension
' slopes, panels and tower combinations. Only after all data is converted does it rebuild the
' tower geometry and zoom to fit. It shares state with the rest of the window through
' AppGlobals.ViewModel, BlockHandlers and IsOpeningFile. A failure stops the pass where it occurs,
' and values already multiplied stay converted.
Imports System.Globalization.NumberStyles
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports MemberTopology
Imports AlreTor
Imports AlreTor.Pat_Arm
Imports Resources2
Imports BelneRex.MainViewModel
Imports BelneRex.RibbonCommands

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' Converts the model in place, so each call must match exactly one real change of system. A
    ''' second run for the same switch would multiply every value by the factor again.
    ''' </summary>
    Private Sub RdoUnitSystem_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs)
        ' Skipped while handlers are blocked, before a view model exists, or while a file is
        ' opening, so values loaded from a file are not rescaled. Or, rather than OrElse,
        ' evaluates all three tests, which is harmless here because none of them can throw.
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Or IsOpeningFile Then Exit Sub

        ' Length, area and force factors. The area factor is the square of the length factor
        ' (3.280839895² ≈ 10.76391), so an area scales consistently with its two sides.
        Dim cCF As Decimal
        Dim cCFDiaSqr As Decimal
        Dim cCFWt As Decimal

        ' UnitSystem is read as the system just chosen (the radio's binding writes it before Checked
        ' is raised); the values are still stored in the other one. Metric scales feet to metres
        ' (10 ft × 1/3.280839895 ≈ 3.048 m), ft² to m² (1/10.76391) and lbf to newtons (1 lbf ×
        ' 1/0.224809 ≈ 4.448 N). Imperial applies the inverse factors. Any other value gives 0.
        If AppGlobals.ViewModel.UnitSystem = Pat_Enums.UnitSystemEnum.Metric Then
            cCF = 1D / 3.280839895D
            cCFDiaSqr = 1D / 10.76391D
            cCFWt = 1D / 0.224809D
        ElseIf AppGlobals.ViewModel.UnitSystem = Pat_Enums.UnitSystemEnum.Imperial Then
            cCF = 3.280839895D
            cCFDiaSqr = 10.76391D
            cCFWt = 0.224809D
        End If
        ' Everything that changes the model runs inside this Try. An exception ends the pass
        ' early, and nothing already converted is undone.
        Try

            ' Numbered debug steps mark how far the conversion got before any error is logged
            ' below.
            AppGlobals.LoggerFor(ResourceStrings.LogSource).Debug(ResourceStrings.DebugStep1)
            ' Top-level heights and offsets are plain lengths. Example: a MuffingHeight of 20 ft
            ' becomes 20 × (1/3.280839895) ≈ 6.096 m.
            AppGlobals.ViewModel.MuffingHeight *= CDec(cCF)
            AppGlobals.ViewModel.ClampDrop *= CDec(cCF)
            AppGlobals.ViewModel.ClampOffset *= CDec(cCF)

            AppGlobals.LoggerFor(ResourceStrings.LogSource).Debug(ResourceStrings.DebugStep2)
            ' Each circuit holds five length values, all scaled by the same linear factor.
            For Each ckt As Circuit In AppGlobals.ViewModel.UI_CircuitList
                Dim _circuit = ckt
                _circuit.GroundClear *= CDec(cCF)
                _circuit.MaxCondSag *= CDec(cCF)
                _circuit.SagError *= CDec(cCF)
                _circuit.VArmToArm *= CDec(cCF)
                _circuit.HArmToArm *= CDec(cCF)
            Next
            ' Raising SelectionChanged on the open clearance-inputs window's circuit combo runs
            ' its selection handlers again against the rescaled circuits. The Items collection is
            ' passed as both the removed and the added list. Nothing happens when that window is
            ' not open.
            If ClearanceInputsWindow IsNot Nothing Then _
                ClearanceInputsWindow.CmbCircuitName.RaiseEvent(New SelectionChangedEventArgs(Selector.SelectionChangedEvent,
                 ClearanceInputsWindow.CmbCircuitName.Items, ClearanceInputsWindow.CmbCircuitName.Items))

            AppGlobals.LoggerFor(ResourceStrings.LogSource).Debug(ResourceStrings.DebugStep3)
            ' For each clearance, lengths use cCF, weights and capacities use cCFWt, and wind
            ' areas use cCFDiaSqr. Each optional insulator object is scaled only when it is
            ' present.
            For Each clrncs As Clearance In AppGlobals.ViewModel.UI_ClearanceList
                Dim _clearance = clrncs

                ' Suspension and both tension insulators include DownDropDistance in their scaled
                ' fields. The pilot, V-string and Y-string blocks below leave it unchanged.
                If _clearance.SuspensionInsulator IsNot Nothing Then
                    With _clearance.SuspensionInsulator
                        .HangarLength *= CDec(cCF)
                        .MinInsulatorLength *= CDec(cCF)
                        .MaxInsulatorLength *= CDec(cCF)
                        .AddlInsulatorLinks *= CDec(cCF)
                        .DownDropDistance *= CDec(cCF)
                    End With
                End If
                _clearance.DrawingError *= CDec(cCF)
                _clearance.TowerOffset *= CDec(cCF)
                _clearance.ArmBotOffset *= CDec(cCF)
                _clearance.ArmTopOffset *= CDec(cCF)
                _clearance.ConductorSpacingLength *= CDec(cCF)
                _clearance.ConductorSpacingHeight *= CDec(cCF)

                If _clearance.TensionFrontInsulator Is Nothing = False Then
                    With _clearance.TensionFrontInsulator
                        .StrainPlateWidth *= CDec(cCF)
                        .MinInsulatorLength *= CDec(cCF)
                        .MaxInsulatorLength *= CDec(cCF)
                        .AddlInsulatorLinks *= CDec(cCF)
                        .DownDropDistance *= CDec(cCF)
                    End With

                End If

                If _clearance.TensionBackInsulator Is Nothing = False Then
                    With _clearance.TensionBackInsulator
                        .StrainPlateWidth *= CDec(cCF)
                        .MinInsulatorLength *= CDec(cCF)
                        .MaxInsulatorLength *= CDec(cCF)
                        .AddlInsulatorLinks *= CDec(cCF)
                        .DownDropDistance *= CDec(cCF)
                    End With
                End If

                _clearance.JumperDepth *= CDec(cCF)

                If _clearance.PilotInsulator IsNot Nothing Then
                    With _clearance.PilotInsulator
                        .HangarLength *= CDec(cCF)
                        .MinInsulatorLength *= CDec(cCF)
                        .MaxInsulatorLength *= CDec(cCF)
                        .AddlInsulatorLinks *= CDec(cCF)
                    End With
                End If


                ' Force fields use the force factor. Example: an insulator weight of 100 lbf
                ' becomes 100 × (1/0.224809) ≈ 444.8 N.
                _clearance.InslWeight *= CDec(cCFWt)
                ' Wind area uses the area factor. Example: 2 ft² × (1/10.76391) ≈ 0.1858 m².
                _clearance.InslWindArea *= CDec(cCFDiaSqr)
                _clearance.InslTensionCapacity *= CDec(cCFWt)
                _clearance.InslHardwareCapacity *= CDec(cCFWt)

                _clearance.PilotInslWeight *= CDec(cCFWt)
                _clearance.PilotInslWindArea *= CDec(cCFDiaSqr)
                _clearance.PilotInslTensionCapacity *= CDec(cCFWt)
                _clearance.PilotInslHardwareCapacity *= CDec(cCFWt)

                If _clearance.VStringInsulator IsNot Nothing Then
                    With _clearance.VStringInsulator
                        .HangarLength *= CDec(cCF)
                        .MinInsulatorLength *= CDec(cCF)
                        .MaxInsulatorLength *= CDec(cCF)
                        .AddlInsulatorLinks *= CDec(cCF)
                    End With
                End If
                _clearance.VStringRadius *= CDec(cCF)
                _clearance.VerticalVOffset *= CDec(cCF)


                If _clearance.YStringInsulator IsNot Nothing Then
                    With _clearance.YStringInsulator
                        .HangarLength *= CDec(cCF)
                        .MinInsulatorLength *= CDec(cCF)
                        .MaxInsulatorLength *= CDec(cCF)
                        .AddlInsulatorLinks *= CDec(cCF)
                        ' The YI string nested inside a Y string is scaled only when both objects
                        ' exist.
                        If .YIStringInsulator IsNot Nothing Then
                            With .YIStringInsulator
                                .HangarLength *= CDec(cCF)
                                .MinInsulatorLength *= CDec(cCF)
                                .MaxInsulatorLength *= CDec(cCF)
                                .AddlInsulatorLinks *= CDec(cCF)
                            End With
                        End If
                    End With
                End If

                ' Every swing radius in the clearance's swing list is a length.
                For Each swing As ClearanceSwing In _clearance.SwingList
                    swing.Radius *= CDec(cCF)
                Next

                ' Clears only the local reference; the clearance stays in UI_ClearanceList.
                _clearance = Nothing
            Next

            ' First pass over slopes converts each slope's own web and height dimensions, before
            ' its panels are visited in the loop below.
            For Idx = 0 To AppGlobals.ViewModel.SlopesList.Count - 1
                With AppGlobals.ViewModel.SlopesList.Item(Idx)
                    .BottomWebThickness *= CDec(cCF)
                    .TopWebThickness *= CDec(cCF)
                    .BottomWebLength *= CDec(cCF)
                    .TopWebLength *= CDec(cCF)
                    .Height *= CDec(cCF)
                End With
            Next

            ' Accumulates each slope's panel heights into UsedHeight. Assigning Nothing resets
            ' this Decimal to 0 at the start of every slope.
            Dim cTotUsedHeight As Decimal
            For iSlopes = 0 To AppGlobals.ViewModel.SlopesList.Count - 1
                cTotUsedHeight = Nothing
                For iPanels = 0 To AppGlobals.ViewModel.SlopesList.Item(iSlopes).PanelsList.Count - 1
                    With AppGlobals.ViewModel.SlopesList.Item(iSlopes).PanelsList.Item(iPanels)
                        ' Panel height is kept as text, so it is rewritten only when it parses as
                        ' a number. CStr formats the product using the current culture.
                        If IsNumeric(.StrPanelHeight) Then .StrPanelHeight = CStr(.PanelHeight * cCF)
                        ' Adds .PanelHeight as it reads right after the text above is rewritten.
                        cTotUsedHeight += .PanelHeight


                        ' A panel with no pattern skips all type-specific and cross-arm scaling
                        ' below.
                        If .PanelPattern <> ResourceStrings.NoPattern Then
                            ' The panel-type branches form one ElseIf chain, so only the first
                            ' match applies. A type containing both the peak tag and the beam tag
                            ' takes only the peak branch.
                            If .PanelType = ResourceStrings.BodyPanelType1 Or .PanelType = ResourceStrings.BodyPanelType2 Then
                                If .IsBodySlopeAdded Then
                                    ' Body-slope dimensions are strings: each is parsed,
                                    ' multiplied as a Double and written back. The value is
                                    ' changed only when it is numeric.
                                    If IsNumeric(.BodySlopeWidTran) Then .BodySlopeWidTran = CStr(CDbl(.BodySlopeWidTran) * CDbl(CDec(cCF)))
                                    If IsNumeric(.BodySlopeHgtTran) Then .BodySlopeHgtTran = CStr(CDbl(.BodySlopeHgtTran) * CDbl(cCF))
                                    If IsNumeric(.BodySlopeWidLong) Then .BodySlopeWidLong = CStr(CDbl(.BodySlopeWidLong) * CDbl(cCF))
                                    If IsNumeric(.BodySlopeHgtLong) Then .BodySlopeHgtLong = CStr(CDbl(.BodySlopeHgtLong) * CDbl(cCF))
                                End If
                            ElseIf .PanelType?.Contains(ResourceStrings.PeakPanelTag) Then
                                ' If() returns either the scaled Double or the original value, so
                                ' non-numeric kink text is kept as it is.
                                .KinkHeight = If(IsNumeric(.KinkHeight), CDbl(.KinkHeight) * CDbl(CDec(cCF)), .KinkHeight)
                                .KinkWidth = If(IsNumeric(.KinkWidth), CDbl(.KinkWidth) * CDbl(CDec(cCF)), .KinkWidth)
                                ' UnequalPeak holds two parts joined by the separator, and only
                                ' the first part is scaled. With separator S, "12S4" becomes
                                ' PeakFormat applied to 12 × cCF and "4". InStr's position becomes
                                ' True when it is nonzero. Placeholder text and values without the
                                ' separator are left alone.
                                If .UnequalPeak <> ResourceStrings.PlaceholderValue And InStr(.UnequalPeak, ResourceStrings.ValueSeparator) Then
                                    .UnequalPeak = String.Format(ResourceStrings.PeakFormat, CDbl(Split(.UnequalPeak, ResourceStrings.ValueSeparator)(0)) * CDbl(cCF), Split(.UnequalPeak, ResourceStrings.ValueSeparator)(1))
                                End If
                            ElseIf .PanelType = ResourceStrings.KinkPanelType Then
                                .KinkHeight = If(IsNumeric(.KinkHeight), CDbl(.KinkHeight) * CDbl(cCF), .KinkHeight)
                                .KinkWidth = If(IsNumeric(.KinkWidth), CDbl(.KinkWidth) * CDbl(cCF), .KinkWidth)
                            ElseIf .PanelType?.Contains(ResourceStrings.BeamPanelTag) Then
                                If .UnequalPeak <> ResourceStrings.PlaceholderValue And InStr(.UnequalPeak, ResourceStrings.ValueSeparator) Then
                                    .UnequalPeak = String.Format(ResourceStrings.PeakFormat, CDbl(Split(.UnequalPeak, ResourceStrings.ValueSeparator)(0)) * CDbl(cCF), Split(.UnequalPeak, ResourceStrings.ValueSeparator)(1))
                                End If

                                ' BWTHeight may hold placeholder text, which is skipped. The
                                ' shared TxtBWTHgt box is recoloured for every beam panel, so the
                                ' last beam panel processed decides whether it shows gray
                                ' placeholder text or black.
                                .BWTLength *= CDbl(cCF)
                                If .BWTHeight <> ResourceStrings.PlaceholderValue AndAlso IsNumeric(.BWTHeight) Then .BWTHeight *= CDbl(cCF)
                                TxtBWTHgt.Foreground = If(.BWTHeight = ResourceStrings.PlaceholderValue, Brushes.LightGray, Brushes.Black)
                                .P4Length *= CDec(cCF)
                                .P4Height *= CDec(cCF)
                                .BMHeight *= CDec(cCF)
                                .BMHShift *= CDec(cCF)

                                ' Left and right intermediate-panel fields are scaled only when
                                ' that side exists. Their widths may be placeholder text, which is
                                ' kept and shown gray.
                                If .WithLeftIP Then
                                    .LeftIPHeight *= CDbl(cCF)
                                    If .LeftIPWidth <> ResourceStrings.PlaceholderValue AndAlso IsNumeric(.LeftIPWidth) Then .LeftIPWidth *= CDbl(cCF)
                                    TxtLIPWidth.Foreground = If(.LeftIPWidth = ResourceStrings.PlaceholderValue, Brushes.LightGray, Brushes.Black)
                                End If
                                If .WithRightIP Then
                                    .RightIPHeight *= CDbl(cCF)
                                    If .RightIPWidth <> ResourceStrings.PlaceholderValue AndAlso IsNumeric(.RightIPWidth) Then .RightIPWidth *= CDbl(cCF)
                                    TxtRIPWidth.Foreground = If(.RightIPWidth = ResourceStrings.PlaceholderValue, Brushes.LightGray, Brushes.Black)
                                End If
                                ' Runs only after this beam panel's fields are rescaled, for the
                                ' same slope and panel indices.
                                CopyPanelProperties(ResourceStrings.NoPattern, iSlopes, iPanels)
                            End If


                            ' Sits outside the type chain above, so it runs for any patterned
                            ' panel whose type contains the beam tag, including one already
                            ' handled by the peak branch.
                            If .PanelType?.Contains(ResourceStrings.BeamPanelTag) Then
                                For Each clnce As ClearanceData In .HorzBeamArm.ClearanceList
                                    With clnce
                                        .VStringLength *= CDec(cCF)
                                        .YStringLength *= CDec(cCF)
                                    End With
                                Next
                            End If

                            ' Each of the four cross arms (left, right, back, front) follows the
                            ' same rules. It is converted only when present and patterned, with
                            ' its double-slope and CAIP values nested under further flags.
                            If .WithLeftCrossArm Then
                                If .LeftArm.PanelPattern <> ResourceStrings.NoPattern Then
                                    .LeftArm.Projection *= CDec(cCF)
                                    .LeftArm.EndWidth *= CDec(cCF)
                                    .LeftArm.TipHeight *= CDec(cCF)
                                    For Each clnce As ClearanceData In .LeftArm.ClearanceList
                                        With clnce
                                            .VStringLength *= CDec(cCF)
                                            .YStringLength *= CDec(cCF)
                                        End With
                                    Next


                                    If .LeftArm.WithDoubleSlope Then
                                        .LeftArm.OArmSlope.SlopeBotLength *= CDec(cCF)
                                        .LeftArm.OArmSlope.SlopeTopLength *= CDec(cCF)
                                        .LeftArm.OArmSlope.SlopeHeightShift *= CDec(cCF)

                                        ' Outer slope width and height fields are text and may
                                        ' hold the placeholder, so only numeric values are scaled.
                                        If .LSlopeOHeight <> ResourceStrings.PlaceholderValue AndAlso IsNumeric(.LSlopeOHeight) Then .LSlopeOHeight *= CDbl(cCF)
                                        If .LSlopeWidth <> ResourceStrings.PlaceholderValue AndAlso IsNumeric(.LSlopeWidth) Then .LSlopeWidth *= CDbl(cCF)
                                        If .LSlopeOWidth <> ResourceStrings.PlaceholderValue AndAlso IsNumeric(.LSlopeOWidth) Then .LSlopeOWidth *= CDbl(cCF)
                                    End If


                                    ' CAIP height and width are scaled only when their grid has a
                                    ' pattern as well.
                                    If .WithLeftCAIP Then
                                        If .LeftCAIPGrid.PanelPattern <> ResourceStrings.NoPattern Then
                                            .LeftCAIPHeight *= CDbl(cCF)
                                            .LeftCAIPWidth *= CDbl(cCF)
                                        End If
                                    End If

                                End If
                            End If

                            ' Same rules as the left arm, using the right-side fields.
                            If .WithRightCrossArm Then
                                If .RightArm.PanelPattern <> ResourceStrings.NoPattern Then
                                    .RightArm.Projection *= CDec(cCF)
                                    .RightArm.EndWidth *= CDec(cCF)
                                    .RightArm.TipHeight *= CDec(cCF)
                                    For Each clnce As ClearanceData In .RightArm.ClearanceList
                                        With clnce
                                            .VStringLength *= CDec(cCF)
                                            .YStringLength *= CDec(cCF)
                                        End With
                                    Next

                                    If .RightArm.WithDoubleSlope Then
                                        .RightArm.OArmSlope.SlopeBotLength *= CDec(cCF)
                                        .RightArm.OArmSlope.SlopeTopLength *= CDec(cCF)
                                        .RightArm.OArmSlope.SlopeHeightShift *= CDec(cCF)

                                        If .RSlopeOHeight <> ResourceStrings.PlaceholderValue AndAlso IsNumeric(.RSlopeOHeight) Then .RSlopeOHeight *= CDbl(cCF)
                                        If .RSlopeWidth <> ResourceStrings.PlaceholderValue AndAlso IsNumeric(.RSlopeWidth) Then .RSlopeWidth *= CDbl(cCF)
                                        If .RSlopeOWidth <> ResourceStrings.PlaceholderValue AndAlso IsNumeric(.RSlopeOWidth) Then .RSlopeOWidth *= CDbl(cCF)
                                    End If

                                    If .WithRightCAIP Then
                                        If .RightCAIPGrid.PanelPattern <> ResourceStrings.NoPattern Then
                                            .RightCAIPHeight *= CDbl(cCF)
                                            .RightCAIPWidth *= CDbl(cCF)
                                        End If
                                    End If
                                End If
                            End If

                            ' Same rules as the left arm, using the back-side fields.
                            If .WithBackCrossArm Then
                                If .BackArm.PanelPattern <> ResourceStrings.NoPattern Then
                                    .BackArm.Projection *= CDec(cCF)
                                    .BackArm.EndWidth *= CDec(cCF)
                                    .BackArm.TipHeight *= CDec(cCF)
                                    For Each clnce As ClearanceData In .BackArm.ClearanceList
                                        With clnce
                                            .VStringLength *= CDec(cCF)
                                            .YStringLength *= CDec(cCF)
                                        End With
                                    Next

                                    If .BackArm.WithDoubleSlope Then
                                        .BackArm.OArmSlope.SlopeBotLength *= CDec(cCF)
                                        .BackArm.OArmSlope.SlopeTopLength *= CDec(cCF)
                                        .BackArm.OArmSlope.SlopeHeightShift *= CDec(cCF)

                                        If .BSlopeOHeight <> ResourceStrings.PlaceholderValue AndAlso IsNumeric(.BSlopeOHeight) Then .BSlopeOHeight *= CDbl(cCF)
                                        If .BSlopeWidth <> ResourceStrings.PlaceholderValue AndAlso IsNumeric(.BSlopeWidth) Then .BSlopeWidth *= CDbl(cCF)
                                        If .BSlopeOWidth <> ResourceStrings.PlaceholderValue AndAlso IsNumeric(.BSlopeOWidth) Then .BSlopeOWidth *= CDbl(cCF)
                                    End If

                                    If .WithBackCAIP Then
                                        If .BackCAIPGrid.PanelPattern <> ResourceStrings.NoPattern Then
                                            .BackCAIPHeight *= CDbl(cCF)
                                            .BackCAIPWidth *= CDbl(cCF)
                                        End If
                                    End If
                                End If
                            End If

                            ' Same rules as the left arm, using the front-side fields.
                            If .WithFrontCrossArm Then
                                If .FrontArm.PanelPattern <> ResourceStrings.NoPattern Then
                                    .FrontArm.Projection *= CDec(cCF)
                                    .FrontArm.EndWidth *= CDec(cCF)
                                    .FrontArm.TipHeight *= CDec(cCF)
                                    For Each clnce As ClearanceData In .FrontArm.ClearanceList
                                        With clnce
                                            .VStringLength *= CDec(cCF)
                                            .YStringLength *= CDec(cCF)
                                        End With
                                    Next

                                    If .FrontArm.WithDoubleSlope Then
                                        .FrontArm.OArmSlope.SlopeBotLength *= CDec(cCF)
                                        .FrontArm.OArmSlope.SlopeTopLength *= CDec(cCF)
                                        .FrontArm.OArmSlope.SlopeHeightShift *= CDec(cCF)

                                        If .FSlopeOHeight <> ResourceStrings.PlaceholderValue AndAlso IsNumeric(.FSlopeOHeight) Then .FSlopeOHeight *= CDbl(cCF)
                                        If .FSlopeWidth <> ResourceStrings.PlaceholderValue AndAlso IsNumeric(.FSlopeWidth) Then .FSlopeWidth *= CDbl(cCF)
                                        If .FSlopeOWidth <> ResourceStrings.PlaceholderValue AndAlso IsNumeric(.FSlopeOWidth) Then .FSlopeOWidth *= CDbl(cCF)
                                    End If

                                    If .WithFrontCAIP Then
                                        If .FrontCAIPGrid.PanelPattern <> ResourceStrings.NoPattern Then
                                            .FrontCAIPHeight *= CDbl(cCF)
                                            .FrontCAIPWidth *= CDbl(cCF)
                                        End If
                                    End If
                                End If
                            End If


                        End If
                    End With
                Next
                ' UsedHeight is the sum of this slope's panel heights. Example: panels of 10, 12
                ' and 8 give 30.
                AppGlobals.ViewModel.SlopesList(iSlopes).UsedHeight = cTotUsedHeight
                ' The slope's panel stack is refreshed once all its panels and arms are converted.
                UpdatePanelStack(ResourceStrings.SlopeUpdateKey, iSlopes, 0)
            Next
            ' Extension slopes, extension panels and tower combinations are all converted only
            ' when extensions are on and nESlopes > 0. The loops use the count fields nESlopes,
            ' nEPanels and nTowCombs, so each list must hold at least that many items.
            If AppGlobals.ViewModel.WithExtensions And AppGlobals.ViewModel.nESlopes > 0 Then
                For iES = 0 To AppGlobals.ViewModel.nESlopes - 1
                    ' These text properties are multiplied directly: the numeric string is
                    ' converted for the multiply, and the Double result is converted back to a
                    ' string on assignment.
                    If IsNumeric(AppGlobals.ViewModel.ExtnSlopesList.Item(iES).BwtText) Then AppGlobals.ViewModel.ExtnSlopesList.Item(iES).BwtText *= CDbl(cCF)
                    If IsNumeric(AppGlobals.ViewModel.ExtnSlopesList.Item(iES).TwtText) Then AppGlobals.ViewModel.ExtnSlopesList.Item(iES).TwtText *= CDbl(cCF)
                    If IsNumeric(AppGlobals.ViewModel.ExtnSlopesList.Item(iES).BwlText) Then AppGlobals.ViewModel.ExtnSlopesList.Item(iES).BwlText *= CDbl(cCF)
                    If IsNumeric(AppGlobals.ViewModel.ExtnSlopesList.Item(iES).TwlText) Then AppGlobals.ViewModel.ExtnSlopesList.Item(iES).TwlText *= CDbl(cCF)
                    If IsNumeric(AppGlobals.ViewModel.ExtnSlopesList.Item(iES).seHeight) Then AppGlobals.ViewModel.ExtnSlopesList.Item(iES).seHeight *= CDbl(cCF)
                Next
                For iEP = 0 To AppGlobals.ViewModel.nEPanels - 1
                    ' Girder widths are numeric and always scaled. Height text and body-slope
                    ' strings are scaled only when numeric.
                    If IsNumeric(AppGlobals.ViewModel.ExtnPanelsList.Item(iEP).StrPanelHeight) Then AppGlobals.ViewModel.ExtnPanelsList.Item(iEP).StrPanelHeight *= CDbl(cCF)
                    AppGlobals.ViewModel.ExtnPanelsList.Item(iEP).WidthOfGirderTran *= CDec(cCF)
                    AppGlobals.ViewModel.ExtnPanelsList.Item(iEP).WidthOfGirderLong *= CDec(cCF)
                    If AppGlobals.ViewModel.ExtnPanelsList.Item(iEP).IsBodySlopeAdded Then
                        If IsNumeric(AppGlobals.ViewModel.ExtnPanelsList.Item(iEP).BodySlopeWidTran) Then AppGlobals.ViewModel.ExtnPanelsList.Item(iEP).BodySlopeWidTran = CStr(CDbl(AppGlobals.ViewModel.ExtnPanelsList.Item(iEP).BodySlopeWidTran) * CDbl(CDec(cCF)))
                        If IsNumeric(AppGlobals.ViewModel.ExtnPanelsList.Item(iEP).BodySlopeHgtTran) Then AppGlobals.ViewModel.ExtnPanelsList.Item(iEP).BodySlopeHgtTran = CStr(CDbl(AppGlobals.ViewModel.ExtnPanelsList.Item(iEP).BodySlopeHgtTran) * CDbl(cCF))
                        If IsNumeric(AppGlobals.ViewModel.ExtnPanelsList.Item(iEP).BodySlopeWidLong) Then AppGlobals.ViewModel.ExtnPanelsList.Item(iEP).BodySlopeWidLong = CStr(CDbl(AppGlobals.ViewModel.ExtnPanelsList.Item(iEP).BodySlopeWidLong) * CDbl(cCF))
                        If IsNumeric(AppGlobals.ViewModel.ExtnPanelsList.Item(iEP).BodySlopeHgtLong) Then AppGlobals.ViewModel.ExtnPanelsList.Item(iEP).BodySlopeHgtLong = CStr(CDbl(AppGlobals.ViewModel.ExtnPanelsList.Item(iEP).BodySlopeHgtLong) * CDbl(cCF))
                    End If
                Next
                For iTowComb = 0 To AppGlobals.ViewModel.nTowCombs - 1
                    With AppGlobals.ViewModel.TowCombsList.Item(iTowComb)
                        ' The product of ExtnHeight and the Decimal factor is stored back through
                        ' CDec.
                        .ExtnHeight = CDec(.ExtnHeight * cCF)
                    End With
                Next
            End If
            ' Geometry is rebuilt only after every value is in the new units. Zooming to the
            ' extents is then needed because the model's numeric size changes, for example a 100
            ' ft tower becomes about 30.48 m.
            RebuildTowerGeometry()
            ZoomExtents.Execute(Nothing, Me)
        Catch ex As Exception
            ' The error is logged with its exception and shown in a critical message box. Values
            ' converted before the failure remain converted.
            AppGlobals.LoggerFor(ResourceStrings.LogSource).Error(ex, ex.Message)
            MsgBox(ex.Message, MsgBoxStyle.Critical, ResourceStrings.ErrorTitle)
        End Try

    End Sub

End Class
End Namespace
