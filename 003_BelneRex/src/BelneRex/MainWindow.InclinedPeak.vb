' Event handlers for the panel, beam and inclined-peak settings of the tower editor, each writing
' into the panel picked by SlopesList(SlopeSelected).PanelsList(PanelSelected) and then calling
' RebuildTowerGeometry or UpdateInnerPanels. Every handler exits at once while BlockHandlers is
' set or no ViewModel exists, and some handlers set BlockHandlers themselves while they refill
' bound collections. Text boxes share one convention: the uiValueRemoved.NoData text means the
' value was removed and is shown gray, NULL_VALUE is turned into 0, and numeric text is rewritten
' by FormatDecimalTrimmed and shown black. Peak distances are stored as the number text followed
' by a Left or Right marker from UnequalPeak, taken from a radio pair.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports MemberTopology
Imports AlreTor
Imports AlreTor.Pat_Enums
Imports PatGen.Modules.Enums
Imports BelneRex.TowerDivideCalculation

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Event Handlers"

    ''' <summary>
    ''' Stores the kink width as formatted text, or the NoData marker when the box holds it.
    ''' Non-numeric text is left as typed and nothing is stored, but the geometry is still rebuilt.
    ''' Unlike the handlers below, it does not clear IsSaveChanges.
    ''' </summary>
    Private Sub TxtKinkWidth_LostFocus(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub
        If TxtKinkWidth.Text <> Pat_Enums.uiValueRemoved.NoData Then
            ' An entry of NULL_VALUE becomes 0, so it passes the numeric check and is stored as a
            ' zero width.
            If TxtKinkWidth.Text = NULL_VALUE Then TxtKinkWidth.Text = 0
            If IsNumericText(TxtKinkWidth.Text) Then
                TxtKinkWidth.Text = FormatDecimalTrimmed(CDec(TxtKinkWidth.Text))
                TxtKinkWidth.Foreground = Brushes.Black
                AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).KinkWidth = TxtKinkWidth.Text
            End If
        Else
            AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).KinkWidth = Pat_Enums.uiValueRemoved.NoData
            TxtKinkWidth.Text = Pat_Enums.uiValueRemoved.NoData
            TxtKinkWidth.Foreground = Brushes.Gray
        End If
        ' Runs on every path, including non-numeric input that stored nothing.
        RebuildTowerGeometry()
    End Sub

    Private Sub TxtPeakDist_LostFocus(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub

        ' IsSaveChanges is cleared before validation, so even rejected input clears it.
        AppGlobals.ViewModel.IsSaveChanges = False
        If TxtPeakDist.Text <> Pat_Enums.uiValueRemoved.NoData Then
            If TxtPeakDist.Text = NULL_VALUE Then TxtPeakDist.Text = 0
            If IsNumeric(TxtPeakDist.Text) Then
                TxtPeakDist.Text = FormatDecimalTrimmed(CDec(TxtPeakDist.Text))
                TxtPeakDist.Foreground = Brushes.Black
                ' The distance and side are packed into one value. For example, text "1.5" with
                ' RdoUnequalLeft checked stores "1.5" followed by the Left marker, and with the
                ' other radio it gets the Right marker. RdoBeam_CheckedChanged and
                ' HorizontalValue_LostFocus write the same UnequalPeak property in the same way.
                AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).UnequalPeak = If(RdoUnequalLeft.IsChecked, TxtPeakDist.Text & Pat_Enums.UnequalPeak.Left, TxtPeakDist.Text & Pat_Enums.UnequalPeak.Right)
            End If
        Else
            AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).UnequalPeak = Pat_Enums.uiValueRemoved.NoData
            TxtPeakDist.Text = Pat_Enums.uiValueRemoved.NoData
            TxtPeakDist.Foreground = Brushes.Gray
        End If
        RebuildTowerGeometry()
    End Sub

    ''' <summary>
    ''' Sets the panel's long or short direction, rebuilds the geometry, and then refills the node
    ''' combos of each cross arm the panel has.
    ''' </summary>
    Private Sub PanelDirection_CheckedChanged(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub

        AppGlobals.ViewModel.IsSaveChanges = False
        AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).IsLongDirection = RdoLongDirec.IsChecked
        ' The rebuild runs before AllNodes is read below, so the combos list the nodes of the
        ' rebuilt panel.
        RebuildTowerGeometry()

        Dim sel_panel = AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
        If sel_panel.WithLeftCrossArm Then
            'Fill the left grid nodes in Crossarm com boxes
            BlockHandlers = True
            ' BlockHandlers is raised only while the bound collection is swapped. Handlers fired
            ' by the rebinding then exit early and do not write into the panel.
            AppGlobals.ViewModel.CmbLeftBodyNodes = New ObservableCollection(Of Pat_Node)((From n As Pat_Node In sel_panel.AllNodes Where n.NodeType = Pat_Enums.NodeType.Body))
            BlockHandlers = False
            ' A default is chosen only when the combo has no current selection. If the stored name
            ' is not among the body nodes, the first body node is stored instead. For example,
            ' with body nodes B1, B2 and B3 and a stored "X", LeftCABody1P becomes B1.
            If AppGlobals.ViewModel.CmbLeftBodyNodes.Any And (CmbLCABP1.SelectedValue Is Nothing) Then
                If Not AppGlobals.ViewModel.CmbLeftBodyNodes.Any(Function(v) v.Name = sel_panel.LeftCABody1P) Then sel_panel.LeftCABody1P = AppGlobals.ViewModel.CmbLeftBodyNodes(0).Name
                CmbLCABP1.SelectedValue = sel_panel.LeftCABody1P
            End If

            ' The second point needs at least two body nodes and falls back to the second node in
            ' the list. With a single body node this combo is left unselected.
            If AppGlobals.ViewModel.CmbLeftBodyNodes.Count > 1 And (CmbLCABP2.SelectedValue Is Nothing) Then
                If Not AppGlobals.ViewModel.CmbLeftBodyNodes.Any(Function(v) v.Name = sel_panel.LeftCABody2P) Then sel_panel.LeftCABody2P = AppGlobals.ViewModel.CmbLeftBodyNodes(1).Name
                CmbLCABP2.SelectedValue = sel_panel.LeftCABody2P
            End If
        End If
        If sel_panel.WithRightCrossArm Then
            'Fill the right grid nodes in Crossarm com boxes
            BlockHandlers = True
            ' The right side follows the same steps as the left, working from the same body-node
            ' filter on AllNodes.
            AppGlobals.ViewModel.CmbRightBodyNodes = New ObservableCollection(Of Pat_Node)((From n As Pat_Node In sel_panel.AllNodes Where n.NodeType = Pat_Enums.NodeType.Body))
            BlockHandlers = False
            If AppGlobals.ViewModel.CmbRightBodyNodes.Any And (CmbRCABP1.SelectedValue Is Nothing) Then
                If Not AppGlobals.ViewModel.CmbRightBodyNodes.Any(Function(v) v.Name = sel_panel.RightCABody1P) Then sel_panel.RightCABody1P = AppGlobals.ViewModel.CmbRightBodyNodes(0).Name
                CmbRCABP1.SelectedValue = sel_panel.RightCABody1P
            End If

            If AppGlobals.ViewModel.CmbRightBodyNodes.Count > 1 And (CmbRCABP2.SelectedValue Is Nothing) Then
                If Not AppGlobals.ViewModel.CmbRightBodyNodes.Any(Function(v) v.Name = sel_panel.RightCABody2P) Then sel_panel.RightCABody2P = AppGlobals.ViewModel.CmbRightBodyNodes(1).Name
                CmbRCABP2.SelectedValue = sel_panel.RightCABody2P
            End If
        End If
        If sel_panel.WithBackCrossArm Then
            'Fill the back grid nodes in Crossarm com boxes
            BlockHandlers = True
            ' The back side repeats the pattern, using its own collection and BackCABody
            ' properties.
            AppGlobals.ViewModel.CmbBackBodyNodes = New ObservableCollection(Of Pat_Node)((From n As Pat_Node In sel_panel.AllNodes Where n.NodeType = Pat_Enums.NodeType.Body))
            BlockHandlers = False
            If AppGlobals.ViewModel.CmbBackBodyNodes.Any And (CmbBCABP1.SelectedValue Is Nothing) Then
                If Not AppGlobals.ViewModel.CmbBackBodyNodes.Any(Function(v) v.Name = sel_panel.BackCABody1P) Then sel_panel.BackCABody1P = AppGlobals.ViewModel.CmbBackBodyNodes(0).Name
                CmbBCABP1.SelectedValue = sel_panel.BackCABody1P
            End If

            If AppGlobals.ViewModel.CmbBackBodyNodes.Count > 1 And (CmbBCABP2.SelectedValue Is Nothing) Then
                If Not AppGlobals.ViewModel.CmbBackBodyNodes.Any(Function(v) v.Name = sel_panel.BackCABody2P) Then sel_panel.BackCABody2P = AppGlobals.ViewModel.CmbBackBodyNodes(1).Name
                CmbBCABP2.SelectedValue = sel_panel.BackCABody2P
            End If
        End If
        If sel_panel.WithFrontCrossArm Then
            'Fill the front grid nodes in Crossarm com boxes
            BlockHandlers = True
            ' The front side repeats the pattern, using its own collection and FrontCABody
            ' properties.
            AppGlobals.ViewModel.CmbFrontBodyNodes = New ObservableCollection(Of Pat_Node)((From n As Pat_Node In sel_panel.AllNodes Where n.NodeType = Pat_Enums.NodeType.Body))
            BlockHandlers = False
            If AppGlobals.ViewModel.CmbFrontBodyNodes.Any And (CmbFCABP1.SelectedValue Is Nothing) Then
                If Not AppGlobals.ViewModel.CmbFrontBodyNodes.Any(Function(v) v.Name = sel_panel.FrontCABody1P) Then sel_panel.FrontCABody1P = AppGlobals.ViewModel.CmbFrontBodyNodes(0).Name
                CmbFCABP1.SelectedValue = sel_panel.FrontCABody1P
            End If

            If AppGlobals.ViewModel.CmbFrontBodyNodes.Count > 1 And (CmbFCABP2.SelectedValue Is Nothing) Then
                If Not AppGlobals.ViewModel.CmbFrontBodyNodes.Any(Function(v) v.Name = sel_panel.FrontCABody2P) Then sel_panel.FrontCABody2P = AppGlobals.ViewModel.CmbFrontBodyNodes(1).Name
                CmbFCABP2.SelectedValue = sel_panel.FrontCABody2P
            End If
        End If
        ' BlockHandlers ends False on exit whichever cross arms were present.
        BlockHandlers = False

    End Sub

    ''' <summary>
    ''' One handler serves several text boxes. Each box's Name must equal the control name its
    ''' branch compares tx.Name with through NameOf. Renaming either side silently drops the
    ''' edit.
    ''' </summary>
    Private Sub HorizontalValue_LostFocus(sender As Object, e As RoutedEventArgs)
        ' Works on the text box that raised the event, then branches on its Name to pick which
        ' panel property to write.
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub

        Dim tx = TryCast(sender, TextBox)
        If tx Is Nothing Then Exit Sub
        Dim sel_panel = AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
        If tx.Text <> Pat_Enums.uiValueRemoved.NoData Then
            ' NULL_VALUE is turned into 0 and numeric text is reformatted. If the text is still
            ' not numeric, nothing is stored and the box keeps the typed text.
            If tx.Text = NULL_VALUE Then tx.Text = 0
            If IsNumeric(tx.Text) Then
                tx.Text = FormatDecimalTrimmed(CDec(tx.Text))
            End If
            ' And binds tighter than Or, so the InStr name checks only apply to the NoData
            ' alternative. The numeric test on its own lets every listed box through.
            If IsNumericText(tx.Text) Or tx.Text = Pat_Enums.uiValueRemoved.NoData And (InStr(tx.Name, NameOf(TxtBWTLen)) Or InStr(tx.Name, NameOf(TxtP4Length)) Or InStr(tx.Name, NameOf(TxtP4Height))) Then
                If tx.Name = NameOf(TxtBWTLen) Then
                    ' The beam width length and the P4 and beam-height values are converted to
                    ' numbers, while the kink and BWT height values are stored as text.
                    sel_panel.BWTLength = CDbl(tx.Text)
                    ' Some fields also call CopyPanelProperties with a fixed key and -1, -1. Each
                    ' key is paired with the field it follows: RdoCARBP with BWTLen, RdoBMHandle
                    ' with BMHShift, and RdoWTHandle with BWTHgt.
                    CopyPanelProperties("RdoCARBP", -1, -1)
                ElseIf tx.Name = NameOf(TxtP4Length) Then
                    sel_panel.P4Length = CDec(tx.Text)
                ElseIf tx.Name = NameOf(TxtP4Height) Then
                    sel_panel.P4Height = CDec(tx.Text)
                ElseIf tx.Name = NameOf(TxtBHeight) Then
                    sel_panel.BMHeight = CDec(tx.Text)
                ElseIf tx.Name = NameOf(TxtBMHShift) Then
                    sel_panel.BMHShift = CDec(tx.Text)
                    CopyPanelProperties("RdoBMHandle", -1, -1)
                ElseIf tx.Name = NameOf(TxtHorzKinkHgt) Then
                    sel_panel.KinkHeight = tx.Text
                    TxtHorzKinkHgt.Foreground = Brushes.Black
                ElseIf tx.Name = NameOf(TxtHorzKinkWid) Then
                    sel_panel.KinkWidth = tx.Text
                    TxtHorzKinkWid.Foreground = Brushes.Black
                ElseIf tx.Name = NameOf(TxtBWTHgt) Then
                    sel_panel.BWTHeight = tx.Text
                    TxtBWTHgt.Foreground = Brushes.Black
                    CopyPanelProperties("RdoWTHandle", -1, -1)
                ElseIf tx.Name = NameOf(TxtBeamPeakDist) Then
                    TxtBeamPeakDist.Foreground = Brushes.Black
                    sel_panel.UnequalPeak = If(RdoBeamLeft.IsChecked, tx.Text & Pat_Enums.UnequalPeak.Left, tx.Text & Pat_Enums.UnequalPeak.Right)
                End If
                ' The geometry is rebuilt once after any branch that stored a value.
                RebuildTowerGeometry()
            End If
        Else
            ' A removed value resets the numeric fields to 0, and their boxes show 0 rather than
            ' NoData. Those branches do not rebuild the geometry here.
            If tx.Name = NameOf(TxtBWTLen) Then
                sel_panel.BWTLength = 0
                tx.Text = 0
                CopyPanelProperties("RdoCARBP", -1, -1)
            ElseIf tx.Name = NameOf(TxtP4Length) Then
                sel_panel.P4Length = 0
                tx.Text = 0
            ElseIf tx.Name = NameOf(TxtP4Height) Then
                sel_panel.P4Height = 0
                tx.Text = 0
            ElseIf tx.Name = NameOf(TxtBHeight) Then
                sel_panel.BMHeight = 0
                tx.Text = 0
            ElseIf tx.Name = NameOf(TxtBMHShift) Then
                sel_panel.BMHShift = 0
                tx.Text = 0
                CopyPanelProperties("RdoBMHandle", -1, -1)
            ElseIf tx.Name = NameOf(TxtHorzKinkHgt) Then
                ' The kink, BWT height and beam peak fields keep the NoData marker, turn gray and
                ' trigger a rebuild.
                sel_panel.KinkHeight = Pat_Enums.uiValueRemoved.NoData
                TxtHorzKinkHgt.Foreground = Brushes.Gray
                TxtHorzKinkHgt.Text = Pat_Enums.uiValueRemoved.NoData
                RebuildTowerGeometry()
            ElseIf tx.Name = NameOf(TxtHorzKinkWid) Then
                sel_panel.KinkWidth = Pat_Enums.uiValueRemoved.NoData
                TxtHorzKinkWid.Foreground = Brushes.Gray
                TxtHorzKinkWid.Text = Pat_Enums.uiValueRemoved.NoData
                RebuildTowerGeometry()
            ElseIf tx.Name = NameOf(TxtBWTHgt) Then
                sel_panel.BWTHeight = Pat_Enums.uiValueRemoved.NoData
                TxtBWTHgt.Foreground = Brushes.Gray
                TxtBWTHgt.Text = Pat_Enums.uiValueRemoved.NoData
                CopyPanelProperties("RdoWTHandle", -1, -1)
                RebuildTowerGeometry()
            ElseIf tx.Name = NameOf(TxtBeamPeakDist) Then
                sel_panel.UnequalPeak = Pat_Enums.uiValueRemoved.NoData
                TxtBeamPeakDist.Foreground = Brushes.Gray
                TxtBeamPeakDist.Text = Pat_Enums.uiValueRemoved.NoData
                RebuildTowerGeometry()
            End If
        End If
        ' Clears only the local reference; the panel object in the ViewModel is not affected.
        sel_panel = Nothing
    End Sub

    ''' <summary>
    ''' Re-encodes the current beam peak distance with the newly checked side. It does not apply the
    ''' NULL_VALUE mapping or reformat the number.
    ''' </summary>
    Private Sub RdoBeam_CheckedChanged(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub

        AppGlobals.ViewModel.IsSaveChanges = False

        If TxtBeamPeakDist.Text <> Pat_Enums.uiValueRemoved.NoData Then
            ' Non-numeric text that is not NoData stores nothing, although the geometry is still
            ' rebuilt below.
            If IsNumeric(TxtBeamPeakDist.Text) Then
                TxtBeamPeakDist.Foreground = Brushes.Black
                AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).UnequalPeak = If(RdoBeamLeft.IsChecked, TxtBeamPeakDist.Text & Pat_Enums.UnequalPeak.Left, TxtBeamPeakDist.Text & Pat_Enums.UnequalPeak.Right)
            End If
        Else
            AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).UnequalPeak = Pat_Enums.uiValueRemoved.NoData
            ' This handler uses LightGray for the removed state, where the text-box handlers use
            ' Gray.
            TxtBeamPeakDist.Foreground = Brushes.LightGray
            TxtBeamPeakDist.Text = Pat_Enums.uiValueRemoved.NoData
        End If
        RebuildTowerGeometry()
    End Sub

    Private Sub InclinedPeak_CheckedChanged(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub

        ' DirectCast throws for a sender that is not a CheckBox, so the following test only
        ' catches a null sender.
        Dim ch = DirectCast(sender, CheckBox)
        If ch Is Nothing Then Exit Sub

        AppGlobals.ViewModel.IsSaveChanges = False
        Dim sel_panel = AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
        If ch.Name = NameOf(ChkLIP) Then
            ' IsChecked is a nullable Boolean, so an indeterminate or null state takes the
            ' unchecked path.
            If ch.IsChecked Then
                sel_panel.WithLeftIP = True
                ' An existing IP grid is reused, so its WindLoadAtTip flag carries into AddIPGrid.
                ' A new Pat_Panel brings that type's default flag.
                If sel_panel.LeftIPGrid Is Nothing Then
                    sel_panel.LeftIPGrid = New Pat_Panel
                End If
                AddIPGrid(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), PanelPositionEnum.LIP, sel_panel.LeftIPGrid.WindLoadAtTip)
            Else
                sel_panel.WithLeftIP = False
                ' Unchecking drops the grid object itself, so its wind-load setting is lost.
                ' Checking again starts from a fresh Pat_Panel.
                sel_panel.LeftIPGrid = Nothing
            End If
        ElseIf ch.Name = NameOf(ChkRIP) Then
            If ch.IsChecked Then
                sel_panel.WithRightIP = True
                If sel_panel.RightIPGrid Is Nothing Then
                    sel_panel.RightIPGrid = New Pat_Panel
                End If
                AddIPGrid(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), PanelPositionEnum.RIP, sel_panel.RightIPGrid.WindLoadAtTip)
            Else
                sel_panel.WithRightIP = False
                sel_panel.RightIPGrid = Nothing
            End If
        End If
        sel_panel = Nothing

        ' Inner panels are refreshed for the current panel and slope on every path, including a
        ' sender that matched neither check box.
        UpdateInnerPanels(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), AppGlobals.ViewModel.SlopesList(SlopeSelected), True)
    End Sub

    ''' <summary>
    ''' The combo's Name must equal LIPName or RIPName. Any other name changes nothing, but
    ''' inner panels are still refreshed.
    ''' </summary>
    Private Sub InclinedPeakName_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub

        ' The combo is taken from e.Source rather than sender. CStr turns the selected item into
        ' the stored name.
        Dim combo = TryCast(e.Source, ComboBox)
        If combo Is Nothing Then Exit Sub
        AppGlobals.ViewModel.IsSaveChanges = False
        Dim sel_panel = AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
        If combo.Name = NameOf(LIPName) Then
            sel_panel.LeftIPName = CStr(combo.SelectedItem)
        ElseIf combo.Name = NameOf(RIPName) Then
            sel_panel.RightIPName = CStr(combo.SelectedItem)
        End If
        sel_panel = Nothing

        UpdateInnerPanels(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), AppGlobals.ViewModel.SlopesList(SlopeSelected), True)

    End Sub

    ''' <summary>
    ''' Applies the wind-load-at-tip flag to one inclined-peak grid, rebuilds it through AddIPGrid,
    ''' and may rebuild the opposite grid too.
    ''' </summary>
    Private Sub InclinedPeakWindLoad_CheckedChanged(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub

        Dim ch = DirectCast(sender, CheckBox)
        If ch Is Nothing Then Exit Sub
        AppGlobals.ViewModel.IsSaveChanges = False
        Dim sel_panel = AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
        With sel_panel
            ' The side is acted on only if its grid exists. Otherwise nothing changes, though
            ' IsSaveChanges has already been cleared.
            If .LeftIPGrid IsNot Nothing AndAlso ch.Name = NameOf(LIPWindLoad) Then
                .LeftIPGrid.WindLoadAtTip = ch.IsChecked
                AddIPGrid(sel_panel, PanelPositionEnum.LIP, ch.IsChecked)
                If .RightIPGrid IsNot Nothing Then
                    ' The opposite grid is rebuilt with the same flag when the second basic nodes
                    ' of both grids share a Z value. It is also rebuilt when either grid has at
                    ' most one basic node. For example, left Z 12.5 and right Z 12.5 rebuild both
                    ' grids, while right Z 10 rebuilds only the left one.
                    If .LeftIPGrid.BasicNodes.Count > 1 And .RightIPGrid.BasicNodes.Count > 1 Then
                        If .LeftIPGrid.BasicNodes(1).Z = .RightIPGrid.BasicNodes(1).Z Then
                            ' Only AddIPGrid receives the flag here; the opposite grid's own
                            ' WindLoadAtTip property is left unchanged.
                            AddIPGrid(sel_panel, PanelPositionEnum.RIP, ch.IsChecked)
                        End If
                    Else
                        AddIPGrid(sel_panel, PanelPositionEnum.RIP, ch.IsChecked)
                    End If
                End If
            ' The right check box mirrors the left branch with the sides swapped. Neither branch
            ' calls RebuildTowerGeometry or UpdateInnerPanels.
            ElseIf .RightIPGrid IsNot Nothing AndAlso ch.Name = NameOf(RIPWindLoad) Then
                .RightIPGrid.WindLoadAtTip = ch.IsChecked
                AddIPGrid(sel_panel, PanelPositionEnum.RIP, ch.IsChecked)
                If .LeftIPGrid IsNot Nothing Then
                    If .LeftIPGrid.BasicNodes.Count > 1 And .RightIPGrid.BasicNodes.Count > 1 Then
                        If .LeftIPGrid.BasicNodes(1).Z = .RightIPGrid.BasicNodes(1).Z Then
                            AddIPGrid(sel_panel, PanelPositionEnum.LIP, ch.IsChecked)
                        End If
                    Else
                        AddIPGrid(sel_panel, PanelPositionEnum.LIP, ch.IsChecked)
                    End If
                End If
            End If
        End With

    End Sub

#End Region

End Class
End Namespace
