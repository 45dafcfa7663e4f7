' Handles a click on a panel button in one slope's panel grid. The click either closes the
' additional-inputs flyout or selects that slope and panel. When the flyout opens, the panel's
' stored settings are copied into its controls, and fresh node lists are built on the shared view
' model. These settings cover the body slope, double peak, horizontal or beam arm, inclined peaks,
' and the left, right, back and front cross arms with their inclined peaks. Ribbon panels and
' incomplete panels keep the flyout closed, and ribbon panels also have their height and wind
' inputs cleared. BlockHandlers stays raised while controls load, is lowered only around some
' assignments, and the chosen cell finally gets a green border.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Web
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports Fluent
Imports AlreTor
Imports PatGen.Geom2d
Imports Tekla.Structures.Model
Imports Tekla.Structures.Geometry3d
Imports Configuration
Imports HelixToolkit.Wpf.SharpDX
Imports MahApps.Metro.Controls
Imports Ookii.Dialogs.Wpf
Imports Path = System.IO.Path
Imports Point = System.Windows.Point
Imports TSMUI = Tekla.Structures.Model.UI
Imports System.Windows.Shapes
Imports Xbim.Common.Metadata
Imports Dimension = AlreTor.Dimension
Imports BelneRex.CustomUserControl
Imports PBX.Pattern
Imports System.Windows.Threading
Imports Tekla.Structures.Drawing
Imports PBX
Imports AlreTor.Pat_Enums
Imports KeyCabinet
Imports API
Imports DConnection = AlreTor.DConnection
Imports DStructure = AlreTor.DStructure
Imports Pat_Node = AlreTor.Pat_Node
Imports System.Runtime.CompilerServices
Imports Microsoft.VisualBasic.FileIO
Imports MemberTopology
Imports Cash = Configuration.Cash

Namespace BelneRex
Partial Public Class MainWindow
    Inherits RibbonWindow

    ''' <summary>
    ''' Routed click handler for the panel buttons. The sender must be a Button, because DirectCast
    ''' throws for anything else. SlopeSelected and PanelSelected are fields, so the values set here
    ''' drive both the closing test on the next click and the cell highlight at the end of this
    ''' method.
    ''' </summary>
    Private Sub PanelButtonClick(sender As Object, e As RoutedEventArgs)
        ' Both clears run on every click, including the click that only closes the flyout, so the
        ' previous highlight is gone before any new one is drawn.
        ClearCellBorders()
        ClearLegInputs()
        ' The flag stays True for most of the loading below. It is lowered only around the
        ' node-list, clearance and circuit assignments of the arm sections, and it is always
        ' lowered again once the method finishes.
        BlockHandlers = True
        ' A button whose DataContext is not a PanelGrid yields Nothing. All selection logic is
        ' then skipped, the flyout keeps its current state, and if it is open the previously
        ' selected cell is highlighted again.
        Dim grid = TryCast(DirectCast(sender, System.Windows.Controls.Button).DataContext, MainViewModel.PanelGrid)
        If grid IsNot Nothing Then

            ' Clicking the same panel while the pane is open closes it; any other click reselects.
            ' Location is "slope,panel", 1-based, so "2,3" gives slope index 1 and panel index 2.
            ' Subtracting 1 from the split text relies on implicit numeric conversion, so a
            ' non-numeric part throws. A Location without "," throws at index (1).
            If SlopeSelected = Split(grid.Location, Coma)(0) - 1 And
           PanelSelected = Split(grid.Location, Coma)(1) - 1 AndAlso
           FlyOutAdditionalInputs.IsOpen Then
                ' Closing here leads to the IsOpen check after the selection logic, which clears
                ' borders and leaves without highlighting anything.
                FlyOutAdditionalInputs.IsOpen = False
            Else
                ' These indexes are used unchecked against SlopesList and PanelsList below, so a
                ' Location beyond the list sizes throws.
                SlopeSelected = Split(grid.Location, Coma)(0) - 1
                PanelSelected = Split(grid.Location, Coma)(1) - 1

                ' Ribbon panels never open the flyout. Instead their height and wind inputs in the
                ' slope grid are cleared and locked.
                If AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).PanelType = Cash.PRibbon Then
                    FlyOutAdditionalInputs.IsOpen = False

                    ' Get current DataGrid
                    Dim CurrentDg = PanelStackContainer.Children.OfType(Of Expander) _
                       .Select(Function(exp) TryCast(exp.Content, DataGrid)) _
                       .FirstOrDefault(Function(dg)
                                           ' & binds looser than +, so the index is incremented
                                           ' first. Slope index 1 therefore looks for
                                           ' My.Resources.L_PanelGrid & "2", matching the 1-based grid
                                           ' names.
                                           Return dg IsNot Nothing AndAlso dg.Name = My.Resources.L_PanelGrid &
                                           SlopeSelected + 1
                                       End Function
                       )


                    ' Get the current DataGridRow
                    Dim CurrentDgRow As DataGridRow = TryCast(CurrentDg.ItemContainerGenerator.ContainerFromIndex(PanelSelected), DataGridRow)

                    ' Grab column content and clear
                    Dim PanelHCell = TryCast(CurrentDg.Columns(0).GetCellContent(CurrentDgRow).Parent, DataGridCell)
                    ' The height cell, in column 0, is taken out of edit mode before its bound
                    ' model values are cleared.
                    PanelHCell.IsEditing = False

                    ' The text height and the numeric height are cleared together, so that both
                    ' describe the same empty state.
                    AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).StrPanelHeight = Cash.SEmpty
                    AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).PanelHeight = 0

                    ' Columns 2 and 3 are the wind inputs of this row. Both cells are disabled,
                    ' while column 1 is the cell that receives the selection border at the end of
                    ' the method.
                    Dim NewWindCell2 = TryCast(CurrentDg.Columns(2).GetCellContent(CurrentDgRow).Parent, DataGridCell)
                    NewWindCell2.IsEnabled = False

                    AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).WindLoadLevel = Cash.SEmpty

                    Dim NewWindCell = TryCast(CurrentDg.Columns(3).GetCellContent(CurrentDgRow).Parent, DataGridCell)
                    NewWindCell.IsEnabled = False

                    ' Only the first panel of the first slope triggers this, and only when a
                    ' second panel exists. For example, with three panels on slope "1", clicking
                    ' "1,1" sets panel "1,2"'s WindLoadLevel to Cash.S0.
                    If SlopeSelected = 0 And PanelSelected = 0 Then
                        If AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList.Count > 1 Then
                            AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected + 1).WindLoadLevel = Cash.S0
                        End If
                    End If

                ElseIf AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).PanelPattern = Cash.SEmpty Or
                AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected).PanelHeight = 0 Then
                    FlyOutAdditionalInputs.IsOpen = False
                    MsgBox(Cash.SFillOutThisPanel, vbExclamation, Cash.SIncompleteInputs)
                Else
                    ' The left margin equals the main flyout's rendered width, which puts this
                    ' pane beside it. A main flyout 320 wide gives Thickness(320, 0, 0, 0).
                    FlyOutAdditionalInputs.Margin = New Thickness(MainFlyOutInput.ActualWidth, 0, 0, 0)

                    FlyOutAdditionalInputs.IsOpen = True

                    ' Inside this block every leading dot refers to the selected panel, and the
                    ' flyout controls are loaded section by section from its fields.
                    With AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
                        'Body Slope
                        If .PanelType = Cash.PSub Or .PanelType = Cash.PDead Or .PanelType = Cash.PFlying Then
                            ExpBodySlope.Visibility = Visibility.Visible
                            If .IsBodySlopeAdded Then
                                ExpBodySlope.IsExpanded = True
                                ChkAddBodySlope.IsChecked = True
                                ' A new collection is assigned on each open. It holds the panel's
                                ' nodes whose names contain its TopVert text or Cash.SOPoint.
                                AppGlobals.ViewModel.CmbBodySlopeNodes = New ObservableCollection(Of Pat_Node)(.AllNodes.Where(Function(node) node.Name.Contains(.TopVert) OrElse node.Name.Contains(Cash.SOPoint)))
                                ' The stored node is selected only after the node list has been
                                ' rebuilt.
                                CmbBodySlopePoint.SelectedValue = .BodySlopeNode

                                ' A stored Cash.S0 is shown as an empty box. The same substitution
                                ' is repeated for many fields below, so that unset values appear
                                ' blank rather than as that value.
                                TxtSlopeWidTran.Text = If(.BodySlopeWidTran = Cash.S0, Cash.SEmpty, .BodySlopeWidTran)
                                TxtSlopeHgtTran.Text = If(.BodySlopeHgtTran = Cash.S0, Cash.SEmpty, .BodySlopeHgtTran)

                                TxtSlopeWidLong.Text = If(.BodySlopeWidLong = Cash.S0, Cash.SEmpty, .BodySlopeWidLong)
                                TxtSlopeHgtLong.Text = If(.BodySlopeHgtLong = Cash.S0, Cash.SEmpty, .BodySlopeHgtLong)
                            Else
                                ' When no body slope is added, both the text boxes and the panel's
                                ' four slope fields are reset. Values left over from earlier edits
                                ' are therefore discarded when the panel is reopened.
                                ExpBodySlope.IsExpanded = False
                                ChkAddBodySlope.IsChecked = False
                                CmbBodySlopePoint.SelectedValue = Cash.SEmpty
                                TxtSlopeWidTran.Text = Cash.SEmpty
                                .BodySlopeWidTran = Cash.SEmpty
                                TxtSlopeHgtTran.Text = Cash.SEmpty
                                .BodySlopeHgtTran = Cash.SEmpty

                                TxtSlopeWidLong.Text = Cash.SEmpty
                                .BodySlopeWidLong = Cash.SEmpty
                                TxtSlopeHgtLong.Text = Cash.SEmpty
                                .BodySlopeHgtLong = Cash.SEmpty
                            End If
                        Else
                            ' Other panel types hide the body-slope section but keep their stored
                            ' slope values untouched.
                            ExpBodySlope.Visibility = Visibility.Collapsed
                        End If

                        ' InStr returns the 1-based position of the match, or 0 when there is
                        ' none, so any nonzero result counts as True in this If.
                        If InStr(.PanelType, Cash.PDead3) Then
                            ExpDoublePeak.Visibility = Visibility.Visible

                            ' An empty box is drawn in gray and a filled one in black. Each box's
                            ' colour is decided after its text is set, so the two always agree.
                            TxtKinkHeight.Text = If(.KinkHeight = Cash.S0, Cash.SEmpty, .KinkHeight)
                            TxtKinkHeight.Foreground = If(TxtKinkHeight.Text = Cash.SEmpty, Brushes.Gray, Brushes.Black)
                            TxtKinkWidth.Text = If(.KinkWidth = Cash.S0, Cash.SEmpty, .KinkWidth)
                            TxtKinkWidth.Foreground = If(TxtKinkWidth.Text = Cash.SEmpty, Brushes.Gray, Brushes.Black)

                            ' The peak distance is cleared first, so that a panel whose type lacks
                            ' Cash.PDead31 never shows a distance left from another panel.
                            TxtPeakDist.Text = Cash.SEmpty

                            ' The two direction radios are set from one flag, so exactly one of
                            ' them ends up checked.
                            RdoTranDirec.IsChecked = Not .IsLongDirection
                            RdoLongDirec.IsChecked = .IsLongDirection

                            ' This test is reached only when PanelType already contains
                            ' Cash.PDead3. It decides whether the unequal-peak inputs are shown.
                            If InStr(.PanelType, Cash.PDead31) Then
                                LblPeakProjection.Visibility = Visibility.Visible
                                TxtPeakDist.Visibility = Visibility.Visible
                                StkUnequalRadio.Visibility = Visibility.Visible
                                ' UnequalPeak is expected to hold a distance, then Cash.SSpace,
                                ' then a side. A non-empty value without the separator throws at
                                ' index (1).
                                If .UnequalPeak <> Cash.SEmpty And .UnequalPeak <> Cash.S0 Then
                                    TxtPeakDist.Foreground = Brushes.Black
                                    ' Part 0 of the split fills the distance box. The left radio
                                    ' is checked only when part 1 equals Cash.SLeft.
                                    TxtPeakDist.Text = Split(.UnequalPeak, Cash.SSpace)(0)
                                    RdoUnequalLeft.IsChecked = Split(.UnequalPeak, Cash.SSpace)(1) = Cash.SLeft
                                Else
                                    TxtPeakDist.Foreground = Brushes.Gray
                                End If
                            Else
                                LblPeakProjection.Visibility = Visibility.Collapsed
                                TxtPeakDist.Visibility = Visibility.Collapsed
                                StkUnequalRadio.Visibility = Visibility.Collapsed
                            End If
                        Else
                            ExpDoublePeak.Visibility = Visibility.Collapsed
                        End If

                        ' Horizontal
                        If InStr(.PanelType, Cash.PHorizontal) Then
                            ExpHorizontal.Visibility = Visibility.Visible

                            LblHorzKinkHgt.Visibility = Visibility.Visible
                            TxtHorzKinkHgt.Visibility = Visibility.Visible

                            ' The horizontal kink boxes read the same KinkHeight and KinkWidth
                            ' fields as the double-peak boxes above.
                            TxtHorzKinkHgt.Text = If(.KinkHeight = Cash.S0, Cash.SEmpty, .KinkHeight)
                            TxtHorzKinkHgt.Foreground = If(TxtHorzKinkHgt.Text = Cash.SEmpty, Brushes.Gray, Brushes.Black)

                            LblHorzKinkWid.Visibility = Visibility.Visible
                            TxtHorzKinkWid.Visibility = Visibility.Visible

                            TxtHorzKinkWid.Text = If(.KinkWidth = Cash.S0, Cash.SEmpty, .KinkWidth)
                            TxtHorzKinkWid.Foreground = If(TxtHorzKinkWid.Text = Cash.SEmpty, Brushes.Gray, Brushes.Black)

                            ' The beam-only inputs and the inclined-peak expander are hidden,
                            ' because a horizontal panel uses only the kink inputs of this
                            ' expander.
                            LblBWTLen.Visibility = Visibility.Collapsed
                            TxtBWTLen.Visibility = Visibility.Collapsed
                            LblBWTHgt.Visibility = Visibility.Collapsed
                            TxtBWTHgt.Visibility = Visibility.Collapsed

                            LblP4Length.Visibility = Visibility.Collapsed
                            TxtP4Length.Visibility = Visibility.Collapsed
                            LblP4Height.Visibility = Visibility.Collapsed
                            TxtP4Height.Visibility = Visibility.Collapsed

                            LblBMHeight.Visibility = Visibility.Collapsed
                            TxtBHeight.Visibility = Visibility.Collapsed
                            LblBMHShift.Visibility = Visibility.Collapsed
                            TxtBMHShift.Visibility = Visibility.Collapsed

                            LblBeamPeakDist.Visibility = Visibility.Collapsed
                            TxtBeamPeakDist.Visibility = Visibility.Collapsed
                            StkBeamRadio.Visibility = Visibility.Collapsed

                            ExpInclinedPeak.Visibility = Visibility.Collapsed
                        ElseIf InStr(.PanelType, Cash.PBeam) Then
                            ExpHorizontal.Visibility = Visibility.Visible

                            LblHorzKinkHgt.Visibility = Visibility.Collapsed
                            TxtHorzKinkHgt.Visibility = Visibility.Collapsed

                            LblHorzKinkWid.Visibility = Visibility.Collapsed
                            TxtHorzKinkWid.Visibility = Visibility.Collapsed

                            LblBWTLen.Visibility = Visibility.Visible
                            TxtBWTLen.Visibility = Visibility.Visible
                            ' Only BWTHeight gets the Cash.S0-to-empty substitution. BWTLength and
                            ' the P4 and BM values are copied exactly as stored.
                            TxtBWTLen.Text = .BWTLength
                            LblBWTHgt.Visibility = Visibility.Visible
                            TxtBWTHgt.Visibility = Visibility.Visible
                            TxtBWTHgt.Text = If(.BWTHeight = Cash.S0, Cash.SEmpty, .BWTHeight)
                            TxtBWTHgt.Foreground = If(TxtBWTHgt.Text = Cash.SEmpty, Brushes.Gray, Brushes.Black)

                            LblP4Length.Visibility = Visibility.Visible
                            TxtP4Length.Visibility = Visibility.Visible
                            TxtP4Length.Text = .P4Length
                            LblP4Height.Visibility = Visibility.Visible
                            TxtP4Height.Visibility = Visibility.Visible
                            TxtP4Height.Text = .P4Height

                            LblBMHeight.Visibility = Visibility.Visible
                            TxtBHeight.Visibility = Visibility.Visible
                            TxtBHeight.Text = .BMHeight
                            LblBMHShift.Visibility = Visibility.Visible
                            TxtBMHShift.Visibility = Visibility.Visible
                            TxtBMHShift.Text = .BMHShift

                            ' Types containing Cash.PBeam4 disable the peak-distance controls and
                            ' blank their text. Their visibility is left as it already was.
                            If InStr(.PanelType, Cash.PBeam4) Then
                                LblBeamPeakDist.IsEnabled = False
                                TxtBeamPeakDist.IsEnabled = False
                                StkBeamRadio.IsEnabled = False
                                TxtBeamPeakDist.Text = Cash.SEmpty
                                TxtBeamPeakDist.Foreground = Brushes.Gray
                            Else
                                LblBeamPeakDist.IsEnabled = True
                                TxtBeamPeakDist.IsEnabled = True
                                StkBeamRadio.IsEnabled = True

                                LblBeamPeakDist.Visibility = Visibility.Visible
                                TxtBeamPeakDist.Visibility = Visibility.Visible
                                ' The stored UnequalPeak is first shown whole, using the same
                                ' distance-separator-side form as the double-peak case.
                                TxtBeamPeakDist.Text = If(.UnequalPeak = Cash.S0, Cash.SEmpty, .UnequalPeak)
                                TxtBeamPeakDist.Foreground = If(TxtBeamPeakDist.Text = Cash.SEmpty, Brushes.Gray, Brushes.Black)

                                StkBeamRadio.Visibility = Visibility.Visible
                                If TxtBeamPeakDist.Text <> Cash.SEmpty Then
                                    ' The side is read before the text is cut down to its distance
                                    ' part. Reversing these two lines would leave no part 1 to
                                    ' split.
                                    RdoBeamLeft.IsChecked = Split(TxtBeamPeakDist.Text, Cash.SSpace)(1) = Cash.SLeft
                                    TxtBeamPeakDist.Text = Split(TxtBeamPeakDist.Text, Cash.SSpace)(0)
                                End If
                            End If

                            ' The flag is lowered only for the node-list, clearance and circuit
                            ' assignments that follow, then raised again before the inclined-peak
                            ' fields are loaded.
                            BlockHandlers = False

                            ' The first list filters on TopVert, while the two lists after it
                            ' filter on Top. All three also keep any node whose name contains
                            ' Cash.SOPoint, and all come from the panel's AllNodes.
                            AppGlobals.ViewModel.CmbHorzInsulatorNodes =
                            New ObservableCollection(Of Pat_Node)(.AllNodes.Where(Function(node) node.Name.Contains(.TopVert) OrElse
                                                                                      node.Name.Contains(Cash.SOPoint)))


                            AppGlobals.ViewModel.CmbHorzVInsulatorNodes =
                            New ObservableCollection(Of Pat_Node)(.AllNodes.Where(Function(node) node.Name.Contains(.Top) OrElse
                                                                                      node.Name.Contains(Cash.SOPoint)))

                            AppGlobals.ViewModel.CmbHorzYInsulatorNodes =
                            New ObservableCollection(Of Pat_Node)(.AllNodes.Where(Function(node) node.Name.Contains(.Top) OrElse
                                                                                      node.Name.Contains(Cash.SOPoint)))

                            ' The spinner shows how many clearance entries exist. The combo box is
                            ' bound directly to the arm's own ClearanceList.
                            TxtHznC.Value = .HorzBeamArm.ClearanceList.Count
                            CmbHzClID.ItemsSource = .HorzBeamArm.ClearanceList
                            ' CSelectedID is 1-based and SelectedIndex is 0-based, so ID 1 selects
                            ' the first entry. An ID of 0 gives -1, which leaves the combo box
                            ' with no selection.
                            CmbHzClID.SelectedIndex = .HorzBeamArm.CSelectedID - 1

                            ' The conductor circuit ID uses the same 1-based to 0-based shift.
                            HzCircuitID.SelectedIndex = .HorzBeamArm.ConductorCircuit.ID - 1

                            BlockHandlers = True
                            ' The inclined-peak expander is shown only on the beam path. The
                            ' horizontal path collapses it instead.
                            ExpInclinedPeak.Visibility = Visibility.Visible

                            ' The left inclined peak loads only when WithLeftIP is set, and
                            ' LeftIPGrid must not be Nothing then, because its WindLoadAtTip is
                            ' read.
                            If .WithLeftIP Then
                                ChkLIP.IsChecked = True

                                ' Width gets the Cash.S0-to-empty substitution, while height is
                                ' copied as stored.
                                TxtLIPWidth.Text = If(.LeftIPWidth = Cash.S0, Cash.SEmpty, .LeftIPWidth)
                                TxtLIPWidth.Foreground = If(TxtLIPWidth.Text = Cash.SEmpty, Brushes.Gray, Brushes.Black)

                                TxtLIPHeight.Text = .LeftIPHeight
                                LIPName.SelectedItem = .LeftIPName

                                LIPWindLoad.IsChecked = .LeftIPGrid.WindLoadAtTip

                                ' The node list for this attachment is requested only after all of
                                ' its fields are loaded. Each section below repeats this with its
                                ' own PanelPositionEnum value.
                                GetBtnLeftNodeList(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), PanelPositionEnum.LIP)
                            End If

                            ' The right inclined peak mirrors the left one and likewise requires
                            ' RightIPGrid to be set whenever WithRightIP is True.
                            If .WithRightIP Then
                                ChkRIP.IsChecked = True

                                TxtRIPWidth.Text = If(.RightIPWidth = Cash.S0, Cash.SEmpty, .RightIPWidth)
                                TxtRIPWidth.Foreground = If(TxtRIPWidth.Text = Cash.SEmpty, Brushes.Gray, Brushes.Black)

                                TxtRIPHeight.Text = .RightIPHeight
                                RIPName.SelectedItem = .RightIPName

                                RIPWindLoad.IsChecked = .RightIPGrid.WindLoadAtTip

                                GetBtnLeftNodeList(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected),
                                                   PanelPositionEnum.RIP)
                            End If
                        Else
                            ExpHorizontal.Visibility = Visibility.Collapsed
                        End If

                        ' LeftCrossArm
                        If .WithLeftCrossArm = True Then
                            ChkLCA.IsChecked = True

                            AppGlobals.ViewModel.CmbLeftBodyNodes = New ObservableCollection(Of Pat_Node)(.AllNodes.Where(Function(node) node.Name.Contains(.VLevel) OrElse
                                                                                                        node.Name.Contains(Cash.SOPoint)))

                            CmbLCABP1.SelectedValue = .LeftCABody1P
                            CmbLCABP2.SelectedValue = .LeftCABody2P
                            LCAInverted.IsChecked = .LeftArm.IsInverted
                            LCAMirrored.IsChecked = .LeftArm.IsMirrored
                            LCAWindLoad.IsChecked = .LeftArm.WindLoadAtTip

                            LCAProjection.Text = .LeftArm.Projection
                            LCAEndWidth.Text = .LeftArm.EndWidth
                            BtnLAutoEndW.IsChecked = .LeftArm.IsEndWidthAuto
                            LCATipHeight.Text = .LeftArm.TipHeight

                            ' The O-arm slope fields are filled only for types containing
                            ' Cash.POBeam. Lengths and height shift come from the arm's OArmSlope,
                            ' while the other heights and widths come from the panel's own LSlope
                            ' fields.
                            If InStr(.PanelType, Cash.POBeam) Then
                                LCALength.Text = .LeftArm.OArmSlope.SlopeBotLength
                                LCAOLength.Text = .LeftArm.OArmSlope.SlopeTopLength
                                LCAHeight.Text = .LeftArm.OArmSlope.SlopeHeightShift
                                LCAOHeight.Text = .LSlopeOHeight
                                LCAWidth.Text = .LSlopeWidth
                                LCAOWidth.Text = .LSlopeOWidth
                                ChkLBWTW.IsChecked = .LeftArm.OArmSlope.BotWbasedonTopW
                            End If

                            GetBtnLeftNodeList(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), PanelPositionEnum.LCA)
                            BlockHandlers = False

                            ' The name-selected flag is set just before LCAName.SelectedItem,
                            ' while BlockHandlers is lowered. It is True exactly when the arm has
                            ' a pattern.
                            AppGlobals.ViewModel.IsLeftCANameSelected = .LeftArm.PanelPattern <> Cash.SEmpty
                            LCAName.SelectedItem = .LeftArm.PanelPattern

                            ' The insulator lists come from the cross-arm grid's nodes, not the
                            ' panel's. As on the horizontal arm, the first list uses TopVert and
                            ' the other two use Top.
                            AppGlobals.ViewModel.CmbLCAInsulatorNodes = New ObservableCollection(Of Pat_Node)(.LeftCrossArmGrid.AllNodes.Where(Function(node) node.Name.Contains(.TopVert) OrElse
                                                                                                               node.Name.Contains(Cash.SOPoint)))

                            AppGlobals.ViewModel.CmbLCAVInsulatorNodes = New ObservableCollection(Of Pat_Node)(.LeftCrossArmGrid.AllNodes.Where(Function(node) node.Name.Contains(.Top) OrElse
                                                                                                                node.Name.Contains(Cash.SOPoint)))

                            AppGlobals.ViewModel.CmbLCAYInsulatorNodes = New ObservableCollection(Of Pat_Node)(.LeftCrossArmGrid.AllNodes.Where(Function(node) node.Name.Contains(.Top) OrElse
                                                                                                                node.Name.Contains(Cash.SOPoint)))

                            TxtLCAnC.Value = .LeftArm.ClearanceList.Count
                            CmbLCAClID.ItemsSource = .LeftArm.ClearanceList
                            ' Clearance and circuit selections follow the same 1-based to 0-based
                            ' rule as the horizontal arm.
                            CmbLCAClID.SelectedIndex = .LeftArm.CSelectedID - 1

                            LCACircuitID.SelectedIndex = .LeftArm.ConductorCircuit.ID - 1

                            BlockHandlers = True
                            ' The cross-arm inclined peak needs LeftCAIPGrid when enabled. Its
                            ' node list uses VLevel from the cross-arm grid.
                            If .WithLeftCAIP = True Then
                                ChkLCAIP.IsChecked = True

                                AppGlobals.ViewModel.CmbLCAIPNodes = New ObservableCollection(Of Pat_Node)(.LeftCrossArmGrid.AllNodes.Where(Function(node) node.Name.Contains(.VLevel) OrElse
                                                                                                          node.Name.Contains(Cash.SOPoint)))

                                CmbLCAIPP1.SelectedValue = .LeftCAIP1
                                CmbLCAIPP2.SelectedValue = .LeftCAIP2
                                TxtLCAIPHeight.Text = .LeftCAIPHeight
                                TxtLCAIPWidth.Text = .LeftCAIPWidth
                                LCAIPName.SelectedItem = .LeftCAIPGrid.PanelPattern
                                LCAIPWindLoad.IsChecked = .LeftCAIPGrid.WindLoadAtTip
                                GetBtnLeftNodeList(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), PanelPositionEnum.LCAIP)

                            Else
                                ChkLCAIP.IsChecked = False
                                ' A disabled inclined peak has its height and width zeroed and
                                ' both points cleared in the model, so nothing stale is kept.
                                .LeftCAIPHeight = 0
                                .LeftCAIPWidth = 0
                                .LeftCAIP1 = Nothing
                                .LeftCAIP2 = Nothing
                            End If
                        Else
                            ' A panel without a left cross arm loses its LeftArm object and its
                            ' inclined-peak data on every open. The O-arm slope controls are
                            ' collapsed, and the panel cannot later carry old arm values.
                            .LeftArm = Nothing
                            AppGlobals.ViewModel.IsLeftCANameSelected = False
                            ChkLCAIP.IsChecked = False
                            .LeftCAIPHeight = 0
                            .LeftCAIPWidth = 0
                            .LeftCAIP1 = Nothing
                            .LeftCAIP2 = Nothing

                            LblLLen.Visibility = Visibility.Collapsed
                            LCALength.Visibility = Visibility.Collapsed
                            LblLOLen.Visibility = Visibility.Collapsed
                            LCAOLength.Visibility = Visibility.Collapsed
                            LblLHgt.Visibility = Visibility.Collapsed
                            LCAHeight.Visibility = Visibility.Collapsed
                            LblLOHgt.Visibility = Visibility.Collapsed
                            LCAOHeight.Visibility = Visibility.Collapsed
                            LblLWid.Visibility = Visibility.Collapsed
                            LCAWidth.Visibility = Visibility.Collapsed
                            LblLOWid.Visibility = Visibility.Collapsed
                            LCAOWidth.Visibility = Visibility.Collapsed
                            ChkLBWTW.Visibility = Visibility.Collapsed
                        End If

                        ' RightCrossArm
                        If .WithRightCrossArm Then
                            ChkRCA.IsChecked = True

                            ' The right cross arm follows the left one step for step, with the
                            ' same preconditions on RightArm and RightCAIPGrid.
                            AppGlobals.ViewModel.CmbRightBodyNodes = New ObservableCollection(Of Pat_Node)(.AllNodes.Where(Function(node) node.Name.Contains(.VLevel) OrElse
                                                                                                        node.Name.Contains(Cash.SOPoint)))

                            CmbRCABP1.SelectedValue = .RightCABody1P
                            CmbRCABP2.SelectedValue = .RightCABody2P
                            RCAInverted.IsChecked = .RightArm.IsInverted
                            RCAMirrored.IsChecked = .RightArm.IsMirrored
                            RCAWindLoad.IsChecked = .RightArm.WindLoadAtTip

                            RCAProjection.Text = .RightArm.Projection
                            RCAEndWidth.Text = .RightArm.EndWidth
                            BtnRAutoEndW.IsChecked = .RightArm.IsEndWidthAuto
                            RCATipHeight.Text = .RightArm.TipHeight

                            If InStr(.PanelType, Cash.POBeam) Then
                                RCALength.Text = .RightArm.OArmSlope.SlopeBotLength
                                RCAOLength.Text = .RightArm.OArmSlope.SlopeTopLength
                                RCAHeight.Text = .RightArm.OArmSlope.SlopeHeightShift
                                RCAOHeight.Text = .RSlopeOHeight
                                RCAWidth.Text = .RSlopeWidth
                                RCAOWidth.Text = .RSlopeOWidth
                                ChkRBWTW.IsChecked = .RightArm.OArmSlope.BotWbasedonTopW
                            End If

                            GetBtnLeftNodeList(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), PanelPositionEnum.RCA)
                            BlockHandlers = False

                            ' The flag is set before RCAName.SelectedItem while BlockHandlers is
                            ' lowered, mirroring the left arm.
                            AppGlobals.ViewModel.IsRightCANameSelected = .RightArm.PanelPattern <> Cash.SEmpty
                            RCAName.SelectedItem = .RightArm.PanelPattern

                            AppGlobals.ViewModel.CmbRCAInsulatorNodes = New ObservableCollection(Of Pat_Node)(.RightCrossArmGrid.AllNodes.Where(Function(node) node.Name.Contains(.TopVert) OrElse
                                                                                                                    node.Name.Contains(Cash.SOPoint)))

                            AppGlobals.ViewModel.CmbRCAVInsulatorNodes = New ObservableCollection(Of Pat_Node)(.RightCrossArmGrid.AllNodes.Where(Function(node) node.Name.Contains(.Top) OrElse
                                                                                                                     node.Name.Contains(Cash.SOPoint)))

                            AppGlobals.ViewModel.CmbRCAYInsulatorNodes = New ObservableCollection(Of Pat_Node)(.RightCrossArmGrid.AllNodes.Where(Function(node) node.Name.Contains(.Top) OrElse
                                                                                                                     node.Name.Contains(Cash.SOPoint)))

                            TxtRCAnC.Value = .RightArm.ClearanceList.Count
                            CmbRCAClID.ItemsSource = .RightArm.ClearanceList
                            ' CSelectedID 1 selects index 0, and ConductorCircuit.ID is shifted
                            ' the same way.
                            CmbRCAClID.SelectedIndex = .RightArm.CSelectedID - 1
                            RCACircuitID.SelectedIndex = .RightArm.ConductorCircuit.ID - 1
                            BlockHandlers = True

                            If .WithRightCAIP = True Then
                                ChkRCAIP.IsChecked = True

                                AppGlobals.ViewModel.CmbRCAIPNodes = New ObservableCollection(Of Pat_Node)(.RightCrossArmGrid.AllNodes.Where(Function(node) node.Name.Contains(.VLevel) OrElse
                                                                                                           node.Name.Contains(Cash.SOPoint)))

                                CmbRCAIPP1.SelectedValue = .RightCAIP1
                                CmbRCAIPP2.SelectedValue = .RightCAIP2
                                TxtRCAIPHeight.Text = .RightCAIPHeight
                                TxtRCAIPWidth.Text = .RightCAIPWidth
                                RCAIPName.SelectedItem = .RightCAIPGrid.PanelPattern
                                RCAIPWindLoad.IsChecked = .RightCAIPGrid.WindLoadAtTip
                                GetBtnLeftNodeList(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected),
                                                   PanelPositionEnum.RCAIP)
                            Else
                                ChkRCAIP.IsChecked = False
                                .RightCAIPHeight = 0
                                .RightCAIPWidth = 0
                                .RightCAIP1 = Nothing
                                .RightCAIP2 = Nothing
                            End If

                        Else
                            ' Without a right cross arm, RightArm and its inclined-peak data are
                            ' cleared and the slope controls are collapsed, just as for the left
                            ' side.
                            .RightArm = Nothing
                            AppGlobals.ViewModel.IsRightCANameSelected = False
                            ChkRCAIP.IsChecked = False
                            .RightCAIPHeight = 0
                            .RightCAIPWidth = 0
                            .RightCAIP1 = Nothing
                            .RightCAIP2 = Nothing

                            LblRLen.Visibility = Visibility.Collapsed
                            RCALength.Visibility = Visibility.Collapsed
                            LblROLen.Visibility = Visibility.Collapsed
                            RCAOLength.Visibility = Visibility.Collapsed
                            LblRHgt.Visibility = Visibility.Collapsed
                            RCAHeight.Visibility = Visibility.Collapsed
                            LblROHgt.Visibility = Visibility.Collapsed
                            RCAOHeight.Visibility = Visibility.Collapsed
                            LblRWid.Visibility = Visibility.Collapsed
                            RCAWidth.Visibility = Visibility.Collapsed
                            LblROWid.Visibility = Visibility.Collapsed
                            RCAOWidth.Visibility = Visibility.Collapsed
                            ChkRBWTW.Visibility = Visibility.Collapsed

                        End If


                        ' BackCrossArm
                        If .WithBackCrossArm Then
                            ChkBCA.IsChecked = True

                            ' The back arm mirrors the left arm, except that all three of its
                            ' insulator lists filter on VLevel rather than TopVert or Top.
                            AppGlobals.ViewModel.CmbBackBodyNodes = New ObservableCollection(Of Pat_Node)(.AllNodes.Where(Function(node) node.Name.Contains(.VLevel) OrElse
                                                                                                        node.Name.Contains(Cash.SOPoint)))

                            CmbBCABP1.SelectedValue = .BackCABody1P
                            CmbBCABP2.SelectedValue = .BackCABody2P
                            BCAInverted.IsChecked = .BackArm.IsInverted
                            BCAMirrored.IsChecked = .BackArm.IsMirrored
                            BCAWindLoad.IsChecked = .BackArm.WindLoadAtTip

                            BCAProjection.Text = .BackArm.Projection
                            BCAEndWidth.Text = .BackArm.EndWidth
                            BtnBAutoEndW.IsChecked = .BackArm.IsEndWidthAuto
                            BCATipHeight.Text = .BackArm.TipHeight

                            If InStr(.PanelType, Cash.POBeam) Then
                                BCALength.Text = .BackArm.OArmSlope.SlopeBotLength
                                BCAOLength.Text = .BackArm.OArmSlope.SlopeTopLength
                                BCAHeight.Text = .BackArm.OArmSlope.SlopeHeightShift
                                BCAOHeight.Text = .BSlopeOHeight
                                BCAWidth.Text = .BSlopeWidth
                                BCAOWidth.Text = .BSlopeOWidth
                                ChkBBWTW.IsChecked = .BackArm.OArmSlope.BotWbasedonTopW
                            End If

                            GetBtnLeftNodeList(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), PanelPositionEnum.BCA)
                            BlockHandlers = False

                            AppGlobals.ViewModel.IsBackCANameSelected = .BackArm.PanelPattern <> Cash.SEmpty
                            BCAName.SelectedItem = .BackArm.PanelPattern

                            ' Unlike the left and right arms, the back arm's insulator, V and Y
                            ' lists share the same VLevel filter, so they start with identical
                            ' contents.
                            AppGlobals.ViewModel.CmbBCAInsulatorNodes = New ObservableCollection(Of Pat_Node)(.BackCrossArmGrid.AllNodes.Where(Function(node) node.Name.Contains(.VLevel) OrElse
                                                                                                               node.Name.Contains(Cash.SOPoint)))

                            AppGlobals.ViewModel.CmbBCAVInsulatorNodes = New ObservableCollection(Of Pat_Node)(.BackCrossArmGrid.AllNodes.Where(Function(node) node.Name.Contains(.VLevel) OrElse
                                                                                                                node.Name.Contains(Cash.SOPoint)))

                            AppGlobals.ViewModel.CmbBCAYInsulatorNodes = New ObservableCollection(Of Pat_Node)(.BackCrossArmGrid.AllNodes.Where(Function(node) node.Name.Contains(.VLevel) OrElse
                                                                                                                node.Name.Contains(Cash.SOPoint)))

                            TxtBCAnC.Value = .BackArm.ClearanceList.Count
                            CmbBCAClID.ItemsSource = .BackArm.ClearanceList
                            ' The same 1-based to 0-based conversion applies to the back arm's
                            ' clearance and circuit IDs.
                            CmbBCAClID.SelectedIndex = .BackArm.CSelectedID - 1
                            BCACircuitID.SelectedIndex = .BackArm.ConductorCircuit.ID - 1
                            BlockHandlers = True
                            If .WithBackCAIP = True Then
                                ChkBCAIP.IsChecked = True

                                AppGlobals.ViewModel.CmbBCAIPNodes = New ObservableCollection(Of Pat_Node)(.BackCrossArmGrid.AllNodes.Where(Function(node) node.Name.Contains(.VLevel) OrElse
                                                                                                          node.Name.Contains(Cash.SOPoint)))

                                CmbBCAIPP1.SelectedValue = .BackCAIP1
                                CmbBCAIPP2.SelectedValue = .BackCAIP2
                                TxtBCAIPHeight.Text = .BackCAIPHeight
                                TxtBCAIPWidth.Text = .BackCAIPWidth
                                BCAIPName.SelectedItem = .BackCAIPGrid.PanelPattern
                                BCAIPWindLoad.IsChecked = .BackCAIPGrid.WindLoadAtTip
                                GetBtnLeftNodeList(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected),
                                                   PanelPositionEnum.BCAIP)
                            Else
                                ChkBCAIP.IsChecked = False
                                .BackCAIPHeight = 0
                                .BackCAIPWidth = 0
                                .BackCAIP1 = Nothing
                                .BackCAIP2 = Nothing
                            End If
                        Else
                            ' A missing back arm clears BackArm and its inclined-peak data and
                            ' collapses the slope inputs.
                            .BackArm = Nothing
                            AppGlobals.ViewModel.IsBackCANameSelected = False
                            ChkBCAIP.IsChecked = False
                            .BackCAIPHeight = 0
                            .BackCAIPWidth = 0
                            .BackCAIP1 = Nothing
                            .BackCAIP2 = Nothing

                            LblBLen.Visibility = Visibility.Collapsed
                            BCALength.Visibility = Visibility.Collapsed
                            LblBOLen.Visibility = Visibility.Collapsed
                            BCAOLength.Visibility = Visibility.Collapsed
                            LblBHgt.Visibility = Visibility.Collapsed
                            BCAHeight.Visibility = Visibility.Collapsed
                            LblBOHgt.Visibility = Visibility.Collapsed
                            BCAOHeight.Visibility = Visibility.Collapsed
                            LblBWid.Visibility = Visibility.Collapsed
                            BCAWidth.Visibility = Visibility.Collapsed
                            LblBOWid.Visibility = Visibility.Collapsed
                            BCAOWidth.Visibility = Visibility.Collapsed
                            ChkBBWTW.Visibility = Visibility.Collapsed
                        End If

                        ' FrontCrossArm
                        If .WithFrontCrossArm Then
                            ChkFCA.IsChecked = True

                            ' The front arm repeats the back-arm pattern, including the VLevel
                            ' filter used for all of its insulator lists.
                            AppGlobals.ViewModel.CmbFrontBodyNodes = New ObservableCollection(Of Pat_Node)(.AllNodes.Where(Function(node) node.Name.Contains(.VLevel) OrElse
                                                                                                        node.Name.Contains(Cash.SOPoint)))

                            CmbFCABP1.SelectedValue = .FrontCABody1P
                            CmbFCABP2.SelectedValue = .FrontCABody2P
                            FCAInverted.IsChecked = .FrontArm.IsInverted
                            FCAMirrored.IsChecked = .FrontArm.IsMirrored
                            FCAWindLoad.IsChecked = .FrontArm.WindLoadAtTip

                            FCAProjection.Text = .FrontArm.Projection
                            FCAEndWidth.Text = .FrontArm.EndWidth
                            BtnFAutoEndW.IsChecked = .FrontArm.IsEndWidthAuto
                            FCATipHeight.Text = .FrontArm.TipHeight

                            If InStr(.PanelType, Cash.POBeam) Then
                                FCALength.Text = .FrontArm.OArmSlope.SlopeBotLength
                                FCAOLength.Text = .FrontArm.OArmSlope.SlopeTopLength
                                FCAHeight.Text = .FrontArm.OArmSlope.SlopeHeightShift
                                FCAOHeight.Text = .FSlopeOHeight
                                FCAWidth.Text = .FSlopeWidth
                                FCAOWidth.Text = .FSlopeOWidth
                                ChkFBWTW.IsChecked = .FrontArm.OArmSlope.BotWbasedonTopW
                            End If

                            GetBtnLeftNodeList(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), PanelPositionEnum.FCA)
                            BlockHandlers = False

                            AppGlobals.ViewModel.IsFrontCANameSelected = .FrontArm.PanelPattern <> Cash.SEmpty
                            FCAName.SelectedItem = .FrontArm.PanelPattern

                            AppGlobals.ViewModel.CmbFCAInsulatorNodes = New ObservableCollection(Of Pat_Node)(.FrontCrossArmGrid.AllNodes.Where(Function(node) node.Name.Contains(.VLevel) OrElse
                                                                                                               node.Name.Contains(Cash.SOPoint)))

                            AppGlobals.ViewModel.CmbFCAVInsulatorNodes = New ObservableCollection(Of Pat_Node)(.FrontCrossArmGrid.AllNodes.Where(Function(node) node.Name.Contains(.VLevel) OrElse
                                                                                                                node.Name.Contains(Cash.SOPoint)))

                            AppGlobals.ViewModel.CmbFCAYInsulatorNodes = New ObservableCollection(Of Pat_Node)(.FrontCrossArmGrid.AllNodes.Where(Function(node) node.Name.Contains(.VLevel) OrElse
                                                                                                                node.Name.Contains(Cash.SOPoint)))

                            TxtFCAnC.Value = .FrontArm.ClearanceList.Count
                            CmbFCAClID.ItemsSource = .FrontArm.ClearanceList
                            ' The front arm's clearance and circuit IDs are shifted from 1-based
                            ' to 0-based like the others.
                            CmbFCAClID.SelectedIndex = .FrontArm.CSelectedID - 1
                            FCACircuitID.SelectedIndex = .FrontArm.ConductorCircuit.ID - 1
                            BlockHandlers = True
                            If .WithFrontCAIP = True Then
                                ChkFCAIP.IsChecked = True

                                AppGlobals.ViewModel.CmbFCAIPNodes = New ObservableCollection(Of Pat_Node)(.FrontCrossArmGrid.AllNodes.Where(Function(node) node.Name.Contains(.VLevel) OrElse
                                                                                                           node.Name.Contains(Cash.SOPoint)))

                                CmbFCAIPP1.SelectedValue = .FrontCAIP1
                                CmbFCAIPP2.SelectedValue = .FrontCAIP2
                                TxtFCAIPHeight.Text = .FrontCAIPHeight
                                TxtFCAIPWidth.Text = .FrontCAIPWidth
                                FCAIPName.SelectedItem = .FrontCAIPGrid.PanelPattern
                                FCAIPWindLoad.IsChecked = .FrontCAIPGrid.WindLoadAtTip
                                GetBtnLeftNodeList(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected),
                                                   PanelPositionEnum.FCAIP)
                            Else
                                ChkFCAIP.IsChecked = False
                                .FrontCAIPHeight = 0
                                .FrontCAIPWidth = 0
                                .FrontCAIP1 = Nothing
                                .FrontCAIP2 = Nothing
                            End If
                        Else
                            ' A missing front arm clears FrontArm and its inclined-peak data and
                            ' collapses the slope inputs.
                            .FrontArm = Nothing
                            AppGlobals.ViewModel.IsFrontCANameSelected = False
                            ChkFCAIP.IsChecked = False
                            .FrontCAIPHeight = 0
                            .FrontCAIPWidth = 0
                            .FrontCAIP1 = Nothing
                            .FrontCAIP2 = Nothing

                            LblFLen.Visibility = Visibility.Collapsed
                            FCALength.Visibility = Visibility.Collapsed
                            LblFOLen.Visibility = Visibility.Collapsed
                            FCAOLength.Visibility = Visibility.Collapsed
                            LblFHgt.Visibility = Visibility.Collapsed
                            FCAHeight.Visibility = Visibility.Collapsed
                            LblFOHgt.Visibility = Visibility.Collapsed
                            FCAOHeight.Visibility = Visibility.Collapsed
                            LblFWid.Visibility = Visibility.Collapsed
                            FCAWidth.Visibility = Visibility.Collapsed
                            LblFOWid.Visibility = Visibility.Collapsed
                            FCAOWidth.Visibility = Visibility.Collapsed
                            ChkFBWTW.Visibility = Visibility.Collapsed
                        End If

                        ' Wind loading of each arm, inclined peak and cross-arm peak the panel has.
                        SetPanelWithWind(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected))
                    End With
                End If
            End If
        End If
        ' The flag is lowered on every path, including the non-panel, closing, ribbon and
        ' incomplete-panel paths.
        BlockHandlers = False
        ' A closed flyout means no panel is being edited. Any border is removed and the highlight
        ' loop is skipped.
        If FlyOutAdditionalInputs.IsOpen = False Then
            ClearCellBorders()
            Exit Sub
        End If

        ' The loop finds the selected slope's grid by name. The null-conditional skips children
        ' that are not Expanders.
        For Each child As UIElement In PanelStackContainer.Children
            Dim slopeDg As DataGrid = TryCast(TryCast(child, Expander)?.Content, DataGrid)
            If slopeDg IsNot Nothing AndAlso slopeDg.Name = My.Resources.L_PanelGrid & SlopeSelected + 1 Then
                Dim dgRow As DataGridRow = TryCast(slopeDg.ItemContainerGenerator.ContainerFromIndex(PanelSelected), DataGridRow)
                ' Column 1 of the selected row gets a 3-unit green border. Exit Sub inside the
                ' With stops after the first matching grid, so at most one cell is highlighted.
                With TryCast(slopeDg.Columns(1).GetCellContent(dgRow).Parent, DataGridCell)
                    .BorderBrush = Brushes.Green
                    .BorderThickness = New Thickness(3)
                    Exit Sub
                End With
            End If
        Next

    End Sub

End Class
End Namespace
