' Numbers the tower's panels into sections and writes one worksheet row per section into
' _panelSheet. FillSectionSheet walks the slopes below SlopeCount backwards, last panel first,
' then the remaining slopes in forward order. Each written row gets a running number that is also
' stored in the panel's SectionNum. Panels of one particular type write no row and reuse the
' previous row's number. The row count feeds GlobalProperties.MaxSection.
Option Strict On
Imports ClosedXML.Excel
Imports AlreTor.Pat_Math
Imports ExternalApp
Imports ExternalApp.CreatePLS
Imports DecimalPoints
Imports Resources

Namespace BelneRex_Core
Partial Public Class Tower

#Region "05. Create P-Delta Sections *************************"

    Private Sub FillSectionSheet()
        LoggerHelper.CreateLogger(StringTable.GetText50()).Information(StringTable.GetText353())

        ' Clears everything first so that rows from an earlier, longer fill cannot survive below
        ' the new last row.
        _panelSheet.Cells.Clear(XLClearOptions.All)
        ' i is the next sheet row and also the next section number, so after both loops i - 1
        ' equals the number of rows written.
        Dim i As Integer = 1
        For j = SlopeCount - 1 To 0 Step -1
            For k = _slopes(j).nPanels - 1 To 0 Step -1
                If _slopes(j).panels(k).PanelType = StringTable.GetText246() Then
                    ' These panels borrow the section of the row written just before. The very
                    ' first panel visited has no earlier row (i - 1 would be 0), so it gets 1
                    ' instead.
                    _slopes(j).panels(k).SectionNum = If(j = SlopeCount - 1 And k = _slopes(j).nPanels - 1, 1, i - 1)
                Else
                    _slopes(j).panels(k).SectionNum = i
                    _panelSheet.Cell(i, 1).Value = i
                    _panelSheet.Cell(i, 2).Value() = 0
                    ' Column 3 holds the dictionary value followed by its own first element.
                    _panelSheet.Cell(i, 3).Value = _slopes(j).panels(k).dict.Item(StringTable.GetText253()) & _slopes(j).panels(k).dict.Item(StringTable.GetText253())(0)
                    _panelSheet.Cell(i, 4).Value = 1
                    ' The referenced row counts down as i rises. With _elevationStep = 10, row 1
                    ' points at 10 and row 3 points at 8.
                    _panelSheet.Cell(i, 5).FormulaA1 = StringTable.GetText354() & _elevationStep + 1 - i & StringTable.GetText355()
                    _panelSheet.Cell(i, 6).FormulaA1 = StringTable.GetText354() & _elevationStep + 1 - i & StringTable.GetText356()
                    For p = 7 To 15
                        _panelSheet.Cell(i, p).Value = 1.0
                    Next p
                    i = i + 1
                End If
            Next k
        Next j
        ' Slopes from SlopeCount on are handled only through their first panel, apart from the
        ' special case for the last slope.
        For j = SlopeCount To _slopes.Count - 1
            If _slopes(j).panels.Count <> 0 Then
                Dim tPanel = _slopes(j).panels(0)
                LoggerHelper.CreateLogger(StringTable.GetText50()).Debug(StringTable.GetText357(), PLSData.TowerCombID, j, _slopes(j).ExtensionRowIndex, _slopes(j).panels.Count, tPanel.PanelType, _slopes(j).IsLegCombination, _slopes(j).IsTerminalLegCombination)
                If tPanel.PanelType = StringTable.GetText246() Then
                    tPanel.SectionNum = i - 1
                Else
                    tPanel.SectionNum = i

                    _panelSheet.Cell(i, 1).Value = i
                    _panelSheet.Cell(i, 2).Value() = 0
                    ' For the final slope, column 3 comes from the panel whose first basic node is
                    ' lowest. If the Z values are 5.0, 3.2 and 3.2, the first panel that matches
                    ' 3.2 within 0.00002 is used.
                    If j = _slopes.Count - 1 Then
                        Dim tNodeZ As Double = CDbl(_slopes(j).panels(0).BasicNodes(0).Z)
                        LoggerHelper.CreateLogger(StringTable.GetText50()).Debug(StringTable.GetText358(), PLSData.TowerCombID, j, _slopes(j).ExtensionRowIndex, _slopes(j).panels.Count)
                        For k = 1 To _slopes(j).panels.Count - 1
                            If CDbl(_slopes(j).panels(k).BasicNodes(0).Z) < tNodeZ Then tNodeZ = CDbl(_slopes(j).panels(k).BasicNodes(0).Z)
                        Next k
                        For k = 0 To _slopes(j).panels.Count - 1
                            If CreatePLS.EqualApprox(CDec(tNodeZ), _slopes(j).panels(k).BasicNodes(0).Z, 0.00002D) Then
                                _panelSheet.Cell(i, 3).Value = AddCommonNode(k, _slopes(j).panels(k).IsCommonNode, _slopes(j).panels(k).dict.Item(StringTable.GetText253())) & _slopes(j).panels(k).dict.Item(StringTable.GetText253()).First
                                Exit For
                            End If
                        Next k

                    Else
                        _panelSheet.Cell(i, 3).Value = tPanel.dict.Item(StringTable.GetText253()) & tPanel.dict.Item(StringTable.GetText253()).First
                    End If
                    _panelSheet.Cell(i, 4).Value = 1
                    _panelSheet.Cell(i, 5).FormulaA1 = StringTable.GetText354() & _elevationStep + 1 - i & StringTable.GetText355()
                    _panelSheet.Cell(i, 6).FormulaA1 = StringTable.GetText354() & _elevationStep + 1 - i & StringTable.GetText356()

                    ' For this panel type, every panel of the slope shares the one row just
                    ' written.
                    If tPanel.PanelType = StringTable.GetText319() Then
                        For k = 1 To _slopes(j).panels.Count - 1
                            _slopes(j).panels(k).SectionNum = i
                        Next k
                    End If
                    For k = 7 To 15
                        _panelSheet.Cell(i, k).Value = 1.0
                    Next k

                    i = i + 1
                End If
            End If

        Next j

        ' Only ever raises MaxSection, so a shorter fill does not lower it.
        If GlobalProperties.MaxSection < CInt(i - 1) Then
            GlobalProperties.MaxSection = CInt(i - 1)
        End If

    End Sub


#End Region

End Class
End Namespace
