' Writes the tower's clearance list into worksheet cells, with a layout chosen by comparing
' TowerType against two string-table entries. In the first layout, V-string rows go to
' StringSheet, other clearance types go to InsulatorSheet, and a Y-string writes a row to both. In
' the second layout, every clearance first gets a row on TensionSheet, and then only untapped
' clearances are written to StringSheet and InsulatorSheet using their pilot values. StringSheet
' and InsulatorSheet are unhidden and cleared only just before their first row is written, so a
' sheet that receives no rows keeps its previous contents and visibility. Each sheet has its own
' row counter, which starts at 1.
Imports AlreTor.Pat_Head
Imports AlreTor.Pat_Arm
Imports AlreTor.Pat_Pole
Imports AlreTor.Pat_Enums
Imports AlreTor

Namespace BelneRex_Core
Partial Public Class Tower

    Private Sub ExportClearances()

        ' The two flags make sure each of the two shared sheets is unhidden and cleared at most
        ' once per call. The first write to a sheet wipes it, and later writes only add rows.
        Dim blnFirstTimeHdwr As Boolean = True
        Dim blnFirstTimeInsl As Boolean = True
        ' Rcounter is used only by the tension pass in the second branch. The first branch keeps
        ' its own counters.
        Dim Rcounter As Integer
        If TowerType = Resources.StringTable.GetText158() Then
            'hdwrbreakout, insl breakout
            Dim Tcounter As Integer = 1
            ' Tcounter tracks rows on InsulatorSheet and Icounter tracks rows on StringSheet. They
            ' advance independently, and a Y-string advances both. For example, the sequence V, Y,
            ' suspension gives StringSheet rows 1 and 2, and InsulatorSheet row 1 for the Y inner
            ' insulator and row 2 for the suspension.
            Dim Icounter As Integer = 1

            For Each oClearance In UI_ClearanceList
                ' A V-string adds a row to StringSheet only. InsulatorSheet is untouched unless
                ' some other clearance type appears.
                If oClearance.ClearanceType = ClearanceTypeEnum.Vstring Then
                    If blnFirstTimeInsl Then
                        StringSheet.Unhide()
                        StringSheet.Cells.Clear()
                        blnFirstTimeInsl = False
                    End If
                    StringSheet.Cell(Icounter, 1).Value = oClearance.ClearanceName
                    ' The insulator length is the maximum length plus the additional links. For
                    ' example, 60 plus 4 writes 64 in both columns 3 and 4. Each value on this
                    ' sheet fills a column pair, and columns 2, 11 and 12 stay empty.
                    StringSheet.Cell(Icounter, 3).Value = oClearance.VStringInsulator.MaxInsulatorLength + oClearance.VStringInsulator.AddlInsulatorLinks
                    StringSheet.Cell(Icounter, 4).Value = oClearance.VStringInsulator.MaxInsulatorLength + oClearance.VStringInsulator.AddlInsulatorLinks
                    StringSheet.Cell(Icounter, 5).Value = oClearance.InslWindArea
                    StringSheet.Cell(Icounter, 6).Value = oClearance.InslWindArea
                    StringSheet.Cell(Icounter, 7).Value = oClearance.InslWeight
                    StringSheet.Cell(Icounter, 8).Value = oClearance.InslWeight
                    StringSheet.Cell(Icounter, 9).Value = oClearance.InslTensionCapacity
                    StringSheet.Cell(Icounter, 10).Value = oClearance.InslTensionCapacity

                    StringSheet.Cell(Icounter, 13).Value = oClearance.InslHardwareCapacity

                    Icounter = Icounter + 1
                ElseIf oClearance.ClearanceType = ClearanceTypeEnum.Ystring Then
                    If blnFirstTimeInsl Then
                        StringSheet.Unhide()
                        StringSheet.Cells.Clear()
                        blnFirstTimeInsl = False
                    End If
                    StringSheet.Cell(Icounter, 1).Value = oClearance.ClearanceName
                    StringSheet.Cell(Icounter, 3).Value = oClearance.YStringInsulator.MaxInsulatorLength + oClearance.YStringInsulator.AddlInsulatorLinks
                    StringSheet.Cell(Icounter, 4).Value = oClearance.YStringInsulator.MaxInsulatorLength + oClearance.YStringInsulator.AddlInsulatorLinks
                    StringSheet.Cell(Icounter, 5).Value = oClearance.InslWindArea
                    StringSheet.Cell(Icounter, 6).Value = oClearance.InslWindArea
                    StringSheet.Cell(Icounter, 7).Value = oClearance.InslWeight
                    StringSheet.Cell(Icounter, 8).Value = oClearance.InslWeight
                    StringSheet.Cell(Icounter, 9).Value = oClearance.InslTensionCapacity
                    StringSheet.Cell(Icounter, 10).Value = oClearance.InslTensionCapacity

                    StringSheet.Cell(Icounter, 13).Value = oClearance.InslHardwareCapacity

                    Icounter = Icounter + 1

                    ' This check is repeated in the final branch because either a Y-string or any
                    ' other type may be the first clearance to reach InsulatorSheet.
                    If blnFirstTimeHdwr Then
                        InsulatorSheet.Unhide()
                        InsulatorSheet.Cells.Clear()
                        blnFirstTimeHdwr = False
                    End If

                    ' The label is the string-table text concatenated directly in front of the
                    ' clearance name. The length comes from the nested YIStringInsulator rather
                    ' than from the outer Y-string.
                    InsulatorSheet.Cell(Tcounter, 1).Value = Resources.StringTable.GetText265() & oClearance.ClearanceName
                    InsulatorSheet.Cell(Tcounter, 3).Value = oClearance.YStringInsulator.YIStringInsulator.MaxInsulatorLength + oClearance.YStringInsulator.YIStringInsulator.AddlInsulatorLinks
                    ' InsulatorSheet uses a different column order from StringSheet: weight goes
                    ' in 4, wind area in 5, tension capacity in 6, and hardware capacity in 13,
                    ' each written only once.
                    InsulatorSheet.Cell(Tcounter, 4).Value = oClearance.InslWeight
                    InsulatorSheet.Cell(Tcounter, 5).Value = oClearance.InslWindArea
                    InsulatorSheet.Cell(Tcounter, 6).Value = oClearance.InslTensionCapacity
                    InsulatorSheet.Cell(Tcounter, 13).Value = oClearance.InslHardwareCapacity

                    Tcounter = Tcounter + 1
                Else
                    ' This branch catches every type that is neither Vstring nor Ystring. It
                    ' always reads SuspensionInsulator, so that member must be populated for such
                    ' clearances.
                    If blnFirstTimeHdwr Then
                        InsulatorSheet.Unhide()
                        InsulatorSheet.Cells.Clear()
                        blnFirstTimeHdwr = False
                    End If

                    InsulatorSheet.Cell(Tcounter, 1).Value = oClearance.ClearanceName
                    InsulatorSheet.Cell(Tcounter, 3).Value = oClearance.SuspensionInsulator.MaxInsulatorLength + oClearance.SuspensionInsulator.AddlInsulatorLinks
                    InsulatorSheet.Cell(Tcounter, 4).Value = oClearance.InslWeight
                    InsulatorSheet.Cell(Tcounter, 5).Value = oClearance.InslWindArea
                    InsulatorSheet.Cell(Tcounter, 6).Value = oClearance.InslTensionCapacity
                    InsulatorSheet.Cell(Tcounter, 13).Value = oClearance.InslHardwareCapacity

                    Tcounter = Tcounter + 1
                End If
            Next
        ElseIf TowerType = Resources.StringTable.GetText266() Then
            'Pilot only: special case because both hdwr and insl go on Insl worksheet
            TensionSheet.Unhide()
            ' Unlike the other sheets, TensionSheet is unhidden and cleared unconditionally, so it
            ' is emptied even when UI_ClearanceList has no entries.
            TensionSheet.Cells.Clear()

            'loop to do tension
            Rcounter = 1
            ' Every clearance gets a row here, tapped or not, and its length is taken from
            ' TensionFrontInsulator. Hardware capacity goes in column 9 on this sheet, not column
            ' 13.
            For Each oclearance In UI_ClearanceList
                TensionSheet.Cell(Rcounter, 1).Value = oclearance.ClearanceName
                TensionSheet.Cell(Rcounter, 3).Value = oclearance.TensionFrontInsulator.MaxInsulatorLength + oclearance.TensionFrontInsulator.AddlInsulatorLinks
                TensionSheet.Cell(Rcounter, 4).Value = oclearance.InslWeight
                TensionSheet.Cell(Rcounter, 5).Value = oclearance.InslWindArea
                TensionSheet.Cell(Rcounter, 6).Value = oclearance.InslTensionCapacity
                TensionSheet.Cell(Rcounter, 9).Value = oclearance.InslHardwareCapacity

                Rcounter = Rcounter + 1
            Next
            ' These counters start again at 1 and are unrelated to Rcounter, so row numbers on the
            ' other sheets do not follow on from the tension rows.
            Dim Tcounter As Integer = 1 'row counters
            Dim Vcounter As Integer = 1

            ' Tapped clearances are filtered out here, so they appear only on TensionSheet. If
            ' every clearance is tapped, StringSheet and InsulatorSheet are never cleared or
            ' unhidden.
            For Each oClearance In UI_ClearanceList.Where(Function(s) Not s.Tapped)
                'only pilot
                If oClearance.ClearanceType = AlreTor.Pat_Enums.ClearanceTypeEnum.Vstring Then
                    If blnFirstTimeInsl Then
                        StringSheet.Unhide()
                        StringSheet.Cells.Clear()
                        blnFirstTimeInsl = False
                    End If
                    ' The label comes from a string-table format string with the clearance name as
                    ' its argument. Each clearance type uses a different format entry.
                    StringSheet.Cell(Vcounter, 1).Value = String.Format(Resources.StringTable.GetText267(), oClearance.ClearanceName)
                    StringSheet.Cell(Vcounter, 3).Value = oClearance.VStringInsulator.MaxInsulatorLength + oClearance.VStringInsulator.AddlInsulatorLinks
                    StringSheet.Cell(Vcounter, 4).Value = oClearance.VStringInsulator.MaxInsulatorLength + oClearance.VStringInsulator.AddlInsulatorLinks
                    ' From this point on, the pilot variants of wind area, weight and capacities
                    ' replace the plain values used in the first branch. The length still comes
                    ' from VStringInsulator.
                    StringSheet.Cell(Vcounter, 5).Value = oClearance.PilotInslWindArea
                    StringSheet.Cell(Vcounter, 6).Value = oClearance.PilotInslWindArea
                    '7-2019
                    StringSheet.Cell(Vcounter, 7).Value = oClearance.PilotInslWeight
                    StringSheet.Cell(Vcounter, 8).Value = oClearance.PilotInslWeight
                    StringSheet.Cell(Vcounter, 9).Value = oClearance.PilotInslTensionCapacity
                    StringSheet.Cell(Vcounter, 10).Value = oClearance.PilotInslTensionCapacity

                    '7-2019
                    StringSheet.Cell(Vcounter, 13).Value = oClearance.PilotInslHardwareCapacity

                    Vcounter = Vcounter + 1

                ElseIf oClearance.ClearanceType = AlreTor.Pat_Enums.ClearanceTypeEnum.Ystring Then
                    If blnFirstTimeInsl Then
                        StringSheet.Unhide()
                        StringSheet.Cells.Clear()
                        blnFirstTimeInsl = False
                    End If

                    ' This uses the same layout as the V-string row above, with its length taken
                    ' from the outer YStringInsulator.
                    StringSheet.Cell(Vcounter, 1).Value = String.Format(Resources.StringTable.GetText268(), oClearance.ClearanceName)
                    StringSheet.Cell(Vcounter, 3).Value = oClearance.YStringInsulator.MaxInsulatorLength + oClearance.YStringInsulator.AddlInsulatorLinks
                    StringSheet.Cell(Vcounter, 4).Value = oClearance.YStringInsulator.MaxInsulatorLength + oClearance.YStringInsulator.AddlInsulatorLinks
                    StringSheet.Cell(Vcounter, 5).Value = oClearance.PilotInslWindArea
                    StringSheet.Cell(Vcounter, 6).Value = oClearance.PilotInslWindArea
                    '7-2019
                    StringSheet.Cell(Vcounter, 7).Value = oClearance.PilotInslWeight
                    StringSheet.Cell(Vcounter, 8).Value = oClearance.PilotInslWeight
                    StringSheet.Cell(Vcounter, 9).Value = oClearance.PilotInslTensionCapacity
                    StringSheet.Cell(Vcounter, 10).Value = oClearance.PilotInslTensionCapacity

                    '7-2019
                    StringSheet.Cell(Vcounter, 13).Value = oClearance.PilotInslHardwareCapacity

                    Vcounter = Vcounter + 1

                    ' As in the first branch, a Y-string also produces an InsulatorSheet row,
                    ' which opens that sheet if this is its first write.
                    If blnFirstTimeHdwr Then
                        InsulatorSheet.Unhide()
                        InsulatorSheet.Cells.Clear()
                        blnFirstTimeHdwr = False
                    End If
                    InsulatorSheet.Cell(Tcounter, 1).Value = String.Format(Resources.StringTable.GetText269(), oClearance.ClearanceName)
                    ' The inner YIStringInsulator length is paired with the pilot values of the
                    ' clearance itself.
                    InsulatorSheet.Cell(Tcounter, 3).Value = oClearance.YStringInsulator.YIStringInsulator.MaxInsulatorLength + oClearance.YStringInsulator.YIStringInsulator.AddlInsulatorLinks
                    InsulatorSheet.Cell(Tcounter, 4).Value = oClearance.PilotInslWeight
                    InsulatorSheet.Cell(Tcounter, 5).Value = oClearance.PilotInslWindArea
                    InsulatorSheet.Cell(Tcounter, 6).Value = oClearance.PilotInslTensionCapacity
                    InsulatorSheet.Cell(Tcounter, 13).Value = oClearance.PilotInslHardwareCapacity

                    Tcounter = Tcounter + 1
                Else
                    'May 2016: the suspension insulator was missed on this report and the pilot report
                    If blnFirstTimeHdwr Then
                        InsulatorSheet.Unhide()
                        InsulatorSheet.Cells.Clear()
                        blnFirstTimeHdwr = False
                    End If

                    ' Clearances that are neither V nor Y strings take their length from
                    ' PilotInsulator instead of SuspensionInsulator, which is what the first
                    ' branch uses.
                    InsulatorSheet.Cell(Tcounter, 1).Value = String.Format(Resources.StringTable.GetText270(), oClearance.ClearanceName)
                    InsulatorSheet.Cell(Tcounter, 3).Value = oClearance.PilotInsulator.MaxInsulatorLength + oClearance.PilotInsulator.AddlInsulatorLinks
                    InsulatorSheet.Cell(Tcounter, 4).Value = oClearance.PilotInslWeight
                    InsulatorSheet.Cell(Tcounter, 5).Value = oClearance.PilotInslWindArea
                    InsulatorSheet.Cell(Tcounter, 6).Value = oClearance.PilotInslTensionCapacity
                    ' The columns match the InsulatorSheet layout of the first branch, so both
                    ' tower types produce the same column meaning on this sheet.
                    InsulatorSheet.Cell(Tcounter, 13).Value = oClearance.PilotInslHardwareCapacity

                    Tcounter = Tcounter + 1
                End If
            Next

        End If

    End Sub

End Class

End Namespace
