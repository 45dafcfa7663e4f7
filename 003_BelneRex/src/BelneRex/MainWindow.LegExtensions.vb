' Handles the window's edits to extension panels and leg combinations, keeping panel rows, leg
' combination rows and each panel's UsingFlag count in step. A new pattern on a panel resets its
' body slope inputs and gives it a code whose leading character matches its new type. For a leg it
' can also add a leg combination by raising TxtLegComb's LostFocus. The leg combination count
' handler grows or shrinks LegCombsList, taking one use off each removed corner's panel, while
' each corner selection moves one use from the old panel to the new one. The shared flags
' BlockHandlers, IsOpeningFile, NewLegCode and NumericUpDownRoute route or suppress handlers
' during changes made in code.
Imports System.Windows
Imports System.Windows.Controls
Imports AlreTor
Imports MemberTopology
Imports PanelsInfo = AlreTor.PanelsInfo

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Legs/Extensions Inputs"
    'Button new extn-----------------------------------------------------------------
    Private Sub CmbExtnPanel_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        ' Runs when a new pattern is chosen in an extension panel row. It exits while a file is
        ' loading, while handlers are blocked, or when the grid has no valid current cell, because
        ' the row to change is found from that cell.
        If IsOpeningFile Or BlockHandlers Then Exit Sub
        If AppGlobals.ViewModel Is Nothing Then Exit Sub
        If Not ExtnPanelsGrid.CurrentCell.IsValid Then Exit Sub
        Dim ExtnPanelcode As String
        Dim CmbExtnPanel As System.Windows.Controls.ComboBox = DirectCast(sender, System.Windows.Controls.ComboBox)
        If CmbExtnPanel IsNot Nothing Then
            ' The new panel type comes from the pattern list entry whose PanelPattern equals the
            ' selected value. That type then decides which code character the row must carry.
            Dim NewPanelType As String = AppGlobals.ViewModel.FullExtensionsNamesList.FirstOrDefault(Function(pa)
                                                                                                         Return pa.PanelPattern = CmbExtnPanel.SelectedValue
                                                                                                     End Function).PanelType
            With TryCast(CmbExtnPanel.DataContext, MainViewModel.PanelGrid)
                'check if changes lead to losing of existing body slope point:
                If .UsingFlag > 0 Then
                    ' VB's And binds tighter than Or, so each line is one case: the character for
                    ' the new type is missing from the current code (LegChar, HgrChar, GirChar, or
                    ' FacChar for any other type), which means a new code would be issued. A panel
                    ' whose UsingFlag is above zero is still referenced by leg combination
                    ' corners, so the change is refused.
                    If NewPanelType = pLeg And Not .ExtnPanelCode.Contains(LegChar) _
                        Or
                             NewPanelType = pHgr And Not .ExtnPanelCode.Contains(HgrChar) _
                            Or
                             NewPanelType = pGir And Not .ExtnPanelCode.Contains(GirChar) _
                            Or
                             NewPanelType <> pLeg And NewPanelType <> pHgr And NewPanelType <> pGir And Not .ExtnPanelCode.Contains(FacChar) Then

                        MsgBox(.PanelPattern & "j " & .ExtnPanelCode & " is being used in " & .UsingFlag & " location(s) and type change will break connections and patterns" & vbNewLine & "Please choose another new pattern, refresh view & try again!", MsgBoxStyle.Exclamation, MsgBoxCaption)
                        ' The selection is put back to the combo's Text while BlockHandlers is
                        ' set, so the reverting change does not run this handler again.
                        BlockHandlers = True
                        CmbExtnPanel.SelectedValue = CmbExtnPanel.Text
                        BlockHandlers = False
                        Exit Sub
                    End If
                End If

                AppGlobals.ViewModel.IsSaveChanges = False
                ' The row is taken from ExtnPanelsList at the index of the current grid item,
                ' which relies on the grid's items being in the same order as that list.
                Dim ExtnPanel As MainViewModel.PanelGrid = AppGlobals.ViewModel.ExtnPanelsList(ExtnPanelsGrid.Items.IndexOf(ExtnPanelsGrid.CurrentCell.Item))
                With ExtnPanel
                    ' A body slope set for the old pattern no longer applies. The slope point, its
                    ' candidate nodes (the panel's unpinned nodes), the add flag and the four
                    ' slope values are all reset in both the controls and the model.
                    CmbExtnBodySlopePoint.SelectedValue = emptycode
                    .BodySlopeNode = emptycode
                    BlockHandlers = True
                    AppGlobals.ViewModel.CmbExtnBodySlopeNodes = New System.Collections.ObjectModel.ObservableCollection(Of Pat_Node)(.AllNodes.Where(Function(q) Not q.IsPinned))
                    BlockHandlers = False

                    ChkExtnAddBodySlope.IsChecked = False
                    .IsBodySlopeAdded = False  'May need to delete and if added so will remove

                    TxtExtnSlopeWidTran.Text = DefValue
                    .BodySlopeWidTran = DefValue
                    TxtExtnSlopeHgtTran.Text = DefValue
                    .BodySlopeHgtTran = DefValue
                    TxtExtnSlopeWidLong.Text = DefValue
                    .BodySlopeWidLong = DefValue
                    TxtExtnSlopeHgtLong.Text = DefValue
                    .BodySlopeHgtLong = DefValue

                    .PanelPattern = CmbExtnPanel.SelectedItem

                    ' These are the defaults for the face case: both girder width cells locked,
                    ' height and additional inputs open. The branches below override them for each
                    ' type.
                    .GirderTranCellDisable = True
                    .GirderLongCellDisable = True
                    .HeightCellDisable = False
                    .ExtnAddlInputsCellDisable = False

                    DirectCast(ExtnPanel, PanelsInfo).PanelType = NewPanelType
                    If NewPanelType = pLeg Then
                        ' A code is only issued when the current one lacks LegChar, so switching
                        ' between two leg patterns keeps the code. The loop tries LegChar followed
                        ' by 1, 2, 3 and so on, and stops at the first code no row uses; with 1
                        ' and 2 taken it yields 3.
                        If InStr(.ExtnPanelCode, LegChar) = 0 Then
                            Dim n As Integer = 1

                            Do
                                ExtnPanelcode = LegChar & n
                                n += 1
                            Loop While AppGlobals.ViewModel.ExtnPanelsList.Any(
                                Function(q)
                                    Return q.ExtnPanelCode = ExtnPanelcode
                                End Function)
                            .ExtnPanelCode = ExtnPanelcode
                            .WidthOfGirderTran = Nothing  'Reset to avoid hasdefinedvalue error (since could have been both gird & leg)
                            .WidthOfGirderLong = Nothing  'Reset to avoid hasdefinedvalue error (since could have been both girder & leg)

                            'leg has no height in models and no add'l inputs or body slope options
                            If AppGlobals.ViewModel.AddNewLegComb Then
                                ' Code lists are rebuilt before the count changes because both
                                ' TxtLegComb handlers reject a positive count while
                                ' LegExtensionsCodesList is empty.
                                RebuildCodeLists()

                                Dim IsOpeningFileSaved As Boolean = IsOpeningFile
                                ' NewLegCode makes the rows that TxtLegComb_LostFocus appends use
                                ' this code at all four corners. It is cleared again once that
                                ' handler returns.
                                NewLegCode = ExtnPanelcode
                                IsOpeningFile = True 'To avoid running twice code implmented by lost focus event at end of sub
                                ' nLegCombs is raised before LostFocus is raised. With
                                ' IsOpeningFile set, the handler reads this same value from
                                ' TxtLegComb.Value, sees no drop, and appends the one row that
                                ' LegCombsList is now short.
                                AppGlobals.ViewModel.nLegCombs += 1
                                TxtLegComb.Value = AppGlobals.ViewModel.nLegCombs
                                ' RaiseEvent runs TxtLegComb_LostFocus synchronously, so the new
                                ' row exists before the flags are restored below.
                                TxtLegComb.RaiseEvent(New RoutedEventArgs(UIElement.LostFocusEvent))
                                IsOpeningFile = IsOpeningFileSaved
                                NewLegCode = emptycode
                            End If
                        End If

                    ElseIf NewPanelType = pHgr Then
                        If InStr(.ExtnPanelCode, HgrChar) = 0 Then
                            Dim n As Integer = 1

                            Do
                                ExtnPanelcode = HgrChar & n
                                n += 1
                            Loop While AppGlobals.ViewModel.ExtnPanelsList.Any(
                                Function(q)
                                    Return q.ExtnPanelCode = ExtnPanelcode
                                End Function)
                            .ExtnPanelCode = ExtnPanelcode

                        End If
                        ' Girder width cells are opened and additional inputs closed; the height
                        ' cell stays editable.
                        .GirderTranCellDisable = False
                        .GirderLongCellDisable = False
                        .ExtnAddlInputsCellDisable = True

                    ElseIf NewPanelType = pGir Then
                        If InStr(.ExtnPanelCode, GirChar) = 0 Then
                            Dim n As Integer = 1

                            Do
                                ExtnPanelcode = GirChar & n
                                n += 1
                            Loop While AppGlobals.ViewModel.ExtnPanelsList.Any(
                                Function(q)
                                    Return q.ExtnPanelCode = ExtnPanelcode
                                End Function)
                            .ExtnPanelCode = ExtnPanelcode
                            .WidthOfGirderTran = Nothing  'Reset to avoid hasdefinedvalue error (since could have been both girder & fac)
                            .WidthOfGirderLong = Nothing  'Reset to avoid hasdefinedvalue error (since could have been both girder & fac)
                        End If
                        ' This type takes no height, so the cell is locked and shows DblHyphen
                        ' with a value of 0.
                        .HeightCellDisable = True
                        .ExtnAddlInputsCellDisable = True
                        .StrPanelHeight = DblHyphen
                        .PanelHeight = 0
                    Else
                        ' Any other type is treated as a face and gets a FacChar code by the same
                        ' search for the first unused number.
                        If InStr(.ExtnPanelCode, FacChar) = 0 Then
                            Dim n As Integer = 1

                            Do
                                ExtnPanelcode = FacChar & n
                                n += 1
                            Loop While AppGlobals.ViewModel.ExtnPanelsList.Where(
                                Function(q)
                                    Return q.ExtnPanelCode = ExtnPanelcode
                                End Function).Any
                            .ExtnPanelCode = ExtnPanelcode
                            .WidthOfGirderTran = Nothing  'Reset to avoid hasdefinedvalue error
                            .WidthOfGirderLong = Nothing  'Reset to avoid hasdefinedvalue error
                        End If
                    End If

                End With
                ' These rebuilds run after the row's final code and type are set. Geometry is only
                ' rebuilt when both slopes and tower combinations exist.
                RebuildCodeLists()
                RebuildExtensionPanels()

                Dim AnySlopes As Boolean = AppGlobals.ViewModel.SlopesList.Any 'Check if any slopes are available
                If AnySlopes And AppGlobals.ViewModel.TowCombsList.Any Then
                    RebuildGeometry(True)
                End If

            End With
        End If
    End Sub

    Private Sub ExtnPanelsGrid_CellEditEnding(sender As Object, e As DataGridCellEditEndingEventArgs)
        If ((BlockHandlers) OrElse AppGlobals.ViewModel Is Nothing) Then Exit Sub
        ' Only committed edits mark the model unsaved or trigger rebuilds; cancelled edits are
        ' ignored.
        If e.EditAction = DataGridEditAction.Commit Then
            AppGlobals.ViewModel.IsSaveChanges = False
            If TypeOf e.Column Is DataGridBoundColumn Then
                Dim col = TryCast(e.Column, DataGridBoundColumn)

                Dim bndg As System.Windows.Data.Binding = TryCast(col.Binding, System.Windows.Data.Binding)
                Dim boundPropertyName As String = bndg.Path.Path

                ' Only an edit to the column bound to UsedInColName leads to a code list rebuild.
                If boundPropertyName = UsedInColName Then
                    RebuildCodeLists()
                End If
            End If
            ' CellEditEnding is raised before the edited value is written to the bound row, so the
            ' leg combination report is queued on the dispatcher to run after the commit.
            Dispatcher.BeginInvoke(New Action(AddressOf ReportUnsupportedLegCombs))
        End If
    End Sub

    Private Sub FlyOutExtnAddlInputs_IsOpenChanged(sender As Object, e As RoutedEventArgs)
        If FlyOutExtnAddlInputs.IsOpen Then
        End If
    End Sub

    Private Sub ExtnAddlInputs_Click(sender As Object, e As RoutedEventArgs)
        If BlockHandlers OrElse AppGlobals.ViewModel Is Nothing Then Exit Sub
        ' The clicked row's code is kept in ExtnPanelSelectedCode, and the matching ExtnPanelsList
        ' entry becomes ExtnPanelSelected, whose values the flyout shows.
        ExtnPanelSelectedCode = TryCast(DirectCast(sender, System.Windows.Controls.Button).DataContext, MainViewModel.PanelGrid).ExtnPanelCode
        AppGlobals.ViewModel.ExtnPanelSelected = AppGlobals.ViewModel.ExtnPanelsList.FirstOrDefault(Function(pa) pa.ExtnPanelCode = ExtnPanelSelectedCode)
        ' A left margin equal to the main flyout's current width places this flyout beside it. The
        ' tow combination flyout is closed so that the two do not show at once.
        FlyOutExtnAddlInputs.Margin = New System.Windows.Thickness(MainFlyOutInput.ActualWidth, 0, 0, 0)
        'Moves flyout to the left of the main flyin
        FlyOutExtnAddlInputs.IsOpen = True
        FlyOutTowCombInputs.IsOpen = False
        TxtBlkExtnPanelID.Text = Resources2.ResourceStrings.Ey() & ExtnPanelSelectedCode                'Make sure it matches the button selected
        ' BlockHandlers is raised before the controls are filled, so handlers guarded by it exit
        ' early on these changes made in code.
        BlockHandlers = True
        With AppGlobals.ViewModel.ExtnPanelSelected

            If .IsBodySlopeAdded Then
                ChkExtnAddBodySlope.IsChecked = True
                ' With a body slope, the candidate points are nodes whose Name matches the Like
                ' pattern *ExtendedNodes*. Each value box shows the stored value, or DefValue when
                ' that value is emptycode.
                AppGlobals.ViewModel.CmbExtnBodySlopeNodes = New System.Collections.ObjectModel.ObservableCollection(Of Pat_Node)(.AllNodes.Where(Function(q) q.Name Like "*ExtendedNodes*"))
                CmbExtnBodySlopePoint.SelectedValue = AppGlobals.ViewModel.ExtnPanelSelected.BodySlopeNode

                TxtExtnSlopeWidTran.Text = If(.BodySlopeWidTran <> emptycode, .BodySlopeWidTran, DefValue)
                TxtExtnSlopeHgtTran.Text = If(.BodySlopeHgtTran <> emptycode, .BodySlopeHgtTran, DefValue)
                TxtExtnSlopeWidLong.Text = If(.BodySlopeWidLong <> emptycode, .BodySlopeWidLong, DefValue)
                TxtExtnSlopeHgtLong.Text = If(.BodySlopeHgtLong <> emptycode, .BodySlopeHgtLong, DefValue)
            Else
                ChkExtnAddBodySlope.IsChecked = False

                CmbExtnBodySlopePoint.SelectedValue = emptycode

                ' Without a body slope, the controls and the model are both set to DefValue, so
                ' they agree the next time the flyout opens.
                TxtExtnSlopeWidTran.Text = DefValue
                .BodySlopeWidTran = DefValue
                TxtExtnSlopeHgtTran.Text = DefValue
                .BodySlopeHgtTran = DefValue
                TxtExtnSlopeWidLong.Text = DefValue
                .BodySlopeWidLong = DefValue
                TxtExtnSlopeHgtLong.Text = DefValue
                .BodySlopeHgtLong = DefValue
            End If
        End With

    End Sub
    'Leg leg comb  -----------------
    Private Sub TxtLegComb_ValueChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Double?))
        ' A positive count is forced back to 0 while no leg extension codes exist. For example,
        ' with LegExtensionsCodesList empty, stepping to 1 resets to 0; once any code exists, the
        ' value is left alone.
        If BlockHandlers OrElse AppGlobals.ViewModel Is Nothing Then Exit Sub
        Dim IsChanged As Boolean? = e.NewValue > 0
        IsChanged = If(AppGlobals.ViewModel.LegExtensionsCodesList.Count = 0, IsChanged, False) 'and zero if legextns list is not yet established (not important which comes first or where used)
        If IsChanged Then TxtLegComb.Value = 0
    End Sub
    Private Sub TxtLegComb_LostFocus(sender As Object, e As RoutedEventArgs)
        'The lost focus event because I couldn't get value changed event to only trigger following code when needed (would always be closed by valuechanged even if current value was zero with negative clicked)
        If BlockHandlers OrElse AppGlobals.ViewModel Is Nothing Then Exit Sub
        Dim nLegCombs_New As Integer 'since either text could has changed of numericupdown buttons clicked
        ' The new count comes from Value while a file is loading or when focus left the text part.
        ' It comes from Tag when NumericUpDownRoute was set, and that flag is then cleared. In any
        ' other case the handler does nothing.
        If IsOpeningFile Or TypeOf e.OriginalSource Is System.Windows.Controls.TextBox Then
            nLegCombs_New = TxtLegComb.Value
        ElseIf NumericUpDownRoute Then
            nLegCombs_New = TxtLegComb.Tag
            NumericUpDownRoute = False
        Else
            Exit Sub
        End If
        ' This repeats the rule of TxtLegComb_ValueChanged with a message, restoring the stored
        ' count.
        If AppGlobals.ViewModel.LegExtensionsCodesList.Count = 0 And nLegCombs_New > 0 Then
            MsgBox("Cannot set legcombs since no leg panels have been defined", MsgBoxStyle.Information, "Tower Geometry")
            TxtLegComb.Value = AppGlobals.ViewModel.nLegCombs
            Exit Sub
        End If
        If AppGlobals.ViewModel.nLegCombs <> nLegCombs_New Then
            AppGlobals.ViewModel.IsSaveChanges = False  'Assume a change is being made
        End If
        If GridLegComb IsNot Nothing Then
            ' When the count shrinks, the Yes/No prompt comes first. The rows to be removed, from
            ' the last index down to nLegCombs_New, are then checked; for example, cutting 5 rows
            ' to 3 checks indices 4 and 3, and any with UsingFlag above zero cancels the change.
            If AppGlobals.ViewModel.nLegCombs > nLegCombs_New Then
                'Wait until user answers messagebox for saving changes before committing to action:
                'Checks for used panels being deleted if (and to give warning) before actual removal happens below.
                If MsgBoxResult.Yes = ShowYesNoPrompt("remove one or more leg combination repeats that are currently used", AppGlobals.ViewModel.nLegCombs, nLegCombs_New) Then
                    Dim CancelFlag As Boolean = False
                    For i As Integer = AppGlobals.ViewModel.LegCombsList.Count - 1 To nLegCombs_New Step -1
                        If AppGlobals.ViewModel.LegCombsList(i).UsingFlag > 0 Then
                            MsgBox(AppGlobals.ViewModel.LegCombsList(i).LegCode & " being used in " & AppGlobals.ViewModel.LegCombsList(i).UsingFlag & " location(s) and will be lost if repeats are deleted" & vbNewLine & "Please try again!", MsgBoxStyle.Exclamation, MsgBoxCaption)
                            CancelFlag = True
                            Exit For
                        End If
                    Next
                    If Not CancelFlag Then
                        GoTo ChangeLegCombs
                    End If
                End If

                'No is chosen or a used repeat would be lost
                If TypeOf e.OriginalSource Is System.Windows.Controls.TextBox Then
                    TxtLegComb.Value = AppGlobals.ViewModel.nLegCombs 'Set value back or it will stay as one less than original count
                    Exit Sub
                ElseIf TypeOf e.OriginalSource Is MahApps.Metro.Controls.NumericUpDown Then
                    TxtLegComb.Value = AppGlobals.ViewModel.nLegCombs + 1
                    Exit Sub
                Else
                    Exit Sub
                End If
            End If
ChangeLegCombs:
            ' This point is reached after Yes with no used row in the removed range, or directly
            ' when the count does not drop.
            AppGlobals.ViewModel.nLegCombs = nLegCombs_New 'Since can only get here by answering yes to modify or no is not checked

            If AppGlobals.ViewModel.LegCombsList.Count < AppGlobals.ViewModel.nLegCombs Then
                ' Each added row gets its ID from the incremented UniqueLegCombID, so IDs are not
                ' reused after deletions; going from 2 rows to 4 with UniqueLegCombID at 7 gives
                ' IDs ending in 8 and 9. All four corners take NewLegCode when it is set, else the
                ' first leg extension code. That code exists because the empty-list check above
                ' stops any positive count.
                For i As Integer = AppGlobals.ViewModel.LegCombsList.Count + 1 To AppGlobals.ViewModel.nLegCombs
                    UniqueLegCombID += 1
                    AppGlobals.ViewModel.LegCombsList.Add(New MainViewModel.LegCombGrid(LegCombStr & UniqueLegCombID) With {.Corner1 = If(NewLegCode <> emptycode, NewLegCode, AppGlobals.ViewModel.LegExtensionsCodesList(0)), .Corner2 = If(NewLegCode <> emptycode, NewLegCode, AppGlobals.ViewModel.LegExtensionsCodesList(0)), .Corner3 = If(NewLegCode <> emptycode, NewLegCode, AppGlobals.ViewModel.LegExtensionsCodesList(0)), .Corner4 = If(NewLegCode <> emptycode, NewLegCode, AppGlobals.ViewModel.LegExtensionsCodesList(0))})
                Next
            ElseIf AppGlobals.ViewModel.LegCombsList.Count > AppGlobals.ViewModel.nLegCombs Then
                ' Rows are removed from the end so the lower indices stay valid. Each removed
                ' row's four corners give one use back through their panels' UsingFlag.
                For i As Integer = AppGlobals.ViewModel.LegCombsList.Count - 1 To AppGlobals.ViewModel.nLegCombs Step -1

                    'Delete/reduce the using flag of extension(s) located at corner:
                    Dim index = i
                    Dim LegExtn1 = AppGlobals.ViewModel.ExtnPanelsList.Where(Function(d1) d1.ExtnPanelCode = AppGlobals.ViewModel.LegCombsList(index).Corner1).FirstOrDefault
                    If LegExtn1 IsNot Nothing Then LegExtn1.UsingFlag -= 1
                    Dim LegExtn2 = AppGlobals.ViewModel.ExtnPanelsList.Where(Function(d2) d2.ExtnPanelCode = AppGlobals.ViewModel.LegCombsList(index).Corner2).FirstOrDefault
                    If LegExtn2 IsNot Nothing Then LegExtn2.UsingFlag -= 1
                    Dim LegExtn3 = AppGlobals.ViewModel.ExtnPanelsList.Where(Function(d3) d3.ExtnPanelCode = AppGlobals.ViewModel.LegCombsList(index).Corner3).FirstOrDefault
                    If LegExtn3 IsNot Nothing Then LegExtn3.UsingFlag -= 1
                    Dim LegExtn4 = AppGlobals.ViewModel.ExtnPanelsList.Where(Function(d4) d4.ExtnPanelCode = AppGlobals.ViewModel.LegCombsList(index).Corner4).FirstOrDefault
                    If LegExtn4 IsNot Nothing Then LegExtn4.UsingFlag -= 1

                    AppGlobals.ViewModel.LegCombsList.RemoveAt(index)

                Next
            End If

            RebuildTowerGeometry()
        Else
            ' Without the leg combination grid, the count is held at 0.
            TxtLegComb.Value = 0
        End If
        RebuildCodeLists()
    End Sub

    ''' <summary>
    ''' Runs when a corner's panel is chosen in a leg combination row, keeping each panel's
    ''' UsingFlag equal to the number of corners that reference it. The code held in Text is treated
    ''' as the old choice and loses one use; the selected item gains one.
    ''' </summary>
    Private Sub CmbLegExtn_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If BlockHandlers OrElse AppGlobals.ViewModel Is Nothing Then Exit Sub
        Dim CmbLegExtn As System.Windows.Controls.ComboBox = TryCast(sender, System.Windows.Controls.ComboBox)
        Dim LegComb As MainViewModel.LegCombGrid = TryCast(CmbLegExtn.DataContext, MainViewModel.LegCombGrid)

        If CmbLegExtn IsNot Nothing And LegComb IsNot Nothing Then
            Dim PrevExtn As MainViewModel.PanelGrid
            If CmbLegExtn.Text <> emptycode Then
                ' Like is a pattern match, so codes are compared by VB wildcard rules rather than
                ' plain equality.
                PrevExtn = AppGlobals.ViewModel.ExtnPanelsList.Where(Function(q) q.ExtnPanelCode Like CmbLegExtn.Text).FirstOrDefault

                If PrevExtn IsNot Nothing Then       'Reduce the number of times the previous panel is being used
                    PrevExtn.UsingFlag -= 1
                End If
            End If
            Dim NewLegExtn As MainViewModel.PanelGrid = AppGlobals.ViewModel.ExtnPanelsList.Where(Function(q) q.ExtnPanelCode Like CmbLegExtn.SelectedItem).FirstOrDefault

            If NewLegExtn IsNot Nothing Then
                NewLegExtn.UsingFlag += 1
            End If

            ' The report is queued so that it runs after the selection reaches the bound row, and
            ' it is skipped while a file is loading.
            If Not IsOpeningFile Then Dispatcher.BeginInvoke(New Action(AddressOf ReportUnsupportedLegCombs))      'Need to get into the data model & tower first or problems.

        End If
    End Sub
#End Region


End Class

End Namespace
