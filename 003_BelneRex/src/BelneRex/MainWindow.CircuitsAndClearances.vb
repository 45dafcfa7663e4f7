' Reads the circuit and clearance tables from an Excel worksheet into the view model's circuit and
' clearance lists. It walks down the sheet with the shared FirstRow cursor and advances it as it
' reads. Each table starts with a count row: its RowCountColumn cell says how many entries follow.
' A circuit takes one row, and a clearance takes a data row plus two swing rows. Because the
' cursor only moves forward, the row offsets here must match the sheet layout exactly. When a list
' ends up empty, it gets a single error placeholder entry instead.
Imports System.Collections.ObjectModel
Imports Fluent
Imports MemberTopology
Imports AlreTor
Imports AlreTor.Pat_Enums

Namespace BelneRex
    Partial Public Class MainWindow
        Inherits RibbonWindow

        Partial Friend NotInheritable Class ExcelDataLoader

#Region "Functions and Routines"
            ''' <summary>
            ''' Rebuilds both lists starting from the current FirstRow and moves FirstRow forward as
            ''' it reads. PrimarySheet and FirstRow must be set before the call, and FirstRow is
            ''' left on the last row read.
            ''' </summary>
            Friend Sub LoadCircuitsAndClearances()
                ' Both lists are cleared first, so a reload replaces the entries instead of adding
                ' to them. If the guard below fails, the lists end up holding only the
                ' placeholders added at the end.
                AppGlobals.ViewModel.UI_CircuitList.Clear()
                AppGlobals.ViewModel.UI_ClearanceList.Clear()
                Dim countRow As Integer
                ' Rows are read only when FirstRow is below FirstColumn. Otherwise FirstRow is not
                ' moved, and both lists fall through to the placeholder entries.
                If FirstRow < FirstColumn Then
                    countRow = FirstRow
                    FirstRow += 1
                    ' The upper bound is read once, from the count row's RowCountColumn cell, and
                    ' a count of zero skips the loop. FirstRow already sits one past the count row
                    ' and is increased again before each read, so the row right after the count
                    ' row is skipped. For example, a count row 10 with a count of 2 reads circuits
                    ' from rows 12 and 13.
                    For circuitIndex = 1 To PrimarySheet.Range(Resources2.ResourceStrings.RowCountColumn() & countRow).Value2
                        FirstRow += 1
                        ' Columns 1 to 11 fill the circuit fields in order. The raw cell values
                        ' are assigned directly, so any type conversion is left to the Circuit
                        ' properties.
                        AppGlobals.ViewModel.UI_CircuitList.Add(New Pat_Arm.Circuit With
                            {
                                .ID = PrimarySheet.Cells(FirstRow, 1).Value,
                                .CircuitName = PrimarySheet.Cells(FirstRow, 2).Value,
                                .GroundClear = PrimarySheet.Cells(FirstRow, 3).Value,
                                .MaxCondSag = PrimarySheet.Cells(FirstRow, 4).Value,
                                .SagErrorPercent = PrimarySheet.Cells(FirstRow, 5).Value,
                                .SagError = PrimarySheet.Cells(FirstRow, 6).Value,
                                .VArmToArm = PrimarySheet.Cells(FirstRow, 7).Value,
                                .HArmToArm = PrimarySheet.Cells(FirstRow, 8).Value,
                                .ShieldingAngle = PrimarySheet.Cells(FirstRow, 9).Value,
                                .InArmElevAngle = PrimarySheet.Cells(FirstRow, 10).Value,
                                .InArmBotAngle = PrimarySheet.Cells(FirstRow, 11).Value
                            })
                    Next
                    ' FirstRow is on the last circuit row here. Adding 2 skips one gap row to
                    ' reach the clearance count row, and the next step moves one past it. With the
                    ' example above, the last circuit is on row 13, the count row is 15 and the
                    ' first clearance is on row 17.
                    FirstRow = FirstRow + 2
                    countRow = FirstRow
                    FirstRow = FirstRow + 1
                    ' The clearance table uses the same count-row pattern, with one skipped row
                    ' before the first entry. Each clearance then takes three rows: its data row
                    ' and two swing rows.
                    For clearanceIndex = 1 To PrimarySheet.Range(Resources2.ResourceStrings.RowCountColumn() & countRow).Value2
                        FirstRow += 1
                        ' The constructor takes columns 1 and 2. Column 10 holds the strain plate
                        ' width. If it contains the separator, the front insulator gets the text
                        ' before it and the back insulator the text after it. Otherwise the width
                        ' is halved for each side, so a 10 gives 5 and 5. Blank cells get
                        ' defaults: column 20 becomes 0, column 16 the default bundle type, column
                        ' 27 becomes 1 and column 28 True. Column 46 being true gives a V-string,
                        ' even when column 59 is also true. Column 59 alone gives a Y-string, and
                        ' neither gives an I-string. V- and Y-string insulator values go through
                        ' ToDecimalOrZero.
                        Dim clearance As New Pat_Arm.Clearance(PrimarySheet.Cells(FirstRow, 1).Value, PrimarySheet.Cells(FirstRow, 2).Value) With
                            {
                                .SuspensionInsulator = New Pat_Arm.Clearance.Insulator(Resources2.ResourceStrings.SuspensionName()) With
                                {
                                    .HangarLength = PrimarySheet.Cells(FirstRow, 4).Value,
                                    .MinInsulatorLength = PrimarySheet.Cells(FirstRow, 5).Value,
                                    .MaxInsulatorLength = PrimarySheet.Cells(FirstRow, 6).Value,
                                    .AddlInsulatorLinks = PrimarySheet.Cells(FirstRow, 7).Value,
                                    .DownDropAngle = PrimarySheet.Cells(FirstRow, 8).Value,
                                    .DownDropDistance = If(CStr(PrimarySheet.Cells(FirstRow, 20).Value) = Resources2.ResourceStrings.BlankValue(), 0, PrimarySheet.Cells(FirstRow, 20).Value)
                                },
                                .DrawingError = PrimarySheet.Cells(FirstRow, 9).Value,
                                .TowerOffset = PrimarySheet.Cells(FirstRow, 13).Value,
                                .ArmBotOffset = PrimarySheet.Cells(FirstRow, 14).Value,
                                .ArmTopOffset = PrimarySheet.Cells(FirstRow, 15).Value,
                                .BundleConductorType = If(PrimarySheet.Cells(FirstRow, 16).Value = Resources2.ResourceStrings.BlankValue(), Resources2.ResourceStrings.DefaultBundleType(), PrimarySheet.Cells(FirstRow, 16).Value),
                                .ConductorSpacingLength = PrimarySheet.Cells(FirstRow, 17).Value,
                                .ConductorSpacingHeight = PrimarySheet.Cells(FirstRow, 18).Value,
                                .ConductorRotationAngle = PrimarySheet.Cells(FirstRow, 19).Value,
                                .TensionFrontInsulator = New Pat_Arm.Clearance.Insulator(Resources2.ResourceStrings.BlankValue()) With
                                {
                                    .StrainPlateWidth = If(InStr(CStr(PrimarySheet.Cells(FirstRow, 10).Value), Resources2.ResourceStrings.PlateWidthSeparator()) <> 0, Split(CStr(PrimarySheet.Cells(FirstRow, 10).Value), Resources2.ResourceStrings.PlateWidthSeparator())(0), PrimarySheet.Cells(FirstRow, 10).Value / 2),
                                    .MinInsulatorLength = PrimarySheet.Cells(FirstRow, 21).Value,
                                    .MaxInsulatorLength = PrimarySheet.Cells(FirstRow, 22).Value,
                                    .AddlInsulatorLinks = PrimarySheet.Cells(FirstRow, 23).Value,
                                    .DownDropDistance = PrimarySheet.Cells(FirstRow, 31).Value,
                                    .DeviationAngle = PrimarySheet.Cells(FirstRow, 11).Value
                                },
                                .TensionBackInsulator = New Pat_Arm.Clearance.Insulator(Resources2.ResourceStrings.BlankValue()) With
                                {
                                    .StrainPlateWidth = If(InStr(CStr(PrimarySheet.Cells(FirstRow, 10).Value), Resources2.ResourceStrings.PlateWidthSeparator()) <> 0, Split(CStr(PrimarySheet.Cells(FirstRow, 10).Value), Resources2.ResourceStrings.PlateWidthSeparator())(1), PrimarySheet.Cells(FirstRow, 10).Value / 2),
                                    .MinInsulatorLength = PrimarySheet.Cells(FirstRow, 24).Value,
                                    .MaxInsulatorLength = PrimarySheet.Cells(FirstRow, 25).Value,
                                    .AddlInsulatorLinks = PrimarySheet.Cells(FirstRow, 26).Value,
                                    .DownDropDistance = PrimarySheet.Cells(FirstRow, 33).Value,
                                    .DeviationAngle = PrimarySheet.Cells(FirstRow, 12).Value
                                },
                                .DeviationDirection = If(CStr(PrimarySheet.Cells(FirstRow, 27).Value) = Resources2.ResourceStrings.BlankValue(), 1, PrimarySheet.Cells(FirstRow, 27).Value),
                                .IsSameAsOther = If(CStr(PrimarySheet.Cells(FirstRow, 28).Value) = Resources2.ResourceStrings.BlankValue(), True, PrimarySheet.Cells(FirstRow, 28).Value),
                                .JumperDepth = PrimarySheet.Cells(FirstRow, 29).Value,
                                .HasPilot = PrimarySheet.Cells(FirstRow, 35).Value,
                                .IsOnePilot = PrimarySheet.Cells(FirstRow, 36).Value,
                                .PilotInsulator = New Pat_Arm.Clearance.Insulator(Resources2.ResourceStrings.BlankValue()) With
                                {
                                    .HangarLength = PrimarySheet.Cells(FirstRow, 37).Value,
                                    .MinInsulatorLength = PrimarySheet.Cells(FirstRow, 38).Value,
                                    .MaxInsulatorLength = PrimarySheet.Cells(FirstRow, 39).Value,
                                    .AddlInsulatorLinks = PrimarySheet.Cells(FirstRow, 40).Value
                                },
                                .InslWeight = PrimarySheet.Cells(FirstRow, 42).Value,
                                .InslWindArea = PrimarySheet.Cells(FirstRow, 43).Value,
                                .InslTensionCapacity = PrimarySheet.Cells(FirstRow, 44).Value,
                                .InslHardwareCapacity = PrimarySheet.Cells(FirstRow, 56).Value,
                                .PilotInslWeight = PrimarySheet.Cells(FirstRow, 53).Value,
                                .PilotInslWindArea = PrimarySheet.Cells(FirstRow, 54).Value,
                                .PilotInslTensionCapacity = PrimarySheet.Cells(FirstRow, 55).Value,
                                .PilotInslHardwareCapacity = PrimarySheet.Cells(FirstRow, 57).Value,
                                .ClearanceType = If(OwnerWindow.ToBooleanOrFalse(PrimarySheet.Cells(FirstRow, 46).Value), ClearanceTypeEnum.VString, If(OwnerWindow.ToBooleanOrFalse(PrimarySheet.Cells(FirstRow, 59).Value), ClearanceTypeEnum.YString, ClearanceTypeEnum.Istring)),
                                .VStringInsulator = New Pat_Arm.Clearance.Insulator(Resources2.ResourceStrings.BlankValue()) With
                                {
                                    .HangarLength = OwnerWindow.ToDecimalOrZero(PrimarySheet.Cells(FirstRow, 47).Value),
                                    .MinInsulatorLength = OwnerWindow.ToDecimalOrZero(PrimarySheet.Cells(FirstRow, 48).Value),
                                    .MaxInsulatorLength = OwnerWindow.ToDecimalOrZero(PrimarySheet.Cells(FirstRow, 49).Value),
                                    .AddlInsulatorLinks = OwnerWindow.ToDecimalOrZero(PrimarySheet.Cells(FirstRow, 50).Value)
                                },
                                .VStringRadius = PrimarySheet.Cells(FirstRow, 51).Value,
                                .VerticalVOffset = PrimarySheet.Cells(FirstRow, 52).Value,
                                .YStringInsulator = New Pat_Arm.Clearance.Insulator(Resources2.ResourceStrings.BlankValue()) With
                                {
                                    .HangarLength = OwnerWindow.ToDecimalOrZero(PrimarySheet.Cells(FirstRow, 60).Value),
                                    .MinInsulatorLength = OwnerWindow.ToDecimalOrZero(PrimarySheet.Cells(FirstRow, 61).Value),
                                    .MaxInsulatorLength = OwnerWindow.ToDecimalOrZero(PrimarySheet.Cells(FirstRow, 62).Value),
                                    .AddlInsulatorLinks = OwnerWindow.ToDecimalOrZero(PrimarySheet.Cells(FirstRow, 63).Value),
                                    .YIStringInsulator = New Pat_Arm.Clearance.Insulator(Resources2.ResourceStrings.BlankValue()) With
                                    {
                                        .HangarLength = OwnerWindow.ToDecimalOrZero(PrimarySheet.Cells(FirstRow, 64).Value),
                                        .MinInsulatorLength = OwnerWindow.ToDecimalOrZero(PrimarySheet.Cells(FirstRow, 65).Value),
                                        .MaxInsulatorLength = OwnerWindow.ToDecimalOrZero(PrimarySheet.Cells(FirstRow, 66).Value),
                                        .AddlInsulatorLinks = OwnerWindow.ToDecimalOrZero(PrimarySheet.Cells(FirstRow, 67).Value)
                                    }
                                },
                                .SwingList = New ObservableCollection(Of Pat_Arm.ClearanceSwing)
                            }
                        ' Moves from the clearance data row onto the first swing row.
                        FirstRow = FirstRow + 1
                        ' The swing count comes from that row's RowCountColumn cell. Swings start
                        ' at column 3, so the last column is the count plus 2. A count of 4 reads
                        ' columns 3 to 6, and a count of 0 reads none.
                        For swingColumn = 3 To PrimarySheet.Range(Resources2.ResourceStrings.RowCountColumn() & FirstRow).Value2 + 2
                            ' Each swing pairs the cell on this row with the cell directly below
                            ' it in the same column. Both swing rows are therefore read in one
                            ' pass without moving FirstRow.
                            clearance.SwingList.Add(New Pat_Arm.ClearanceSwing(PrimarySheet.Cells(FirstRow, swingColumn).Value, PrimarySheet.Cells(FirstRow + 1, swingColumn).Value))
                        Next
                        ' nSwingsList is set only after the loop, so it matches the number of
                        ' swing columns actually read.
                        clearance.nSwingsList = clearance.SwingList.Count
                        ' Steps onto the second swing row, so the next iteration's increment lands
                        ' on the next clearance's data row. A clearance on row 17 uses rows 17 to
                        ' 19, and the next one starts on row 20.
                        FirstRow = FirstRow + 1
                        ' The clearance is added only after its swings are filled, so the view
                        ' model never holds a half-built swing list.
                        AppGlobals.ViewModel.UI_ClearanceList.Add(clearance)
                    Next
                End If

                ' An empty circuit list gets one placeholder with ID 1 and the error text. This
                ' covers a failed guard as well as a zero count, so the list never stays empty.
                If AppGlobals.ViewModel.UI_CircuitList.Count = 0 Then
                    AppGlobals.ViewModel.UI_CircuitList.Add(New Pat_Arm.Circuit(1, Resources2.ResourceStrings.ErrorText()))
                End If

                ' The clearance list gets the same single placeholder when empty, independently of
                ' the circuit list.
                If AppGlobals.ViewModel.UI_ClearanceList.Count = 0 Then
                    AppGlobals.ViewModel.UI_ClearanceList.Add(New Pat_Arm.Clearance(1, Resources2.ResourceStrings.ErrorText()))
                End If
            End Sub
#End Region

        End Class

    End Class
End Namespace
