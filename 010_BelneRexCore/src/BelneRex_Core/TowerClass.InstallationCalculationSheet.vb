Imports System.IO
Imports ClosedXML.Excel
Imports AlreTor

Namespace BelneRex_Core
Partial Public Class Tower
    ''' <summary>
    ''' Resolves node names for every tension clearance of the tower, then writes the insulator rows
    ''' to the sheets. TowerType picks one of two methods; any other TowerType writes nothing. All
    ''' names are stored on each clearance object before any sheet is written, because the writing
    ''' loops read only those stored fields.
    ''' </summary>
    Private Sub MakeTensionAndUpliftPart()
        ' claData serves the first method and claData2 the second. Only one of them is filled per
        ' call.
        Dim claData As New List(Of Pat_Arm.ClearanceData)
        ' claData2 collects every tension clearance of the second method, in the same slope, panel
        ' and arm order as claData. Each entry later becomes two detail rows, plus any pilot rows.
        ' The names it needs are assigned onto the clearance objects during resolution, and the
        ' writing loop reads only those.
        Dim claData2 As New List(Of Pat_Arm.ClearanceData)


        ' Each flag unhides and clears its sheet once, just before that sheet's first row. A sheet
        ' that gets no row in this call is neither unhidden nor cleared. FirstCCR guards
        ' _memberSheet, FirstCCR2 guards _summarySheet and FirstCCR3 guards _memberDetailSheet.
        Dim FirstCCR As Boolean = True
        ' FirstCCR2 is shared by the V and Y branches of both methods. In either method the
        ' summary sheet is cleared once, before whichever of those rows comes first.
        Dim FirstCCR2 As Boolean = True
        ' FirstCCR3 is read only in the second method. The first method never touches
        ' _memberDetailSheet, so that sheet keeps its earlier contents and visibility when the
        ' first method runs.
        Dim FirstCCR3 As Boolean = True
        ' TowerType is compared with two string-table texts in turn. When it equals neither, the
        ' method ends without resolving a node or touching any sheet, so all three sheets keep
        ' their earlier rows and visibility.
        If TowerType = Resources.StringTable.GetText158() Then
            ' With no slopes, or slopes without panels, claData stays empty. The write loop below
            ' then runs zero times and leaves every sheet untouched, hidden or not.
            For i = 0 To _slopes.Count - 1
                ' j restarts at 0 for each slope, so the panel number in panelNodeNum repeats
                ' across slopes. Only the pair of numbers tells panels apart in the node names
                ' searched below.
                For j = 0 To _slopes(i).panels.Count - 1
                    ' panelNodeNum is formatted from 1-based slope and panel numbers. For example,
                    ' i = 0 and j = 2 pass 1 and 3. Each arm appends its own suffix before the
                    ' lookup: GetText18 left, GetText19 right, GetText20 back, GetText21 front,
                    ' CachedText495 horizontal beam.
                    Dim panelNodeNum As String = String.Format(Resources.StringTable.GetText14(), i + 1, j + 1)
                    ' Inside the With block every name starting with a dot refers to this panel.
                    ' So .LeftArm, .BasicNodes, .PanelType and the arm flags are all read from
                    ' _slopes(i).panels(j).
                    With _slopes(i).panels(j)
                        ' Each arm block is skipped when its flag is False, even if that arm holds
                        ' clearances. The horizontal beam is chosen differently, by a prefix test
                        ' on PanelType.
                        If .WithLeftCrossArm Then
                            ' Only clearances with tension are taken. The others get no names and
                            ' no rows.
                            For Each cla In .LeftArm.ClearanceList.Where(Function(x) x.ConductorClearance.HasTension)
                                ' The branch decides which attach points are resolved and which
                                ' labels are built. Type 2 fills nodes 2 and 3 and the V label.
                                ' Type 3 fills the same nodes plus the Y and Y-I labels. Any other
                                ' value fills node 1 only. The write loop tests ClearanceType with
                                ' the same values, so it reads exactly the fields set here.
                                If cla.ConductorClearance.ClearanceType = 2 Then
                                    ' V type (2) has two attach nodes, 2 and 3. Its tip label is
                                    ' formed from node 2 only.
                                    cla.NodeAttach_2_PLSName = FindNodeByNameAndIndex(.LeftArm.BasicNodes, .LeftArm.AllNodes, cla.Clearance2P, panelNodeNum & Resources.StringTable.GetText18(), cla.ClrID, Resources.StringTable.CachedText456()).FullPLSName
                                    ' Node 3 uses Clearance3P and CachedText494 but the same arm
                                    ' lists and suffix as node 2. An exception from this lookup is
                                    ' not caught. All panels are resolved before any sheet is
                                    ' written, so such an exception leaves the method with every
                                    ' sheet as it was.
                                    cla.NodeAttach_3_PLSName = FindNodeByNameAndIndex(.LeftArm.BasicNodes, .LeftArm.AllNodes, cla.Clearance3P, panelNodeNum & Resources.StringTable.GetText18(), cla.ClrID, Resources.StringTable.CachedText494()).FullPLSName
                                    ' The clearance name is cut to its first 5 characters before
                                    ' the separator and the node name. For example, "TN01AL"
                                    ' becomes "TN01A", while "TN01" is used whole. The length
                                    ' check keeps Remove from being called on shorter names, where
                                    ' it would throw.
                                    cla.Insl_TipLabel_V_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2_PLSName
                                ElseIf cla.ConductorClearance.ClearanceType = 3 Then
                                    ' Y clearances resolve nodes 2 and 3 with exactly the same
                                    ' arguments as the V case. Only the labels built afterwards
                                    ' differ.
                                    cla.NodeAttach_2_PLSName = FindNodeByNameAndIndex(.LeftArm.BasicNodes, .LeftArm.AllNodes, cla.Clearance2P, panelNodeNum & Resources.StringTable.GetText18(), cla.ClrID, Resources.StringTable.CachedText456()).FullPLSName
                                    ' Node 3 is kept for the summary sheet, which writes it in
                                    ' column 3 on Y rows as well as V rows.
                                    cla.NodeAttach_3_PLSName = FindNodeByNameAndIndex(.LeftArm.BasicNodes, .LeftArm.AllNodes, cla.Clearance3P, panelNodeNum & Resources.StringTable.GetText18(), cla.ClrID, Resources.StringTable.CachedText494()).FullPLSName
                                    ' The Y tip label is formed from attach node 2, so node 2 must
                                    ' be resolved first.
                                    cla.Insl_TipLabel_Y_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2_PLSName
                                    cla.NodeAttach_Y_I_PLSName = cla.Insl_TipLabel_Y_PLSName
                                    ' The I-leg tip uses GetText265 as separator. That is the same
                                    ' text that prefixes this leg's description on the member
                                    ' sheet.
                                    cla.Insl_TipLabel_Y_I_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText265() & cla.NodeAttach_2_PLSName
                                Else
                                    ' Only this single-attach lookup is wrapped, and only on the
                                    ' left and right arms. A failure is reported against the
                                    ' panel, with the exception message.
                                    Try
                                        ' Node 1 is resolved with Clearance1P and CachedText455.
                                        ' If this throws InvalidDataException,
                                        ' NodeAttach_1_PLSName keeps whatever value the object
                                        ' already held, and the tip label below is not rebuilt.
                                        cla.NodeAttach_1_PLSName = FindNodeByNameAndIndex(.LeftArm.BasicNodes, .LeftArm.AllNodes, cla.Clearance1P, panelNodeNum & Resources.StringTable.GetText18(), cla.ClrID, Resources.StringTable.CachedText455()).FullPLSName

                                    Catch ex As InvalidDataException
                                        ' ReportClearanceError receives the panel, GetText183, the
                                        ' clearance and the exception message. Exception types
                                        ' other than InvalidDataException are not caught here and
                                        ' end the whole method before any sheet is written.
                                        ReportClearanceError(_slopes(i).panels(j), Resources.StringTable.GetText183(), cla, ex.Message)
                                        ' Continue For here continues the loop over clearances, so
                                        ' the failing clearance is never added and gets no row.
                                        Continue For
                                    End Try
                                    ' The label reuses the node 1 name just resolved. For a
                                    ' clearance named "AB" on node "N7" it is "AB", then
                                    ' GetText160, then "N7"; names of five characters or fewer are
                                    ' kept whole.
                                    cla.Insl_TipLabel_1_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1_PLSName
                                End If
                                ' Clearances of all types go into one list in slope, panel and arm
                                ' order (left, right, back, front, horizontal beam). This order is
                                ' the row order on every sheet.
                                claData.Add(cla)
                            Next
                        End If
                        'RightArm************************************************************
                        If .WithRightCrossArm Then
                            ' Right arm clearances take the same three branches as the left arm.
                            ' They are looked up in the right arm's BasicNodes and AllNodes, with
                            ' GetText19 appended to panelNodeNum.
                            For Each cla In .RightArm.ClearanceList.Where(Function(x) x.ConductorClearance.HasTension)
                                If cla.ConductorClearance.ClearanceType = 2 Then
                                    ' The V case on the right arm resolves node 2 with
                                    ' CachedText456, as the left arm does. Only the node lists and
                                    ' the suffix change.
                                    cla.NodeAttach_2_PLSName = FindNodeByNameAndIndex(.RightArm.BasicNodes, .RightArm.AllNodes, cla.Clearance2P, panelNodeNum & Resources.StringTable.GetText19(), cla.ClrID, Resources.StringTable.CachedText456()).FullPLSName
                                    cla.NodeAttach_3_PLSName = FindNodeByNameAndIndex(.RightArm.BasicNodes, .RightArm.AllNodes, cla.Clearance3P, panelNodeNum & Resources.StringTable.GetText19(), cla.ClrID, Resources.StringTable.CachedText494()).FullPLSName
                                    cla.Insl_TipLabel_V_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2_PLSName
                                ElseIf cla.ConductorClearance.ClearanceType = 3 Then
                                    cla.NodeAttach_2_PLSName = FindNodeByNameAndIndex(.RightArm.BasicNodes, .RightArm.AllNodes, cla.Clearance2P, panelNodeNum & Resources.StringTable.GetText19(), cla.ClrID, Resources.StringTable.CachedText456()).FullPLSName
                                    cla.NodeAttach_3_PLSName = FindNodeByNameAndIndex(.RightArm.BasicNodes, .RightArm.AllNodes, cla.Clearance3P, panelNodeNum & Resources.StringTable.GetText19(), cla.ClrID, Resources.StringTable.CachedText494()).FullPLSName
                                    cla.Insl_TipLabel_Y_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2_PLSName
                                    cla.NodeAttach_Y_I_PLSName = cla.Insl_TipLabel_Y_PLSName
                                    cla.Insl_TipLabel_Y_I_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText265() & cla.NodeAttach_2_PLSName
                                Else
                                    ' Only the left and right arms wrap the single-attach lookup.
                                    ' On the back, front and horizontal-beam arms a failed lookup
                                    ' propagates out of the method.
                                    Try
                                        ' Right arm node 1 uses the same Clearance1P and
                                        ' CachedText455 as the left arm, with GetText19 as the
                                        ' suffix.
                                        cla.NodeAttach_1_PLSName = FindNodeByNameAndIndex(.RightArm.BasicNodes, .RightArm.AllNodes, cla.Clearance1P, panelNodeNum & Resources.StringTable.GetText19(), cla.ClrID, Resources.StringTable.CachedText455()).FullPLSName
                                    Catch ex As InvalidDataException
                                        ' Same handling as the left arm, but reported with
                                        ' GetText184 instead of GetText183.
                                        ReportClearanceError(_slopes(i).panels(j), Resources.StringTable.GetText184(), cla, ex.Message)
                                        ' Skipping the Add keeps this clearance out of claData.
                                        ' The write loop therefore never reads its node 1 name,
                                        ' which was not set in this call.
                                        Continue For
                                    End Try
                                    cla.Insl_TipLabel_1_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1_PLSName
                                End If
                                ' Right arm entries follow all left arm entries of the same panel
                                ' and come before that panel's back arm entries.
                                claData.Add(cla)
                            Next
                        End If
                        'BACKArm************************************************************
                        If .WithBackCrossArm Then
                            ' Back and front arms go through the same three cases as the left arm,
                            ' with their own node lists and suffix.
                            For Each cla In .BackArm.ClearanceList.Where(Function(x) x.ConductorClearance.HasTension)
                                ' The back arm has no Try around any lookup. A failed lookup here
                                ' stops the whole method instead of being reported for one
                                ' clearance. claData is then only partly built, and nothing is
                                ' written.
                                If cla.ConductorClearance.ClearanceType = 2 Then
                                    ' Back arm nodes are searched in the back arm's own lists,
                                    ' with GetText20 on panelNodeNum.
                                    cla.NodeAttach_2_PLSName = FindNodeByNameAndIndex(.BackArm.BasicNodes, .BackArm.AllNodes, cla.Clearance2P, panelNodeNum & Resources.StringTable.GetText20(), cla.ClrID, Resources.StringTable.CachedText456()).FullPLSName
                                    cla.NodeAttach_3_PLSName = FindNodeByNameAndIndex(.BackArm.BasicNodes, .BackArm.AllNodes, cla.Clearance3P, panelNodeNum & Resources.StringTable.GetText20(), cla.ClrID, Resources.StringTable.CachedText494()).FullPLSName
                                    cla.Insl_TipLabel_V_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2_PLSName
                                ElseIf cla.ConductorClearance.ClearanceType = 3 Then
                                    cla.NodeAttach_2_PLSName = FindNodeByNameAndIndex(.BackArm.BasicNodes, .BackArm.AllNodes, cla.Clearance2P, panelNodeNum & Resources.StringTable.GetText20(), cla.ClrID, Resources.StringTable.CachedText456()).FullPLSName
                                    cla.NodeAttach_3_PLSName = FindNodeByNameAndIndex(.BackArm.BasicNodes, .BackArm.AllNodes, cla.Clearance3P, panelNodeNum & Resources.StringTable.GetText20(), cla.ClrID, Resources.StringTable.CachedText494()).FullPLSName
                                    cla.Insl_TipLabel_Y_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2_PLSName
                                    cla.NodeAttach_Y_I_PLSName = cla.Insl_TipLabel_Y_PLSName
                                    cla.Insl_TipLabel_Y_I_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText265() & cla.NodeAttach_2_PLSName
                                Else
                                    ' Node 1 on the back arm uses GetText20 as the suffix. Any
                                    ' failure here propagates rather than calling
                                    ' ReportClearanceError.
                                    cla.NodeAttach_1_PLSName = FindNodeByNameAndIndex(.BackArm.BasicNodes, .BackArm.AllNodes, cla.Clearance1P, panelNodeNum & Resources.StringTable.GetText20(), cla.ClrID, Resources.StringTable.CachedText455()).FullPLSName
                                    cla.Insl_TipLabel_1_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1_PLSName
                                End If
                                claData.Add(cla)
                            Next
                        End If
                        'FrontArm************************************************************
                        If .WithFrontCrossArm Then
                            ' Front arm clearances are resolved against the front arm's own node
                            ' lists, with GetText21 appended.
                            For Each cla In .FrontArm.ClearanceList.Where(Function(x) x.ConductorClearance.HasTension)
                                If cla.ConductorClearance.ClearanceType = 2 Then
                                    ' Like the other arms, the front V case fills nodes 2 and 3
                                    ' before building the label from node 2.
                                    cla.NodeAttach_2_PLSName = FindNodeByNameAndIndex(.FrontArm.BasicNodes, .FrontArm.AllNodes, cla.Clearance2P, panelNodeNum & Resources.StringTable.GetText21(), cla.ClrID, Resources.StringTable.CachedText456()).FullPLSName
                                    cla.NodeAttach_3_PLSName = FindNodeByNameAndIndex(.FrontArm.BasicNodes, .FrontArm.AllNodes, cla.Clearance3P, panelNodeNum & Resources.StringTable.GetText21(), cla.ClrID, Resources.StringTable.CachedText494()).FullPLSName
                                    cla.Insl_TipLabel_V_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2_PLSName
                                ElseIf cla.ConductorClearance.ClearanceType = 3 Then
                                    cla.NodeAttach_2_PLSName = FindNodeByNameAndIndex(.FrontArm.BasicNodes, .FrontArm.AllNodes, cla.Clearance2P, panelNodeNum & Resources.StringTable.GetText21(), cla.ClrID, Resources.StringTable.CachedText456()).FullPLSName
                                    cla.NodeAttach_3_PLSName = FindNodeByNameAndIndex(.FrontArm.BasicNodes, .FrontArm.AllNodes, cla.Clearance3P, panelNodeNum & Resources.StringTable.GetText21(), cla.ClrID, Resources.StringTable.CachedText494()).FullPLSName
                                    cla.Insl_TipLabel_Y_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2_PLSName
                                    cla.NodeAttach_Y_I_PLSName = cla.Insl_TipLabel_Y_PLSName
                                    cla.Insl_TipLabel_Y_I_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText265() & cla.NodeAttach_2_PLSName
                                Else
                                    ' The front arm's single-attach lookup is unguarded, like the
                                    ' back arm's.
                                    cla.NodeAttach_1_PLSName = FindNodeByNameAndIndex(.FrontArm.BasicNodes, .FrontArm.AllNodes, cla.Clearance1P, panelNodeNum & Resources.StringTable.GetText21(), cla.ClrID, Resources.StringTable.CachedText455()).FullPLSName
                                    cla.Insl_TipLabel_1_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1_PLSName
                                End If
                                claData.Add(cla)
                            Next
                        End If
                        'HorzBeam************************************************************
                        If .PanelType.StartsWith(Resources.StringTable.GetText168()) Then
                            ' The horizontal beam has no With flag. It is processed when PanelType
                            ' starts with GetText168, and its nodes are searched in the panel's
                            ' own BasicNodes and AllNodes rather than in arm lists.
                            For Each cla In .HorzBeamArm.ClearanceList.Where(Function(x) x.ConductorClearance.HasTension)
                                If cla.ConductorClearance.ClearanceType = 2 Then
                                    ' Horizontal-beam names use CachedText495 as the suffix on
                                    ' panelNodeNum, where the four arms use GetText18 to
                                    ' GetText21.
                                    cla.NodeAttach_2_PLSName = FindNodeByNameAndIndex(.BasicNodes, .AllNodes, cla.Clearance2P, panelNodeNum & Resources.StringTable.CachedText495(), cla.ClrID, Resources.StringTable.CachedText456()).FullPLSName
                                    cla.NodeAttach_3_PLSName = FindNodeByNameAndIndex(.BasicNodes, .AllNodes, cla.Clearance3P, panelNodeNum & Resources.StringTable.CachedText495(), cla.ClrID, Resources.StringTable.CachedText494()).FullPLSName
                                    cla.Insl_TipLabel_V_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2_PLSName
                                ElseIf cla.ConductorClearance.ClearanceType = 3 Then
                                    cla.NodeAttach_2_PLSName = FindNodeByNameAndIndex(.BasicNodes, .AllNodes, cla.Clearance2P, panelNodeNum & Resources.StringTable.CachedText495(), cla.ClrID, Resources.StringTable.CachedText456()).FullPLSName
                                    cla.NodeAttach_3_PLSName = FindNodeByNameAndIndex(.BasicNodes, .AllNodes, cla.Clearance3P, panelNodeNum & Resources.StringTable.CachedText495(), cla.ClrID, Resources.StringTable.CachedText494()).FullPLSName
                                    cla.Insl_TipLabel_Y_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2_PLSName
                                    cla.NodeAttach_Y_I_PLSName = cla.Insl_TipLabel_Y_PLSName
                                    cla.Insl_TipLabel_Y_I_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText265() & cla.NodeAttach_2_PLSName
                                Else
                                    ' Node 1 of a horizontal-beam clearance comes from the panel
                                    ' lists, with no Try. A failure ends the method.
                                    cla.NodeAttach_1_PLSName = FindNodeByNameAndIndex(.BasicNodes, .AllNodes, cla.Clearance1P, panelNodeNum & Resources.StringTable.CachedText495(), cla.ClrID, Resources.StringTable.CachedText455()).FullPLSName
                                    cla.Insl_TipLabel_1_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1_PLSName
                                End If
                                ' Horizontal-beam entries are the last ones added for each panel
                                ' before the loop moves to the next panel.
                                claData.Add(cla)
                            Next
                        End If
                    End With
                Next
            Next

            ' cRowV counts summary-sheet rows and cRow1 counts member-sheet rows. Both start at
            ' row 1, since each sheet is cleared just before its first row.
            Dim cRowV As Integer = 1
            ' The two counters move independently. Summary rows come from V and Y clearances,
            ' member rows from Y and single ones. For example, V, Y and L in that order give
            ' summary rows 1 and 2 and member rows 1 and 2.
            Dim cRow1 As Integer = 1
            ' Each clearance is written from the names stored during resolution, and nothing is
            ' looked up again here. claData order is kept, so row n on a sheet is the nth
            ' clearance that sheet accepts.
            For Each CLA In claData
                ' A V clearance writes one summary row and no member-sheet row.
                If CLA.ConductorClearance.ClearanceType = 2 Then 'TensionV
                    If FirstCCR2 Then
                        ' The summary sheet is unhidden only just before its first V or Y row. A
                        ' tower without such clearances leaves it hidden if it was hidden.
                        _summarySheet.Unhide()
                        ' Clearing with XLClearOptions.All removes contents and formatting of the
                        ' used cells. No row from an earlier call survives under the new ones.
                        _summarySheet.Cells().Clear(XLClearOptions.All)
                        ' Once the flag is cleared, later V or Y rows are appended below instead
                        ' of clearing the sheet again.
                        FirstCCR2 = False
                    End If
                    ' Summary sheet layout, 15 columns: tip label in 1 and 4, attach nodes 2 and 3
                    ' in columns 2 and 3, description in 5, CachedText496 in 6, zeros in 7 to 14,
                    ' MinUpliftLoad in 15. The second method writes the same layout.
                    _summarySheet.Cell(cRowV, 1).Value = CLA.Insl_TipLabel_V_PLSName
                    ' Columns 2 and 3 hold both ends of the V, node 2 first and then node 3.
                    _summarySheet.Cell(cRowV, 2).Value = CLA.NodeAttach_2_PLSName
                    _summarySheet.Cell(cRowV, 3).Value = CLA.NodeAttach_3_PLSName
                    ' Column 4 repeats the tip label from column 1.
                    _summarySheet.Cell(cRowV, 4).Value = CLA.Insl_TipLabel_V_PLSName
                    _summarySheet.Cell(cRowV, 5).Value = CLA.ConductorClearance.ClearanceName
                    ' Column 6 is the same string-table text on every summary row, in both
                    ' methods.
                    _summarySheet.Cell(cRowV, 6).Value = Resources.StringTable.CachedText496()
                    ' Columns 7 to 14 are always written as 0. No clearance value feeds them.
                    _summarySheet.Cell(cRowV, 7).Value = 0
                    _summarySheet.Cell(cRowV, 8).Value = 0
                    _summarySheet.Cell(cRowV, 9).Value = 0
                    _summarySheet.Cell(cRowV, 10).Value = 0
                    _summarySheet.Cell(cRowV, 11).Value = 0
                    _summarySheet.Cell(cRowV, 12).Value = 0
                    _summarySheet.Cell(cRowV, 13).Value = 0
                    _summarySheet.Cell(cRowV, 14).Value = 0
                    ' MinUpliftLoad is read from the clearance object itself, not from
                    ' ConductorClearance like the name and swing values.
                    _summarySheet.Cell(cRowV, 15).Value = CLA.MinUpliftLoad
                    cRowV += 1
                ElseIf CLA.ConductorClearance.ClearanceType = 3 Then 'TensionY
                    If FirstCCR2 Then
                        _summarySheet.Unhide()
                        _summarySheet.Cells().Clear(XLClearOptions.All)
                        FirstCCR2 = False
                    End If
                    ' The Y row's tip label uses GetText160 as separator, the same as the V label.
                    _summarySheet.Cell(cRowV, 1).Value = CLA.Insl_TipLabel_Y_PLSName
                    _summarySheet.Cell(cRowV, 2).Value = CLA.NodeAttach_2_PLSName
                    _summarySheet.Cell(cRowV, 3).Value = CLA.NodeAttach_3_PLSName
                    _summarySheet.Cell(cRowV, 4).Value = CLA.Insl_TipLabel_Y_PLSName
                    _summarySheet.Cell(cRowV, 5).Value = CLA.ConductorClearance.ClearanceName
                    _summarySheet.Cell(cRowV, 6).Value = Resources.StringTable.CachedText496()
                    _summarySheet.Cell(cRowV, 7).Value = 0
                    _summarySheet.Cell(cRowV, 8).Value = 0
                    _summarySheet.Cell(cRowV, 9).Value = 0
                    _summarySheet.Cell(cRowV, 10).Value = 0
                    _summarySheet.Cell(cRowV, 11).Value = 0
                    _summarySheet.Cell(cRowV, 12).Value = 0
                    _summarySheet.Cell(cRowV, 13).Value = 0
                    _summarySheet.Cell(cRowV, 14).Value = 0
                    _summarySheet.Cell(cRowV, 15).Value = CLA.MinUpliftLoad
                    ' cRowV moves on before the member sheet is written. The two rows of a Y
                    ' clearance each advance their own counter by one.
                    cRowV += 1

                    ' The member sheet is cleared here only if no earlier Y or single clearance in
                    ' this call has already done so.
                    If FirstCCR Then
                        _memberSheet.Unhide()
                        _memberSheet.Cells().Clear(XLClearOptions.All)
                        FirstCCR = False
                    End If
                    ' Member sheet layout, 13 columns: tip label in 1 and 3, attach node in 2,
                    ' description in 4, MinSwing and MaxSwing in 5 and 6, zeros in 7 to 12,
                    ' MinUpliftLoad in 13.
                    _memberSheet.Cell(cRow1, 1).Value = CLA.Insl_TipLabel_Y_I_PLSName
                    _memberSheet.Cell(cRow1, 2).Value = CLA.NodeAttach_Y_I_PLSName
                    _memberSheet.Cell(cRow1, 3).Value = CLA.Insl_TipLabel_Y_I_PLSName
                    ' The GetText265 prefix on the description matches the separator used inside
                    ' Insl_TipLabel_Y_I_PLSName.
                    _memberSheet.Cell(cRow1, 4).Value = Resources.StringTable.GetText265() & CLA.ConductorClearance.ClearanceName
                    ' MinSwing and MaxSwing come from ConductorClearance and go to columns 5 and
                    ' 6. Summary rows carry no swing values.
                    _memberSheet.Cell(cRow1, 5).Value = CLA.ConductorClearance.MinSwing
                    _memberSheet.Cell(cRow1, 6).Value = CLA.ConductorClearance.MaxSwing
                    _memberSheet.Cell(cRow1, 7).Value = 0
                    _memberSheet.Cell(cRow1, 8).Value = 0
                    _memberSheet.Cell(cRow1, 9).Value = 0
                    _memberSheet.Cell(cRow1, 10).Value = 0
                    _memberSheet.Cell(cRow1, 11).Value = 0
                    _memberSheet.Cell(cRow1, 12).Value = 0
                    ' MinUpliftLoad sits in column 13 here but in column 15 on summary rows.
                    ' Member rows have 13 columns against 15.
                    _memberSheet.Cell(cRow1, 13).Value = CLA.MinUpliftLoad
                    cRow1 += 1
                Else ' TensionL
                    ' Single clearances reaching here all had node 1 resolved. A left or right arm
                    ' clearance whose lookup failed was never added to claData.
                    If FirstCCR Then
                        _memberSheet.Unhide()
                        _memberSheet.Cells().Clear(XLClearOptions.All)
                        FirstCCR = False
                    End If
                    ' Every type other than 2 or 3 lands here and uses attach node 1.
                    _memberSheet.Cell(cRow1, 1).Value = CLA.Insl_TipLabel_1_PLSName
                    ' Column 2 is node 1, the only attach point resolved for these clearances.
                    _memberSheet.Cell(cRow1, 2).Value = CLA.NodeAttach_1_PLSName
                    _memberSheet.Cell(cRow1, 3).Value = CLA.Insl_TipLabel_1_PLSName
                    ' Unlike the Y I-leg row, the description is the bare clearance name with no
                    ' prefix.
                    _memberSheet.Cell(cRow1, 4).Value = CLA.ConductorClearance.ClearanceName
                    _memberSheet.Cell(cRow1, 5).Value = CLA.ConductorClearance.MinSwing
                    _memberSheet.Cell(cRow1, 6).Value = CLA.ConductorClearance.MaxSwing
                    _memberSheet.Cell(cRow1, 7).Value = 0
                    _memberSheet.Cell(cRow1, 8).Value = 0
                    _memberSheet.Cell(cRow1, 9).Value = 0
                    _memberSheet.Cell(cRow1, 10).Value = 0
                    _memberSheet.Cell(cRow1, 11).Value = 0
                    _memberSheet.Cell(cRow1, 12).Value = 0
                    _memberSheet.Cell(cRow1, 13).Value = CLA.MinUpliftLoad
                    cRow1 += 1
                End If
            Next
        ElseIf TowerType = Resources.StringTable.GetText266() Then
            '   ********************************************** PART B and C
            For i = 0 To _slopes.Count - 1
                ' Second method: each clearance gets two detail-sheet rows, front and back. Pilot
                ' clearances also get summary or member-sheet rows for their pilot nodes.
                For j = 0 To _slopes(i).panels.Count - 1
                    ' The second method builds panelNodeNum the same way, so node names are
                    ' searched with the same slope and panel prefixes as in the first method.
                    Dim panelNodeNum As String = String.Format(Resources.StringTable.GetText14(), i + 1, j + 1)
                    With _slopes(i).panels(j)
                        ' Arm flags gate the blocks exactly as in the first method. A disabled arm
                        ' adds nothing to claData2 and so no detail rows.
                        If .WithLeftCrossArm Then
                            ' Only tension clearances are taken here too. The pilot settings are
                            ' tested later and do not filter the list.
                            For Each cla In .LeftArm.ClearanceList.Where(Function(x) x.ConductorClearance.HasTension)
                                ' Node 1 is resolved for every clearance type, including V and Y,
                                ' with CachedText497 in place of the first method's CachedText455.
                                ' Nothing in this method catches exceptions, so a failed lookup
                                ' ends the method before any sheet is written.
                                Dim newnode As Pat_Node = FindNodeByNameAndIndex(.LeftArm.BasicNodes, .LeftArm.AllNodes, cla.Clearance1P, panelNodeNum & Resources.StringTable.GetText18(), cla.ClrID, Resources.StringTable.CachedText497())
                                ' The mirrored attachment is looked up by coordinates, not by
                                ' name, with y negated. For example, an attach node at (3, 2.5,
                                ' 40) pairs with the node at (3, -2.5, 40). Right arm and
                                ' horizontal-beam clearances use the same y mirror.
                                Dim newnodeP2 As Pat_Node = FindNodeByCoordinates(.LeftArm.BasicNodes, .LeftArm.AllNodes, newnode.x, -newnode.y, newnode.z, panelNodeNum & Resources.StringTable.GetText18(), cla.ClrID, Resources.StringTable.CachedText498())

                                ' Every tension clearance gets a front attachment (1) and a back
                                ' attachment (1T), whether or not it has a pilot. The detail sheet
                                ' always takes two rows per clearance.
                                cla.NodeAttach_1_PLSName = newnode.FullPLSName
                                ' Front and back tip labels start with ClrID, then CachedText499
                                ' for the front or CachedText500 for the back. When the attach
                                ' node lies on the mirror axis, 1 and 1T name the same node. Those
                                ' two texts are then the only difference between the labels.
                                cla.Insl_TipLabel_1_PLSName = cla.ClrID & Resources.StringTable.CachedText499() & If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1_PLSName

                                ' The back attachment's name comes from the coordinate lookup, so
                                ' it depends on a node existing at the mirrored position rather
                                ' than on any clearance field.
                                cla.NodeAttach_1T_PLSName = newnodeP2.FullPLSName
                                ' The 1T label ends with NodeAttach_1T_PLSName, so that name must
                                ' be assigned first, on the line above.
                                cla.Insl_TipLabel_1T_PLSName = cla.ClrID & Resources.StringTable.CachedText500() & If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1T_PLSName
                                ' Pilot nodes are resolved only when the clearance has a pilot and
                                ' is also set to use it. Otherwise only the front and back
                                ' attachments above are named, and the clearance still gets its
                                ' two detail rows.
                                If cla.ConductorClearance.HasPilot And cla.UsePilot Then
                                    ' With a pilot, V and Y clearances also resolve nodes 2 and 3,
                                    ' here with CachedText501 and CachedText502 as the last
                                    ' argument. Their labels are built exactly as in the first
                                    ' method.
                                    If cla.ConductorClearance.ClearanceType = 2 Then
                                        ' Node 2 still uses Clearance2P. Only the last argument
                                        ' differs from the first method.
                                        cla.NodeAttach_2_PLSName = FindNodeByNameAndIndex(.LeftArm.BasicNodes, .LeftArm.AllNodes, cla.Clearance2P, panelNodeNum & Resources.StringTable.GetText18(), cla.ClrID, Resources.StringTable.CachedText501()).FullPLSName
                                        cla.NodeAttach_3_PLSName = FindNodeByNameAndIndex(.LeftArm.BasicNodes, .LeftArm.AllNodes, cla.Clearance3P, panelNodeNum & Resources.StringTable.GetText18(), cla.ClrID, Resources.StringTable.CachedText502()).FullPLSName
                                        cla.Insl_TipLabel_V_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2_PLSName
                                    ElseIf cla.ConductorClearance.ClearanceType = 3 Then
                                        cla.NodeAttach_2_PLSName = FindNodeByNameAndIndex(.LeftArm.BasicNodes, .LeftArm.AllNodes, cla.Clearance2P, panelNodeNum & Resources.StringTable.GetText18(), cla.ClrID, Resources.StringTable.CachedText501()).FullPLSName
                                        cla.NodeAttach_3_PLSName = FindNodeByNameAndIndex(.LeftArm.BasicNodes, .LeftArm.AllNodes, cla.Clearance3P, panelNodeNum & Resources.StringTable.GetText18(), cla.ClrID, Resources.StringTable.CachedText502()).FullPLSName
                                        cla.Insl_TipLabel_Y_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2_PLSName
                                        ' NodeAttach_Y_I_PLSName again copies the Y tip label, so
                                        ' the I-leg member row written later attaches at that tip.
                                        cla.NodeAttach_Y_I_PLSName = cla.Insl_TipLabel_Y_PLSName
                                        cla.Insl_TipLabel_Y_I_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText265() & cla.NodeAttach_2_PLSName
                                    ElseIf Not cla.ConductorClearance.IsOnePilot And newnode.y <> 0 Then
                                        ' Two-pilot path: pilot 1 is the attach node itself and
                                        ' pilot 2 is its mirror found above.
                                        cla.NodeAttach_1PS_PLSName = newnode.FullPLSName
                                        ' Pilot labels are built from the shortened name,
                                        ' GetText160 and the node name only, without the ClrID
                                        ' prefix used on the 1 and 1T labels.
                                        cla.Insl_TipLabel_1PS_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1PS_PLSName

                                        ' Pilot 2 is the same node as the 1T attachment, so both
                                        ' carry newnodeP2's name.
                                        cla.NodeAttach_2PS_PLSName = newnodeP2.FullPLSName
                                        cla.Insl_TipLabel_2PS_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2PS_PLSName
                                    Else
                                        ' Single pilot: the node at y = 0 with the attach node's x
                                        ' and z, found by coordinates. This branch is reached when
                                        ' the type is neither 2 nor 3 and either IsOnePilot is set
                                        ' or the attach node already lies at y = 0.
                                        cla.NodeAttach_1PS_PLSName = FindNodeByCoordinates(.LeftArm.BasicNodes, .LeftArm.AllNodes, newnode.x, 0, newnode.z, panelNodeNum & Resources.StringTable.GetText18(), cla.ClrID, Resources.StringTable.CachedText503()).FullPLSName
                                        ' When the attach node already lies at y = 0, this
                                        ' searches its own coordinates. Pilot 1 is then whatever
                                        ' node FindNodeByCoordinates returns for that position.
                                        cla.Insl_TipLabel_1PS_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1PS_PLSName
                                    End If
                                End If
                                ' Each tension clearance is added once, whatever its pilot
                                ' settings. The number of detail rows is therefore exactly twice
                                ' the size of claData2.
                                claData2.Add(cla)
                            Next
                        End If
                        'RightArm************************************************************
                        If .WithRightCrossArm Then
                            ' Right arm follows the same steps as the left arm, with the right
                            ' arm's node lists and suffix.
                            For Each cla In .RightArm.ClearanceList.Where(Function(x) x.ConductorClearance.HasTension)
                                Dim newnode As Pat_Node = FindNodeByNameAndIndex(.RightArm.BasicNodes, .RightArm.AllNodes, cla.Clearance1P, panelNodeNum & Resources.StringTable.GetText19(), cla.ClrID, Resources.StringTable.CachedText497())
                                ' The right arm mirrors on y like the left arm. An attach node at
                                ' y = -2.5 pairs with one at y = 2.5.
                                Dim newnodeP2 As Pat_Node = FindNodeByCoordinates(.RightArm.BasicNodes, .RightArm.AllNodes, newnode.x, -newnode.y, newnode.z, panelNodeNum & Resources.StringTable.GetText19(), cla.ClrID, Resources.StringTable.CachedText498())

                                cla.NodeAttach_1_PLSName = newnode.FullPLSName
                                ' The front label is built the same way on every arm: ClrID,
                                ' CachedText499, the shortened name, GetText160, node 1.
                                cla.Insl_TipLabel_1_PLSName = cla.ClrID & Resources.StringTable.CachedText499() & If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1_PLSName

                                cla.NodeAttach_1T_PLSName = newnodeP2.FullPLSName
                                cla.Insl_TipLabel_1T_PLSName = cla.ClrID & Resources.StringTable.CachedText500() & If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1T_PLSName

                                If cla.ConductorClearance.HasPilot And cla.UsePilot Then
                                    If cla.ConductorClearance.ClearanceType = 2 Then
                                        ' Right arm V pilots use the right arm's lists and
                                        ' GetText19, with CachedText501 for node 2.
                                        cla.NodeAttach_2_PLSName = FindNodeByNameAndIndex(.RightArm.BasicNodes, .RightArm.AllNodes, cla.Clearance2P, panelNodeNum & Resources.StringTable.GetText19(), cla.ClrID, Resources.StringTable.CachedText501()).FullPLSName
                                        cla.NodeAttach_3_PLSName = FindNodeByNameAndIndex(.RightArm.BasicNodes, .RightArm.AllNodes, cla.Clearance3P, panelNodeNum & Resources.StringTable.GetText19(), cla.ClrID, Resources.StringTable.CachedText502()).FullPLSName
                                        cla.Insl_TipLabel_V_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2_PLSName
                                    ElseIf cla.ConductorClearance.ClearanceType = 3 Then
                                        cla.NodeAttach_2_PLSName = FindNodeByNameAndIndex(.RightArm.BasicNodes, .RightArm.AllNodes, cla.Clearance2P, panelNodeNum & Resources.StringTable.GetText19(), cla.ClrID, Resources.StringTable.CachedText501()).FullPLSName
                                        cla.NodeAttach_3_PLSName = FindNodeByNameAndIndex(.RightArm.BasicNodes, .RightArm.AllNodes, cla.Clearance3P, panelNodeNum & Resources.StringTable.GetText19(), cla.ClrID, Resources.StringTable.CachedText502()).FullPLSName
                                        cla.Insl_TipLabel_Y_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2_PLSName
                                        cla.NodeAttach_Y_I_PLSName = cla.Insl_TipLabel_Y_PLSName
                                        cla.Insl_TipLabel_Y_I_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText265() & cla.NodeAttach_2_PLSName
                                    ElseIf Not cla.ConductorClearance.IsOnePilot And newnode.y <> 0 Then
                                        ' On the right arm the two-pilot test is on y, matching
                                        ' its y mirror.
                                        cla.NodeAttach_1PS_PLSName = newnode.FullPLSName
                                        cla.Insl_TipLabel_1PS_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1PS_PLSName

                                        cla.NodeAttach_2PS_PLSName = newnodeP2.FullPLSName
                                        cla.Insl_TipLabel_2PS_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2PS_PLSName
                                    Else
                                        ' The single pilot on the right arm is searched at y = 0
                                        ' with the attach node's x and z.
                                        cla.NodeAttach_1PS_PLSName = FindNodeByCoordinates(.RightArm.BasicNodes, .RightArm.AllNodes, newnode.x, 0, newnode.z, panelNodeNum & Resources.StringTable.GetText19(), cla.ClrID, Resources.StringTable.CachedText503()).FullPLSName
                                        cla.Insl_TipLabel_1PS_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1PS_PLSName
                                    End If
                                End If

                                ' Right arm clearances are added without setting IsAuxilary, so
                                ' their angle bases depend on the value the object already
                                ' carries.
                                claData2.Add(cla)
                            Next
                        End If
                        'BACKArm************************************************************
                        If .WithBackCrossArm Then
                            For Each cla In .BackArm.ClearanceList.Where(Function(x) x.ConductorClearance.HasTension)
                                ' Back arm node 1 is resolved by name in the back arm's lists. The
                                ' next line mirrors it on x.
                                Dim newnode As Pat_Node = FindNodeByNameAndIndex(.BackArm.BasicNodes, .BackArm.AllNodes, cla.Clearance1P, panelNodeNum & Resources.StringTable.GetText20(), cla.ClrID, Resources.StringTable.CachedText497())
                                ' Back and front arms mirror on x instead of y. For example, (3,
                                ' 2.5, 40) pairs with (-3, 2.5, 40).
                                Dim newnodeP2 As Pat_Node = FindNodeByCoordinates(.BackArm.BasicNodes, .BackArm.AllNodes, -newnode.x, newnode.y, newnode.z, panelNodeNum & Resources.StringTable.GetText20(), cla.ClrID, Resources.StringTable.CachedText498())

                                cla.NodeAttach_1_PLSName = newnode.FullPLSName
                                cla.Insl_TipLabel_1_PLSName = cla.ClrID & Resources.StringTable.CachedText499() & If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1_PLSName

                                cla.NodeAttach_1T_PLSName = newnodeP2.FullPLSName
                                ' The back arm's 1T label names the x-mirrored node, so a back arm
                                ' clearance's two detail rows differ in the sign of x.
                                cla.Insl_TipLabel_1T_PLSName = cla.ClrID & Resources.StringTable.CachedText500() & If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1T_PLSName

                                If cla.ConductorClearance.HasPilot And cla.UsePilot Then
                                    If cla.ConductorClearance.ClearanceType = 2 Then
                                        ' Back arm V pilots resolve nodes 2 and 3 in the back
                                        ' arm's lists with GetText20, as on the side arms.
                                        cla.NodeAttach_2_PLSName = FindNodeByNameAndIndex(.BackArm.BasicNodes, .BackArm.AllNodes, cla.Clearance2P, panelNodeNum & Resources.StringTable.GetText20(), cla.ClrID, Resources.StringTable.CachedText501()).FullPLSName
                                        cla.NodeAttach_3_PLSName = FindNodeByNameAndIndex(.BackArm.BasicNodes, .BackArm.AllNodes, cla.Clearance3P, panelNodeNum & Resources.StringTable.GetText20(), cla.ClrID, Resources.StringTable.CachedText502()).FullPLSName
                                        cla.Insl_TipLabel_V_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2_PLSName
                                    ElseIf cla.ConductorClearance.ClearanceType = 3 Then

                                        cla.NodeAttach_2_PLSName = FindNodeByNameAndIndex(.BackArm.BasicNodes, .BackArm.AllNodes, cla.Clearance2P, panelNodeNum & Resources.StringTable.GetText20(), cla.ClrID, Resources.StringTable.CachedText501()).FullPLSName
                                        cla.NodeAttach_3_PLSName = FindNodeByNameAndIndex(.BackArm.BasicNodes, .BackArm.AllNodes, cla.Clearance3P, panelNodeNum & Resources.StringTable.GetText20(), cla.ClrID, Resources.StringTable.CachedText502()).FullPLSName
                                        cla.Insl_TipLabel_Y_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2_PLSName
                                        cla.NodeAttach_Y_I_PLSName = cla.Insl_TipLabel_Y_PLSName
                                        cla.Insl_TipLabel_Y_I_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText265() & cla.NodeAttach_2_PLSName
                                    ElseIf Not cla.ConductorClearance.IsOnePilot And newnode.x <> 0 Then
                                        ' On back and front arms the two-pilot test checks x, the
                                        ' mirrored axis. An attach node at x = 0 falls to the
                                        ' single-pilot branch even when IsOnePilot is False.
                                        cla.NodeAttach_1PS_PLSName = newnode.FullPLSName
                                        cla.Insl_TipLabel_1PS_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1PS_PLSName

                                        cla.NodeAttach_2PS_PLSName = newnodeP2.FullPLSName
                                        cla.Insl_TipLabel_2PS_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2PS_PLSName
                                    Else
                                        ' On back and front arms the single pilot sits at x = 0,
                                        ' with the attach node's y and z.
                                        cla.NodeAttach_1PS_PLSName = FindNodeByCoordinates(.BackArm.BasicNodes, .BackArm.AllNodes, 0, newnode.y, newnode.z, panelNodeNum & Resources.StringTable.GetText20(), cla.ClrID, Resources.StringTable.CachedText503()).FullPLSName
                                        ' For example, an attach node at (3, 2.5, 40) on the back
                                        ' arm gets its single pilot at (0, 2.5, 40).
                                        cla.Insl_TipLabel_1PS_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1PS_PLSName
                                    End If
                                End If
                                ' Back arm clearances are marked here so both insulator angles get
                                ' the extra 90 degrees. Left, right and horizontal-beam clearances
                                ' are not marked in this method.
                                cla.IsAuxilary = True
                                ' IsAuxilary is set after all names are assigned and before the
                                ' Add. In this method only the angle calculation below reads it.
                                claData2.Add(cla)
                            Next
                        End If
                        'FrontArm************************************************************
                        If .WithFrontCrossArm Then
                            For Each cla In .FrontArm.ClearanceList.Where(Function(x) x.ConductorClearance.HasTension)
                                Dim newnode As Pat_Node = FindNodeByNameAndIndex(.FrontArm.BasicNodes, .FrontArm.AllNodes, cla.Clearance1P, panelNodeNum & Resources.StringTable.GetText21(), cla.ClrID, Resources.StringTable.CachedText497())
                                ' The front arm mirrors on x like the back arm, passing -x with
                                ' the same y and z.
                                Dim newnodeP2 As Pat_Node = FindNodeByCoordinates(.FrontArm.BasicNodes, .FrontArm.AllNodes, -newnode.x, newnode.y, newnode.z, panelNodeNum & Resources.StringTable.GetText21(), cla.ClrID, Resources.StringTable.CachedText498())

                                cla.NodeAttach_1_PLSName = newnode.FullPLSName
                                cla.Insl_TipLabel_1_PLSName = cla.ClrID & Resources.StringTable.CachedText499() & If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1_PLSName

                                cla.NodeAttach_1T_PLSName = newnodeP2.FullPLSName
                                ' Front arm 1T names the x-mirrored node, matching the back arm.
                                cla.Insl_TipLabel_1T_PLSName = cla.ClrID & Resources.StringTable.CachedText500() & If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1T_PLSName

                                If cla.ConductorClearance.HasPilot And cla.UsePilot Then
                                    If cla.ConductorClearance.ClearanceType = 2 Then
                                        cla.NodeAttach_2_PLSName = FindNodeByNameAndIndex(.FrontArm.BasicNodes, .FrontArm.AllNodes, cla.Clearance2P, panelNodeNum & Resources.StringTable.GetText21(), cla.ClrID, Resources.StringTable.CachedText501()).FullPLSName
                                        cla.NodeAttach_3_PLSName = FindNodeByNameAndIndex(.FrontArm.BasicNodes, .FrontArm.AllNodes, cla.Clearance3P, panelNodeNum & Resources.StringTable.GetText21(), cla.ClrID, Resources.StringTable.CachedText502()).FullPLSName
                                        cla.Insl_TipLabel_V_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2_PLSName
                                    ElseIf cla.ConductorClearance.ClearanceType = 3 Then
                                        cla.NodeAttach_2_PLSName = FindNodeByNameAndIndex(.FrontArm.BasicNodes, .FrontArm.AllNodes, cla.Clearance2P, panelNodeNum & Resources.StringTable.GetText21(), cla.ClrID, Resources.StringTable.CachedText501()).FullPLSName
                                        cla.NodeAttach_3_PLSName = FindNodeByNameAndIndex(.FrontArm.BasicNodes, .FrontArm.AllNodes, cla.Clearance3P, panelNodeNum & Resources.StringTable.GetText21(), cla.ClrID, Resources.StringTable.CachedText502()).FullPLSName
                                        cla.Insl_TipLabel_Y_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2_PLSName
                                        cla.NodeAttach_Y_I_PLSName = cla.Insl_TipLabel_Y_PLSName
                                        cla.Insl_TipLabel_Y_I_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText265() & cla.NodeAttach_2_PLSName
                                    ElseIf Not cla.ConductorClearance.IsOnePilot And newnode.x <> 0 Then
                                        ' The two-pilot case on the front arm uses the attach node
                                        ' and its x mirror as pilots 1 and 2.
                                        cla.NodeAttach_1PS_PLSName = newnode.FullPLSName
                                        cla.Insl_TipLabel_1PS_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1PS_PLSName

                                        cla.NodeAttach_2PS_PLSName = newnodeP2.FullPLSName
                                        cla.Insl_TipLabel_2PS_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2PS_PLSName
                                    Else
                                        ' The front arm's single pilot sits at x = 0, keeping the
                                        ' attach node's y and z.
                                        cla.NodeAttach_1PS_PLSName = FindNodeByCoordinates(.FrontArm.BasicNodes, .FrontArm.AllNodes, 0, newnode.y, newnode.z, panelNodeNum & Resources.StringTable.GetText21(), cla.ClrID, Resources.StringTable.CachedText503()).FullPLSName
                                        cla.Insl_TipLabel_1PS_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1PS_PLSName

                                    End If
                                End If
                                ' Front arm clearances get the same marking as the back arm, and
                                ' so the same 90 degree offset on both angles.
                                cla.IsAuxilary = True
                                ' Front entries follow the back entries of the same panel in
                                ' claData2, so their detail rows follow too.
                                claData2.Add(cla)
                            Next
                        End If
                        'HorzBeam************************************************************
                        If .PanelType.StartsWith(Resources.StringTable.GetText168()) Then
                            ' Horizontal-beam clearances follow the left-arm steps, using the
                            ' panel's node lists and the y mirror. They are not marked IsAuxilary.
                            For Each cla In .HorzBeamArm.ClearanceList.Where(Function(x) x.ConductorClearance.HasTension)
                                ' Horizontal-beam node 1 is found in the panel's own lists with
                                ' the CachedText495 suffix, as in the first method.
                                Dim newnode As Pat_Node = FindNodeByNameAndIndex(.BasicNodes, .AllNodes, cla.Clearance1P, panelNodeNum & Resources.StringTable.CachedText495(), cla.ClrID, Resources.StringTable.CachedText497())
                                ' The horizontal beam mirrors on y, like the left and right arms.
                                Dim newnodeP2 As Pat_Node = FindNodeByCoordinates(.BasicNodes, .AllNodes, newnode.x, -newnode.y, newnode.z, panelNodeNum & Resources.StringTable.CachedText495(), cla.ClrID, Resources.StringTable.CachedText498())


                                cla.NodeAttach_1_PLSName = newnode.FullPLSName
                                cla.Insl_TipLabel_1_PLSName = cla.ClrID & Resources.StringTable.CachedText499() & If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1_PLSName

                                cla.NodeAttach_1T_PLSName = newnodeP2.FullPLSName
                                cla.Insl_TipLabel_1T_PLSName = cla.ClrID & Resources.StringTable.CachedText500() & If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1T_PLSName

                                If cla.ConductorClearance.HasPilot And cla.UsePilot Then
                                    If cla.ConductorClearance.ClearanceType = 2 Then
                                        cla.NodeAttach_2_PLSName = FindNodeByNameAndIndex(.BasicNodes, .AllNodes, cla.Clearance2P, panelNodeNum & Resources.StringTable.CachedText495(), cla.ClrID, Resources.StringTable.CachedText501()).FullPLSName
                                        cla.NodeAttach_3_PLSName = FindNodeByNameAndIndex(.BasicNodes, .AllNodes, cla.Clearance3P, panelNodeNum & Resources.StringTable.CachedText495(), cla.ClrID, Resources.StringTable.CachedText502()).FullPLSName
                                        cla.Insl_TipLabel_V_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2_PLSName
                                    ElseIf cla.ConductorClearance.ClearanceType = 3 Then
                                        cla.NodeAttach_2_PLSName = FindNodeByNameAndIndex(.BasicNodes, .AllNodes, cla.Clearance2P, panelNodeNum & Resources.StringTable.CachedText495(), cla.ClrID, Resources.StringTable.CachedText501()).FullPLSName
                                        cla.NodeAttach_3_PLSName = FindNodeByNameAndIndex(.BasicNodes, .AllNodes, cla.Clearance3P, panelNodeNum & Resources.StringTable.CachedText495(), cla.ClrID, Resources.StringTable.CachedText502()).FullPLSName
                                        cla.Insl_TipLabel_Y_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2_PLSName
                                        cla.NodeAttach_Y_I_PLSName = cla.Insl_TipLabel_Y_PLSName
                                        cla.Insl_TipLabel_Y_I_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText265() & cla.NodeAttach_2_PLSName
                                    ElseIf Not cla.ConductorClearance.IsOnePilot And newnode.y <> 0 Then
                                        ' The horizontal beam tests y, like the side arms, when
                                        ' choosing two pilots.
                                        cla.NodeAttach_1PS_PLSName = newnode.FullPLSName
                                        cla.Insl_TipLabel_1PS_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1PS_PLSName

                                        cla.NodeAttach_2PS_PLSName = newnodeP2.FullPLSName
                                        cla.Insl_TipLabel_2PS_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_2PS_PLSName
                                    Else
                                        ' The single pilot for a horizontal-beam clearance is
                                        ' searched at y = 0 in the panel's lists.
                                        cla.NodeAttach_1PS_PLSName = FindNodeByCoordinates(.BasicNodes, .AllNodes, newnode.x, 0, newnode.z, panelNodeNum & Resources.StringTable.CachedText495(), cla.ClrID, Resources.StringTable.CachedText503()).FullPLSName
                                        cla.Insl_TipLabel_1PS_PLSName = If(cla.ConductorClearance.ClearanceName.Length > 5, cla.ConductorClearance.ClearanceName.Remove(5), cla.ConductorClearance.ClearanceName) & Resources.StringTable.GetText160() & cla.NodeAttach_1PS_PLSName
                                    End If
                                End If
                                ' Horizontal-beam entries are added without this method setting
                                ' IsAuxilary. Their angles use the 90 and 270 bases unless the
                                ' object already carries True.
                                claData2.Add(cla)
                            Next
                        End If
                    End With
                Next
            Next

            ' Here the counters mean something different from the first method. cRow1 counts
            ' detail-sheet rows, cRow2 counts summary-sheet rows and cRowV counts member-sheet
            ' rows.
            Dim cRowV As Integer = 1
            ' cRow1 advances by two per clearance. The nth clearance's front row is therefore 2n -
            ' 1 and its back row 2n.
            Dim cRow1 As Integer = 1
            ' cRow2 advances only for pilot V and Y clearances, once each.
            Dim cRow2 As Integer = 1
            ' For example, three clearances—one without a pilot, one pilot Y and one two-pilot
            ' clearance of another type—give six detail rows, one summary row, and three member
            ' rows when the pilot 2 names pass the GetText0 test.
            For Each CLA In claData2
                ' insulatorAngle is assigned before each use, once for the front row and once for
                ' the back row. No value carries over from one clearance to the next.
                Dim insulatorAngle As Decimal
                ' The detail sheet is written for every clearance in claData2. It is therefore
                ' unhidden and cleared whenever that list is not empty.
                If FirstCCR3 Then
                    ' The detail sheet is unhidden here. When claData2 is empty it keeps its
                    ' visibility and its old rows.
                    _memberDetailSheet.Unhide()
                    _memberDetailSheet.Cells().Clear(XLClearOptions.All)
                    FirstCCR3 = False
                End If
                ' Detail sheet layout, 6 columns: tip label in 1 and 3, attach node in 2,
                ' clearance name in 4, angle in 5, MinUpliftLoad in 6. The front row always comes
                ' before the back row.
                _memberDetailSheet.Cell(cRow1, 1).Value = CLA.Insl_TipLabel_1_PLSName
                _memberDetailSheet.Cell(cRow1, 2).Value = CLA.NodeAttach_1_PLSName
                _memberDetailSheet.Cell(cRow1, 3).Value = CLA.Insl_TipLabel_1_PLSName
                ' Column 4 is the full clearance name, not the five-character form used inside the
                ' labels.
                _memberDetailSheet.Cell(cRow1, 4).Value = CLA.ConductorClearance.ClearanceName
                ' Angle of the front insulator row: 90 minus the front deviation, plus another 90
                ' when the clearance is marked IsAuxilary. For example, a deviation of 10 gives 80
                ' on a left, right or horizontal-beam clearance, and 170 on a back or front arm
                ' clearance.
                insulatorAngle = (If(CLA.IsAuxilary, 90, 0) + 90) - CLA.ConductorClearance.TensionFrontInsulator.DeviationAngle
                ' A single 360 is taken off, and only when the angle is above 360. Exactly 360 and
                ' angles below zero are written as they are. So a front deviation of 100 on a side
                ' arm is written as -10.
                _memberDetailSheet.Cell(cRow1, 5).Value = If(insulatorAngle > 360, insulatorAngle - 360, insulatorAngle)
                ' The front and back rows carry the same MinUpliftLoad in column 6.
                _memberDetailSheet.Cell(cRow1, 6).Value = CLA.MinUpliftLoad
                cRow1 += 1

                ' The back row uses the 1T label and the mirrored node. Each clearance therefore
                ' appears as a front and a back insulator on consecutive rows.
                _memberDetailSheet.Cell(cRow1, 1).Value = CLA.Insl_TipLabel_1T_PLSName
                _memberDetailSheet.Cell(cRow1, 2).Value = CLA.NodeAttach_1T_PLSName
                _memberDetailSheet.Cell(cRow1, 3).Value = CLA.Insl_TipLabel_1T_PLSName
                _memberDetailSheet.Cell(cRow1, 4).Value = CLA.ConductorClearance.ClearanceName
                ' Angle of the back insulator row: 270 plus the back deviation, plus another 90
                ' when IsAuxilary is set. For example, a deviation of 20 on a back arm gives 380,
                ' which the wrap below writes as 20. With no deviation on a side arm it gives 270.
                insulatorAngle = (If(CLA.IsAuxilary, 90, 0) + 270) + CLA.ConductorClearance.TensionBackInsulator.DeviationAngle
                ' Same single wrap as the front row. A back deviation above 180 on a back or front
                ' arm (above 90 plus 90) goes past 360 and is brought down once.
                _memberDetailSheet.Cell(cRow1, 5).Value = If(insulatorAngle > 360, insulatorAngle - 360, insulatorAngle)
                ' The back base is 270, or 360 when IsAuxilary is set. A side arm needs a back
                ' deviation above 90 to wrap. A back or front arm wraps with any positive
                ' deviation, and with a deviation of 0 it is written as 360.
                _memberDetailSheet.Cell(cRow1, 6).Value = CLA.MinUpliftLoad
                cRow1 += 1

                ' Uses the same test as during resolution, so only clearances whose pilot names
                ' were set reach the rows below.
                If CLA.ConductorClearance.HasPilot And CLA.UsePilot Then
                    ' Pilot V clearances add one summary row and no member row, as in the first
                    ' method.
                    If CLA.ConductorClearance.ClearanceType = 2 Then
                        If FirstCCR2 Then
                            _summarySheet.Unhide()
                            _summarySheet.Cells().Clear(XLClearOptions.All)
                            FirstCCR2 = False
                        End If
                        ' In this method cRow2 positions summary rows and cRowV positions member
                        ' rows, the reverse of what cRowV meant in the first method.
                        _summarySheet.Cell(cRow2, 1).Value = CLA.Insl_TipLabel_V_PLSName
                        _summarySheet.Cell(cRow2, 2).Value = CLA.NodeAttach_2_PLSName
                        _summarySheet.Cell(cRow2, 3).Value = CLA.NodeAttach_3_PLSName
                        _summarySheet.Cell(cRow2, 4).Value = CLA.Insl_TipLabel_V_PLSName
                        ' Unlike the first method, the description is formatted through GetText267
                        ' rather than written as the bare clearance name. Y rows use GetText268.
                        _summarySheet.Cell(cRow2, 5).Value = String.Format(Resources.StringTable.GetText267(), CLA.ConductorClearance.ClearanceName)
                        ' Column 6 carries the same CachedText496 as in the first method, so the
                        ' two methods differ on this sheet only in column 5.
                        _summarySheet.Cell(cRow2, 6).Value = Resources.StringTable.CachedText496()
                        _summarySheet.Cell(cRow2, 7).Value = 0
                        _summarySheet.Cell(cRow2, 8).Value = 0
                        _summarySheet.Cell(cRow2, 9).Value = 0
                        _summarySheet.Cell(cRow2, 10).Value = 0
                        _summarySheet.Cell(cRow2, 11).Value = 0
                        _summarySheet.Cell(cRow2, 12).Value = 0
                        _summarySheet.Cell(cRow2, 13).Value = 0
                        _summarySheet.Cell(cRow2, 14).Value = 0
                        _summarySheet.Cell(cRow2, 15).Value = CLA.MinUpliftLoad
                        cRow2 += 1
                    ElseIf CLA.ConductorClearance.ClearanceType = 3 Then
                        ' A pilot Y writes its summary row first and then the I-leg member row.
                        If FirstCCR2 Then
                            _summarySheet.Unhide()
                            _summarySheet.Cells().Clear(XLClearOptions.All)
                            FirstCCR2 = False
                        End If
                        _summarySheet.Cell(cRow2, 1).Value = CLA.Insl_TipLabel_Y_PLSName
                        _summarySheet.Cell(cRow2, 2).Value = CLA.NodeAttach_2_PLSName
                        _summarySheet.Cell(cRow2, 3).Value = CLA.NodeAttach_3_PLSName
                        _summarySheet.Cell(cRow2, 4).Value = CLA.Insl_TipLabel_Y_PLSName
                        ' GetText268 is used as a format string, with the full clearance name as
                        ' its only argument.
                        _summarySheet.Cell(cRow2, 5).Value = String.Format(Resources.StringTable.GetText268(), CLA.ConductorClearance.ClearanceName)
                        _summarySheet.Cell(cRow2, 6).Value = Resources.StringTable.CachedText496()
                        _summarySheet.Cell(cRow2, 7).Value = 0
                        _summarySheet.Cell(cRow2, 8).Value = 0
                        _summarySheet.Cell(cRow2, 9).Value = 0
                        _summarySheet.Cell(cRow2, 10).Value = 0
                        _summarySheet.Cell(cRow2, 11).Value = 0
                        _summarySheet.Cell(cRow2, 12).Value = 0
                        _summarySheet.Cell(cRow2, 13).Value = 0
                        _summarySheet.Cell(cRow2, 14).Value = 0
                        _summarySheet.Cell(cRow2, 15).Value = CLA.MinUpliftLoad
                        cRow2 += 1

                        ' The member sheet may already have been cleared by an earlier pilot
                        ' clearance of another type. In that case this row is appended at the
                        ' current cRowV.
                        If FirstCCR Then
                            _memberSheet.Unhide()
                            _memberSheet.Cells().Clear(XLClearOptions.All)
                            FirstCCR = False
                        End If
                        ' Columns 1 to 3 reuse the Y-I label and the Y tip set during resolution.
                        ' Only pilot Y clearances have them set in this method.
                        _memberSheet.Cell(cRowV, 1).Value = CLA.Insl_TipLabel_Y_I_PLSName
                        _memberSheet.Cell(cRowV, 2).Value = CLA.NodeAttach_Y_I_PLSName
                        _memberSheet.Cell(cRowV, 3).Value = CLA.Insl_TipLabel_Y_I_PLSName
                        ' The I-leg description here is prefixed with CachedText504, where the
                        ' first method uses GetText265.
                        _memberSheet.Cell(cRowV, 4).Value = Resources.StringTable.CachedText504() & CLA.ConductorClearance.ClearanceName
                        ' Swing limits come from ConductorClearance, as on every member row in
                        ' both methods.
                        _memberSheet.Cell(cRowV, 5).Value = CLA.ConductorClearance.MinSwing
                        _memberSheet.Cell(cRowV, 6).Value = CLA.ConductorClearance.MaxSwing
                        _memberSheet.Cell(cRowV, 7).Value = 0
                        _memberSheet.Cell(cRowV, 8).Value = 0
                        _memberSheet.Cell(cRowV, 9).Value = 0
                        _memberSheet.Cell(cRowV, 10).Value = 0
                        _memberSheet.Cell(cRowV, 11).Value = 0
                        _memberSheet.Cell(cRowV, 12).Value = 0
                        ' Columns 7 to 12 are zero and column 13 holds MinUpliftLoad, the same
                        ' member layout as in the first method.
                        _memberSheet.Cell(cRowV, 13).Value = CLA.MinUpliftLoad

                        cRowV += 1


                    Else
                        'Additional
                        If FirstCCR Then
                            ' Pilot clearances of any type other than 2 or 3 write a member-sheet
                            ' row for pilot 1. A second row follows for pilot 2 when the two-pilot
                            ' path set its names.
                            _memberSheet.Unhide()
                            ' The Else branch covers every pilot clearance whose type is neither 2
                            ' nor 3. Its rows use the 1PS and 2PS names set during resolution.
                            _memberSheet.Cells().Clear(XLClearOptions.All)
                            FirstCCR = False
                        End If
                        ' Pilot 1's label and node are always set for these clearances during
                        ' resolution, by either the two-pilot or the single-pilot branch.
                        _memberSheet.Cell(cRowV, 1).Value = CLA.Insl_TipLabel_1PS_PLSName
                        _memberSheet.Cell(cRowV, 2).Value = CLA.NodeAttach_1PS_PLSName
                        _memberSheet.Cell(cRowV, 3).Value = CLA.Insl_TipLabel_1PS_PLSName
                        ' The description is GetText270 formatted with the clearance name. It is
                        ' the same on the pilot 1 and pilot 2 rows.
                        _memberSheet.Cell(cRowV, 4).Value = String.Format(Resources.StringTable.GetText270(), CLA.ConductorClearance.ClearanceName)
                        _memberSheet.Cell(cRowV, 5).Value = CLA.ConductorClearance.MinSwing
                        _memberSheet.Cell(cRowV, 6).Value = CLA.ConductorClearance.MaxSwing
                        _memberSheet.Cell(cRowV, 7).Value = 0
                        _memberSheet.Cell(cRowV, 8).Value = 0
                        _memberSheet.Cell(cRowV, 9).Value = 0
                        _memberSheet.Cell(cRowV, 10).Value = 0
                        _memberSheet.Cell(cRowV, 11).Value = 0
                        _memberSheet.Cell(cRowV, 12).Value = 0
                        _memberSheet.Cell(cRowV, 13).Value = CLA.MinUpliftLoad
                        ' cRowV moves on after pilot 1, so that pilot 2, when written, lands
                        ' directly below it.
                        cRowV += 1

                        ' Pilot 2 is written only when both its names differ from GetText0(). The
                        ' single-pilot path never assigns them in this method.
                        If CLA.Insl_TipLabel_2PS_PLSName <> Resources.StringTable.GetText0() And CLA.NodeAttach_2PS_PLSName <> Resources.StringTable.GetText0() Then
                            ' The pilot 2 row repeats pilot 1's layout with the 2PS names, which
                            ' name the mirrored node.
                            _memberSheet.Cell(cRowV, 1).Value = CLA.Insl_TipLabel_2PS_PLSName
                            _memberSheet.Cell(cRowV, 2).Value = CLA.NodeAttach_2PS_PLSName
                            _memberSheet.Cell(cRowV, 3).Value = CLA.Insl_TipLabel_2PS_PLSName
                            _memberSheet.Cell(cRowV, 4).Value = String.Format(Resources.StringTable.GetText270(), CLA.ConductorClearance.ClearanceName)
                            _memberSheet.Cell(cRowV, 5).Value = CLA.ConductorClearance.MinSwing
                            _memberSheet.Cell(cRowV, 6).Value = CLA.ConductorClearance.MaxSwing
                            _memberSheet.Cell(cRowV, 7).Value = 0
                            _memberSheet.Cell(cRowV, 8).Value = 0
                            _memberSheet.Cell(cRowV, 9).Value = 0
                            _memberSheet.Cell(cRowV, 10).Value = 0
                            _memberSheet.Cell(cRowV, 11).Value = 0
                            _memberSheet.Cell(cRowV, 12).Value = 0
                            _memberSheet.Cell(cRowV, 13).Value = CLA.MinUpliftLoad
                            ' After the last clearance, cRowV minus 1 equals the number of member
                            ' rows this method wrote.
                            cRowV += 1
                        End If
                    End If
                End If
            Next
        End If
    End Sub
End Class
End Namespace
