' Builds a geometry report in a worksheet and rebuilds two further sheets from a source sheet.
' FillReport clears the report sheet and writes the header row, including columns 52 to 60, which
' it hides. It then walks each slope and each panel, along with any foot panels, cross-arms and
' arm sub-panels that are present, and passes every member to a row writer that buffers cells and
' formulas. After the walk it logs a timed summary, runs the writer's Flush, stores the final row
' index and calls WriteSheetHeaderAndRows for two sheets. The slopes and their members must
' already exist before FillReport runs.
Imports System.Data.OleDb
Imports AlreTor
Imports AlreTor.Pat_Enums
Imports Serilog
Imports ClosedXML.Excel
Imports DecimalPoints
Imports Resources
Namespace BelneRex_Core
Partial Public Class Tower

#Region "Private"

#End Region

#Region "Methods"

    '''<summary>Writes the tower slopes and members geometric info to the input excel file.</summary>
    ''' <remarks>Call this method after creating the tower slopes and members</remarks>
    Private Sub FillReport()

        ' The writer is created with a Nothing argument and given this tower as Host before any
        ' row is written through it.
        Dim writer As New MemberRowWriter(Nothing)
        writer.Host = Me

        'Clear any old temp info
        MemberCache2.Clear()

        'Write Table Head

        ReportSheet3.Cells.Clear()
        ' Columns 52 to 60 get header text below but are hidden, so they stay in the file without
        ' being visible.
        ReportSheet3.Columns(52, 60).Hide()

        ReportSheet3.Cell(1, 1).Value = StringTable.CachedText505()
        ReportSheet3.Cell(1, 2).Value = StringTable.CachedText506()
        ReportSheet3.Cell(1, 3).Value = StringTable.CachedText507()
        ReportSheet3.Cell(1, 4).Value = StringTable.CachedText508()
        ReportSheet3.Cell(1, 5).Value = StringTable.CachedText509()
        ReportSheet3.Cell(1, 6).Value = StringTable.GetText153()
        ReportSheet3.Cell(1, 7).Value = StringTable.CachedText510()
        ReportSheet3.Cell(1, 8).Value = StringTable.CachedText511()
        ReportSheet3.Cell(1, 9).Value = StringTable.CachedText512()
        ReportSheet3.Cell(1, 10).Value = StringTable.CachedText513()


        ReportSheet3.Cell(1, 11).Value = StringTable.CachedText514()
        ReportSheet3.Cell(1, 12).Value = StringTable.CachedText515()

        ReportSheet3.Cell(1, 13).Value = StringTable.CachedText516()
        ReportSheet3.Cell(1, 14).Value = StringTable.CachedText517()

        ' Headers for columns 15 to 18 insert TowerName into format strings, so they change with
        ' the tower.
        ReportSheet3.Cell(1, 15).Value = String.Format(StringTable.CachedText518(), TowerName)
        ReportSheet3.Cell(1, 16).Value = String.Format(StringTable.CachedText519(), TowerName)

        ReportSheet3.Cell(1, 17).Value = String.Format(StringTable.CachedText520(), TowerName)
        ReportSheet3.Cell(1, 18).Value = String.Format(StringTable.CachedText521(), TowerName)


        ReportSheet3.Cell(1, 19).Value = StringTable.CachedText522()
        ReportSheet3.Cell(1, 20).Value = StringTable.CachedText523()

        'Only Needed for OptiTower and OptiGrid
        ReportSheet3.Cell(1, 52).Value = StringTable.CachedText524()
        ReportSheet3.Cell(1, 53).Value = StringTable.CachedText525()
        ReportSheet3.Cell(1, 54).Value = StringTable.CachedText526()
        ReportSheet3.Cell(1, 55).Value = StringTable.CachedText527()
        ReportSheet3.Cell(1, 56).Value = StringTable.CachedText528()
        ReportSheet3.Cell(1, 57).Value = StringTable.CachedText529()
        ReportSheet3.Cell(1, 58).Value = StringTable.CachedText530()
        ReportSheet3.Cell(1, 59).Value = StringTable.CachedText531()
        ReportSheet3.Cell(1, 60).Value = StringTable.CachedText532()

        ' The stopwatch starts after the header is written, so the logged time covers only the
        ' member walk.
        Dim watch As Stopwatch = Stopwatch.StartNew

        ' Both buffers start at row 2, below the header. MainRange is built with column arguments
        ' 1 and 3, and ValueRange with 6 and 14.
        writer.MainRange = New SheetBuffer(ReportSheet3, 2, 1, 3, False)
        writer.ValueRange = New SheetBuffer(ReportSheet3, 2, 6, 14, False)
        writer.ValueList = New List(Of Tuple(Of Integer, String))

        writer.FormulaList = New List(Of Tuple(Of Integer, Integer, String))

        'Skip the head
        writer.RowIndex = 2

        ' The delegate's arguments are the member, the panel ID or name, the pattern, a label text
        ' marking which part the member belongs to, and the slope and panel indexes i and k.
        Dim addGeomData As Action(Of Pat_Member, String, String, String, Integer, Integer) = AddressOf writer.WriteMemberRow

        'Loop Slopes
        For i = 0 To _slopes.Count - 1

            'Loop panels
            For k = 0 To _slopes(i).panels.Count - 1

                Dim l As Panel = _slopes(i).panels(k)

                For m = 0 To l.Members.Count - 1
                    ' Members of the panel itself get the GetText0 label. The sub-panel blocks
                    ' below each pass their own label text.
                    addGeomData(l.Members(m), l.PanelID, DirectCast(l, PanelsInfo).PanelPattern, StringTable.GetText0(), i, k)
                Next

                ''Left Foot Panel if there is any
                If l.LeftIP IsNot Nothing Then
                    For m = 0 To l.LeftIP.Members.Count - 1
                        addGeomData(l.LeftIP.Members(m), l.LeftIP.PanelID, DirectCast(l.LeftIP, PanelsInfo).PanelPattern, StringTable.CachedText533(), i, k)
                    Next
                End If

                ' A right foot panel is skipped when a left one exists and reports SameIP. For
                ' example, if LeftIP is present with SameIP True, no right members are written, so
                ' a matching pair appears once. If LeftIP is Nothing, the right members are always
                ' written.
                If Not l.RightIP Is Nothing Then
                    If l.LeftIP Is Nothing OrElse l.LeftIP.SameIP = False Then
                        For m = 0 To l.RightIP.Members.Count - 1
                            addGeomData(l.RightIP.Members(m), l.RightIP.PanelID, DirectCast(l.RightIP, PanelsInfo).PanelPattern, StringTable.CachedText534(), i, k)
                        Next
                    End If
                End If

                'Add Left CrossArm 
                If l.WithLeftCrossArm Then
                    ' Arm blocks are guarded by the With…CrossArm flags rather than a Nothing
                    ' check. They also pass PanelName instead of PanelID and read PanelPattern
                    ' without the PanelsInfo cast.
                    For m = 0 To l.LeftArm.Members.Count - 1
                        addGeomData(l.LeftArm.Members(m), l.LeftArm.PanelName, l.LeftArm.PanelPattern, StringTable.CachedText535(), i, k)
                    Next
                End If

                'Add Right CrossArm 
                If l.WithRightCrossArm Then
                    ' This follows the same single-copy rule as the foot panels. The right arm is
                    ' written unless the left arm exists and has SameArm True.
                    If Not l.WithLeftCrossArm OrElse l.LeftArm.SameArm = False Then
                        For m = 0 To l.RightArm.Members.Count - 1
                            addGeomData(l.RightArm.Members(m), l.RightArm.PanelName, l.RightArm.PanelPattern, StringTable.CachedText536(), i, k)
                        Next
                    End If
                End If

                'Add Back CrossArm 
                If l.WithBackCrossArm Then
                    For m = 0 To l.BackArm.Members.Count - 1
                        addGeomData(l.BackArm.Members(m), l.BackArm.PanelName, l.BackArm.PanelPattern, StringTable.CachedText537(), i, k)
                    Next
                End If

                'Add Front CrossArm 
                If l.WithFrontCrossArm Then
                    ' The front arm is dropped only when a back arm exists with SameArm True.
                    If Not l.WithBackCrossArm OrElse l.BackArm.SameArm = False Then
                        For m = 0 To l.FrontArm.Members.Count - 1
                            addGeomData(l.FrontArm.Members(m), l.FrontArm.PanelName, l.FrontArm.PanelPattern, StringTable.CachedText538(), i, k)
                        Next
                    End If
                End If

                If l.LeftIP_Arm IsNot Nothing Then
                    For m = 0 To l.LeftIP_Arm.Members.Count - 1
                        addGeomData(l.LeftIP_Arm.Members(m), l.LeftIP_Arm.PanelID, DirectCast(l.LeftIP_Arm, PanelsInfo).PanelPattern, StringTable.CachedText539(), i, k)
                    Next
                End If

                If l.RightIP_Arm IsNot Nothing Then
                    ' The right arm sub-panel is written unless the left one is present and
                    ' reports SameIP_Arm.
                    If l.LeftIP_Arm Is Nothing OrElse Not l.LeftIP_Arm.SameIP_Arm Then
                        For m = 0 To l.RightIP_Arm.Members.Count - 1
                            addGeomData(l.RightIP_Arm.Members(m), l.RightIP_Arm.PanelID, DirectCast(l.RightIP_Arm, PanelsInfo).PanelPattern, StringTable.CachedText540(), i, k)
                        Next
                    End If
                End If

                If l.BackIP_Arm IsNot Nothing Then
                    For m = 0 To l.BackIP_Arm.Members.Count - 1
                        addGeomData(l.BackIP_Arm.Members(m), l.BackIP_Arm.PanelID, DirectCast(l.BackIP_Arm, PanelsInfo).PanelPattern, StringTable.CachedText541(), i, k)
                    Next
                End If

                If l.FrontIP_Arm IsNot Nothing Then
                    ' This expression equals Not (BackIP_Arm exists And SameIP_Arm), which is the
                    ' same rule as the right arm sub-panel above.
                    If (l.BackIP_Arm IsNot Nothing AndAlso l.BackIP_Arm.SameIP_Arm = True) = False Then
                        For m = 0 To l.FrontIP_Arm.Members.Count - 1
                            addGeomData(l.FrontIP_Arm.Members(m), l.FrontIP_Arm.PanelID, DirectCast(l.FrontIP_Arm, PanelsInfo).PanelPattern, StringTable.CachedText542(), i, k)
                        Next
                    End If
                End If

            Next

        Next

        'clear temp cached strings.
        MemberCache2.Clear()

        ' The row count comes from MainRange only. The cell count adds the non-blank cells of both
        ' buffers to the entries in ValueList.
        Dim rowCount As Integer = writer.MainRange.RowCount
        Dim cellCount As Integer = writer.MainRange.NonBlankCellCount + writer.ValueRange.NonBlankCellCount + writer.ValueList.Count

        ' The summary is logged before Flush runs, using the elapsed time of the walk and the
        ' counts computed above.
        LogTimedSummary(ReportSheet3.Name, StringTable.GetText325(), watch, rowCount, 18, cellCount, writer.FormulaList.Count, 2, True)

        ' Flush is passed as a delegate, so RunLoggedStep controls when it runs and logs it with
        ' the same counts.
        RunLoggedStep(ReportSheet3.Name, rowCount, 18, cellCount, writer.FormulaList.Count, 2, AddressOf writer.Flush)


        ' ExportedCount takes the writer's RowIndex after the walk. That index began at 2 to skip
        ' the header.
        ExportedCount = writer.RowIndex

        'Create Connections
        Me.WriteSheetHeaderAndRows(SecondarySheet, StringTable.GetText266())

        'Create NA
        Me.WriteSheetHeaderAndRows(NotesSheet, StringTable.CachedText543())


    End Sub

    ''' <summary>Clear the tower input file and write in new titles</summary>
    ''' <param name="sht">The excel sheet to clear</param>
    ''' <param name="NA">The ListName</param>
    ''' <remarks></remarks>
    Private Sub WriteSheetHeaderAndRows(sht As IXLWorksheet, NA As String)

        ' Both unit symbols follow the current UnitSystem and go into the headers of columns 6 and
        ' 11.
        Dim coord_units_symbol As String = GetUnit(StringTable.CachedText544(), UnitSystem, True)
        Dim c_units_symbol As String = GetUnit(StringTable.CachedText545(), UnitSystem, True)

        ' Only used cells are cleared here, whereas FillReport clears every cell of its sheet.
        sht.CellsUsed.Clear()

        sht.Cell(1, 1).Value = StringTable.CachedText546()
        sht.Cell(1, 2).Value = StringTable.CachedText547()
        sht.Cell(1, 3).Value = StringTable.CachedText548()
        sht.Cell(1, 4).Value = StringTable.CachedText549()
        sht.Cell(1, 5).Value = StringTable.CachedText550()
        sht.Cell(1, 6).Value = String.Format(StringTable.CachedText551(), c_units_symbol)

        sht.Cell(1, 11).Value = String.Format(StringTable.CachedText552(), NA, coord_units_symbol)

        ' Each source row i maps to target row i+1, leaving row 1 for the header. For example,
        ' source row 1 lands on row 2 with 1 in column 1.
        Dim ni As Integer = SourceSheet.LastRowUsed.RowNumber

        For i = 1 To ni


            sht.Cell(i + 1, 1).Value = i
            ' Columns 2 and 3 copy the formula text of source columns 1 and 2 from the same source
            ' row.
            sht.Cell(i + 1, 2).FormulaA1 = SourceSheet.Cell(i, 1).FormulaA1
            sht.Cell(i + 1, 3).FormulaA1 = SourceSheet.Cell(i, 2).FormulaA1

            'Ignore Gusset or plates
            sht.Cell(i + 1, 4).FormulaA1 = StringTable.GetText365() & SourceSheet.Name & StringTable.CachedText553() & i
            ' Columns 4 and 5 build formulas by joining a fixed prefix, the source sheet name,
            ' another fixed text and the row number i.
            sht.Cell(i + 1, 5).FormulaA1 = StringTable.GetText365() & SourceSheet.Name & StringTable.CachedText554() & i

            ' Column 6 gets a formatted formula filled with the source sheet name and row i.
            sht.Cell(i + 1, 6).FormulaA1 = String.Format(StringTable.CachedText555(), SourceSheet.Name, i)

            'This for PLS Conn
            sht.Cell(i + 1, 11).Value = 100

        Next

        'The poit beyond which projected members are hidden
        SecondaryRow = sht.LastRowUsed.RowNumber
        ' By default SecondaryRow is the last used row of this sheet. For OptiTower it is replaced
        ' by the fixed 20000.
        If IsOptiTower Then
            SecondaryRow = 20000
        End If

    End Sub

#End Region

End Class
End Namespace
