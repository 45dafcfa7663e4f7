' Names every angle member of every tower slope panel and writes one row per new group to
' SourceSheet, with an optional appended row in a second tower's sheet. Numbers come from
' DictData, a counter per label read from MainSheet column 8, while per-panel maps give members
' sharing a GroupNum one number and let only the first of them be written. Slopes from index
' SlopeCount on are extensions: they first reuse names from panels stored in ExportOptions by
' earlier slopes or calls, and are stored there when numbered fresh. Counters and four load limits
' are saved back to ExportOptions, then the buffers are flushed, logged and optionally sorted.
Imports AlreTor
Imports ExternalApp
Imports ClosedXML.Excel
Imports DecimalPoints
Imports Resources

Namespace BelneRex_Core
Partial Public Class Tower


    ''' <summary>
    ''' Takes no arguments and returns nothing. All input comes from fields such as _slopes,
    ''' SlopeCount, MainSheet, MaterialSheet, ExportOptions and PLSData, and all output goes into
    ''' the member objects, the worksheets and ExportOptions. Names are rewritten in place on the
    ''' members, so a second call renames everything again: tower slopes restart their numbers at 1
    ''' because DictData is reseeded from MainSheet, while extension slopes resume from the counters
    ''' the previous call saved in ExportOptions.
    ''' </summary>
    Private Sub ExportAngleGroups()

        ' The four loop counters are declared at method scope rather than in their For statements
        ' so that the Catch block can still read them and report at which slope, panel and member
        ' an exception was raised.
        Dim PanelLevelCount As Integer
        Dim PanelPartCount As Integer
        Dim MemberCount As Integer
        ' MemberAdded is reset for every panel and set to 1 once the panel's names were copied
        ' from a stored extension panel; while it stays 0 the panel is numbered fresh. After the
        ' panel loop it holds only the last panel's value, and that value decides whether the
        ' slope is stored in ExtnAnglesData.
        Dim MemberAdded As Integer

        ' Logs the start of the export; the Catch block at the end writes to a logger of the same
        ' category.
        LoggerHelper.CreateLogger(StringTable.GetText51()).Information(StringTable.GetText359())

        ' SourceSheet is rebuilt on every call: XLClearOptions.All removes contents and
        ' formatting, so no row of a previous export survives. Column 14 is hidden because it only
        ' carries the sort key written from CountLabelMatch.
        SourceSheet.Cells().Clear(XLClearOptions.All)
        SourceSheet.Column(14).Hide()
        ' MemberCache is emptied at the start of each export so nothing held from a previous call
        ' is reused during this one.
        MemberCache.Clear()

        ' Times the whole naming pass; the stopwatch is handed to LogTimedSummary once all rows
        ' are written.
        Dim sw As Stopwatch = Stopwatch.StartNew
        ' Every SourceSheet row is set through this buffer with GetCell. The buffer is flushed
        ' only near the end, inside RunLoggedStep, and it also supplies the row, non-blank and
        ' formula counts that are logged.
        Dim AngleInfoFirstSheet As SheetBuffer = New SheetBuffer(SourceSheet, 1, 1, 14, False)
        ' Stays Nothing unless the second-sheet option is on and a second worksheet exists; every
        ' later use either repeats those two conditions or tests for Nothing first.
        Dim AngleInfoSecondSheet As SheetBuffer = Nothing
        Try
            ' par is a method-level index for the sub member lookups: the copy paths set it from
            ' k, the fresh-numbering path uses it as the loop variable itself.
            Dim par As Integer
            Dim NextRowNo As Integer
            Dim RowNoID As Integer
            ' SNo is the next free row in the second sheet. It starts at 1 but is replaced below
            ' by the row after that sheet's last used row, so rows are appended after whatever
            ' earlier exports left there.
            Dim SNo As Integer = 1
            ' DictData maps each label from MainSheet column 8 to the next number to hand out for
            ' it. A number is read, used in the names, then the counter is incremented: for label
            ' L at 4 the next new group becomes L4 and the counter moves to 5. Indexing a label
            ' that was never added throws KeyNotFoundException.
            Dim DictData As New Dictionary(Of String, Integer)
            ' CurrentSlopeAngles accumulates slope name, separator and extension name of every
            ' extension panel handled in this call, concatenated into one string; InStr against it
            ' tells whether a slope and extension pair has already been handled.
            Dim CurrentSlopeAngles As String = StringTable.GetText0()
            Dim Item As String
            Dim GroupNamePrefix As String
            Dim RowIDStr As String
            Dim MemberNamePrefix As String
            Dim GroupNameSuffix As String
            Dim MemberNameSuffix As String
            ' These hold the group formula and plain group name of the first member in the current
            ' panel part whose class is not GetText363. Members of that class are renamed onto
            ' this group when show_ExtensionBased_Ang_Grp_Name is off. Both are reset at each
            ' panel and at the start of each arm or inner-panel block.
            Dim OldGroupNamePrefix As String = StringTable.GetText0()
            Dim OldGroupName As String = StringTable.GetText0()

            ' Unlike SourceSheet, the second sheet is never cleared here; new rows only ever go
            ' below its existing content.
            If ExportOptions.AngleInfoWSSecond IsNot Nothing And ExportOptions.show_Ang_Grp_second_sheet Then

                ' LastRowUsed gives the last row holding content, so for a second sheet filled up
                ' to row 40, SNo becomes 41 and its buffer is created at that row.
                SNo = ExportOptions.AngleInfoWSSecond.LastRowUsed.RowNumber + 1
                AngleInfoSecondSheet = New SheetBuffer(ExportOptions.AngleInfoWSSecond, SNo, 1, 14, False)

            End If

            ' SourceSheet was just cleared, so writing starts at row 1; NextRowNo grows by one for
            ' every row actually written, leaving no gaps.
            NextRowNo = 1

            ' These totals are filled only after all rows are written and serve only the logging
            ' at the end.
            Dim NewRowNo As Integer
            Dim NewNonBlanckCellCnt As Integer
            Dim NewFormulaCellCnt As Integer
            Dim NewInputCellCnt As Integer

            ' Seeds a counter of 1 for every distinct label in column 8 of MainSheet, from
            ' SteelRowOffset down to the last used row, so the first group of each label is
            ' numbered 1. A repeated label keeps its first seed. Any label later read through
            ' GetOrAssignIndex must be among these, or among the saved extension counters, for the
            ' DictData lookups to succeed.
            For i As Integer = SteelRowOffset To MainSheet.LastRowUsed.RowNumber
                If Not DictData.ContainsKey(MainSheet.Cell(i, 8).Value) Then
                    DictData(MainSheet.Cell(i, 8).Value) = 1
                End If
            Next

            ' Slopes are walked in order. Those before index SlopeCount are tower slopes and are
            ' always numbered fresh; from SlopeCount on they are extension slopes that may reuse
            ' stored names. Order matters because DictData, CurrentSlopeAngles and the stored
            ' extension data all carry forward from one slope to the next.
            For PanelLevelCount = 0 To _slopes.Count - 1

                'Add region/extension Dictionary count for Region/Extension details sheet
                If PanelLevelCount = SlopeCount Then
                    ' Runs once, on reaching the first extension slope: counters saved by an
                    ' earlier call in TowerRegionExtnRowNos overwrite or add to the current ones,
                    ' so extension numbering continues where that call stopped instead of
                    ' following on from this call's tower slopes. When nothing was saved, the
                    ' counters simply carry on.
                    For Each Item In ExportOptions.TowerRegionExtnRowNos.Keys
                        ' Keys absent from the saved collection keep the values reached during the
                        ' tower slopes of this call.
                        DictData(Item) = ExportOptions.TowerRegionExtnRowNos(Item)
                    Next

                    ' The four load limits are restored only when ExtnRegnNewIDTypesDict already
                    ' holds keys. The end of this method always writes all four keys together, so
                    ' a non-empty dictionary is expected to hold each of them; a missing one makes
                    ' the indexer throw KeyNotFoundException.
                    If ExportOptions.ExtnRegnNewIDTypesDict.Keys.Any() Then
                        _lowLoadLimit = ExportOptions.ExtnRegnNewIDTypesDict(StringTable.GetText360())
                        _midLoadLimit = ExportOptions.ExtnRegnNewIDTypesDict(StringTable.GetText361())
                        _highLoadLimit = ExportOptions.ExtnRegnNewIDTypesDict(StringTable.GetText362())
                        _maxLoadLimit = ExportOptions.ExtnRegnNewIDTypesDict(StringTable.GetText363())
                    End If
                End If

                ' Each panel part passes through three stages: try to copy names from a stored
                ' extension panel, number the panel fresh when nothing was copied, then record the
                ' extension bookkeeping for later panels and calls.
                For PanelPartCount = 0 To _slopes(PanelLevelCount).panels.Count - 1

                    MemberAdded = 0

                    ' Unless extension-based naming is on, the counter kept under the GetText364
                    ' key restarts at 1 for every panel part and the first-group tracking is
                    ' cleared, so class GetText363 members are only ever renamed onto a group of
                    ' their own panel.
                    If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then

                        DictData.Item(StringTable.GetText364()) = 1
                        OldGroupNamePrefix = StringTable.GetText0()
                        OldGroupName = StringTable.GetText0()

                    End If

                    ' These maps are recreated before each fresh numbering, so GroupNum values
                    ' only link members of the same panel part. pm serves the first member
                    ' direction; the two GrpNum maps and their counters serve the other two
                    ' directions, which share one number per GroupNum.
                    Dim pm As Dictionary(Of Integer, Integer)
                    Dim GrpNumRowNoMapping As Dictionary(Of Integer, Integer)
                    Dim GrpNumMemCounter As Dictionary(Of Integer, Integer)
                    Dim GrpNumSubMemRowNoMapping As Dictionary(Of Integer, Integer)
                    Dim SubGrpNumMemCounter As Dictionary(Of Integer, Integer)

                    ' Extension slopes only. The first search asks SlopesMatch whether any stored
                    ' panel of any stored extension slope matches this one, and stops both loops
                    ' at the first hit.
                    If PanelLevelCount >= SlopeCount Then

                        For i As Integer = 0 To ExportOptions.ExtnAnglesData.Count - 1

                            For j As Integer = 0 To ExportOptions.ExtnAnglesData(i).panels.Count - 1

                                Dim ExtnBasedPanel As Panel = ExportOptions.ExtnAnglesData(i).panels(j)

                                ' SlopesMatch receives the stored slope and panel together with
                                ' the current slope and panel; the first stored panel for which it
                                ' holds is used.
                                If SlopesMatch(ExportOptions.ExtnAnglesData(i), ExtnBasedPanel, _slopes(PanelLevelCount), _slopes(PanelLevelCount).panels(PanelPartCount)) Then

                                    MemberAdded = 1

                                    ' ExportMemberRows is handed the stored panel, the current
                                    ' panel, NextRowNo and the first-sheet buffer; what it copies
                                    ' and writes is decided there.
                                    ExportMemberRows(ExtnBasedPanel, _slopes(PanelLevelCount).panels(PanelPartCount), NextRowNo, AngleInfoFirstSheet)

                                    Exit For

                                End If

                            Next

                            ' MemberAdded is an Integer used directly as a condition, so 1
                            ' converts to True and ends the outer search too.
                            If MemberAdded Then
                                Exit For
                            End If

                        Next

                        ' Fallback when SlopesMatch found nothing. The branch is chosen by the
                        ' type of panel 0, not of the current panel, so every panel of a slope
                        ' takes the same branch: panels of other types are compared by position,
                        ' panels whose first type equals GetText319 by a position-free search.
                        If MemberAdded = 0 Then

                            If CType(_slopes(PanelLevelCount).panels(0), PanelsInfo).PanelType <> StringTable.GetText319() Then

                                For i As Integer = 0 To ExportOptions.ExtnAnglesData.Count - 1

                                    ' All of these must hold for the stored panel at the same
                                    ' index: equal slope name, type and pattern, and base and top
                                    ' widths in X and Y plus both girder widths within 0.00002.
                                    ' Since And binds tighter than Or, a type containing
                                    ' GetText260 passes the last clause through its non-zero InStr
                                    ' alone, while a zero InStr makes Not give -1 and leaves it to
                                    ' both height checks. The index bound comes first, so the
                                    ' lookup stays in range.
                                    If PanelPartCount <= ExportOptions.ExtnAnglesData(i).panels.Count - 1 AndAlso ExportOptions.ExtnAnglesData(i).slopeName = _slopes(PanelLevelCount).slopeName AndAlso
                                        CType(ExportOptions.ExtnAnglesData(i).panels(PanelPartCount), PanelsInfo).PanelType = CType(_slopes(PanelLevelCount).panels(PanelPartCount), PanelsInfo).PanelType AndAlso
                                        CType(ExportOptions.ExtnAnglesData(i).panels(PanelPartCount), PanelsInfo).PanelPattern = CType(_slopes(PanelLevelCount).panels(PanelPartCount), PanelsInfo).PanelPattern AndAlso
                                        Pat_Math.EqualApprox(ExportOptions.ExtnAnglesData(i).panels(PanelPartCount).BaseWidthX, _slopes(PanelLevelCount).panels(PanelPartCount).BaseWidthX, 0.00002D) AndAlso
                                        Pat_Math.EqualApprox(ExportOptions.ExtnAnglesData(i).panels(PanelPartCount).TopWidthX, _slopes(PanelLevelCount).panels(PanelPartCount).TopWidthX, 0.00002D) AndAlso
                                        Pat_Math.EqualApprox(ExportOptions.ExtnAnglesData(i).panels(PanelPartCount).BaseWidthY, _slopes(PanelLevelCount).panels(PanelPartCount).BaseWidthY, 0.00002D) AndAlso
                                        Pat_Math.EqualApprox(ExportOptions.ExtnAnglesData(i).panels(PanelPartCount).TopWidthY, _slopes(PanelLevelCount).panels(PanelPartCount).TopWidthY, 0.00002D) AndAlso
                                        Pat_Math.EqualApprox(ExportOptions.ExtnAnglesData(i).panels(PanelPartCount).WidthOfGirderTran, _slopes(PanelLevelCount).panels(PanelPartCount).WidthOfGirderTran, 0.00002D) AndAlso
                                        Pat_Math.EqualApprox(ExportOptions.ExtnAnglesData(i).panels(PanelPartCount).WidthOfGirderLong, _slopes(PanelLevelCount).panels(PanelPartCount).WidthOfGirderLong, 0.00002D) AndAlso
                                        (InStr(CType(_slopes(PanelLevelCount).panels(PanelPartCount), PanelsInfo).PanelType, StringTable.GetText260()) Or
                                        Not InStr(CType(_slopes(PanelLevelCount).panels(PanelPartCount), PanelsInfo).PanelType, StringTable.GetText260()) And
                                        (Pat_Math.EqualApprox(ExportOptions.ExtnAnglesData(i).panels(PanelPartCount).TopHeightZ, _slopes(PanelLevelCount).panels(PanelPartCount).TopHeightZ, 0.00002D) And
                                        Pat_Math.EqualApprox(ExportOptions.ExtnAnglesData(i).panels(PanelPartCount).BaseHeightZ, _slopes(PanelLevelCount).panels(PanelPartCount).BaseHeightZ, 0.00002D))) Then

                                        ' Names are copied member by member at the same index of
                                        ' the stored panel, so both panels must list their members
                                        ' in the same order; a stored panel with fewer members
                                        ' makes the index lookup fail.
                                        MemberAdded = 1
                                        For MemberCount = 0 To _slopes(PanelLevelCount).panels(PanelPartCount).Members.Count - 1

                                            ' Inside the With block the dot members refer to the
                                            ' current panel's member, while the stored member is
                                            ' reached by its full path at the same index.
                                            With _slopes(PanelLevelCount).panels(PanelPartCount).Members(MemberCount)

                                                ' GetOrAssignIndex yields the MainSheet row for the
                                                ' member's class; that row number is appended to the
                                                ' formulas of columns 5 and 7.
                                                RowNoID = GetOrAssignIndex(.MClass)

                                                ' The stored formulas and names are taken over
                                                ' unchanged, so this panel reuses the numbers handed
                                                ' out when the stored panel was numbered and
                                                ' DictData is not advanced for it.
                                                .MNameFormula = ExportOptions.ExtnAnglesData(i).panels(PanelPartCount).Members(MemberCount).MNameFormula
                                                .Name = ExportOptions.ExtnAnglesData(i).panels(PanelPartCount).Members(MemberCount).Name
                                                ' The IFC member with the same MemberNum gets the
                                                ' copied Name. Here True is passed as the last
                                                ' argument and the result is used without a Nothing
                                                ' check, unlike in the fresh-numbering path.
                                                FindMember(Of Pat_IFC_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).IFC_Members, .MemberNum, True).Name = .Name

                                                ' The description is copied as stored rather than
                                                ' rebuilt from RowNoID as fresh numbering does.
                                                .GroupNameFormula = ExportOptions.ExtnAnglesData(i).panels(PanelPartCount).Members(MemberCount).GroupNameFormula
                                                .GroupName = ExportOptions.ExtnAnglesData(i).panels(PanelPartCount).Members(MemberCount).GroupName
                                                .GroupDesc = ExportOptions.ExtnAnglesData(i).panels(PanelPartCount).Members(MemberCount).GroupDesc

                                                ' The copied GroupName is pushed to the DSymm and
                                                ' Quad lists only when they are non-empty; members
                                                ' are found by MemberNum.
                                                If _slopes(PanelLevelCount).panels(PanelPartCount).DSymmMembers.Count > 0 Then
                                                    FindMember(Of Pat_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).DSymmMembers, .MemberNum, True).GroupName = .GroupName
                                                End If
                                                If _slopes(PanelLevelCount).panels(PanelPartCount).QuadMembers.Count > 0 Then
                                                    FindMember(Of Pat_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).QuadMembers, .MemberNum, True).GroupName = .GroupName
                                                End If

                                                ' Each sub member is looked up in QuadSubMembers by
                                                ' its own MemberNum and receives the parent's
                                                ' GroupName.
                                                If _slopes(PanelLevelCount).panels(PanelPartCount).QuadSubMembers.Any() Then
                                                    For k As Integer = 0 To .SubMembers.Count - 1
                                                        par = k
                                                        FindMember(Of Pat_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).QuadSubMembers, .SubMembers(par).MemberNum, True).GroupName = .GroupName
                                                    Next
                                                End If

                                                'Bug-76636: while creating new angle, add only IsContinuosGroup = False members data to AngleInfo sheet
                                                If Not ExportOptions.ExtnAnglesData(i).panels(PanelPartCount).Members(MemberCount).IsContinuosGroup Then

                                                    ' Members of class GetText363 stay off the sheet
                                                    ' when OptMClassKLR is set. Continue For jumps to
                                                    ' the next member before NextRowNo is incremented,
                                                    ' so no empty row is left behind.
                                                    If ExportOptions.OptMClassKLR And .MClass = StringTable.GetText363() Then
                                                        Continue For
                                                    End If

                                                    ' Row layout shared by every writer in this method:
                                                    ' column 1 the group formula, column 2 the
                                                    ' description formula, column 14 the sort key,
                                                    ' columns 3 and 4 the angle type and size, columns 5
                                                    ' and 7 formulas into MainSheet row RowNoID, column
                                                    ' 6 the design type, column 8 a fixed text and
                                                    ' column 9 the number 100.
                                                    AngleInfoFirstSheet.GetCell(NextRowNo, 1).FormulaA1 = .GroupNameFormula
                                                    AngleInfoFirstSheet.GetCell(NextRowNo, 2).FormulaA1 = .GroupDesc
                                                    ' CountLabelMatch turns the member class into the
                                                    ' value stored in hidden column 14, the key by which
                                                    ' the sheet is reordered at the end.
                                                    AngleInfoFirstSheet.GetCell(NextRowNo, 14).Value = CountLabelMatch(.MClass)
                                                    ' With ShowKL_R the angle type and size are fixed
                                                    ' values taken from the member's KL_R_Profile;
                                                    ' otherwise they are formulas into MaterialSheet
                                                    ' that follow edits to that sheet.
                                                    If ExportOptions.ShowKL_R Then
                                                        AngleInfoFirstSheet.GetCell(NextRowNo, 3).Value = .KL_R_Profile.AngleType
                                                        AngleInfoFirstSheet.GetCell(NextRowNo, 4).Value = .KL_R_Profile.AngleSize
                                                    Else
                                                        AngleInfoFirstSheet.GetCell(NextRowNo, 3).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText366()
                                                        AngleInfoFirstSheet.GetCell(NextRowNo, 4).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText367()
                                                    End If
                                                    ' Columns 5 and 7 end in RowNoID, so a class that
                                                    ' maps to MainSheet row 12 yields formulas ending in
                                                    ' 12.
                                                    AngleInfoFirstSheet.GetCell(NextRowNo, 5).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText368() & RowNoID
                                                    AngleInfoFirstSheet.GetCell(NextRowNo, 6).Value = .DesignType
                                                    AngleInfoFirstSheet.GetCell(NextRowNo, 7).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText369() & RowNoID
                                                    AngleInfoFirstSheet.GetCell(NextRowNo, 8).Value = StringTable.GetText370()
                                                    AngleInfoFirstSheet.GetCell(NextRowNo, 9).Value = 100

                                                    ' Only rows actually written advance NextRowNo.
                                                    NextRowNo += 1

                                                End If

                                            End With
                                        Next
                                        ' Stops at the first matching stored slope; later
                                        ' candidates are not examined.
                                        Exit For
                                    End If

                                Next

                            Else

                                Dim ExtnPanels As List(Of Panel) = Nothing
                                ' Stored panels for the position-free search are grouped by slope
                                ' name in ExtnPanelsBySlope, which is filled after each freshly
                                ' numbered panel. When the slope name has no entry yet,
                                ' TryGetValue returns False and nothing is searched, leaving the
                                ' panel to fresh numbering.
                                If ExportOptions.ExtnPanelsBySlope.TryGetValue(_slopes(PanelLevelCount).slopeName, ExtnPanels) Then

                                    For j As Integer = 0 To ExtnPanels.Count - 1

                                        ' Not bound to the panel index: any stored panel of the
                                        ' slope with the same pattern, extension name, panel
                                        ' height and both girder widths within 0.00002 is
                                        ' accepted, and the first one wins. The plain And
                                        ' evaluates every comparison even after one fails.
                                        If CType(ExtnPanels(j), PanelsInfo).PanelPattern = CType(_slopes(PanelLevelCount).panels(PanelPartCount), PanelsInfo).PanelPattern And
                                            ExtnPanels(j).ExtnName = _slopes(PanelLevelCount).panels(PanelPartCount).ExtnName And
                                            Pat_Math.EqualApprox(ExtnPanels(j).PanelHeight, _slopes(PanelLevelCount).panels(PanelPartCount).PanelHeight, 0.00002D) And
                                            Pat_Math.EqualApprox(ExtnPanels(j).WidthOfGirderTran, _slopes(PanelLevelCount).panels(PanelPartCount).WidthOfGirderTran, 0.00002D) And
                                            Pat_Math.EqualApprox(ExtnPanels(j).WidthOfGirderLong, _slopes(PanelLevelCount).panels(PanelPartCount).WidthOfGirderLong, 0.00002D) Then

                                            MemberAdded = 1
                                            ' As in the positional fallback, names are copied
                                            ' index by index from the matched stored panel, so its
                                            ' member list must be in the same order and at least
                                            ' as long.
                                            For MemberCount = 0 To _slopes(PanelLevelCount).panels(PanelPartCount).Members.Count - 1

                                                With _slopes(PanelLevelCount).panels(PanelPartCount).Members(MemberCount)

                                                    RowNoID = GetOrAssignIndex(.MClass)

                                                    .MNameFormula = ExtnPanels(j).Members(MemberCount).MNameFormula
                                                    .Name = ExtnPanels(j).Members(MemberCount).Name
                                                    FindMember(Of Pat_IFC_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).IFC_Members, .MemberNum, True).Name = .Name

                                                    .GroupNameFormula = ExtnPanels(j).Members(MemberCount).GroupNameFormula
                                                    .GroupName = ExtnPanels(j).Members(MemberCount).GroupName
                                                    .GroupDesc = ExtnPanels(j).Members(MemberCount).GroupDesc

                                                    If _slopes(PanelLevelCount).panels(PanelPartCount).DSymmMembers.Count > 0 Then
                                                        FindMember(Of Pat_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).DSymmMembers, .MemberNum, True).GroupName = .GroupName
                                                    End If
                                                    If _slopes(PanelLevelCount).panels(PanelPartCount).QuadMembers.Count > 0 Then
                                                        FindMember(Of Pat_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).QuadMembers, .MemberNum, True).GroupName = .GroupName
                                                    End If

                                                    If _slopes(PanelLevelCount).panels(PanelPartCount).QuadSubMembers.Any() Then
                                                        For k As Integer = 0 To .SubMembers.Count - 1
                                                            par = k
                                                            FindMember(Of Pat_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).QuadSubMembers, .SubMembers(par).MemberNum, True).GroupName = .GroupName
                                                        Next
                                                    End If

                                                    ' Rows are written only for members that were not
                                                    ' continuation members in the stored panel, and only
                                                    ' while this slope and extension pair is absent from
                                                    ' CurrentSlopeAngles. The pair is recorded after
                                                    ' every panel of such a slope, numbered or copied,
                                                    ' so later panels of the same pair in this call get
                                                    ' names but no duplicate rows.
                                                    If Not ExtnPanels(j).Members(MemberCount).IsContinuosGroup And InStr(CurrentSlopeAngles, _slopes(PanelLevelCount).slopeName + StringTable.GetText1() + _slopes(PanelLevelCount).panels(PanelPartCount).ExtnName) = 0 Then

                                                        If ExportOptions.OptMClassKLR And .MClass = StringTable.GetText363() Then
                                                            Continue For
                                                        End If

                                                        AngleInfoFirstSheet.GetCell(NextRowNo, 1).FormulaA1 = .GroupNameFormula
                                                        AngleInfoFirstSheet.GetCell(NextRowNo, 2).FormulaA1 = .GroupDesc
                                                        AngleInfoFirstSheet.GetCell(NextRowNo, 14).Value = CountLabelMatch(.MClass)
                                                        If ExportOptions.ShowKL_R Then
                                                            AngleInfoFirstSheet.GetCell(NextRowNo, 3).Value = .KL_R_Profile.AngleType
                                                            AngleInfoFirstSheet.GetCell(NextRowNo, 4).Value = .KL_R_Profile.AngleSize
                                                        Else
                                                            AngleInfoFirstSheet.GetCell(NextRowNo, 3).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText366()
                                                            AngleInfoFirstSheet.GetCell(NextRowNo, 4).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText367()
                                                        End If
                                                        AngleInfoFirstSheet.GetCell(NextRowNo, 5).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText368() & RowNoID
                                                        AngleInfoFirstSheet.GetCell(NextRowNo, 6).Value = .DesignType
                                                        AngleInfoFirstSheet.GetCell(NextRowNo, 7).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText369() & RowNoID
                                                        AngleInfoFirstSheet.GetCell(NextRowNo, 8).Value = StringTable.GetText370()
                                                        AngleInfoFirstSheet.GetCell(NextRowNo, 9).Value = 100

                                                        NextRowNo += 1

                                                    End If

                                                End With
                                            Next
                                            Exit For
                                        End If

                                    Next

                                End If

                            End If

                        End If

                    End If

                    ' Fresh numbering, used for every tower slope and for extension panels that
                    ' matched nothing stored. New maps are created here so GroupNum links never
                    ' cross panel parts.
                    If MemberAdded = 0 Then
                        pm = New Dictionary(Of Integer, Integer)
                        GrpNumRowNoMapping = New Dictionary(Of Integer, Integer)
                        GrpNumMemCounter = New Dictionary(Of Integer, Integer)
                        GrpNumSubMemRowNoMapping = New Dictionary(Of Integer, Integer)
                        SubGrpNumMemCounter = New Dictionary(Of Integer, Integer)

                        ' Members are processed in list order, which decides who opens a group:
                        ' the first member with a given GroupNum draws a new number and may write
                        ' the row, later ones reuse the number and become continuation members.
                        For MemberCount = 0 To _slopes(PanelLevelCount).panels(PanelPartCount).Members.Count - 1

                            With _slopes(PanelLevelCount).panels(PanelPartCount).Members(MemberCount)

                                ' RowNoID is the MainSheet row of the member's class; the label in
                                ' column 8 of that row, read into RowIDStr, selects the DictData
                                ' counter that supplies the number.
                                RowNoID = GetOrAssignIndex(.MClass)

                                ' The description is a formula into MainSheet row RowNoID, so it
                                ' tracks edits made to that row.
                                .GroupDesc = StringTable.GetText365() + MainSheet.Name + StringTable.GetText371() & RowNoID

                                ' GroupNamePrefix is the leading part of every formula for this
                                ' member; number and separator CachedText380 are appended below.
                                ' Formula and plain forms of the names are built side by side from
                                ' the same number.
                                GroupNamePrefix = StringTable.GetText365() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()

                                RowIDStr = MainSheet.Cell(RowNoID, 8).Value

                                ' Suffixes are cleared per member and set only for the two
                                ' creation types matched next; any other creation type leaves both
                                ' suffixes empty.
                                GroupNameSuffix = StringTable.GetText0()
                                MemberNameSuffix = StringTable.GetText0()

                                ' GetText374 adds CachedText375 and CachedText376, CachedText377
                                ' adds CachedText378 and CachedText379. The group suffix goes only
                                ' into MNameFormula and the member suffix only into Name, so
                                ' members differing only by creation type still share one group
                                ' name and group formula.
                                Select Case .CreationType

                                    Case StringTable.GetText374()
                                        GroupNameSuffix = StringTable.CachedText375()
                                        MemberNameSuffix = StringTable.CachedText376()

                                    Case StringTable.CachedText377()
                                        GroupNameSuffix = StringTable.CachedText378()
                                        MemberNameSuffix = StringTable.CachedText379()
                                End Select

                                ' The member direction picks one of three numbering schemes. A
                                ' direction matched by no case leaves the member's names as they
                                ' were before this call.
                                Select Case .MemDirection

                                    Case StringTable.GetText37()

                                        ' First member of this GroupNum in the panel: it takes the
                                        ' label's current number, pm remembers that number, and
                                        ' the counter advances. For label L at 3 and GroupNum 7
                                        ' this yields GroupName L3, pm(7) = 3 and counter 4.
                                        If Not pm.ContainsKey(.GroupNum) Then

                                            .MNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380() & GroupNameSuffix
                                            .Name = RowIDStr & DictData(RowIDStr) & MemberNameSuffix

                                            .GroupNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380()
                                            .GroupName = RowIDStr & DictData(RowIDStr)

                                            ' pm keeps the Integer number so repeats rebuild
                                            ' exactly the same formulas and names.
                                            pm(.GroupNum) = DictData(RowIDStr)

                                            ' The counter moves only when a group is opened;
                                            ' repeats never consume a number, so each increment
                                            ' stands for exactly one new group.
                                            DictData(RowIDStr) += 1

                                        Else

                                            ' Repeat of a GroupNum: it gets the group's number and
                                            ' is flagged IsContinuosGroup, so it writes no row and
                                            ' does not push names to the IFC and companion lists.
                                            .MNameFormula = GroupNamePrefix & StringTable.CachedText380() & pm(.GroupNum) & StringTable.CachedText380() & GroupNameSuffix
                                            .Name = RowIDStr & pm(.GroupNum) & MemberNameSuffix

                                            .GroupNameFormula = GroupNamePrefix & StringTable.CachedText380() & pm(.GroupNum) & StringTable.CachedText380()
                                            .GroupName = RowIDStr & pm(.GroupNum)

                                            .IsContinuosGroup = True

                                        End If

                                    ' Second scheme. It shares its number maps with the third
                                    ' scheme: whichever direction meets a GroupNum first sets both
                                    ' GrpNumRowNoMapping and GrpNumSubMemRowNoMapping to the same
                                    ' number and advances the counter once, so both directions of
                                    ' one group carry one number and differ only by suffix,
                                    ' GetText339 here and GetText178 there.
                                    Case StringTable.CachedText381()

                                        ' The test is on GrpNumRowNoMapping, which the third
                                        ' scheme also fills, so a group first opened by that
                                        ' scheme falls into the Else below.
                                        If Not GrpNumRowNoMapping.ContainsKey(.GroupNum) Then
                                            GrpNumMemCounter(.GroupNum) = 0
                                            ' Both counters start at 0 when a group opens, so the
                                            ' first member of each direction can still be told
                                            ' apart later.
                                            SubGrpNumMemCounter(.GroupNum) = 0

                                            .MNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText382() & GroupNameSuffix
                                            ' The member name always carries GetText339 and the
                                            ' formula CachedText382; only the group names depend
                                            ' on column 23.
                                            .Name = RowIDStr & DictData(RowIDStr) & StringTable.GetText339() & MemberNameSuffix

                                            ' Setting both maps to one number is what lets the
                                            ' other direction reuse it without drawing a new
                                            ' number.
                                            GrpNumRowNoMapping(.GroupNum) = DictData(RowIDStr)
                                            GrpNumSubMemRowNoMapping(.GroupNum) = DictData(RowIDStr)

                                            ' Column 23 of the class's MainSheet row decides
                                            ' whether the group name keeps the direction suffix.
                                            ' If it does, GrpNumMemCounter counts members of this
                                            ' direction so only the first one of the group stays
                                            ' non-continuous; if not, the group names of both
                                            ' directions are equal and every later member is
                                            ' continuous.
                                            If MainSheet.Cell(RowNoID, 23).Value = StringTable.GetText164() Then
                                                .GroupNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText382()
                                                .GroupName = RowIDStr & DictData(RowIDStr) & StringTable.GetText339()

                                                GrpNumMemCounter(.GroupNum) += 1
                                            Else
                                                .GroupNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380()
                                                .GroupName = RowIDStr & DictData(RowIDStr)
                                            End If

                                            DictData(RowIDStr) += 1

                                        Else

                                            ' Group already numbered, maybe by the third scheme.
                                            ' Example with column 23 matching: a third-scheme
                                            ' member opened GroupNum 5 with number 2 and set
                                            ' GrpNumMemCounter(5) to 0; the first member here
                                            ' raises it to 1, stays non-continuous and gets its
                                            ' own row as group 2 with the GetText339 suffix, and a
                                            ' second one raises it to 2 and is continuous.
                                            .MNameFormula = GroupNamePrefix & StringTable.CachedText380() & GrpNumRowNoMapping(.GroupNum) & StringTable.CachedText382() & GroupNameSuffix
                                            .Name = RowIDStr & GrpNumRowNoMapping(.GroupNum) & StringTable.GetText339() & MemberNameSuffix

                                            If MainSheet.Cell(RowNoID, 23).Value = StringTable.GetText164() Then
                                                .GroupNameFormula = GroupNamePrefix & StringTable.CachedText380() & GrpNumRowNoMapping(.GroupNum) & StringTable.CachedText382()
                                                .GroupName = RowIDStr & GrpNumRowNoMapping(.GroupNum) & StringTable.GetText339()

                                                GrpNumMemCounter(.GroupNum) += 1

                                                ' More than one member of this direction in the
                                                ' group means this one repeats a group name already
                                                ' written.
                                                If GrpNumMemCounter(.GroupNum) > 1 Then
                                                    .IsContinuosGroup = True
                                                End If
                                            Else
                                                ' Without the column 23 suffix the group name equals
                                                ' the one already given to this GroupNum, so the
                                                ' member is always a continuation member.
                                                .GroupNameFormula = GroupNamePrefix & StringTable.CachedText380() & GrpNumRowNoMapping(.GroupNum) & StringTable.CachedText380()
                                                .GroupName = RowIDStr & GrpNumRowNoMapping(.GroupNum)
                                                .IsContinuosGroup = True
                                            End If

                                        End If

                                    Case StringTable.CachedText383()

                                        ' Third scheme, mirroring the second with GetText178 and
                                        ' CachedText384 as suffixes and SubGrpNumMemCounter as the
                                        ' per-direction counter.
                                        If Not GrpNumSubMemRowNoMapping.ContainsKey(.GroupNum) Then

                                            ' Both counters are zeroed when a group opens here, so
                                            ' the first later member of the second scheme still
                                            ' counts as the first of its direction.
                                            SubGrpNumMemCounter(.GroupNum) = 0
                                            GrpNumMemCounter(.GroupNum) = 0

                                            ' The member name always carries GetText178 and the
                                            ' formula CachedText384, whatever column 23 holds.
                                            .MNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText384() & GroupNameSuffix
                                            .Name = RowIDStr & DictData(RowIDStr) & StringTable.GetText178() & MemberNameSuffix

                                            GrpNumSubMemRowNoMapping(.GroupNum) = DictData(RowIDStr)
                                            GrpNumRowNoMapping(.GroupNum) = DictData(RowIDStr)

                                            ' Same column 23 rule as the second scheme: with the
                                            ' suffix, only the first member of this direction in
                                            ' the group is written; without it, every later member
                                            ' is continuous.
                                            If MainSheet.Cell(RowNoID, 23).Value = StringTable.GetText164() Then
                                                .GroupNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText384()
                                                .GroupName = RowIDStr & DictData(RowIDStr) & StringTable.GetText178()

                                                SubGrpNumMemCounter(.GroupNum) += 1
                                            Else
                                                .GroupNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380()
                                                .GroupName = RowIDStr & DictData(RowIDStr)
                                            End If

                                            DictData(RowIDStr) += 1

                                        Else

                                            .MNameFormula = GroupNamePrefix & StringTable.CachedText380() & GrpNumSubMemRowNoMapping(.GroupNum) & StringTable.CachedText384() & GroupNameSuffix
                                            .Name = RowIDStr & GrpNumSubMemRowNoMapping(.GroupNum) & StringTable.GetText178() & MemberNameSuffix

                                            If MainSheet.Cell(RowNoID, 23).Value = StringTable.GetText164() Then
                                                .GroupNameFormula = GroupNamePrefix & StringTable.CachedText380() & GrpNumSubMemRowNoMapping(.GroupNum) & StringTable.CachedText384()
                                                .GroupName = RowIDStr & GrpNumSubMemRowNoMapping(.GroupNum) & StringTable.GetText178()

                                                SubGrpNumMemCounter(.GroupNum) += 1

                                                ' A second member of this direction in a group whose
                                                ' name keeps the suffix is a repeat; the first one
                                                ' is not, even when the group was opened by the
                                                ' other direction.
                                                If SubGrpNumMemCounter(.GroupNum) > 1 Then
                                                    .IsContinuosGroup = True
                                                End If
                                            Else
                                                .GroupNameFormula = GroupNamePrefix & StringTable.CachedText380() & GrpNumSubMemRowNoMapping(.GroupNum) & StringTable.CachedText380()
                                                .GroupName = RowIDStr & GrpNumSubMemRowNoMapping(.GroupNum)

                                                .IsContinuosGroup = True
                                            End If

                                        End If

                                End Select

                                ' Class renaming, skipped when extension-based naming is on. The
                                ' first member whose class is not GetText363 fixes
                                ' OldGroupNamePrefix and OldGroupName for the panel; each later
                                ' member of class GetText363 has its names rebuilt on top of that
                                ' group. A GetText363 member met before any other keeps the reset
                                ' values as prefix.
                                If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then

                                    If .MClass <> StringTable.GetText363() And OldGroupNamePrefix = StringTable.GetText0() Then

                                        ' For main members the stored formula drops both direction
                                        ' suffixes, GetText339 and GetText178, so renamed members
                                        ' build on the bare group; the arm and inner-panel blocks
                                        ' store names unchanged because they add no such suffix.
                                        OldGroupNamePrefix = .GroupNameFormula.Replace(StringTable.GetText339(), StringTable.GetText0()).Replace(StringTable.GetText178(), StringTable.GetText0())
                                        ' A name ending in GetText339 is cut before the first
                                        ' occurrence of that text, otherwise the same is tried
                                        ' with GetText178, and a name with neither is kept whole;
                                        ' L3 followed by the GetText339 suffix becomes L3.
                                        OldGroupName = If(.GroupName.EndsWith(StringTable.GetText339()), Split(.GroupName, StringTable.GetText339())(0), If(.GroupName.EndsWith(StringTable.GetText178()), Split(.GroupName, StringTable.GetText178())(0), .GroupName))

                                    ' A GetText363 member keeps only the second piece of its
                                    ' formulas split on CachedText385, placed after the stored
                                    ' group formula and GetText373, and its plain names get
                                    ' OldGroupName in front. Each formula must contain that
                                    ' separator, otherwise index 1 of the Split result does not
                                    ' exist and an exception is raised.
                                    ElseIf .MClass = StringTable.GetText363() Then

                                        .MNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.MNameFormula, StringTable.CachedText385())(1)
                                        .Name = OldGroupName + .Name

                                        .GroupNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.GroupNameFormula, StringTable.CachedText385())(1)
                                        .GroupName = OldGroupName + .GroupName

                                    End If

                                End If

                                ' Only the first member of a group names its companions and may
                                ' write a row. Lookups here pass False and check for Nothing, so a
                                ' MemberNum missing from the IFC, DSymm, Quad or sub member lists
                                ' is skipped.
                                If Not .IsContinuosGroup Then

                                    Dim ifcm = FindMember(Of Pat_IFC_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).IFC_Members, .MemberNum, False)
                                    If ifcm IsNot Nothing Then ifcm.Name = .Name

                                    Dim m1 = FindMember(Of Pat_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).DSymmMembers, .MemberNum, False)
                                    If m1 IsNot Nothing Then m1.GroupName = .GroupName
                                    Dim m2 = FindMember(Of Pat_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).QuadMembers, .MemberNum, False)
                                    If m2 IsNot Nothing Then m2.GroupName = .GroupName
                                    If _slopes(PanelLevelCount).panels(PanelPartCount).QuadSubMembers.Any() Then
                                        For par = 0 To .SubMembers.Count - 1
                                            Dim m3 = FindMember(Of Pat_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).QuadSubMembers, .SubMembers(par).MemberNum, False)
                                            If m3 IsNot Nothing Then m3.GroupName = .GroupName
                                        Next
                                    End If

                                    'Bug-76865: while creating new angle, add only IsContinuosGroup = False members data to AngleInfo sheet
                                    If .CreationType = StringTable.CachedText377() Then
                                        ' Members of creation type CachedText377 get no row and
                                        ' are turned into continuation members here, after their
                                        ' companions have been named.
                                        .IsContinuosGroup = True
                                    Else
                                        ' Continue For skips the rest of this member, including
                                        ' the second sheet and the NextRowNo increment.
                                        If ExportOptions.OptMClassKLR And .MClass = StringTable.GetText363() Then
                                            Continue For
                                        End If
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 1).FormulaA1 = .GroupNameFormula
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 2).FormulaA1 = .GroupDesc
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 14).Value = CountLabelMatch(.MClass)
                                        If ExportOptions.ShowKL_R Then
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 3).Value = .KL_R_Profile.AngleType
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 4).Value = .KL_R_Profile.AngleSize
                                        Else
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 3).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText366()
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 4).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText367()
                                        End If
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 5).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText368() & RowNoID
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 6).Value = .DesignType
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 7).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText369() & RowNoID
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 8).Value = StringTable.GetText370()
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 9).Value = 100

                                        ' For tower combinations 0 and 1 every written group
                                        ' formula is added to GlobalProperties.AllAngleGroupNames
                                        ' without a duplicate check. For other combinations, with
                                        ' the second sheet active, a formula not yet in that list
                                        ' is added and also written to the second sheet, so each
                                        ' formula reaches the second sheet once.
                                        If PLSData.TowerCombID = 0 Or PLSData.TowerCombID = 1 Then

                                            GlobalProperties.AllAngleGroupNames.Add(.GroupNameFormula)

                                        ElseIf ExportOptions.show_Ang_Grp_second_sheet AndAlso ExportOptions.AngleInfoWSSecond IsNot Nothing AndAlso Not GlobalProperties.AllAngleGroupNames.Contains(.GroupNameFormula) Then

                                            GlobalProperties.AllAngleGroupNames.Add(.GroupNameFormula)

                                            ' Second-sheet rows follow the first-sheet layout, but
                                            ' columns 3, 4, 5 and 7 use their own formula texts,
                                            ' CachedText386 to CachedText389, and never the KL/R
                                            ' values. SNo advances on its own, independent of
                                            ' NextRowNo.
                                            AngleInfoSecondSheet.GetCell(SNo, 1).FormulaA1 = .GroupNameFormula
                                            AngleInfoSecondSheet.GetCell(SNo, 2).FormulaA1 = .GroupDesc
                                            AngleInfoSecondSheet.GetCell(SNo, 14).Value = CountLabelMatch(.MClass)
                                            AngleInfoSecondSheet.GetCell(SNo, 3).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.CachedText386()
                                            AngleInfoSecondSheet.GetCell(SNo, 4).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.CachedText387()
                                            AngleInfoSecondSheet.GetCell(SNo, 5).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.CachedText388() & RowNoID
                                            AngleInfoSecondSheet.GetCell(SNo, 6).Value = .DesignType
                                            AngleInfoSecondSheet.GetCell(SNo, 7).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.CachedText389() & RowNoID
                                            AngleInfoSecondSheet.GetCell(SNo, 8).Value = StringTable.GetText370()
                                            AngleInfoSecondSheet.GetCell(SNo, 9).Value = 100

                                            SNo += 1

                                        End If
                                        ' NextRowNo advances for every first-sheet row, whether or
                                        ' not the second sheet got one.
                                        NextRowNo += 1
                                    End If
                                End If

                            End With

                        Next

                        'Add LeftIP
                        If _slopes(PanelLevelCount).panels(PanelPartCount).LeftIP IsNot Nothing Then
                            ' Inner panels and arms are numbered after the main members, each
                            ' block with its own GroupNum map but the shared DictData counters, so
                            ' their numbers follow on from the main panel's. Each block restarts
                            ' the GetText364 counter and the class renaming unless extension-based
                            ' naming is on.
                            If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then
                                DictData.Item(StringTable.GetText364()) = 1
                                OldGroupNamePrefix = StringTable.GetText0()
                                OldGroupName = StringTable.GetText0()
                            End If

                            ' Maps GroupNum to the number drawn in this block. Being a Dictionary
                            ' of String values, it holds the counter as text, which is why the
                            ' repeat branch joins it with + as a string.
                            Dim MemberNameMapWithRowIDStr As New Dictionary(Of Integer, String)

                            For MemberCount = 0 To _slopes(PanelLevelCount).panels(PanelPartCount).LeftIP.Members.Count - 1

                                With _slopes(PanelLevelCount).panels(PanelPartCount).LeftIP.Members(MemberCount)

                                    RowNoID = GetOrAssignIndex(.MClass)

                                    .GroupDesc = StringTable.GetText365() + MainSheet.Name + StringTable.GetText371() & RowNoID
                                    RowIDStr = MainSheet.Cell(RowNoID, 8).Value

                                    ' Three naming cases: with LeftIP.SameIP, members not of class
                                    ' GetText363 get the shared prefix CachedText390 and member
                                    ' prefix GetText175 because RightIP takes over these names;
                                    ' class GetText363 gets the plain prefix and no member prefix;
                                    ' otherwise the left-only prefixes CachedText391 and
                                    ' CachedText392 apply.
                                    If _slopes(PanelLevelCount).panels(PanelPartCount).LeftIP.SameIP And .MClass <> StringTable.GetText363() Then
                                        GroupNamePrefix = StringTable.CachedText390() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                        MemberNamePrefix = StringTable.GetText175()

                                    ElseIf .MClass = StringTable.GetText363() Then
                                        GroupNamePrefix = StringTable.GetText365() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                        MemberNamePrefix = StringTable.GetText0()

                                    Else
                                        GroupNamePrefix = StringTable.CachedText391() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                        MemberNamePrefix = StringTable.CachedText392()
                                    End If

                                    GroupNameSuffix = StringTable.GetText0()
                                    MemberNameSuffix = StringTable.GetText0()

                                    Select Case .CreationType

                                        Case StringTable.GetText374()
                                            GroupNameSuffix = StringTable.CachedText375()
                                            MemberNameSuffix = StringTable.CachedText376()

                                        Case StringTable.CachedText377()
                                            GroupNameSuffix = StringTable.CachedText378()
                                            MemberNameSuffix = StringTable.CachedText379()
                                    End Select

                                    ' Works like the first scheme of the main panel, but Name and
                                    ' GroupName start with MemberNamePrefix; prefix P, label L and
                                    ' number 2 give GroupName PL2.
                                    If Not MemberNameMapWithRowIDStr.ContainsKey(.GroupNum) Then

                                        ' MNameFormula carries the creation-type suffix after a
                                        ' second separator, while GroupNameFormula ends at that
                                        ' separator.
                                        .MNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380() & GroupNameSuffix
                                        .Name = MemberNamePrefix & RowIDStr & DictData(RowIDStr) & MemberNameSuffix

                                        .GroupNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380()
                                        .GroupName = MemberNamePrefix & RowIDStr & DictData(RowIDStr)

                                        'Add group name for Front member if LeftIP-RightIP members numbering same
                                        If _slopes(PanelLevelCount).panels(PanelPartCount).LeftIP.SameIP Then
                                            ' RightIP members are paired by index with LeftIP
                                            ' members, so RightIP needs at least as many members;
                                            ' only GroupName is copied, and RightIP is later left
                                            ' out of its own numbering.
                                            _slopes(PanelLevelCount).panels(PanelPartCount).RightIP.Members(MemberCount).GroupName = .GroupName
                                        End If

                                        ' The number is stored before the counter advances, so
                                        ' repeats of this GroupNum reuse it.
                                        MemberNameMapWithRowIDStr(.GroupNum) = DictData(RowIDStr)

                                        DictData(RowIDStr) += 1

                                    Else

                                        .MNameFormula = GroupNamePrefix + StringTable.CachedText380() + MemberNameMapWithRowIDStr(.GroupNum) + StringTable.CachedText380() + GroupNameSuffix
                                        .Name = MemberNamePrefix + RowIDStr + MemberNameMapWithRowIDStr(.GroupNum) + MemberNameSuffix

                                        .GroupNameFormula = GroupNamePrefix + StringTable.CachedText380() + MemberNameMapWithRowIDStr(.GroupNum) + StringTable.CachedText380()
                                        .GroupName = MemberNamePrefix + RowIDStr + MemberNameMapWithRowIDStr(.GroupNum)

                                        'Add group name for Front member if LeftIP-RightIP members numbering same
                                        If _slopes(PanelLevelCount).panels(PanelPartCount).LeftIP.SameIP Then
                                            ' The copy to RightIP also runs for continuation
                                            ' members, so every RightIP member at a paired index
                                            ' receives a group name.
                                            _slopes(PanelLevelCount).panels(PanelPartCount).RightIP.Members(MemberCount).GroupName = .GroupName
                                        End If

                                        .IsContinuosGroup = True

                                    End If

                                    ' Here the first group not of class GetText363 is stored as
                                    ' built, with no suffix stripping.
                                    If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then

                                        If .MClass <> StringTable.GetText363() And OldGroupNamePrefix = StringTable.GetText0() Then

                                            OldGroupNamePrefix = .GroupNameFormula
                                            OldGroupName = .GroupName

                                        ElseIf .MClass = StringTable.GetText363() Then

                                            .MNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.MNameFormula, StringTable.CachedText385())(1)
                                            .Name = OldGroupName + .Name

                                            .GroupNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.GroupNameFormula, StringTable.CachedText385())(1)
                                            .GroupName = OldGroupName + .GroupName

                                        End If

                                    End If

                                    ' IP blocks rename only the IFC member, and only for the first
                                    ' member of a group; no symmetry or Quad lists are touched.
                                    If Not .IsContinuosGroup Then

                                        Dim ifcm = FindMember(Of Pat_IFC_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).LeftIP.IFC_Members, .MemberNum, False)
                                        If ifcm IsNot Nothing Then ifcm.Name = .Name

                                        'Bug-76865: while creating new angle, add only IsContinuosGroup = False members data to AngleInfo sheet
                                        If .CreationType <> StringTable.CachedText377() AndAlso Not (ExportOptions.OptMClassKLR And .MClass = StringTable.GetText363()) Then
                                            ' Unlike the main panel, a CachedText377 member is
                                            ' only kept off the sheet here and its
                                            ' IsContinuosGroup flag is left as it is. No arm or
                                            ' inner-panel block writes to the second sheet.
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 1).FormulaA1 = .GroupNameFormula
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 2).FormulaA1 = .GroupDesc
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 14).Value = CountLabelMatch(.MClass)
                                            If ExportOptions.ShowKL_R Then
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 3).Value = .KL_R_Profile.AngleType
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 4).Value = .KL_R_Profile.AngleSize
                                            Else
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 3).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText366()
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 4).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText367()
                                            End If
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 5).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText368() & RowNoID
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 6).Value = .DesignType
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 7).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText369() & RowNoID
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 8).Value = StringTable.GetText370()
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 9).Value = 100
                                            NextRowNo += 1
                                        End If
                                    End If

                                End With
                            Next

                        End If

                        'Add RightIP
                        If _slopes(PanelLevelCount).panels(PanelPartCount).RightIP IsNot Nothing Then
                            ' This reset runs even when RightIP ends up not numbered on its own.
                            If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then
                                DictData.Item(StringTable.GetText364()) = 1
                                OldGroupNamePrefix = StringTable.GetText0()
                                OldGroupName = StringTable.GetText0()
                            End If

                            ' RightIP gets its own numbers only without a LeftIP or when LeftIP is
                            ' not SameIP. Otherwise it keeps the group names copied from LeftIP by
                            ' index; its Name and formulas are not set here and it writes no rows.
                            If _slopes(PanelLevelCount).panels(PanelPartCount).LeftIP Is Nothing OrElse Not _slopes(PanelLevelCount).panels(PanelPartCount).LeftIP.SameIP Then

                                ' A fresh map: numbers are not shared with LeftIP even when both
                                ' use the same GroupNum values.
                                Dim MemberNameMapWithRowIDStr As New Dictionary(Of Integer, String)

                                For MemberCount = 0 To _slopes(PanelLevelCount).panels(PanelPartCount).RightIP.Members.Count - 1

                                    With _slopes(PanelLevelCount).panels(PanelPartCount).RightIP.Members(MemberCount)

                                        RowNoID = GetOrAssignIndex(.MClass)

                                        .GroupDesc = StringTable.GetText365() + MainSheet.Name + StringTable.GetText371() & RowNoID
                                        RowIDStr = MainSheet.Cell(RowNoID, 8).Value

                                        ' RightIP has no shared case: members not of class
                                        ' GetText363 always get CachedText393 and CachedText394.
                                        If .MClass = StringTable.GetText363() Then
                                            GroupNamePrefix = StringTable.GetText365() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                            MemberNamePrefix = StringTable.GetText0()

                                        Else
                                            GroupNamePrefix = StringTable.CachedText393() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                            MemberNamePrefix = StringTable.CachedText394()
                                        End If

                                        GroupNameSuffix = StringTable.GetText0()
                                        MemberNameSuffix = StringTable.GetText0()

                                        Select Case .CreationType

                                            Case StringTable.GetText374()
                                                GroupNameSuffix = StringTable.CachedText375()
                                                MemberNameSuffix = StringTable.CachedText376()

                                            Case StringTable.CachedText377()
                                                GroupNameSuffix = StringTable.CachedText378()
                                                MemberNameSuffix = StringTable.CachedText379()

                                        End Select

                                        If Not MemberNameMapWithRowIDStr.ContainsKey(.GroupNum) Then

                                            .MNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380() & GroupNameSuffix
                                            .Name = MemberNamePrefix & RowIDStr & DictData(RowIDStr) & MemberNameSuffix

                                            .GroupNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380()
                                            .GroupName = MemberNamePrefix & RowIDStr & DictData(RowIDStr)
                                            MemberNameMapWithRowIDStr(.GroupNum) = DictData(RowIDStr)

                                            DictData(RowIDStr) += 1

                                        Else

                                            .MNameFormula = GroupNamePrefix + StringTable.CachedText380() + MemberNameMapWithRowIDStr(.GroupNum) + StringTable.CachedText380() + GroupNameSuffix
                                            .Name = MemberNamePrefix + RowIDStr + MemberNameMapWithRowIDStr(.GroupNum) + MemberNameSuffix

                                            .GroupNameFormula = GroupNamePrefix + StringTable.CachedText380() + MemberNameMapWithRowIDStr(.GroupNum) + StringTable.CachedText380()
                                            .GroupName = MemberNamePrefix + RowIDStr + MemberNameMapWithRowIDStr(.GroupNum)
                                            .IsContinuosGroup = True

                                        End If

                                        If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then

                                            If .MClass <> StringTable.GetText363() And OldGroupNamePrefix = StringTable.GetText0() Then

                                                OldGroupNamePrefix = .GroupNameFormula
                                                OldGroupName = .GroupName

                                            ElseIf .MClass = StringTable.GetText363() Then

                                                .MNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.MNameFormula, StringTable.CachedText385())(1)
                                                .Name = OldGroupName + .Name

                                                .GroupNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.GroupNameFormula, StringTable.CachedText385())(1)
                                                .GroupName = OldGroupName + .GroupName

                                            End If

                                        End If

                                        If Not .IsContinuosGroup Then

                                            ' Only the first member of each group names its IFC
                                            ' counterpart.
                                            Dim ifcm = FindMember(Of Pat_IFC_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).RightIP.IFC_Members, .MemberNum, False)
                                            If ifcm IsNot Nothing Then ifcm.Name = .Name

                                            'Bug-76865: while creating new angle, add only IsContinuosGroup = False members data to AngleInfo sheet
                                            If .CreationType <> StringTable.CachedText377() AndAlso Not (ExportOptions.OptMClassKLR And .MClass = StringTable.GetText363()) Then
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 1).FormulaA1 = .GroupNameFormula
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 2).FormulaA1 = .GroupDesc
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 14).Value = CountLabelMatch(.MClass)
                                                If ExportOptions.ShowKL_R Then
                                                    AngleInfoFirstSheet.GetCell(NextRowNo, 3).Value = .KL_R_Profile.AngleType
                                                    AngleInfoFirstSheet.GetCell(NextRowNo, 4).Value = .KL_R_Profile.AngleSize
                                                Else
                                                    AngleInfoFirstSheet.GetCell(NextRowNo, 3).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText366()
                                                    AngleInfoFirstSheet.GetCell(NextRowNo, 4).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText367()
                                                End If
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 5).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText368() & RowNoID
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 6).Value = .DesignType
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 7).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText369() & RowNoID
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 8).Value = StringTable.GetText370()
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 9).Value = 100
                                                NextRowNo += 1
                                            End If
                                        End If

                                    End With
                                Next

                            End If
                        End If

                        'Add LeftArm
                        If _slopes(PanelLevelCount).panels(PanelPartCount).WithLeftCrossArm Then
                            ' Cross arms are gated by the WithLeftCrossArm flag rather than a
                            ' Nothing test, so LeftArm must exist whenever the flag is set.
                            If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then
                                DictData.Item(StringTable.GetText364()) = 1
                                OldGroupNamePrefix = StringTable.GetText0()
                                OldGroupName = StringTable.GetText0()
                            End If

                            ' Each arm block has its own GroupNum map but draws from the shared
                            ' DictData counters, so a label's numbers keep rising from block to
                            ' block within a panel and across panels.
                            Dim MemberNameMapWithRowIDStr As New Dictionary(Of Integer, String)

                            For MemberCount = 0 To _slopes(PanelLevelCount).panels(PanelPartCount).LeftArm.Members.Count - 1

                                With _slopes(PanelLevelCount).panels(PanelPartCount).LeftArm.Members(MemberCount)

                                    RowNoID = GetOrAssignIndex(.MClass)

                                    .GroupDesc = StringTable.GetText365() + MainSheet.Name + StringTable.GetText371() & RowNoID
                                    RowIDStr = MainSheet.Cell(RowNoID, 8).Value

                                    ' With SameArm the left arm uses the plain prefix and no
                                    ' member prefix, like class GetText363, so its names carry no
                                    ' side marker and can be shared with the right arm; otherwise
                                    ' CachedText395 and GetText178 mark left arm names.
                                    If .MClass = StringTable.GetText363() OrElse _slopes(PanelLevelCount).panels(PanelPartCount).LeftArm.SameArm Then

                                        GroupNamePrefix = StringTable.GetText365() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                        MemberNamePrefix = StringTable.GetText0()

                                    Else

                                        GroupNamePrefix = StringTable.CachedText395() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                        MemberNamePrefix = StringTable.GetText178()
                                    End If


                                    GroupNameSuffix = StringTable.GetText0()
                                    MemberNameSuffix = StringTable.GetText0()

                                    Select Case .CreationType

                                        Case StringTable.GetText374()
                                            GroupNameSuffix = StringTable.CachedText375()
                                            MemberNameSuffix = StringTable.CachedText376()

                                        Case StringTable.CachedText377()
                                            GroupNameSuffix = StringTable.CachedText378()
                                            MemberNameSuffix = StringTable.CachedText379()

                                    End Select

                                    If Not MemberNameMapWithRowIDStr.ContainsKey(.GroupNum) Then

                                        .MNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380() & GroupNameSuffix
                                        .Name = MemberNamePrefix & RowIDStr & DictData(RowIDStr) & MemberNameSuffix

                                        .GroupNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380()
                                        .GroupName = MemberNamePrefix & RowIDStr & DictData(RowIDStr)
                                        MemberNameMapWithRowIDStr(.GroupNum) = DictData(RowIDStr)

                                        DictData(RowIDStr) += 1

                                    Else

                                        .MNameFormula = GroupNamePrefix + StringTable.CachedText380() + MemberNameMapWithRowIDStr(.GroupNum) + StringTable.CachedText380() + GroupNameSuffix
                                        .Name = MemberNamePrefix + RowIDStr + MemberNameMapWithRowIDStr(.GroupNum) + MemberNameSuffix

                                        .GroupNameFormula = GroupNamePrefix + StringTable.CachedText380() + MemberNameMapWithRowIDStr(.GroupNum) + StringTable.CachedText380()
                                        .GroupName = MemberNamePrefix + RowIDStr + MemberNameMapWithRowIDStr(.GroupNum)
                                        .IsContinuosGroup = True

                                    End If

                                    If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then

                                        If .MClass <> StringTable.GetText363() And OldGroupNamePrefix = StringTable.GetText0() Then

                                            OldGroupNamePrefix = .GroupNameFormula
                                            OldGroupName = .GroupName

                                        ElseIf .MClass = StringTable.GetText363() Then

                                            .MNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.MNameFormula, StringTable.CachedText385())(1)
                                            .Name = OldGroupName + .Name

                                            .GroupNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.GroupNameFormula, StringTable.CachedText385())(1)
                                            .GroupName = OldGroupName + .GroupName

                                        End If


                                    End If

                                    ' Arm blocks rename the IFC member for every member,
                                    ' continuous or not, unlike the IP blocks which do it only for
                                    ' the first member of a group.
                                    Dim ifcm = FindMember(Of Pat_IFC_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).LeftArm.IFC_Members, .MemberNum, False)
                                    If ifcm IsNot Nothing Then ifcm.Name = .Name

                                    'Add group name for right arm member if left and right arms are the same
                                    If _slopes(PanelLevelCount).panels(PanelPartCount).LeftArm.SameArm Then
                                        ' Copies the group name to the right arm member at the
                                        ' same index for every member, before the row check;
                                        ' RightArm needs at least as many members as LeftArm.
                                        _slopes(PanelLevelCount).panels(PanelPartCount).RightArm.Members(MemberCount).GroupName = .GroupName
                                    End If

                                    'Bug-76865: while creating new angle, add only IsContinuosGroup = False members data to AngleInfo sheet
                                    If Not .IsContinuosGroup AndAlso Not (.CreationType = StringTable.CachedText377() Or ExportOptions.OptMClassKLR And .MClass = StringTable.GetText363()) Then
                                        ' The exclusion groups as creation type CachedText377, or
                                        ' OptMClassKLR together with class GetText363, because And
                                        ' binds tighter than Or; either keeps the member off the
                                        ' sheet.
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 1).FormulaA1 = .GroupNameFormula
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 2).FormulaA1 = .GroupDesc
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 14).Value = CountLabelMatch(.MClass)
                                        If ExportOptions.ShowKL_R Then
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 3).Value = .KL_R_Profile.AngleType
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 4).Value = .KL_R_Profile.AngleSize
                                        Else
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 3).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText366()
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 4).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText367()
                                        End If
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 5).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText368() & RowNoID
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 6).Value = .DesignType
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 7).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText369() & RowNoID
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 8).Value = StringTable.GetText370()
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 9).Value = 100
                                        NextRowNo += 1
                                    End If

                                End With
                            Next
                        End If
                        'Add RightArm
                        If _slopes(PanelLevelCount).panels(PanelPartCount).WithRightCrossArm Then
                            If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then
                                DictData.Item(StringTable.GetText364()) = 1
                                OldGroupNamePrefix = StringTable.GetText0()
                                OldGroupName = StringTable.GetText0()
                            End If

                            ' Numbered only without a left arm or when the left arm is not
                            ' SameArm; OrElse keeps LeftArm from being read when WithLeftCrossArm
                            ' is off. In the shared case the right arm keeps the group names
                            ' copied from the left arm.
                            If Not _slopes(PanelLevelCount).panels(PanelPartCount).WithLeftCrossArm OrElse Not _slopes(PanelLevelCount).panels(PanelPartCount).LeftArm.SameArm Then

                                Dim MemberNameMapWithRowIDStr As New Dictionary(Of Integer, String)

                                For MemberCount = 0 To _slopes(PanelLevelCount).panels(PanelPartCount).RightArm.Members.Count - 1

                                    With _slopes(PanelLevelCount).panels(PanelPartCount).RightArm.Members(MemberCount)

                                        RowNoID = GetOrAssignIndex(.MClass)

                                        .GroupDesc = StringTable.GetText365() + MainSheet.Name + StringTable.GetText371() & RowNoID
                                        RowIDStr = MainSheet.Cell(RowNoID, 8).Value

                                        ' The right arm has no shared case; outside class
                                        ' GetText363 its member prefix is GetText364, the same
                                        ' text that keys the counter reset at each block start.
                                        If .MClass = StringTable.GetText363() Then
                                            GroupNamePrefix = StringTable.GetText365() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                            MemberNamePrefix = StringTable.GetText0()
                                        Else
                                            GroupNamePrefix = StringTable.CachedText396() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                            MemberNamePrefix = StringTable.GetText364()
                                        End If

                                        GroupNameSuffix = StringTable.GetText0()
                                        MemberNameSuffix = StringTable.GetText0()

                                        Select Case .CreationType

                                            Case StringTable.GetText374()
                                                GroupNameSuffix = StringTable.CachedText375()
                                                MemberNameSuffix = StringTable.CachedText376()

                                            Case StringTable.CachedText377()
                                                GroupNameSuffix = StringTable.CachedText378()
                                                MemberNameSuffix = StringTable.CachedText379()

                                        End Select

                                        If Not MemberNameMapWithRowIDStr.ContainsKey(.GroupNum) Then

                                            .MNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380() & GroupNameSuffix
                                            .Name = MemberNamePrefix & RowIDStr & DictData(RowIDStr) & MemberNameSuffix

                                            .GroupNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380()
                                            .GroupName = MemberNamePrefix & RowIDStr & DictData(RowIDStr)
                                            MemberNameMapWithRowIDStr(.GroupNum) = DictData(RowIDStr)

                                            DictData(RowIDStr) += 1

                                        Else

                                            .MNameFormula = GroupNamePrefix + StringTable.CachedText380() + MemberNameMapWithRowIDStr(.GroupNum) + StringTable.CachedText380() + GroupNameSuffix
                                            .Name = MemberNamePrefix + RowIDStr + MemberNameMapWithRowIDStr(.GroupNum) + MemberNameSuffix

                                            .GroupNameFormula = GroupNamePrefix + StringTable.CachedText380() + MemberNameMapWithRowIDStr(.GroupNum) + StringTable.CachedText380()
                                            .GroupName = MemberNamePrefix + RowIDStr + MemberNameMapWithRowIDStr(.GroupNum)
                                            .IsContinuosGroup = True

                                        End If

                                        If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then

                                            If .MClass <> StringTable.GetText363() And OldGroupNamePrefix = StringTable.GetText0() Then

                                                OldGroupNamePrefix = .GroupNameFormula
                                                OldGroupName = .GroupName

                                            ElseIf .MClass = StringTable.GetText363() Then

                                                .MNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.MNameFormula, StringTable.CachedText385())(1)
                                                .Name = OldGroupName + .Name

                                                .GroupNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.GroupNameFormula, StringTable.CachedText385())(1)
                                                .GroupName = OldGroupName + .GroupName

                                            End If


                                        End If

                                        Dim ifcm = FindMember(Of Pat_IFC_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).RightArm.IFC_Members, .MemberNum, False)
                                        If ifcm IsNot Nothing Then ifcm.Name = .Name

                                        'Bug-76865: while creating new angle, add only IsContinuosGroup = False members data to AngleInfo sheet
                                        If Not .IsContinuosGroup AndAlso Not (.CreationType = StringTable.CachedText377() Or ExportOptions.OptMClassKLR And .MClass = StringTable.GetText363()) Then
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 1).FormulaA1 = .GroupNameFormula
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 2).FormulaA1 = .GroupDesc
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 14).Value = CountLabelMatch(.MClass)
                                            If ExportOptions.ShowKL_R Then
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 3).Value = .KL_R_Profile.AngleType
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 4).Value = .KL_R_Profile.AngleSize
                                            Else
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 3).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText366()
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 4).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText367()
                                            End If
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 5).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText368() & RowNoID
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 6).Value = .DesignType
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 7).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText369() & RowNoID
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 8).Value = StringTable.GetText370()
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 9).Value = 100
                                            NextRowNo += 1
                                        End If

                                    End With

                                Next
                            End If
                        End If


                        'Add BackArm
                        If _slopes(PanelLevelCount).panels(PanelPartCount).WithBackCrossArm Then
                            ' Back and front arms follow the left and right arm pattern, with
                            ' BackArm.SameArm letting the front arm take over the back arm's group
                            ' names by index.
                            If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then
                                DictData.Item(StringTable.GetText364()) = 1
                                OldGroupNamePrefix = StringTable.GetText0()
                                OldGroupName = StringTable.GetText0()
                            End If

                            Dim MemberNameMapWithRowIDStr As New Dictionary(Of Integer, String)

                            For MemberCount = 0 To _slopes(PanelLevelCount).panels(PanelPartCount).BackArm.Members.Count - 1

                                With _slopes(PanelLevelCount).panels(PanelPartCount).BackArm.Members(MemberCount)

                                    RowNoID = GetOrAssignIndex(.MClass)

                                    .GroupDesc = StringTable.GetText365() + MainSheet.Name + StringTable.GetText371() & RowNoID
                                    RowIDStr = MainSheet.Cell(RowNoID, 8).Value

                                    ' Same rule as the left arm: a shared back arm or a GetText363
                                    ' member gets the plain prefix; otherwise CachedText397 and
                                    ' GetText169 mark back arm names.
                                    If .MClass = StringTable.GetText363() OrElse _slopes(PanelLevelCount).panels(PanelPartCount).BackArm.SameArm Then

                                        GroupNamePrefix = StringTable.GetText365() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                        MemberNamePrefix = StringTable.GetText0()

                                    Else

                                        GroupNamePrefix = StringTable.CachedText397() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                        MemberNamePrefix = StringTable.GetText169()
                                    End If


                                    GroupNameSuffix = StringTable.GetText0()
                                    MemberNameSuffix = StringTable.GetText0()

                                    Select Case .CreationType

                                        Case StringTable.GetText374()
                                            GroupNameSuffix = StringTable.CachedText375()
                                            MemberNameSuffix = StringTable.CachedText376()

                                        Case StringTable.CachedText377()
                                            GroupNameSuffix = StringTable.CachedText378()
                                            MemberNameSuffix = StringTable.CachedText379()

                                    End Select

                                    If Not MemberNameMapWithRowIDStr.ContainsKey(.GroupNum) Then

                                        .MNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380() & GroupNameSuffix
                                        .Name = MemberNamePrefix & RowIDStr & DictData(RowIDStr) & MemberNameSuffix

                                        .GroupNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380()
                                        .GroupName = MemberNamePrefix & RowIDStr & DictData(RowIDStr)
                                        MemberNameMapWithRowIDStr(.GroupNum) = DictData(RowIDStr)

                                        DictData(RowIDStr) += 1

                                    Else

                                        .MNameFormula = GroupNamePrefix + StringTable.CachedText380() + MemberNameMapWithRowIDStr(.GroupNum) + StringTable.CachedText380() + GroupNameSuffix
                                        .Name = MemberNamePrefix + RowIDStr + MemberNameMapWithRowIDStr(.GroupNum) + MemberNameSuffix

                                        .GroupNameFormula = GroupNamePrefix + StringTable.CachedText380() + MemberNameMapWithRowIDStr(.GroupNum) + StringTable.CachedText380()
                                        .GroupName = MemberNamePrefix + RowIDStr + MemberNameMapWithRowIDStr(.GroupNum)
                                        .IsContinuosGroup = True

                                    End If

                                    If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then

                                        If .MClass <> StringTable.GetText363() And OldGroupNamePrefix = StringTable.GetText0() Then

                                            OldGroupNamePrefix = .GroupNameFormula
                                            OldGroupName = .GroupName

                                        ElseIf .MClass = StringTable.GetText363() Then

                                            .MNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.MNameFormula, StringTable.CachedText385())(1)
                                            .Name = OldGroupName + .Name

                                            .GroupNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.GroupNameFormula, StringTable.CachedText385())(1)
                                            .GroupName = OldGroupName + .GroupName

                                        End If


                                    End If

                                    ' As for the left and right arms, the IFC name is set for
                                    ' every member, before the shared-arm copy and the row check.
                                    Dim ifcm = FindMember(Of Pat_IFC_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).BackArm.IFC_Members, .MemberNum, False)
                                    If ifcm IsNot Nothing Then ifcm.Name = .Name

                                    'Add group name for front arm member if back and front arms are the same
                                    If _slopes(PanelLevelCount).panels(PanelPartCount).BackArm.SameArm Then
                                        ' FrontArm needs a member at every index of BackArm; only
                                        ' GroupName is copied, and FrontArm's Name and formulas
                                        ' stay untouched because its own block is skipped.
                                        _slopes(PanelLevelCount).panels(PanelPartCount).FrontArm.Members(MemberCount).GroupName = .GroupName
                                    End If

                                    'Bug-76865: while creating new angle, add only IsContinuosGroup = False members data to AngleInfo sheet
                                    If Not .IsContinuosGroup AndAlso Not (.CreationType = StringTable.CachedText377() Or ExportOptions.OptMClassKLR And .MClass = StringTable.GetText363()) Then
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 1).FormulaA1 = .GroupNameFormula
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 2).FormulaA1 = .GroupDesc
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 14).Value = CountLabelMatch(.MClass)
                                        If ExportOptions.ShowKL_R Then
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 3).Value = .KL_R_Profile.AngleType
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 4).Value = .KL_R_Profile.AngleSize
                                        Else
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 3).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText366()
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 4).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText367()
                                        End If
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 5).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText368() & RowNoID
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 6).Value = .DesignType
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 7).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText369() & RowNoID
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 8).Value = StringTable.GetText370()
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 9).Value = 100
                                        NextRowNo += 1
                                    End If

                                End With
                            Next
                        End If
                        'Add FrontArm
                        If _slopes(PanelLevelCount).panels(PanelPartCount).WithFrontCrossArm Then
                            If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then
                                DictData.Item(StringTable.GetText364()) = 1
                                OldGroupNamePrefix = StringTable.GetText0()
                                OldGroupName = StringTable.GetText0()
                            End If

                            ' Skipped when a back arm exists and is SameArm; OrElse avoids reading
                            ' BackArm when WithBackCrossArm is off.
                            If Not _slopes(PanelLevelCount).panels(PanelPartCount).WithBackCrossArm OrElse Not _slopes(PanelLevelCount).panels(PanelPartCount).BackArm.SameArm Then

                                Dim MemberNameMapWithRowIDStr As New Dictionary(Of Integer, String)

                                For MemberCount = 0 To _slopes(PanelLevelCount).panels(PanelPartCount).FrontArm.Members.Count - 1

                                    With _slopes(PanelLevelCount).panels(PanelPartCount).FrontArm.Members(MemberCount)

                                        RowNoID = GetOrAssignIndex(.MClass)

                                        .GroupDesc = StringTable.GetText365() + MainSheet.Name + StringTable.GetText371() & RowNoID
                                        RowIDStr = MainSheet.Cell(RowNoID, 8).Value

                                        If .MClass = StringTable.GetText363() Then
                                            GroupNamePrefix = StringTable.GetText365() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                            MemberNamePrefix = StringTable.GetText0()
                                        Else
                                            ' When numbered on its own, the front arm marks names
                                            ' with CachedText398 and GetText172.
                                            GroupNamePrefix = StringTable.CachedText398() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                            MemberNamePrefix = StringTable.GetText172()
                                        End If


                                        GroupNameSuffix = StringTable.GetText0()
                                        MemberNameSuffix = StringTable.GetText0()

                                        Select Case .CreationType

                                            Case StringTable.GetText374()
                                                GroupNameSuffix = StringTable.CachedText375()
                                                MemberNameSuffix = StringTable.CachedText376()

                                            Case StringTable.CachedText377()
                                                GroupNameSuffix = StringTable.CachedText378()
                                                MemberNameSuffix = StringTable.CachedText379()

                                        End Select

                                        If Not MemberNameMapWithRowIDStr.ContainsKey(.GroupNum) Then

                                            .MNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380() & GroupNameSuffix
                                            .Name = MemberNamePrefix & RowIDStr & DictData(RowIDStr) & MemberNameSuffix
                                            .GroupNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380()
                                            .GroupName = MemberNamePrefix & RowIDStr & DictData(RowIDStr)
                                            MemberNameMapWithRowIDStr(.GroupNum) = DictData(RowIDStr)

                                            DictData(RowIDStr) += 1

                                        Else

                                            .MNameFormula = GroupNamePrefix + StringTable.CachedText380() + MemberNameMapWithRowIDStr(.GroupNum) + StringTable.CachedText380() + GroupNameSuffix
                                            .Name = MemberNamePrefix + RowIDStr + MemberNameMapWithRowIDStr(.GroupNum) + MemberNameSuffix

                                            .GroupNameFormula = GroupNamePrefix + StringTable.CachedText380() + MemberNameMapWithRowIDStr(.GroupNum) + StringTable.CachedText380()
                                            .GroupName = MemberNamePrefix + RowIDStr + MemberNameMapWithRowIDStr(.GroupNum)
                                            .IsContinuosGroup = True

                                        End If

                                        If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then

                                            If .MClass <> StringTable.GetText363() And OldGroupNamePrefix = StringTable.GetText0() Then

                                                OldGroupNamePrefix = .GroupNameFormula
                                                OldGroupName = .GroupName

                                            ElseIf .MClass = StringTable.GetText363() Then

                                                .MNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.MNameFormula, StringTable.CachedText385())(1)
                                                .Name = OldGroupName + .Name

                                                .GroupNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.GroupNameFormula, StringTable.CachedText385())(1)
                                                .GroupName = OldGroupName + .GroupName

                                            End If


                                        End If

                                        Dim ifcm = FindMember(Of Pat_IFC_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).FrontArm.IFC_Members, .MemberNum, False)
                                        If ifcm IsNot Nothing Then ifcm.Name = .Name

                                        'Bug-76865: while creating new angle, add only IsContinuosGroup = False members data to AngleInfo sheet
                                        If Not .IsContinuosGroup AndAlso Not (.CreationType = StringTable.CachedText377() Or ExportOptions.OptMClassKLR And .MClass = StringTable.GetText363()) Then
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 1).FormulaA1 = .GroupNameFormula
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 2).FormulaA1 = .GroupDesc
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 14).Value = CountLabelMatch(.MClass)
                                            If ExportOptions.ShowKL_R Then
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 3).Value = .KL_R_Profile.AngleType
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 4).Value = .KL_R_Profile.AngleSize
                                            Else
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 3).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText366()
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 4).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText367()
                                            End If
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 5).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText368() & RowNoID
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 6).Value = .DesignType
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 7).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText369() & RowNoID
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 8).Value = StringTable.GetText370()
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 9).Value = 100
                                            NextRowNo += 1
                                        End If

                                    End With

                                Next

                            End If
                        End If


                        'Add LeftIP_Arm
                        If _slopes(PanelLevelCount).panels(PanelPartCount).LeftIP_Arm IsNot Nothing Then
                            ' The inner-panel arms form two pairs, left with right and back with
                            ' front, each gated by a Nothing test and linked by SameIP_Arm.
                            If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then
                                DictData.Item(StringTable.GetText364()) = 1
                                OldGroupNamePrefix = StringTable.GetText0()
                                OldGroupName = StringTable.GetText0()
                            End If

                            Dim MemberNameMapWithRowIDStr As New Dictionary(Of Integer, String)

                            For MemberCount = 0 To _slopes(PanelLevelCount).panels(PanelPartCount).LeftIP_Arm.Members.Count - 1

                                With _slopes(PanelLevelCount).panels(PanelPartCount).LeftIP_Arm.Members(MemberCount)

                                    RowNoID = GetOrAssignIndex(.MClass)

                                    .GroupDesc = StringTable.GetText365() + MainSheet.Name + StringTable.GetText371() & RowNoID
                                    RowIDStr = MainSheet.Cell(RowNoID, 8).Value


                                    ' In the shared case CachedText399 and CachedText400 are used;
                                    ' the back inner arm uses the same pair in its shared case, so
                                    ' shared names of both pairs carry the same markers and differ
                                    ' only by number.
                                    If _slopes(PanelLevelCount).panels(PanelPartCount).LeftIP_Arm.SameIP_Arm And .MClass <> StringTable.GetText363() Then
                                        GroupNamePrefix = StringTable.CachedText399() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                        MemberNamePrefix = StringTable.CachedText400()

                                    ElseIf .MClass = StringTable.GetText363() Then
                                        GroupNamePrefix = StringTable.GetText365() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                        MemberNamePrefix = StringTable.GetText0()

                                    Else
                                        GroupNamePrefix = StringTable.CachedText401() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                        MemberNamePrefix = StringTable.CachedText402()
                                    End If


                                    GroupNameSuffix = StringTable.GetText0()
                                    MemberNameSuffix = StringTable.GetText0()

                                    Select Case .CreationType

                                        Case StringTable.GetText374()
                                            GroupNameSuffix = StringTable.CachedText375()
                                            MemberNameSuffix = StringTable.CachedText376()

                                        Case StringTable.CachedText377()
                                            GroupNameSuffix = StringTable.CachedText378()
                                            MemberNameSuffix = StringTable.CachedText379()

                                    End Select

                                    If Not MemberNameMapWithRowIDStr.ContainsKey(.GroupNum) Then

                                        .MNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380() & GroupNameSuffix
                                        .Name = MemberNamePrefix & RowIDStr & DictData(RowIDStr) & MemberNameSuffix

                                        .GroupNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380()
                                        .GroupName = MemberNamePrefix & RowIDStr & DictData(RowIDStr)

                                        MemberNameMapWithRowIDStr(.GroupNum) = DictData(RowIDStr)
                                        DictData(RowIDStr) += 1

                                    Else
                                        .MNameFormula = GroupNamePrefix + StringTable.CachedText380() + MemberNameMapWithRowIDStr(.GroupNum) + StringTable.CachedText380() + GroupNameSuffix
                                        .Name = MemberNamePrefix + RowIDStr + MemberNameMapWithRowIDStr(.GroupNum) + MemberNameSuffix

                                        .GroupNameFormula = GroupNamePrefix + StringTable.CachedText380() + MemberNameMapWithRowIDStr(.GroupNum) + StringTable.CachedText380()
                                        .GroupName = MemberNamePrefix + RowIDStr + MemberNameMapWithRowIDStr(.GroupNum)
                                        .IsContinuosGroup = True
                                    End If

                                    If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then

                                        If .MClass <> StringTable.GetText363() And OldGroupNamePrefix = StringTable.GetText0() Then

                                            OldGroupNamePrefix = .GroupNameFormula
                                            OldGroupName = .GroupName

                                        ElseIf .MClass = StringTable.GetText363() Then

                                            .MNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.MNameFormula, StringTable.CachedText385())(1)
                                            .Name = OldGroupName + .Name

                                            .GroupNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.GroupNameFormula, StringTable.CachedText385())(1)
                                            .GroupName = OldGroupName + .GroupName

                                        End If


                                    End If

                                    ' Inner arms, like cross arms, rename the IFC member for every
                                    ' member, continuous or not.
                                    Dim ifcm = FindMember(Of Pat_IFC_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).LeftIP_Arm.IFC_Members, .MemberNum, False)
                                    If ifcm IsNot Nothing Then ifcm.Name = .Name

                                    ' Runs for every member regardless of continuity; RightIP_Arm
                                    ' must hold a member at each index.
                                    If _slopes(PanelLevelCount).panels(PanelPartCount).LeftIP_Arm.SameIP_Arm Then
                                        _slopes(PanelLevelCount).panels(PanelPartCount).RightIP_Arm.Members(MemberCount).GroupName = .GroupName
                                    End If

                                    ' Same three exclusions as the other blocks, here joined with
                                    ' AndAlso so each test short-circuits.
                                    If Not .IsContinuosGroup AndAlso .CreationType <> StringTable.CachedText377() AndAlso Not (ExportOptions.OptMClassKLR And .MClass = StringTable.GetText363()) Then
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 1).FormulaA1 = .GroupNameFormula
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 2).FormulaA1 = .GroupDesc
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 14).Value = CountLabelMatch(.MClass)
                                        If ExportOptions.ShowKL_R Then
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 3).Value = .KL_R_Profile.AngleType
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 4).Value = .KL_R_Profile.AngleSize
                                        Else
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 3).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText366()
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 4).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText367()
                                        End If
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 5).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText368() & RowNoID
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 6).Value = .DesignType
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 7).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText369() & RowNoID
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 8).Value = StringTable.GetText370()
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 9).Value = 100
                                        NextRowNo += 1
                                    End If

                                End With

                            Next

                        End If

                        'Add RightIP_Arm
                        If _slopes(PanelLevelCount).panels(PanelPartCount).RightIP_Arm IsNot Nothing Then
                            If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then
                                DictData.Item(StringTable.GetText364()) = 1
                                OldGroupNamePrefix = StringTable.GetText0()
                                OldGroupName = StringTable.GetText0()
                            End If

                            ' Numbered on its own only without a LeftIP_Arm or when that arm is
                            ' not SameIP_Arm.
                            If _slopes(PanelLevelCount).panels(PanelPartCount).LeftIP_Arm Is Nothing OrElse Not _slopes(PanelLevelCount).panels(PanelPartCount).LeftIP_Arm.SameIP_Arm Then

                                Dim MemberNameMapWithRowIDStr As New Dictionary(Of Integer, String)

                                For MemberCount = 0 To _slopes(PanelLevelCount).panels(PanelPartCount).RightIP_Arm.Members.Count - 1

                                    With _slopes(PanelLevelCount).panels(PanelPartCount).RightIP_Arm.Members(MemberCount)

                                        RowNoID = GetOrAssignIndex(.MClass)

                                        .GroupDesc = StringTable.GetText365() + MainSheet.Name + StringTable.GetText371() & RowNoID
                                        RowIDStr = MainSheet.Cell(RowNoID, 8).Value

                                        If .MClass = StringTable.GetText363() Then
                                            GroupNamePrefix = StringTable.GetText365() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                            MemberNamePrefix = StringTable.GetText0()
                                        Else
                                            ' Outside class GetText363 the right inner arm always
                                            ' uses CachedText403 and CachedText404.
                                            GroupNamePrefix = StringTable.CachedText403() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                            MemberNamePrefix = StringTable.CachedText404()
                                        End If


                                        GroupNameSuffix = StringTable.GetText0()
                                        MemberNameSuffix = StringTable.GetText0()

                                        Select Case .CreationType

                                            Case StringTable.GetText374()
                                                GroupNameSuffix = StringTable.CachedText375()
                                                MemberNameSuffix = StringTable.CachedText376()

                                            Case StringTable.CachedText377()
                                                GroupNameSuffix = StringTable.CachedText378()
                                                MemberNameSuffix = StringTable.CachedText379()

                                        End Select

                                        If Not MemberNameMapWithRowIDStr.ContainsKey(.GroupNum) Then

                                            .MNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380() & GroupNameSuffix
                                            .Name = MemberNamePrefix & RowIDStr & DictData(RowIDStr) & MemberNameSuffix

                                            .GroupNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380()
                                            .GroupName = MemberNamePrefix & RowIDStr & DictData(RowIDStr)
                                            MemberNameMapWithRowIDStr(.GroupNum) = DictData(RowIDStr)
                                            DictData(RowIDStr) += 1

                                        Else

                                            .MNameFormula = GroupNamePrefix + StringTable.CachedText380() + MemberNameMapWithRowIDStr(.GroupNum) + StringTable.CachedText380() + GroupNameSuffix
                                            .Name = MemberNamePrefix + RowIDStr + MemberNameMapWithRowIDStr(.GroupNum) + MemberNameSuffix
                                            .GroupNameFormula = GroupNamePrefix + StringTable.CachedText380() + MemberNameMapWithRowIDStr(.GroupNum) + StringTable.CachedText380()
                                            .GroupName = MemberNamePrefix + RowIDStr + MemberNameMapWithRowIDStr(.GroupNum)
                                            .IsContinuosGroup = True

                                        End If

                                        If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then

                                            If .MClass <> StringTable.GetText363() And OldGroupNamePrefix = StringTable.GetText0() Then

                                                OldGroupNamePrefix = .GroupNameFormula
                                                OldGroupName = .GroupName

                                            ElseIf .MClass = StringTable.GetText363() Then

                                                .MNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.MNameFormula, StringTable.CachedText385())(1)
                                                .Name = OldGroupName + .Name

                                                .GroupNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.GroupNameFormula, StringTable.CachedText385())(1)
                                                .GroupName = OldGroupName + .GroupName

                                            End If


                                        End If

                                        Dim ifcm = FindMember(Of Pat_IFC_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).RightIP_Arm.IFC_Members, .MemberNum, False)
                                        If ifcm IsNot Nothing Then ifcm.Name = .Name

                                        If Not .IsContinuosGroup AndAlso .CreationType <> StringTable.CachedText377() AndAlso Not (ExportOptions.OptMClassKLR And .MClass = StringTable.GetText363()) Then
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 1).FormulaA1 = .GroupNameFormula
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 2).FormulaA1 = .GroupDesc
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 14).Value = CountLabelMatch(.MClass)
                                            If ExportOptions.ShowKL_R Then
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 3).Value = .KL_R_Profile.AngleType
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 4).Value = .KL_R_Profile.AngleSize
                                            Else
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 3).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText366()
                                                AngleInfoFirstSheet.GetCell(NextRowNo, 4).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText367()
                                            End If
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 5).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText368() & RowNoID
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 6).Value = .DesignType
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 7).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText369() & RowNoID
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 8).Value = StringTable.GetText370()
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 9).Value = 100
                                            NextRowNo += 1
                                        End If

                                    End With

                                Next

                            End If
                        End If

                        'Add BackIP_Arm
                        If _slopes(PanelLevelCount).panels(PanelPartCount).BackIP_Arm IsNot Nothing Then
                            If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then
                                DictData.Item(StringTable.GetText364()) = 1
                                OldGroupNamePrefix = StringTable.GetText0()
                                OldGroupName = StringTable.GetText0()
                            End If

                            Dim MemberNameMapWithRowIDStr As New Dictionary(Of Integer, String)

                            For MemberCount = 0 To _slopes(PanelLevelCount).panels(PanelPartCount).BackIP_Arm.Members.Count - 1

                                With _slopes(PanelLevelCount).panels(PanelPartCount).BackIP_Arm.Members(MemberCount)

                                    RowNoID = GetOrAssignIndex(.MClass)

                                    .GroupDesc = StringTable.GetText365() + MainSheet.Name + StringTable.GetText371() & RowNoID
                                    RowIDStr = MainSheet.Cell(RowNoID, 8).Value

                                    ' Shared case reuses CachedText399 and CachedText400, the
                                    ' markers of the shared left inner arm; otherwise
                                    ' CachedText405 and CachedText406 mark back inner arm names.
                                    If _slopes(PanelLevelCount).panels(PanelPartCount).BackIP_Arm.SameIP_Arm And .MClass <> StringTable.GetText363() Then

                                        GroupNamePrefix = StringTable.CachedText399() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                        MemberNamePrefix = StringTable.CachedText400()

                                    ElseIf .MClass = StringTable.GetText363() Then

                                        GroupNamePrefix = StringTable.GetText365() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                        MemberNamePrefix = StringTable.GetText0()

                                    Else

                                        GroupNamePrefix = StringTable.CachedText405() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                        MemberNamePrefix = StringTable.CachedText406()
                                    End If

                                    GroupNameSuffix = StringTable.GetText0()
                                    MemberNameSuffix = StringTable.GetText0()

                                    Select Case .CreationType

                                        Case StringTable.GetText374()
                                            GroupNameSuffix = StringTable.CachedText375()
                                            MemberNameSuffix = StringTable.CachedText376()

                                        Case StringTable.CachedText377()
                                            GroupNameSuffix = StringTable.CachedText378()
                                            MemberNameSuffix = StringTable.CachedText379()

                                    End Select

                                    If Not MemberNameMapWithRowIDStr.ContainsKey(.GroupNum) Then

                                        .MNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380() & GroupNameSuffix
                                        .Name = MemberNamePrefix & RowIDStr & DictData(RowIDStr) & MemberNameSuffix

                                        .GroupNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380()
                                        .GroupName = MemberNamePrefix & RowIDStr & DictData(RowIDStr)

                                        MemberNameMapWithRowIDStr(.GroupNum) = DictData(RowIDStr)
                                        DictData(RowIDStr) += 1

                                    Else
                                        .MNameFormula = GroupNamePrefix + StringTable.CachedText380() + MemberNameMapWithRowIDStr(.GroupNum) + StringTable.CachedText380() + GroupNameSuffix
                                        .Name = MemberNamePrefix + RowIDStr + MemberNameMapWithRowIDStr(.GroupNum) + MemberNameSuffix

                                        .GroupNameFormula = GroupNamePrefix + StringTable.CachedText380() + MemberNameMapWithRowIDStr(.GroupNum) + StringTable.CachedText380()
                                        .GroupName = MemberNamePrefix + RowIDStr + MemberNameMapWithRowIDStr(.GroupNum)

                                        .IsContinuosGroup = True
                                    End If

                                    If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then

                                        If .MClass <> StringTable.GetText363() And OldGroupNamePrefix = StringTable.GetText0() Then

                                            OldGroupNamePrefix = .GroupNameFormula
                                            OldGroupName = .GroupName

                                        ElseIf .MClass = StringTable.GetText363() Then

                                            .MNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.MNameFormula, StringTable.CachedText385())(1)
                                            .Name = OldGroupName + .Name

                                            .GroupNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.GroupNameFormula, StringTable.CachedText385())(1)
                                            .GroupName = OldGroupName + .GroupName

                                        End If


                                    End If

                                    Dim ifcm = FindMember(Of Pat_IFC_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).BackIP_Arm.IFC_Members, .MemberNum, False)
                                    If ifcm IsNot Nothing Then ifcm.Name = .Name
                                    If _slopes(PanelLevelCount).panels(PanelPartCount).BackIP_Arm.SameIP_Arm Then
                                        ' FrontIP_Arm takes the GroupName of the member at the
                                        ' same index. Its own numbering is skipped further down
                                        ' when this flag is set.
                                        _slopes(PanelLevelCount).panels(PanelPartCount).FrontIP_Arm.Members(MemberCount).GroupName = .GroupName
                                    End If

                                    If Not .IsContinuosGroup AndAlso .CreationType <> StringTable.CachedText377() AndAlso Not (ExportOptions.OptMClassKLR And .MClass = StringTable.GetText363()) Then
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 1).FormulaA1 = .GroupNameFormula
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 2).FormulaA1 = .GroupDesc
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 14).Value = CountLabelMatch(.MClass)
                                        If ExportOptions.ShowKL_R Then
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 3).Value = .KL_R_Profile.AngleType
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 4).Value = .KL_R_Profile.AngleSize
                                        Else
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 3).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText366()
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 4).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText367()
                                        End If
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 5).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText368() & RowNoID
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 6).Value = .DesignType
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 7).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText369() & RowNoID
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 8).Value = StringTable.GetText370()
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 9).Value = 100
                                        NextRowNo += 1
                                    End If

                                End With

                            Next

                        End If

                        'Add FrontIP_Arm
                        If _slopes(PanelLevelCount).panels(PanelPartCount).FrontIP_Arm IsNot Nothing Then
                            If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then
                                DictData.Item(StringTable.GetText364()) = 1
                                OldGroupNamePrefix = StringTable.GetText0()
                                OldGroupName = StringTable.GetText0()
                            End If

                            ' When the back inner arm is marked SameIP_Arm, the front inner arm is
                            ' not numbered on its own. It has already received its group names
                            ' from the back inner arm block above.
                            If _slopes(PanelLevelCount).panels(PanelPartCount).BackIP_Arm Is Nothing OrElse Not _slopes(PanelLevelCount).panels(PanelPartCount).BackIP_Arm.SameIP_Arm Then

                            ' Own map for the front inner arm; its numbers continue from the
                            ' shared counters where the back inner arm left them.
                            Dim MemberNameMapWithRowIDStr As New Dictionary(Of Integer, String)

                            For MemberCount = 0 To _slopes(PanelLevelCount).panels(PanelPartCount).FrontIP_Arm.Members.Count - 1

                                With _slopes(PanelLevelCount).panels(PanelPartCount).FrontIP_Arm.Members(MemberCount)

                                    RowNoID = GetOrAssignIndex(.MClass)

                                    .GroupDesc = StringTable.GetText365() + MainSheet.Name + StringTable.GetText371() & RowNoID
                                    RowIDStr = MainSheet.Cell(RowNoID, 8).Value

                                    If .MClass = StringTable.GetText363() Then
                                        GroupNamePrefix = StringTable.GetText365() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                        MemberNamePrefix = StringTable.GetText0()
                                    Else
                                        ' Outside class GetText363 the front inner arm uses
                                        ' CachedText407 and CachedText408.
                                        GroupNamePrefix = StringTable.CachedText407() + MainSheet.Name + StringTable.GetText372() & RowNoID & StringTable.GetText373()
                                        MemberNamePrefix = StringTable.CachedText408()
                                    End If


                                    GroupNameSuffix = StringTable.GetText0()
                                    MemberNameSuffix = StringTable.GetText0()

                                    Select Case .CreationType

                                        Case StringTable.GetText374()
                                            GroupNameSuffix = StringTable.CachedText375()
                                            MemberNameSuffix = StringTable.CachedText376()

                                        Case StringTable.CachedText377()
                                            GroupNameSuffix = StringTable.CachedText378()
                                            MemberNameSuffix = StringTable.CachedText379()

                                    End Select

                                    If Not MemberNameMapWithRowIDStr.ContainsKey(.GroupNum) Then

                                        .MNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380() & GroupNameSuffix
                                        .Name = MemberNamePrefix & RowIDStr & DictData(RowIDStr) & MemberNameSuffix

                                        .GroupNameFormula = GroupNamePrefix & StringTable.CachedText380() & DictData(RowIDStr) & StringTable.CachedText380()
                                        .GroupName = MemberNamePrefix & RowIDStr & DictData(RowIDStr)

                                        MemberNameMapWithRowIDStr(.GroupNum) = DictData(RowIDStr)

                                        DictData(RowIDStr) += 1

                                    Else

                                        .MNameFormula = GroupNamePrefix + StringTable.CachedText380() + MemberNameMapWithRowIDStr(.GroupNum) + StringTable.CachedText380() + GroupNameSuffix
                                        .Name = MemberNamePrefix + RowIDStr + MemberNameMapWithRowIDStr(.GroupNum) + MemberNameSuffix

                                        .GroupNameFormula = GroupNamePrefix + StringTable.CachedText380() + MemberNameMapWithRowIDStr(.GroupNum) + StringTable.CachedText380()
                                        .GroupName = MemberNamePrefix + RowIDStr + MemberNameMapWithRowIDStr(.GroupNum)

                                        .IsContinuosGroup = True

                                    End If

                                    If Not ExportOptions.show_ExtensionBased_Ang_Grp_Name Then

                                        If .MClass <> StringTable.GetText363() And OldGroupNamePrefix = StringTable.GetText0() Then

                                            OldGroupNamePrefix = .GroupNameFormula
                                            OldGroupName = .GroupName

                                        ElseIf .MClass = StringTable.GetText363() Then

                                            .MNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.MNameFormula, StringTable.CachedText385())(1)
                                            .Name = OldGroupName + .Name

                                            .GroupNameFormula = OldGroupNamePrefix + StringTable.GetText373() + Split(.GroupNameFormula, StringTable.CachedText385())(1)
                                            .GroupName = OldGroupName + .GroupName

                                        End If


                                    End If

                                    Dim ifcm = FindMember(Of Pat_IFC_Member)(_slopes(PanelLevelCount).panels(PanelPartCount).FrontIP_Arm.IFC_Members, .MemberNum, False)
                                    If ifcm IsNot Nothing Then ifcm.Name = .Name

                                    If Not .IsContinuosGroup AndAlso .CreationType <> StringTable.CachedText377() AndAlso Not (ExportOptions.OptMClassKLR And .MClass = StringTable.GetText363()) Then
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 1).FormulaA1 = .GroupNameFormula
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 2).FormulaA1 = .GroupDesc
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 14).Value = CountLabelMatch(.MClass)
                                        If ExportOptions.ShowKL_R Then
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 3).Value = .KL_R_Profile.AngleType
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 4).Value = .KL_R_Profile.AngleSize
                                        Else
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 3).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText366()
                                            AngleInfoFirstSheet.GetCell(NextRowNo, 4).FormulaA1 = StringTable.GetText365() + MaterialSheet.Name + StringTable.GetText367()
                                        End If
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 5).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText368() & RowNoID
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 6).Value = .DesignType
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 7).FormulaA1 = StringTable.GetText365() + MainSheet.Name + StringTable.GetText369() & RowNoID
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 8).Value = StringTable.GetText370()
                                        AngleInfoFirstSheet.GetCell(NextRowNo, 9).Value = 100
                                        NextRowNo += 1
                                    End If

                                End With

                            Next

                            End If

                        End If

                    End If

                    ' Extension bookkeeping after the panel. A freshly numbered panel of a slope
                    ' whose first panel type equals GetText319 is stored under its slope name for
                    ' the position-free search, and its slope and extension pair is recorded.
                    If MemberAdded = 0 And PanelLevelCount >= SlopeCount Then

                        If CType(_slopes(PanelLevelCount).panels(0), PanelsInfo).PanelType = StringTable.GetText319() Then
                            ' One list per slope name, holding panels in the order they were
                            ' numbered.
                            If ExportOptions.ExtnPanelsBySlope.ContainsKey(_slopes(PanelLevelCount).slopeName) Then
                                ExportOptions.ExtnPanelsBySlope(_slopes(PanelLevelCount).slopeName).Add(_slopes(PanelLevelCount).panels(PanelPartCount))
                            Else
                                ExportOptions.ExtnPanelsBySlope(_slopes(PanelLevelCount).slopeName) = New List(Of Panel) From {_slopes(PanelLevelCount).panels(PanelPartCount)}
                            End If

                            ' The pair is recorded right after this panel's rows, so later panels
                            ' of the same slope and extension in this call copy names without
                            ' writing rows again.
                            CurrentSlopeAngles += _slopes(PanelLevelCount).slopeName + StringTable.GetText1() + _slopes(PanelLevelCount).panels(PanelPartCount).ExtnName
                        End If

                    ElseIf MemberAdded = 1 And PanelLevelCount >= SlopeCount Then

                        ' A panel that copied its names records its pair as well; here the type
                        ' test uses InStr, so any type containing GetText319 counts, while the
                        ' storing branch above needs exact equality.
                        If InStr(CType(_slopes(PanelLevelCount).panels(0), PanelsInfo).PanelType, StringTable.GetText319()) Then
                            CurrentSlopeAngles += _slopes(PanelLevelCount).slopeName + StringTable.GetText1() + _slopes(PanelLevelCount).panels(PanelPartCount).ExtnName
                        End If

                    End If

                Next

                ' Stores the whole slope in ExtnAnglesData for the searches of later slopes and
                ' calls. Because MemberAdded holds the last panel's value, the slope is stored
                ' when that panel was numbered fresh; Contains keeps the same slope from being
                ' added twice.
                If MemberAdded = 0 And PanelLevelCount >= SlopeCount Then
                    If Not ExportOptions.ExtnAnglesData.Contains(_slopes(PanelLevelCount)) Then
                        ExportOptions.ExtnAnglesData.Add(_slopes(PanelLevelCount))
                    End If
                End If
            Next

            ' Saves every counter whose key is not one of the load-limit keys into
            ' TowerRegionExtnRowNos; the next call reloads them on reaching its first extension
            ' slope, so extension numbers keep rising across calls.
            For Each Item In (From v As Object In DictData.Keys Where Not ExportOptions.ExtnRegnNewIDTypesDict.ContainsKey(v))
                ExportOptions.TowerRegionExtnRowNos(Item) = DictData(Item)
            Next

            ' The load limits are written back together under four fixed keys, which the restore
            ' at the first extension slope relies on. CInt rounds halves to even, so a limit of
            ' 2.5 would be stored as 2.
            ExportOptions.ExtnRegnNewIDTypesDict(StringTable.GetText360()) = CInt(_lowLoadLimit)
            ExportOptions.ExtnRegnNewIDTypesDict(StringTable.GetText361()) = CInt(_midLoadLimit)
            ExportOptions.ExtnRegnNewIDTypesDict(StringTable.GetText362()) = CInt(_highLoadLimit)
            ExportOptions.ExtnRegnNewIDTypesDict(StringTable.GetText363()) = CInt(_maxLoadLimit)

            ' Totals span both buffers; the second contributes nothing when absent.
            NewRowNo = AngleInfoFirstSheet.RowCount + If(AngleInfoSecondSheet Is Nothing, 0, AngleInfoSecondSheet.RowCount)
            NewNonBlanckCellCnt = AngleInfoFirstSheet.NonBlankCellCount + If(AngleInfoSecondSheet Is Nothing, 0, AngleInfoSecondSheet.NonBlankCellCount)
            NewFormulaCellCnt = AngleInfoFirstSheet.FormulaCellCount + If(AngleInfoSecondSheet Is Nothing, 0, AngleInfoSecondSheet.FormulaCellCount)
            ' Counts the sheets that received rows: 1 for SourceSheet alone, 2 when the second
            ' buffer holds at least one row.
            NewInputCellCnt = If(AngleInfoSecondSheet Is Nothing OrElse AngleInfoSecondSheet.RowCount = 0, 1, 2)

            'Log Events
            LogTimedSummary(SourceSheet.Name, StringTable.GetText325(), sw, NewRowNo, 14, NewNonBlanckCellCnt, NewFormulaCellCnt, NewInputCellCnt, True)

            ' Both buffers are flushed inside RunLoggedStep, which is handed the same totals; the
            ' sort below runs only after this call.
            RunLoggedStep(SourceSheet.Name, NewRowNo, 14, NewNonBlanckCellCnt, NewFormulaCellCnt, NewInputCellCnt,
                          Sub()
                              AngleInfoFirstSheet.Flush()
                              ' The second buffer exists only when the second sheet is active,
                              ' hence the Nothing test.
                              If AngleInfoSecondSheet IsNot Nothing Then AngleInfoSecondSheet.Flush()
                          End Sub)

            ' Reorders rows ascending by the CountLabelMatch value in column 14, case-insensitive
            ' and ignoring blanks. The second sheet is sorted only when the current tower
            ' combination equals SecondTowerCombID.
            If ExportOptions.show_reorder_Ang_Grp Then
                SourceSheet.Sort(14, XLSortOrder.Ascending, False, True)
                If ExportOptions.show_Ang_Grp_second_sheet AndAlso ExportOptions.AngleInfoWSSecond IsNot Nothing AndAlso PLSData.TowerCombID = ExportOptions.SecondTowerCombID Then
                    ExportOptions.AngleInfoWSSecond.Sort(14, XLSortOrder.Ascending, False, True)
                End If
            End If

            ' When IsOptiTower is set, the finished sheet, the second sheet and SecondTowerCombID
            ' are handed to PLSData.AddAngleGroupsForTOW.
            If IsOptiTower Then PLSData.AddAngleGroupsForTOW(SourceSheet, ExportOptions.AngleInfoWSSecond, ExportOptions.SecondTowerCombID)

        Catch ex As Exception
            ' Logs one-based slope, panel and member positions from the method-level counters
            ' before the exception is rethrown, so a failure can be traced to the part being
            ' processed.
            LoggerHelper.CreateLogger(StringTable.GetText51()).Debug(StringTable.CachedText409(), PanelLevelCount + 1, PanelPartCount + 1, MemberCount + 1)
            Throw ex
        End Try

    End Sub

End Class
End Namespace
