Imports ClosedXML.Excel
Imports DecimalPoints
Imports Resources

' Members of Tower that its code calls.
Namespace BelneRex_Core
Partial Public Class Tower

    ''' <summary>
    ''' The next free row of NodeCoordSheet while WritePlsRows fills it. AdvanceRowIndex adds the
    ''' rows of the promoted ghost nodes (PromoteNodes) after the rows already written.
    ''' </summary>
    Friend NotInheritable Class RowCursor
        Public Owner As Tower
        Public RowIndex As Integer

        Public Sub New(p As RowCursor)
            If p IsNot Nothing Then
                Owner = p.Owner
                RowIndex = p.RowIndex
            End If
        End Sub

        Friend Sub AdvanceRowIndex()
            Owner.PromoteNodes(RowIndex)
        End Sub
    End Class

    ''' <summary>
    ''' The panel filters of the notes in FillPanelSheet: each passes the panels that are not
    ''' placeholder panels (PanelType GetText246), so the last one of them is the top panel.
    ''' </summary>
    Friend NotInheritable Class PredicateCache
        Friend Shared ReadOnly Instance As New PredicateCache

        Private Shared Function PanelTypeDiffers(p As Panel) As Boolean
            Return p IsNot Nothing AndAlso p.PanelType <> StringTable.GetText246()
        End Function

        Friend Function PanelTypeDiffersOne(p As Panel) As Boolean
            Return PanelTypeDiffers(p)
        End Function
        Friend Function PanelTypeDiffersTwo(p As Panel) As Boolean
            Return PanelTypeDiffers(p)
        End Function
        Friend Function PanelTypeDiffersThree(p As Panel) As Boolean
            Return PanelTypeDiffers(p)
        End Function
        Friend Function PanelTypeDiffersFour(p As Panel) As Boolean
            Return PanelTypeDiffers(p)
        End Function
        Friend Function PanelTypeDiffersFive(p As Panel) As Boolean
            Return PanelTypeDiffers(p)
        End Function
        Friend Function PanelTypeDiffersSix(p As Panel) As Boolean
            Return PanelTypeDiffers(p)
        End Function
        Friend Function PanelTypeDiffersSeven(p As Panel) As Boolean
            Return PanelTypeDiffers(p)
        End Function
        Friend Function PanelTypeDiffersEight(p As Panel) As Boolean
            Return PanelTypeDiffers(p)
        End Function
        Friend Function PanelTypeDiffersNine(p As Panel) As Boolean
            Return PanelTypeDiffers(p)
        End Function
        Friend Function PanelTypeDiffersTen(p As Panel) As Boolean
            Return PanelTypeDiffers(p)
        End Function
    End Class

    ''' <summary>
    ''' The PLS sheet (Worksheet2): one secondary-node row per leg-combination slope, written by
    ''' WriteBasicNodeRows through LeftCalculator (columns 1 to 12) and RightCalculator (16 to 18),
    ''' then handed to the PLS export in OptiTower mode. Like WritePlsRows, the sheet is cleared
    ''' first and the buffers are dropped after their flush.
    ''' </summary>
    Private Sub BuildPlsSheet()
        If Worksheet2 Is Nothing Then Return
        Worksheet2.Cells().Clear(XLClearOptions.All)
        LeftCalculator = New SheetBuffer(Worksheet2, 1, 1, 12, False)
        RightCalculator = New SheetBuffer(Worksheet2, 1, 16, 3, False)
        Dim row As Integer = 1
        Dim writtenNames As New List(Of String)
        ' Slope s after the body slopes has the elevation-label key SlopeCount - 1 - s (see
        ' WritePlsRows); the distance is measured from the slope's own top.
        For s As Integer = SlopeCount To _slopes.Count - 1
            WriteBasicNodeRows(s, row, SlopeCount - 1 - s, 0D, writtenNames)
        Next
        LeftCalculator.Flush()
        RightCalculator.Flush()
        LeftCalculator = Nothing
        RightCalculator = Nothing
        If IsOptiTower AndAlso Worksheet2.LastRowUsed IsNot Nothing Then PLSData.AddSecondaryNodesForTOW(Worksheet2)
    End Sub

    ''' <summary>
    ''' The primary-member list (PrimarySheet) that the BOM and design sheets look up when their
    ''' option is on: the same header and rows as the connection list, under the primary class
    ''' name. SecondaryRow keeps the connection list's value.
    ''' </summary>
    Private Sub WritePrimarySheet()
        If PrimarySheet Is Nothing Then Return
        Dim connectionRows As Integer = SecondaryRow
        WriteSheetHeaderAndRows(PrimarySheet, StringTable.GetText363())
        SecondaryRow = connectionRows
    End Sub

End Class
End Namespace
