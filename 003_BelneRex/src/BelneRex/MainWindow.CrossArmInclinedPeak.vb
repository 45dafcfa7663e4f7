' Handles the CAIP controls of the main window: two node combos, a pattern-name combo, a wind-load
' check box and height and width boxes for each of the left, right, back and front positions, plus
' the kink-height box. Each handler exits while BlockHandlers is set or no view model exists, then
' writes the control's value into the panel chosen by SlopeSelected and PanelSelected. The combo
' and height/width handlers then call UpdateCaipPanels with the affected position, but only when
' _RefreshCAIP is on. RefreshPanelCAIP and FilterCAIPCombo keep the two node combos of one
' position consistent by filtering the CollectionViewSource views held in their resources.
' GetCAIPNodes, GetCAIPComboBoxes, GetCAIPNames and SetCAIPName map a PanelPositionEnum value to
' its collection, combos, view keys and stored names. ResetCAIPCombo raises BlockHandlers while it
' clears a combo, so handlers that check that flag ignore the programmatic change.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Markup
Imports System.Windows.Media

Imports MemberTopology
Imports PatGen.Tekla
Imports AlreTor
Imports AlreTor.Pat_Enums
Imports Tekla.Structures.Drawing
Imports AlreTor.GlobalHelper
Imports ResourceStrings = Resources2.ResourceStrings

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' Tells the eight CAIP node combos apart by comparing the sender's Name with resource strings.
    ''' It copies the selected value into the matching first or second property of the current panel
    ''' and records which side changed. A combo whose name matches none of the cases changes
    ''' nothing, and newpos stays at the default value of PanelPositionEnum.
    ''' </summary>
    Private Sub CmbCAPoint_SelectionChanged(sender As Object,
                                            e As SelectionChangedEventArgs)
        ' ResetCAIPCombo sets BlockHandlers while it clears a selection, so this early exit keeps
        ' that programmatic clear from being written back here.
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub

        ' get the combobox that raised the event
        Dim CurrentComboBox = TryCast(e.Source, ComboBox)
        If CurrentComboBox Is Nothing Then Exit Sub

        ' Any edit marks the view model as having unsaved changes before anything else happens.
        AppGlobals.ViewModel.IsSaveChanges = False

        ' get the panel grid object
        Dim currentSlope = AppGlobals.ViewModel.SlopesList(SlopeSelected)
        Dim currentPanel = currentSlope.PanelsList(PanelSelected)

        Dim newpos As PanelPositionEnum
        Select Case CurrentComboBox.Name
            Case ResourceStrings.LeftCaip1ComboName
                currentPanel.LeftCAIP1 = CStr(CurrentComboBox.SelectedValue)
                newpos = PanelPositionEnum.LCAIP
            Case ResourceStrings.LeftCaip2ComboName
                currentPanel.LeftCAIP2 = CStr(CurrentComboBox.SelectedValue)
                newpos = PanelPositionEnum.LCAIP
            Case ResourceStrings.RightCaip1ComboName
                currentPanel.RightCAIP1 = CStr(CurrentComboBox.SelectedValue)
                newpos = PanelPositionEnum.RCAIP
            Case ResourceStrings.RightCaip2ComboName
                currentPanel.RightCAIP2 = CStr(CurrentComboBox.SelectedValue)
                newpos = PanelPositionEnum.RCAIP
            Case ResourceStrings.BackCaip1ComboName
                currentPanel.BackCAIP1 = CStr(CurrentComboBox.SelectedValue)
                newpos = PanelPositionEnum.BCAIP
            Case ResourceStrings.BackCaip2ComboName
                currentPanel.BackCAIP2 = CStr(CurrentComboBox.SelectedValue)
                newpos = PanelPositionEnum.BCAIP
            Case ResourceStrings.FrontCaip1ComboName
                currentPanel.FrontCAIP1 = CStr(CurrentComboBox.SelectedValue)
                newpos = PanelPositionEnum.FCAIP
            Case ResourceStrings.FrontCaip2ComboName
                currentPanel.FrontCAIP2 = CStr(CurrentComboBox.SelectedValue)
                newpos = PanelPositionEnum.FCAIP
        End Select

        ' With _RefreshCAIP off, the new value is still stored on the panel, but no CAIP update
        ' runs.
        If Not _RefreshCAIP Then Exit Sub

        ' Only the side that changed is passed on, so an edit to a left combo never triggers work
        ' for the back or front positions.
        Call UpdateCaipPanels(currentPanel, currentSlope, True, newpos)
    End Sub

    ''' <summary>
    ''' Hides the middle nodes in one CAIP combo while the other combo holds a middle node,
    ''' clearing a selection that is no longer allowed
    ''' </summary>
    Private Function RefreshPanelCAIP(pgrid As MainViewModel.PanelGrid,
                                      pos As PanelPositionEnum,
                                      Optional plot As Boolean = False) As Boolean

        ' The result is True only when FilterCAIPCombo cleared a selection, which lets callers
        ' know the stored names were changed.
        If pgrid Is Nothing OrElse AppGlobals.ViewModel Is Nothing Then Return False

        ' cmb node collection
        Dim coll = GetCAIPNodes(pos)
        ' GetCAIPNodes returns Nothing for a position other than the four CAIP ones, so an unknown
        ' position also ends here.
        If coll Is Nothing OrElse coll.Count = 0 Then Return False

        ' get the comboboxes and the names of their view resources
        Dim v = GetCAIPComboBoxes(pos)
        ' GetCAIPComboBoxes returns all Nothing for an unknown position, so this check also covers
        ' unsupported positions.
        If v.Item1 Is Nothing OrElse v.Item2 Is Nothing Then Return False

        ' get the current selected values
        Dim s = GetCAIPNames(pgrid, pos)

        ' nodes currently selected in the two combos
        Dim toppattNode = coll.FirstOrDefault(Function(node As Pat_Node) node.Name = s.Item1)
        ' Nodes are matched by Name. A blank or unmatched stored name yields Nothing, which is
        ' passed on to IsMiddleCAIPNode as it is.
        Dim midpattNode = coll.FirstOrDefault(Function(node As Pat_Node) node.Name = s.Item2)

        ' The first combo is filtered when the second combo holds a middle node, and the reverse
        ' holds for the second combo. When plot is True, both filters are removed and nothing is
        ' cleared. Each call sits on the left of Or, so it always runs.
        Dim changed As Boolean
        ' testing middle node, if during plot, cmb consistency is not enforced
        changed = FilterCAIPCombo(v.Item1, v.Item3, Not plot AndAlso Pat_Panel.IsMiddleCAIPNode(midpattNode, pos), toppattNode, pos, True, pgrid) Or changed
        ' Both nodes were looked up before either call. So if both combos hold middle nodes, the
        ' first call clears the top one, and this call still sees the old top node and clears the
        ' second one as well.
        changed = FilterCAIPCombo(v.Item2, v.Item4, Not plot AndAlso Pat_Panel.IsMiddleCAIPNode(toppattNode, pos),
                                  midpattNode, pos, False, pgrid) Or changed

        Return changed
    End Function

    ''' <summary>
    ''' Applies or removes the middle-node filter on one combo's view. toppattequip is the node this
    ''' combo currently holds, and top selects which of the two stored names is blanked. It returns
    ''' True only when that selection was cleared.
    ''' </summary>
    Private Function FilterCAIPCombo(combo As ComboBox,
                                     combosel As String,
                                     filterAtMiddle As Boolean,
                                     toppattequip As Pat_Node,
                                     pos As PanelPositionEnum,
                                     top As Boolean,
                                     pgrid As MainViewModel.PanelGrid) As Boolean

        ' get the combobox collection view
        Dim view = FindCollectionView(combo, combosel)
        ' A combo without the expected CollectionViewSource resource is left untouched and reports
        ' no change.
        If view Is Nothing Then Return False

        ' The filter hides every item that IsMiddleCAIPNode accepts. Items that are not Pat_Node
        ' reach that test as Nothing through TryCast.
        If filterAtMiddle Then
            view.Filter = Function(item As Object) As Boolean
                              Return Not Pat_Panel.IsMiddleCAIPNode(TryCast(item, Pat_Node), pos)
                          End Function

            ' refresh the view
            view.Refresh()

            ' The filter has just hidden this combo's own middle-node selection, so that selection
            ' is cleared from both the combo and the panel.
            If toppattequip IsNot Nothing AndAlso Pat_Panel.IsMiddleCAIPNode(toppattequip, pos) Then

                ' clear the selection of a middle node
                ResetCAIPCombo(pgrid, combo, pos, top)

                ' Returning here skips the final False, so the caller learns that a stored name
                ' was reset.
                Return True
            End If
        Else
            ' reset the view
            view.Filter = Nothing

            ' refresh the view
            view.Refresh()
        End If

        ' A False result covers both an unchanged selection and the unfiltered branch.
        Return False

    End Function

    ''' <summary>
    ''' TryFindResource also searches the parent elements and application resources, not only the
    ''' combo itself. The function yields Nothing when the key is missing or the resource is not a
    ''' CollectionViewSource.
    ''' </summary>
    Private Function FindCollectionView(combo As ComboBox, ByVal resourcename As String) As ICollectionView
        If combo Is Nothing OrElse String.IsNullOrEmpty(resourcename) Then Return Nothing

        ' get the "collection view source" from the combobox resources
        Dim cvs = TryCast(combo.TryFindResource(resourcename), CollectionViewSource)

        ' get the view on the "collection view source"
        ' the view is used to sort/filter the collection
        Return If(cvs Is Nothing, Nothing, cvs.View)
    End Function

    ''' <summary>
    ''' Both combos of one position draw on this one collection, and each combo filters it through
    ''' its own view.
    ''' </summary>
    Private Function GetCAIPNodes(pos As PanelPositionEnum) As ObservableCollection(Of Pat_Node)
        Select Case pos
            Case PanelPositionEnum.LCAIP
                Return AppGlobals.ViewModel.CmbLCAIPNodes
            Case PanelPositionEnum.RCAIP
                Return AppGlobals.ViewModel.CmbRCAIPNodes
            Case PanelPositionEnum.BCAIP
                Return AppGlobals.ViewModel.CmbBCAIPNodes
            Case PanelPositionEnum.FCAIP
                Return AppGlobals.ViewModel.CmbFCAIPNodes
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' The tuple holds the first combo, the second combo and their two view keys, in that order.
    ''' RefreshPanelCAIP pairs Item1 with Item3 and Item2 with Item4.
    ''' </summary>
    Private Function GetCAIPComboBoxes(pos As PanelPositionEnum) As (ComboBox, ComboBox, String, String)
        Select Case pos
            Case PanelPositionEnum.LCAIP
                Return (CmbLCAIPP1, CmbLCAIPP2, ResourceStrings.LeftCaip1ViewKey, ResourceStrings.LeftCaip2ViewKey)
            Case PanelPositionEnum.RCAIP
                Return (CmbRCAIPP1, CmbRCAIPP2, ResourceStrings.RightCaip1ViewKey, ResourceStrings.RightCaip2ViewKey)
            Case PanelPositionEnum.BCAIP
                Return (CmbBCAIPP1, CmbBCAIPP2, ResourceStrings.BackCaip1ViewKey, ResourceStrings.BackCaip2ViewKey)
            Case PanelPositionEnum.FCAIP
                Return (CmbFCAIPP1, CmbFCAIPP2, ResourceStrings.FrontCaip1ViewKey, ResourceStrings.FrontCaip2ViewKey)
            Case Else
                Return (Nothing, Nothing, Nothing, Nothing)
        End Select
    End Function

    ''' <summary>
    ''' pgrid is not checked for Nothing here. RefreshPanelCAIP checks it before calling.
    ''' </summary>
    Private Function GetCAIPNames(pgrid As MainViewModel.PanelGrid,
                                  pos As PanelPositionEnum) As (String, String)
        Select Case pos
            Case PanelPositionEnum.LCAIP
                Return (pgrid.LeftCAIP1, pgrid.LeftCAIP2)
            Case PanelPositionEnum.RCAIP
                Return (pgrid.RightCAIP1, pgrid.RightCAIP2)
            Case PanelPositionEnum.BCAIP
                Return (pgrid.BackCAIP1, pgrid.BackCAIP2)
            Case PanelPositionEnum.FCAIP
                Return (pgrid.FrontCAIP1, pgrid.FrontCAIP2)
            Case Else
                ' An unknown position gives two blank names, which match no node in
                ' RefreshPanelCAIP.
                Return (ResourceStrings.BlankText, ResourceStrings.BlankText)
        End Select
    End Function

    ''' <summary>
    ''' top picks the first name property (True) or the second (False). An unknown position writes
    ''' nothing.
    ''' </summary>
    Private Sub SetCAIPName(pgrid As MainViewModel.PanelGrid,
                            pos As PanelPositionEnum,
                            top As Boolean,
                            vl As String)
        Select Case pos
            Case PanelPositionEnum.LCAIP
                If top Then
                    pgrid.LeftCAIP1 = vl
                Else
                    pgrid.LeftCAIP2 = vl
                End If
            Case PanelPositionEnum.RCAIP
                If top Then
                    pgrid.RightCAIP1 = vl
                Else
                    pgrid.RightCAIP2 = vl
                End If
            Case PanelPositionEnum.BCAIP
                If top Then
                    pgrid.BackCAIP1 = vl
                Else
                    pgrid.BackCAIP2 = vl
                End If
            Case PanelPositionEnum.FCAIP
                If top Then
                    pgrid.FrontCAIP1 = vl
                Else
                    pgrid.FrontCAIP2 = vl
                End If
            Case Else
                Exit Sub
        End Select
    End Sub

    ''' <summary>
    ''' vl is the top/second flag handed on to SetCAIPName. It selects which stored name becomes
    ''' blank after the combo is cleared.
    ''' </summary>
    Private Sub ResetCAIPCombo(pgrid As MainViewModel.PanelGrid,
                               cmb As ComboBox,
                               pos As PanelPositionEnum,
                               vl As Boolean)
        ' Setting SelectedIndex to -1 raises SelectionChanged. The flag makes handlers that check
        ' it exit, so they neither store the empty value nor start another CAIP update.
        BlockHandlers = True

        ' clear the combobox selection
        If cmb IsNot Nothing Then cmb.SelectedIndex = -1

        BlockHandlers = False

        ' Handlers were blocked during the clear, so the panel's stored name is blanked here
        ' explicitly to stay in step with the combo.
        SetCAIPName(pgrid, pos, vl, ResourceStrings.BlankText)
    End Sub

    ''' <summary>
    ''' Sets the pattern name of the changed side's CAIP grid. A cleared combo stores BlankText.
    ''' When an item is selected, PanelType is copied from the first entry in
    ''' FullInclinedPeakNamesList with the same PanelPattern. PanelType is left as it was when the
    ''' selection is cleared.
    ''' </summary>
    Private Sub CAInclinedPeakName_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub

        ' get the combobox that raised the event
        Dim CurrentComboBox = TryCast(e.Source, ComboBox)
        If CurrentComboBox Is Nothing Then Exit Sub

        AppGlobals.ViewModel.IsSaveChanges = False

        ' get the panel
        Dim currentPanel = AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)

        ' takes a different string if combo is null
        Dim newpos As PanelPositionEnum
        Select Case CurrentComboBox.Name
            Case ResourceStrings.LeftPeakNameComboName
                newpos = PanelPositionEnum.LCAIP

                currentPanel.LeftCAIPGrid.PanelPattern = CStr(If(CurrentComboBox.SelectedItem, ResourceStrings.BlankText))
                If CurrentComboBox.SelectedItem IsNot Nothing Then
                    currentPanel.LeftCAIPGrid.PanelType = AppGlobals.ViewModel.FullInclinedPeakNamesList.FirstOrDefault(
                        Function(item As PanelsInfo) item.PanelPattern = currentPanel.LeftCAIPGrid.PanelPattern).PanelType
                End If
            Case ResourceStrings.RightPeakNameComboName
                newpos = PanelPositionEnum.RCAIP

                currentPanel.RightCAIPGrid.PanelPattern = CStr(If(CurrentComboBox.SelectedItem, ResourceStrings.BlankText))
                If CurrentComboBox.SelectedItem IsNot Nothing Then
                    currentPanel.RightCAIPGrid.PanelType = AppGlobals.ViewModel.FullInclinedPeakNamesList.FirstOrDefault(
                        Function(item As PanelsInfo) item.PanelPattern = currentPanel.RightCAIPGrid.PanelPattern).PanelType
                End If
            Case ResourceStrings.BackPeakNameComboName
                newpos = PanelPositionEnum.BCAIP

                currentPanel.BackCAIPGrid.PanelPattern = CStr(If(CurrentComboBox.SelectedItem, ResourceStrings.BlankText))
                If CurrentComboBox.SelectedItem IsNot Nothing Then
                    currentPanel.BackCAIPGrid.PanelType = AppGlobals.ViewModel.FullInclinedPeakNamesList.FirstOrDefault(
                        Function(item As PanelsInfo) item.PanelPattern = currentPanel.BackCAIPGrid.PanelPattern).PanelType
                End If
            Case ResourceStrings.FrontPeakNameComboName
                newpos = PanelPositionEnum.FCAIP

                currentPanel.FrontCAIPGrid.PanelPattern = CStr(If(CurrentComboBox.SelectedItem, ResourceStrings.BlankText))
                If CurrentComboBox.SelectedItem IsNot Nothing Then
                    currentPanel.FrontCAIPGrid.PanelType = AppGlobals.ViewModel.FullInclinedPeakNamesList.FirstOrDefault(
                        Function(item As PanelsInfo) item.PanelPattern = currentPanel.FrontCAIPGrid.PanelPattern).PanelType
                End If
        End Select

        ' The pattern and type are stored even when _RefreshCAIP is off. Only the update is
        ' skipped.
        If Not _RefreshCAIP Then Exit Sub

        Call UpdateCaipPanels(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), AppGlobals.ViewModel.SlopesList(SlopeSelected), True, newpos)
    End Sub

    ''' <summary>
    ''' Sets WindLoadAtTip for the side whose check box fired and applies it with ApplyCAIPWindLoad.
    ''' Left pairs with right, and back pairs with front. The load is also applied to the paired
    ''' side when that side exists and either grid has at most one basic node, or both second basic
    ''' nodes share the same z. For example, z values of 5000 and 5000 copy the load across, while
    ''' 5000 and 4800 do not.
    ''' </summary>
    Private Sub CAInclinedPeakWindLoad_CheckedChanged(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub

        ' DirectCast expects sender to be a CheckBox, so the Nothing check only covers a null
        ' sender.
        Dim chk = DirectCast(sender, CheckBox)
        If chk Is Nothing Then Exit Sub

        AppGlobals.ViewModel.IsSaveChanges = False

        ' find the panel
        Dim q = AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
        With q
            ' A branch runs only when its side exists on the panel. A check box for a missing side
            ' changes nothing.
            If .WithLeftCAIP AndAlso chk.Name = ResourceStrings.LeftWindLoadCheckName Then
                .LeftCAIPGrid.WindLoadAtTip = CBool(chk.IsChecked)
                Call ApplyCAIPWindLoad(q, PanelPositionEnum.LCAIP, CBool(chk.IsChecked))

                If .WithRightCAIP Then
                    If .LeftCAIPGrid.BasicNodes.Count > 1 And
                       .RightCAIPGrid.BasicNodes.Count > 1 Then
                        ' BasicNodes(1) is the second node, and its z values are compared for
                        ' exact equality.
                        If .LeftCAIPGrid.BasicNodes(1).z = .RightCAIPGrid.BasicNodes(1).z Then Call ApplyCAIPWindLoad(q, PanelPositionEnum.RCAIP, CBool(chk.IsChecked))
                    Else
                        ' When either grid has one basic node or none, z cannot be compared, and
                        ' the paired side gets the load unconditionally.
                        Call ApplyCAIPWindLoad(q, PanelPositionEnum.RCAIP, CBool(chk.IsChecked))
                    End If
                End If
            ' Mirrors the left branch, this time with the right side as the source.
            ElseIf .WithRightCAIP AndAlso chk.Name = ResourceStrings.RightWindLoadCheckName Then
                .RightCAIPGrid.WindLoadAtTip = CBool(chk.IsChecked)
                Call ApplyCAIPWindLoad(q, PanelPositionEnum.RCAIP, CBool(chk.IsChecked))

                If .WithLeftCAIP Then
                    If .LeftCAIPGrid.BasicNodes.Count > 1 And
                       .RightCAIPGrid.BasicNodes.Count > 1 Then
                        If .LeftCAIPGrid.BasicNodes(1).z = .RightCAIPGrid.BasicNodes(1).z Then Call ApplyCAIPWindLoad(q, PanelPositionEnum.LCAIP, CBool(chk.IsChecked))
                    Else
                        Call ApplyCAIPWindLoad(q, PanelPositionEnum.LCAIP, CBool(chk.IsChecked))
                    End If
                End If
            ' Back and front follow the same pairing rule as left and right.
            ElseIf .WithBackCAIP AndAlso chk.Name = ResourceStrings.BackWindLoadCheckName Then
                .BackCAIPGrid.WindLoadAtTip = CBool(chk.IsChecked)
                Call ApplyCAIPWindLoad(q, PanelPositionEnum.BCAIP, CBool(chk.IsChecked))


                If .WithFrontCAIP Then
                    If .BackCAIPGrid.BasicNodes.Count > 1 And
                       .FrontCAIPGrid.BasicNodes.Count > 1 Then
                        If .BackCAIPGrid.BasicNodes(1).z = .FrontCAIPGrid.BasicNodes(1).z Then Call ApplyCAIPWindLoad(q, PanelPositionEnum.FCAIP, CBool(chk.IsChecked))
                    Else
                        Call ApplyCAIPWindLoad(q, PanelPositionEnum.FCAIP, CBool(chk.IsChecked))
                    End If
                End If
            ' Mirrors the back branch, with the front side as the source.
            ElseIf .WithFrontCAIP AndAlso chk.Name = ResourceStrings.FrontWindLoadCheckName Then
                .FrontCAIPGrid.WindLoadAtTip = CBool(chk.IsChecked)
                Call ApplyCAIPWindLoad(q, PanelPositionEnum.FCAIP, CBool(chk.IsChecked))

                If .WithBackCAIP Then
                    If .BackCAIPGrid.BasicNodes.Count > 1 And
                       .FrontCAIPGrid.BasicNodes.Count > 1 Then
                        If .BackCAIPGrid.BasicNodes(1).z = .FrontCAIPGrid.BasicNodes(1).z Then Call ApplyCAIPWindLoad(q, PanelPositionEnum.BCAIP, CBool(chk.IsChecked))
                    Else
                        Call ApplyCAIPWindLoad(q, PanelPositionEnum.BCAIP, CBool(chk.IsChecked))
                    End If
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Normalises the edited text, then picks the target property from the text box name. A
    ''' dimension tag is matched first: HeightTag before WidthTag. A side tag is matched second:
    ''' Left, Right, Back, then Front, and the first match wins. InStr returns 0 when a tag is
    ''' absent, and 0 converts to False.
    ''' </summary>
    Private Sub CAInclinedPeakValue_LostFocus(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub

        Dim SelectedTextBox = TryCast(sender, TextBox)
        If SelectedTextBox Is Nothing Then Exit Sub

        ' The zero alias and empty text both become "0", so the panel never receives a blank
        ' dimension from this path.
        If SelectedTextBox.Text = ResourceStrings.ZeroAliasText Or SelectedTextBox.Text = ResourceStrings.BlankText Then SelectedTextBox.Text = CStr(0)

        ' Only numeric text is reformatted. Any other text is stored exactly as typed.
        If IsNumeric(SelectedTextBox.Text) Then SelectedTextBox.Text = FormatDecimalTrimmed(CDec(SelectedTextBox.Text))


        Dim newpos As PanelPositionEnum
        If InStr(SelectedTextBox.Name, ResourceStrings.HeightTag) Then
            If InStr(SelectedTextBox.Name, ResourceStrings.LeftTag) Then
                AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).LeftCAIPHeight = If(SelectedTextBox.Text <> ResourceStrings.BlankText, SelectedTextBox.Text, 0)
                newpos = PanelPositionEnum.LCAIP
            ElseIf InStr(SelectedTextBox.Name, ResourceStrings.RightTag) Then
                AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).RightCAIPHeight = If(SelectedTextBox.Text <> ResourceStrings.BlankText, SelectedTextBox.Text, 0)
                newpos = PanelPositionEnum.RCAIP
            ElseIf InStr(SelectedTextBox.Name, ResourceStrings.BackTag) Then
                AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).BackCAIPHeight = If(SelectedTextBox.Text <> ResourceStrings.BlankText, SelectedTextBox.Text, 0)
                newpos = PanelPositionEnum.BCAIP
            ElseIf InStr(SelectedTextBox.Name, ResourceStrings.FrontTag) Then
                AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).FrontCAIPHeight = If(SelectedTextBox.Text <> ResourceStrings.BlankText, SelectedTextBox.Text, 0)
                newpos = PanelPositionEnum.FCAIP
            End If
        ElseIf InStr(SelectedTextBox.Name, ResourceStrings.WidthTag) Then
            If InStr(SelectedTextBox.Name, ResourceStrings.LeftTag) Then
                AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).LeftCAIPWidth = If(SelectedTextBox.Text <> ResourceStrings.BlankText, SelectedTextBox.Text, 0)
                newpos = PanelPositionEnum.LCAIP
            ElseIf InStr(SelectedTextBox.Name, ResourceStrings.RightTag) Then
                AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).RightCAIPWidth = If(SelectedTextBox.Text <> ResourceStrings.BlankText, SelectedTextBox.Text, 0)
                newpos = PanelPositionEnum.RCAIP
            ElseIf InStr(SelectedTextBox.Name, ResourceStrings.BackTag) Then
                AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).BackCAIPWidth = If(SelectedTextBox.Text <> ResourceStrings.BlankText, SelectedTextBox.Text, 0)
                newpos = PanelPositionEnum.BCAIP
            ElseIf InStr(SelectedTextBox.Name, ResourceStrings.FrontTag) Then
                AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).FrontCAIPWidth = If(SelectedTextBox.Text <> ResourceStrings.BlankText, SelectedTextBox.Text, 0)
                newpos = PanelPositionEnum.FCAIP
            End If
        End If

        ' The dimension is already stored at this point, so turning _RefreshCAIP off only skips
        ' the update.
        If Not _RefreshCAIP Then Exit Sub

        Call UpdateCaipPanels(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), AppGlobals.ViewModel.SlopesList(SlopeSelected), True, newpos)
    End Sub

    ''' <summary>
    ''' Non-blank text is normalised like the CAIP dimensions, but it is stored only if
    ''' IsNumericText accepts it. Rejected text stays in the box with its colour unchanged. Blank
    ''' text is replaced by DoubleZero and shown in gray. The geometry is rebuilt in every case,
    ''' regardless of _RefreshCAIP.
    ''' </summary>
    Private Sub TxtKinkHeight_LostFocus(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub

        If TxtKinkHeight.Text <> ResourceStrings.BlankText Then
            If TxtKinkHeight.Text = ResourceStrings.ZeroAliasText Then TxtKinkHeight.Text = CStr(0)

            If IsNumericText(TxtKinkHeight.Text) Then
                TxtKinkHeight.Text = FormatDecimalTrimmed(CDec(TxtKinkHeight.Text))

                ' A black foreground marks a value the user entered, as opposed to the gray
                ' default set in the blank branch below.
                TxtKinkHeight.Foreground = Brushes.Black
                AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).KinkHeight = TxtKinkHeight.Text

            End If
        Else
            ' The blank box is both stored and displayed as DoubleZero, so the view model and the
            ' text box stay equal.
            AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).KinkHeight = ResourceStrings.DoubleZero
            TxtKinkHeight.Text = ResourceStrings.DoubleZero
            TxtKinkHeight.Foreground = Brushes.Gray
        End If

        ' The rebuild runs after every kink-height edit, including text that was rejected and not
        ' stored.
        Call RebuildTowerGeometry()
    End Sub

End Class
End Namespace
