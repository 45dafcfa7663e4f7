' Event handlers for editing the inclined peak and body slope values of the selected panel on the
' selected slope, and of the selected extension panel. Each handler returns at once when
' BlockHandlers is set or no view model exists. It then finds the panel in AppGlobals.ViewModel,
' either SlopesList(SlopeSelected).PanelsList(PanelSelected) or ExtnPanelSelected, and normalizes
' the control text: the default value becomes the gray placeholder, empty becomes 0, and numeric
' text is reformatted. The text is stored on the panel and a refresh follows: UpdateInnerPanels
' for peaks, RebuildTowerGeometry for body slopes and RebuildGeometry(True) for extension panels.
' BlockHandlers is the shared re-entry guard, raised while combo item lists are replaced.
Imports System.Text.Json
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports Tekla.Structures.Catalogs
Imports Tekla.Structures.Solid
Imports BelneRex
Imports HelixToolkit.Wpf.SharpDX
Imports ClosedXML.Excel
Imports System.Collections.ObjectModel
Imports System.Drawing
Imports Tekla.Structures.Model
Imports System.Data
Imports Xbim.Common.Geometry
Imports BelneRex.MainViewModel
Imports System.Text.Json.Serialization
Imports System.Web
Imports System.Globalization.CultureInfo
Imports AlreTor
Imports AlreTor.Pat_Enums
Imports MemberTopology
Imports Resources2

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Variable Declaration"

#End Region

#Region "1.17.3 Sloped Leeward End Wall"


#Region "1.17.3.1 Inclined Peak Top"


#Region "Left Inclined Peak Events"

    ''' <summary>
    ''' One handler serves the height and width boxes of both the left and right peaks. The panel
    ''' field it writes is chosen from substrings of the control's Name, not from the sender's
    ''' identity.
    ''' </summary>
    Private Sub InclinedPeakValue_LostFocus(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Then Return
        If AppGlobals.ViewModel Is Nothing Then Return

        Dim txtBox1 As TextBox = TryCast(sender, TextBox)

        If txtBox1 IsNot Nothing Then

            ' A name containing the left tag maps to LIP. Every other name, including one with no
            ' side tag, is treated as RIP.
            Dim IPPosition As PanelPositionEnum = If(InStr(txtBox1.Name, ResourceStrings.LeftIPNameTag()) <> 0, PanelPositionEnum.LIP, PanelPositionEnum.RIP)

            ' The default value text means "unset". Height is stored as 0 but its box text is left
            ' unchanged. Width is stored as the placeholder, and its box shows the placeholder in
            ' gray.
            If txtBox1.Text = ResourceStrings.DefaultValueText() Then
                If InStr(txtBox1.Name, ResourceStrings.IPHeightNameTag()) <> 0 Then
                    If IPPosition = PanelPositionEnum.LIP Then
                        AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).LeftIPHeight = CDbl(0.0)
                    Else
                        AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).RightIPHeight = CDbl(0.0)
                    End If
                ElseIf InStr(txtBox1.Name, ResourceStrings.IPWidthNameTag()) <> 0 Then
                    If IPPosition = PanelPositionEnum.LIP Then
                        AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).LeftIPWidth = ResourceStrings.PlaceholderText()

                        txtBox1.Text = ResourceStrings.PlaceholderText()
                        txtBox1.Foreground = Media.Brushes.Gray
                    Else
                        AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).RightIPWidth = ResourceStrings.PlaceholderText()

                        txtBox1.Text = ResourceStrings.PlaceholderText()
                        txtBox1.Foreground = Media.Brushes.Gray
                    End If
                End If
                ' The inner panels are refreshed from the panel and slope after every
                ' default-value reset, including one where the name matches neither tag.
                UpdateInnerPanels(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), AppGlobals.ViewModel.SlopesList(SlopeSelected), True)
            Else
                ' Empty text is turned into "0" so it passes the numeric check below and is stored
                ' as a real value.
                If txtBox1.Text = ResourceStrings.EmptyValueText() Then
                    txtBox1.Text = 0
                End If

                ' This accepts numeric text, or the placeholder in a width box. InStr returns a
                ' position, and the And with a Boolean is nonzero only when the width tag is found
                ' and the text equals the placeholder. Any other text falls through with nothing
                ' stored and no refresh, so the box keeps what was typed.
                If IsNumericText(txtBox1.Text) = True Or (InStr(txtBox1.Name, ResourceStrings.IPWidthNameTag()) And txtBox1.Text = ResourceStrings.PlaceholderText()) Then
                    If IsNumericText(txtBox1.Text) = True Then
                        ' Only numeric text is reformatted. A placeholder in a width box is stored
                        ' exactly as shown.
                        txtBox1.Text = FormatDecimalTrimmed(CDec(txtBox1.Text))
                    End If

                    If InStr(txtBox1.Name, ResourceStrings.IPHeightNameTag()) <> 0 Then
                        If IPPosition = PanelPositionEnum.LIP Then
                            AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).LeftIPHeight = txtBox1.Text
                        Else
                            AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).RightIPHeight = txtBox1.Text
                        End If

                    ElseIf InStr(txtBox1.Name, ResourceStrings.IPWidthNameTag()) <> 0 Then
                        If IPPosition = PanelPositionEnum.LIP Then
                            AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).LeftIPWidth = txtBox1.Text
                            ' Only width boxes can show the gray placeholder, so only they are
                            ' reset to black. The named left and right controls are used here
                            ' rather than the sender.
                            TxtLIPWidth.Foreground = Media.Brushes.Black
                        Else
                            AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).RightIPWidth = txtBox1.Text
                            TxtRIPWidth.Foreground = Media.Brushes.Black
                        End If
                    End If
                    UpdateInnerPanels(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), AppGlobals.ViewModel.SlopesList(SlopeSelected), True)
                End If
            End If
        End If
    End Sub

    'Take Left Inclined Peak Data from Previous Panel to New Panel 
    Private Sub BtnSameLeftIP_Click(sender As Object, e As RoutedEventArgs)
        ' The existing note says "previous panel", but the panel read below is the currently
        ' selected one. Its left peak settings are mirrored onto the right peak controls of that
        ' same panel.
        If BlockHandlers Then Return
        If AppGlobals.ViewModel Is Nothing Then Return

        ' Copying needs the left peak enabled. Otherwise the user is told and nothing changes.
        If Not ChkLIP.IsChecked = True Then
            MsgBox("Please Enable LIP to take Inclined Peak Data from Previous Panel", MsgBoxStyle.Information, "Error")
            Exit Sub
        End If

        Dim PrevPanelGrid = AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)

        If PrevPanelGrid.LeftIPGrid IsNot Nothing Then
            ' The left peak name is selected in the right peak combo. Its panel type is then
            ' looked up by matching PanelPattern in FullInclinedPeakNamesList, but only when a
            ' name other than the default was set.
            RIPName.SelectedItem = PrevPanelGrid.LeftIPName

            If PrevPanelGrid.LeftIPName <> ResourceStrings.DefaultValueText() Then
                PrevPanelGrid.RightIPGrid.PanelType = AppGlobals.ViewModel.FullInclinedPeakNamesList.FirstOrDefault(Function(x) x.PanelPattern = RIPName.SelectedItem).PanelType
            End If

            TxtRIPHeight.Text = PrevPanelGrid.LeftIPHeight
            ' The wind load flag is copied before the LostFocus events are raised, so it is
            ' already in place when those handlers store the values.
            RIPWindLoad.IsChecked = LIPWindLoad.IsChecked
            ' Raising LostFocus on each right box runs the box's LostFocus handler as if the user
            ' had left the box, so the copied text gets the same normalization and storage. Height
            ' is processed first, then width.
            TxtRIPHeight.RaiseEvent(New RoutedEventArgs(LostFocusEvent))
            TxtRIPWidth.Text = PrevPanelGrid.LeftIPWidth
            TxtRIPWidth.RaiseEvent(New RoutedEventArgs(LostFocusEvent))
        End If
    End Sub

#End Region

#End Region

#Region "1.17.3.2 Inclined Peak Base (Traditional)"

    ''' <summary>
    ''' Handles toggling the body slope option on the main panel. It stores the flag, fills the node
    ''' combo with the panel's primary nodes, picks an initial node, tidies the four size boxes and
    ''' rebuilds the tower geometry. All steps run for both checking and unchecking.
    ''' </summary>
    Private Sub ChkAddBodySlope_CheckedChanged(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Then Return
        If AppGlobals.ViewModel Is Nothing Then Return

        Dim ChkBodySlope1 As CheckBox = TryCast(e.Source, CheckBox)

        If ChkBodySlope1 IsNot Nothing Then

            ' Every edit in this region clears IsSaveChanges before changing the model.
            AppGlobals.ViewModel.IsSaveChanges = False

            Dim NewNodes1 = AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
            AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).IsBodySlopeAdded = ChkBodySlope1.IsChecked.Value

            ' The combo items are replaced under BlockHandlers. Without it,
            ' CmbBodySlopePoint_SelectionChanged would react to selection changes from the list
            ' swap by writing a passing value into BodySlopeNode and rebuilding geometry.
            BlockHandlers = True
            ' Only nodes of type Primary can be offered as the body slope point.
            AppGlobals.ViewModel.CmbBodySlopeNodes = New ObservableCollection(Of Pat_Node)(NewNodes1.AllNodes.Where(Function(x) x.nodeType = Pat_Enums.NodeTypeEnum.Primary))
            BlockHandlers = False

            ' A node is chosen only when primary nodes exist and the combo has no selection.
            ' Example: if the panel's stored node is still the default text, the first primary
            ' node's name is stored, then selected. Otherwise the stored node is reselected.
            If AppGlobals.ViewModel.CmbBodySlopeNodes.Any = True And CmbBodySlopePoint.SelectedValue Is Nothing Then
                If NewNodes1.BodySlopeNode = ResourceStrings.DefaultValueText() Then
                    NewNodes1.BodySlopeNode = AppGlobals.ViewModel.CmbBodySlopeNodes(0).Name
                End If
                ' BlockHandlers is already false here, so a SelectionChanged handler on this combo
                ' runs normally for this selection.
                CmbBodySlopePoint.SelectedValue = NewNodes1.BodySlopeNode
            End If
            ' For each of the four size boxes, the default text becomes the placeholder. The color
            ' follows the result: gray for the placeholder, black for anything else.
            TxtSlopeWidTran.Text = If(TxtSlopeWidTran.Text = ResourceStrings.DefaultValueText(), ResourceStrings.PlaceholderText(), TxtSlopeWidTran.Text)
            TxtSlopeWidTran.Foreground = If(TxtSlopeWidTran.Text = ResourceStrings.PlaceholderText(), Media.Brushes.Gray, Media.Brushes.Black)

            TxtSlopeHgtTran.Text = If(TxtSlopeHgtTran.Text = ResourceStrings.DefaultValueText(), ResourceStrings.PlaceholderText(), TxtSlopeHgtTran.Text)
            TxtSlopeHgtTran.Foreground = If(TxtSlopeHgtTran.Text = ResourceStrings.PlaceholderText(), Media.Brushes.Gray, Media.Brushes.Black)

            TxtSlopeWidLong.Text = If(TxtSlopeWidLong.Text = ResourceStrings.DefaultValueText(), ResourceStrings.PlaceholderText(), TxtSlopeWidLong.Text)
            TxtSlopeWidLong.Foreground = If(TxtSlopeWidLong.Text = ResourceStrings.PlaceholderText(), Media.Brushes.Gray, Media.Brushes.Black)

            TxtSlopeHgtLong.Text = If(TxtSlopeHgtLong.Text = ResourceStrings.DefaultValueText(), ResourceStrings.PlaceholderText(), TxtSlopeHgtLong.Text)
            TxtSlopeHgtLong.Foreground = If(TxtSlopeHgtLong.Text = ResourceStrings.PlaceholderText(), Media.Brushes.Gray, Media.Brushes.Black)

            NewNodes1 = Nothing

            ' The tower geometry is rebuilt last, after the model flag and node reflect the
            ' checkbox state.
            RebuildTowerGeometry()

        End If
    End Sub

    ''' <summary>
    ''' Stores the chosen node name on the selected main panel and rebuilds the tower. Changes made
    ''' while BlockHandlers is set are ignored.
    ''' </summary>
    Private Sub CmbBodySlopePoint_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If BlockHandlers Then Return
        If AppGlobals.ViewModel Is Nothing Then Return

        Dim comboSender As ComboBox = TryCast(e.Source, ComboBox)

        If comboSender IsNot Nothing Then

            AppGlobals.ViewModel.IsSaveChanges = False

            AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).BodySlopeNode = comboSender.SelectedValue
            RebuildTowerGeometry()
        End If
    End Sub

    ''' <summary>
    ''' One handler serves four size boxes. The box is identified by an exact match of its Name
    ''' against resource names.
    ''' </summary>
    Private Sub TxtBodySlopeValue_LostFocus(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Then Return
        If AppGlobals.ViewModel Is Nothing Then Return

        Dim BodySlopeValue As TextBox = TryCast(e.Source, TextBox)

        If BodySlopeValue IsNot Nothing Then

            ' Transverse values set both the transverse and longitudinal fields, while
            ' longitudinal values set only their own field. Example: typing a width in the
            ' transverse box also replaces any longitudinal width entered before.
            If BodySlopeValue.Name = ResourceStrings.SlopeWidTranName() Then

                ' The default text clears the value: both model fields and the box get the
                ' placeholder, shown in gray.
                If Not TxtSlopeWidTran.Text = ResourceStrings.DefaultValueText() Then

                    If TxtSlopeWidTran.Text = ResourceStrings.EmptyValueText() Then
                        TxtSlopeWidTran.Text = 0
                    End If

                    If IsNumericText(TxtSlopeWidTran.Text) = True Then
                        TxtSlopeWidTran.Text = FormatDecimalTrimmed(CDec(TxtSlopeWidTran.Text))
                        TxtSlopeWidTran.Foreground = Media.Brushes.Black

                        AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).BodySlopeWidTran = TxtSlopeWidTran.Text
                        AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).BodySlopeWidLong = TxtSlopeWidTran.Text

                    Else
                        ' Non-numeric text leaves the handler without storing anything and without
                        ' rebuilding, so the box keeps the typed text.
                        Exit Sub
                    End If
                Else
                    AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).BodySlopeWidTran = ResourceStrings.PlaceholderText()
                    AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).BodySlopeWidLong = ResourceStrings.PlaceholderText()

                    TxtSlopeWidTran.Text = ResourceStrings.PlaceholderText()
                    TxtSlopeWidTran.Foreground = Media.Brushes.Gray
                End If

            ElseIf BodySlopeValue.Name = ResourceStrings.SlopeHgtTranName() Then

                ' Height in the transverse box follows the same rules as the transverse width. The
                ' number is copied into both height fields, and the default text clears both to
                ' the placeholder.
                If Not TxtSlopeHgtTran.Text = ResourceStrings.DefaultValueText() Then

                    If TxtSlopeHgtTran.Text = ResourceStrings.EmptyValueText() Then
                        TxtSlopeHgtTran.Text = 0
                    End If

                    If IsNumericText(TxtSlopeHgtTran.Text) = True Then
                        TxtSlopeHgtTran.Text = FormatDecimalTrimmed(CDec(TxtSlopeHgtTran.Text))
                        TxtSlopeHgtTran.Foreground = Media.Brushes.Black

                        AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).BodySlopeHgtTran = TxtSlopeHgtTran.Text
                        AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).BodySlopeHgtLong = TxtSlopeHgtTran.Text
                    Else
                        Exit Sub
                    End If

                Else

                    AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).BodySlopeHgtTran = ResourceStrings.PlaceholderText()
                    AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).BodySlopeHgtLong = ResourceStrings.PlaceholderText()

                    TxtSlopeHgtTran.Text = ResourceStrings.PlaceholderText()
                    TxtSlopeHgtTran.Foreground = Media.Brushes.Gray
                End If

            ElseIf BodySlopeValue.Name = ResourceStrings.SlopeWidLongName() Then

                ' The longitudinal width touches only BodySlopeWidLong, so the transverse width is
                ' kept.
                If Not TxtSlopeWidLong.Text = ResourceStrings.DefaultValueText() Then

                    If TxtSlopeWidLong.Text = ResourceStrings.EmptyValueText() Then
                        TxtSlopeWidLong.Text = 0
                    End If

                    If IsNumericText(TxtSlopeWidLong.Text) = True Then
                        TxtSlopeWidLong.Text = FormatDecimalTrimmed(CDec(TxtSlopeWidLong.Text))
                        TxtSlopeWidLong.Foreground = Media.Brushes.Black

                        AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).BodySlopeWidLong = TxtSlopeWidLong.Text

                    Else
                        Exit Sub
                    End If
                Else
                    AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).BodySlopeWidLong = ResourceStrings.PlaceholderText()

                    TxtSlopeWidLong.Text = ResourceStrings.PlaceholderText()
                    TxtSlopeWidLong.Foreground = Media.Brushes.Gray
                End If

            ElseIf BodySlopeValue.Name = ResourceStrings.SlopeHgtLongName() Then

                ' The longitudinal height touches only BodySlopeHgtLong. Empty, default and
                ' non-numeric input are handled as in the other branches.
                If Not TxtSlopeHgtLong.Text = ResourceStrings.DefaultValueText() Then

                    If TxtSlopeHgtLong.Text = ResourceStrings.EmptyValueText() Then
                        TxtSlopeHgtLong.Text = 0
                    End If

                    If IsNumericText(TxtSlopeHgtLong.Text) = True Then
                        TxtSlopeHgtLong.Text = FormatDecimalTrimmed(CDec(TxtSlopeHgtLong.Text))
                        TxtSlopeHgtLong.Foreground = Media.Brushes.Black
                        AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).BodySlopeHgtLong = TxtSlopeHgtLong.Text
                    Else
                        Exit Sub
                    End If
                Else
                    AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).BodySlopeHgtLong = ResourceStrings.PlaceholderText()

                    TxtSlopeHgtLong.Text = ResourceStrings.PlaceholderText()
                    TxtSlopeHgtLong.Foreground = Media.Brushes.Gray
                End If

            End If

            ' The rebuild runs after any accepted or cleared value, and also when the Name matches
            ' none of the four boxes.
            RebuildTowerGeometry()
        End If

    End Sub

#End Region

#Region "1.17.3.5 Inclined Peak Base Extension"


    ''' <summary>
    ''' Mirrors the main-panel body slope toggle, but acts on ViewModel.ExtnPanelSelected, its own
    ''' combo and its own boxes. It finishes with RebuildGeometry(True) rather than the tower
    ''' rebuild.
    ''' </summary>
    Private Sub ChkExtnAddBodySlope_CheckedChanged(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Then Return
        If AppGlobals.ViewModel Is Nothing Then Return

        Dim ChkBodySlope1 As CheckBox = TryCast(e.Source, CheckBox)

        If ChkBodySlope1 IsNot Nothing Then
            AppGlobals.ViewModel.IsSaveChanges = False

            Dim ExtnPanel = AppGlobals.ViewModel.ExtnPanelSelected
            ExtnPanel.IsBodySlopeAdded = ChkBodySlope1.IsChecked.Value
            ' BlockHandlers again hides the combo item swap from
            ' CmbExtnBodySlopePoint_SelectionChanged, so it does not store a passing node.
            BlockHandlers = True
            AppGlobals.ViewModel.CmbExtnBodySlopeNodes = New ObservableCollection(Of Pat_Node)(ExtnPanel.AllNodes.Where(Function(x) x.nodeType = Pat_Enums.NodeTypeEnum.Primary))
            BlockHandlers = False

            ' If the extension panel has no stored node, the first primary node becomes its body
            ' slope node. The combo is then set to the stored name.
            If AppGlobals.ViewModel.CmbExtnBodySlopeNodes.Any = True And CmbExtnBodySlopePoint.SelectedValue Is Nothing Then
                If ExtnPanel.BodySlopeNode = ResourceStrings.DefaultValueText() Then
                    ExtnPanel.BodySlopeNode = AppGlobals.ViewModel.CmbExtnBodySlopeNodes(0).Name
                End If
                CmbExtnBodySlopePoint.SelectedValue = ExtnPanel.BodySlopeNode
            End If

            ' The same placeholder and color rule is applied to the four extension size boxes.
            TxtExtnSlopeWidTran.Text = If(TxtExtnSlopeWidTran.Text = ResourceStrings.DefaultValueText(), ResourceStrings.PlaceholderText(), TxtExtnSlopeWidTran.Text)
            TxtExtnSlopeWidTran.Foreground = If(TxtExtnSlopeWidTran.Text = ResourceStrings.PlaceholderText(), Media.Brushes.Gray, Media.Brushes.Black)

            TxtExtnSlopeHgtTran.Text = If(TxtExtnSlopeHgtTran.Text = ResourceStrings.DefaultValueText(), ResourceStrings.PlaceholderText(), TxtExtnSlopeHgtTran.Text)
            TxtExtnSlopeHgtTran.Foreground = If(TxtExtnSlopeHgtTran.Text = ResourceStrings.PlaceholderText(), Media.Brushes.Gray, Media.Brushes.Black)

            TxtExtnSlopeWidLong.Text = If(TxtExtnSlopeWidLong.Text = ResourceStrings.DefaultValueText(), ResourceStrings.PlaceholderText(), TxtExtnSlopeWidLong.Text)
            TxtExtnSlopeWidLong.Foreground = If(TxtExtnSlopeWidLong.Text = ResourceStrings.PlaceholderText(), Media.Brushes.Gray, Media.Brushes.Black)

            TxtExtnSlopeHgtLong.Text = If(TxtExtnSlopeHgtLong.Text = ResourceStrings.DefaultValueText(), ResourceStrings.PlaceholderText(), TxtExtnSlopeHgtLong.Text)
            TxtExtnSlopeHgtLong.Foreground = If(TxtExtnSlopeHgtLong.Text = ResourceStrings.PlaceholderText(), Media.Brushes.Gray, Media.Brushes.Black)

            ExtnPanel = Nothing

            ' The extension geometry is rebuilt after the flag, the node and the box texts are
            ' settled.
            RebuildGeometry(True)

        End If
    End Sub

    ''' <summary>
    ''' Writes the chosen node name straight to the selected extension panel, then rebuilds with
    ''' RebuildGeometry(True).
    ''' </summary>
    Private Sub CmbExtnBodySlopePoint_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If BlockHandlers Then Return
        If AppGlobals.ViewModel Is Nothing Then Return

        Dim comboSender As ComboBox = TryCast(e.Source, ComboBox)

        If comboSender IsNot Nothing Then

            AppGlobals.ViewModel.IsSaveChanges = False

            AppGlobals.ViewModel.ExtnPanelSelected.BodySlopeNode = comboSender.SelectedValue

            RebuildGeometry(True)
        End If
    End Sub

    ''' <summary>
    ''' Extension counterpart of TxtBodySlopeValue_LostFocus. Values go to ExtnPanelSelected, which
    ''' is fetched once and used by every branch.
    ''' </summary>
    Private Sub TxtExtnBodySlopeValue_LostFocus(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Then Return
        If AppGlobals.ViewModel Is Nothing Then Return

        Dim BodySlopeValue As TextBox = TryCast(e.Source, TextBox)

        If BodySlopeValue IsNot Nothing Then

            Dim ExtnPanel = AppGlobals.ViewModel.ExtnPanelSelected

            ' A transverse width is copied into both width fields. A longitudinal width (below)
            ' changes only the longitudinal field.
            If BodySlopeValue.Name = ResourceStrings.ExtnSlopeWidTranName() Then

                If Not TxtExtnSlopeWidTran.Text = ResourceStrings.DefaultValueText() Then

                    If TxtExtnSlopeWidTran.Text = ResourceStrings.EmptyValueText() Then
                        TxtExtnSlopeWidTran.Text = 0
                    End If

                    If IsNumericText(TxtExtnSlopeWidTran.Text) = True Then
                        TxtExtnSlopeWidTran.Text = FormatDecimalTrimmed(CDec(TxtExtnSlopeWidTran.Text))
                        TxtExtnSlopeWidTran.Foreground = Media.Brushes.Black

                        ExtnPanel.BodySlopeWidTran = TxtExtnSlopeWidTran.Text
                        ExtnPanel.BodySlopeWidLong = TxtExtnSlopeWidTran.Text


                    Else
                        ' A non-numeric entry exits before RebuildGeometry and leaves the
                        ' extension panel unchanged.
                        Exit Sub
                    End If
                Else
                    ExtnPanel.BodySlopeWidTran = ResourceStrings.PlaceholderText()
                    ExtnPanel.BodySlopeWidLong = ResourceStrings.PlaceholderText()

                    TxtExtnSlopeWidTran.Text = ResourceStrings.PlaceholderText()
                    TxtExtnSlopeWidTran.Foreground = Media.Brushes.Gray
                End If

            ElseIf BodySlopeValue.Name = ResourceStrings.ExtnSlopeHgtTranName() Then

                ' A transverse height sets both height fields. The default text resets both fields
                ' and the box to the placeholder.
                If Not TxtExtnSlopeHgtTran.Text = ResourceStrings.DefaultValueText() Then

                    If TxtExtnSlopeHgtTran.Text = ResourceStrings.EmptyValueText() Then
                        TxtExtnSlopeHgtTran.Text = 0
                    End If

                    If IsNumericText(TxtExtnSlopeHgtTran.Text) = True Then
                        TxtExtnSlopeHgtTran.Text = FormatDecimalTrimmed(CDec(TxtExtnSlopeHgtTran.Text))
                        TxtExtnSlopeHgtTran.Foreground = Media.Brushes.Black

                        ExtnPanel.BodySlopeHgtTran = TxtExtnSlopeHgtTran.Text
                        ExtnPanel.BodySlopeHgtLong = TxtExtnSlopeHgtTran.Text
                    Else
                        Exit Sub
                    End If

                Else

                    ExtnPanel.BodySlopeHgtTran = ResourceStrings.PlaceholderText()
                    ExtnPanel.BodySlopeHgtLong = ResourceStrings.PlaceholderText()

                    TxtExtnSlopeHgtTran.Text = ResourceStrings.PlaceholderText()
                    TxtExtnSlopeHgtTran.Foreground = Media.Brushes.Gray
                End If

            ElseIf BodySlopeValue.Name = ResourceStrings.ExtnSlopeWidLongName() Then

                ' The longitudinal width leaves the transverse width unchanged. Empty input
                ' becomes 0 before the numeric check.
                If Not TxtExtnSlopeWidLong.Text = ResourceStrings.DefaultValueText() Then


                    If TxtExtnSlopeWidLong.Text = ResourceStrings.EmptyValueText() Then
                        TxtExtnSlopeWidLong.Text = 0
                    End If

                    If IsNumericText(TxtExtnSlopeWidLong.Text) = True Then
                        TxtExtnSlopeWidLong.Text = FormatDecimalTrimmed(CDec(TxtExtnSlopeWidLong.Text))
                        TxtExtnSlopeWidLong.Foreground = Media.Brushes.Black

                        ExtnPanel.BodySlopeWidLong = TxtExtnSlopeWidLong.Text

                    Else
                        Exit Sub
                    End If
                Else
                    ExtnPanel.BodySlopeWidLong = ResourceStrings.PlaceholderText()

                    TxtExtnSlopeWidLong.Text = ResourceStrings.PlaceholderText()
                    TxtExtnSlopeWidLong.Foreground = Media.Brushes.Gray
                End If

            ElseIf BodySlopeValue.Name = ResourceStrings.ExtnSlopeHgtLongName() Then

                ' The longitudinal height changes only BodySlopeHgtLong. The default text shows
                ' the gray placeholder again.
                If Not TxtExtnSlopeHgtLong.Text = ResourceStrings.DefaultValueText() Then

                    If TxtExtnSlopeHgtLong.Text = ResourceStrings.EmptyValueText() Then
                        TxtExtnSlopeHgtLong.Text = 0
                    End If

                    If IsNumericText(TxtExtnSlopeHgtLong.Text) = True Then
                        TxtExtnSlopeHgtLong.Text = FormatDecimalTrimmed(CDec(TxtExtnSlopeHgtLong.Text))
                        TxtExtnSlopeHgtLong.Foreground = Media.Brushes.Black
                        ExtnPanel.BodySlopeHgtLong = TxtExtnSlopeHgtLong.Text
                    Else
                        Exit Sub
                    End If
                Else
                    ExtnPanel.BodySlopeHgtLong = ResourceStrings.PlaceholderText()

                    TxtExtnSlopeHgtLong.Text = ResourceStrings.PlaceholderText()
                    TxtExtnSlopeHgtLong.Foreground = Media.Brushes.Gray
                End If

            End If

            ExtnPanel = Nothing

            ' The extension geometry is rebuilt once after whichever branch ran, unless a
            ' non-numeric value caused an early exit.
            RebuildGeometry(True)
        End If

    End Sub

#End Region

#End Region

End Class
End Namespace
