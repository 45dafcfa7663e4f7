' Event handlers on the main window that apply crossarm edits to the panel picked by SlopeSelected
' and PanelSelected in AppGlobals.ViewModel. A pattern choice in one of four name combo boxes
' (left, right, back, front) copies the pattern and its panel type onto the matching arm. It then
' shows or hides that arm's end-width and double-slope inputs and fills in default values, and an
' invert checkbox flips the matching arm's IsInverted flag. Both handlers do nothing while
' BlockHandlers is True or the view model is missing, and both set IsSaveChanges to False before
' touching the model. Each ends by calling BuildCrossArms with the panel, its slope, True and the
' position enum of the arm just edited; the selection handler only does so when _RefreshCrossarms
' is True.
Imports System.Windows
Imports Fluent
Imports HelixToolkit.Wpf.SharpDX
Imports HelixToolkit.SharpDX
Imports SharpDX.Direct2D1
Imports System.Windows.Threading
Imports AlreTor
Imports BelneRex.Cls3DModels
Imports BelneRex.Epplus.Interfaces
Imports BelneRex.Panels3DModels
Imports BelneRex.Ribbon_Tab2
Imports AlreTor.Params
Imports System.Windows.Media.Media3D
Imports AlreTor.PatternsInProject
Imports HelixToolkit.Wpf
Imports System.Windows.Controls.Primitives
Imports System.Web.UI.WebControls
Imports SharpDX
Imports System.Windows.Automation.Peers
Imports System.Windows.Controls
Imports System.Windows.Media
Imports MemberTopology

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    ''' <summary>
    ''' Runs when a crossarm name combo box changes. The name of the combo box decides which arm of
    ''' the selected panel is updated and which set of labels, text boxes and checkboxes is shown or
    ''' hidden, and the chosen pattern's panel type decides which inputs apply.
    ''' </summary>
    Private Sub CAName_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If BlockHandlers = True Then Exit Sub
        If AppGlobals.ViewModel Is Nothing Then Exit Sub

        ' The combo box is taken from e.Source rather than from sender. Its Name is then compared
        ' with the names of the WPFElements controls, so each of the four combo boxes must keep a
        ' distinct name for the Select Case below to route it.
        Dim HCB = TryCast(e.Source, System.Windows.Controls.ComboBox)
        If HCB Is Nothing Then Exit Sub
        If HCB.SelectedItem Is Nothing Then
            Exit Sub
        End If

        ' Set before any model value changes, so even a selection that only re-shows fields counts
        ' as an unsaved change.
        AppGlobals.ViewModel.IsSaveChanges = False

        Dim pan = AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
        ' Finds the first entry in the full crossarm name list whose PanelPattern equals the
        ' selected item. Only its PanelType is used, and the Contains checks below test that type
        ' for the offset-crossarm and other-slope markers, so a pattern can carry both markers at
        ' once.
        Dim p = AppGlobals.ViewModel.FullCrossarmsNamesList.FirstOrDefault(Function(x) x.PanelPattern = HCB.SelectedItem)
        Dim panType = p.PanelType
        ' Records which arm position was edited and is passed to BuildCrossArms at the end. It
        ' stays at the enum's default value if the combo box name matches none of the four cases.
        Dim posIndex As Pat_Enums.PanelPositionEnum
        Select Case HCB.Name
            Case WPFElements.CANameL.Name

                ' Left arm: the pattern string and its type are stored on pan.LeftArm, and the
                ' view model flag records that a left crossarm name has been chosen.
                posIndex = Pat_Enums.PanelPositionEnum.LCA
                pan.LeftArm.PanelPattern = HCB.SelectedItem
                pan.LeftArm.PanelType = panType
                AppGlobals.ViewModel.IsLeftCANameSelected = True

                ' Offset crossarms have no end-width input: the label, text box and auto button
                ' are collapsed and the text box is disabled. The stored EndWidth is left as it
                ' is.
                If panType.Contains(PanelTypes.OffsetCrossarm) Then
                    LblLEndWidth.Visibility = Visibility.Collapsed
                    LCAEndWidth.Visibility = Visibility.Collapsed
                    BtnLAutoEndW.Visibility = Visibility.Collapsed
                    LCAEndWidth.IsEnabled = False
                Else
                    LblLEndWidth.Visibility = Visibility.Visible
                    LCAEndWidth.Visibility = Visibility.Visible
                    BtnLAutoEndW.Visibility = Visibility.Visible
                    LCAEndWidth.IsEnabled = True

                    ' A zero end width is replaced by 1 in both the text box and the model, so the
                    ' visible field and the value used by the rebuild agree. For example, EndWidth
                    ' 0 becomes 1, while EndWidth 3 is kept and the text box is not rewritten.
                    If pan.LeftArm.EndWidth = 0 Then
                        LCAEndWidth.Text = 1
                        pan.LeftArm.EndWidth = 1
                    End If
                End If

                ' Only the text box is set to 0 here. The model's TipHeight is already zero and is
                ' not changed.
                If pan.LeftArm.TipHeight = 0 Then
                    LCATipHeight.Text = 0
                End If


                ' Other-slope types get the second-slope inputs: bottom and top length, height and
                ' other height, width and other width, and the bottom-width-from-top-width
                ' checkbox. All are made visible and filled from the arm's OArmSlope or from the
                ' panel's left-slope string fields.
                If panType.Contains(PanelTypes.OtherSlope) Then
                    LblLLen.Visibility = Visibility.Visible
                    LCALength.Visibility = Visibility.Visible
                    ' A bottom slope length of zero defaults to a quarter of the arm's projection.
                    ' For example, a Projection of 2000 gives a SlopeBotLength of 500, and that
                    ' value is shown in the text box.
                    If pan.LeftArm.OArmSlope.SlopeBotLength = 0 Then pan.LeftArm.OArmSlope.SlopeBotLength = pan.LeftArm.Projection * 0.25
                    LCALength.Text = pan.LeftArm.OArmSlope.SlopeBotLength
                    LblLOLen.Visibility = Visibility.Visible
                    LCAOLength.Visibility = Visibility.Visible
                    ' The top slope length uses the same quarter-of-projection default
                    ' independently, so with Projection 2000 both lengths start at 500 unless one
                    ' was already set.
                    If pan.LeftArm.OArmSlope.SlopeTopLength = 0 Then pan.LeftArm.OArmSlope.SlopeTopLength = pan.LeftArm.Projection * 0.25
                    LCAOLength.Text = pan.LeftArm.OArmSlope.SlopeTopLength

                    LblLHgt.Visibility = Visibility.Visible
                    LCAHeight.Visibility = Visibility.Visible
                    ' The height shift is shown as stored, with no default applied when it is
                    ' zero.
                    LCAHeight.Text = pan.LeftArm.OArmSlope.SlopeHeightShift
                    LblLOHgt.Visibility = Visibility.Visible
                    LCAOHeight.Visibility = Visibility.Visible
                    ' The other-height value is kept as a string on the panel. An empty string or
                    ' "0" is replaced with E2.eW and the text is drawn in gray. The foreground is
                    ' only changed when this default is applied.
                    If pan.LSlopeOHeight = "" Or pan.LSlopeOHeight = "0" Then
                        pan.LSlopeOHeight = E2.eW
                        LCAOHeight.Foreground = Brushes.Gray
                    End If

                    LCAOHeight.Text = pan.LSlopeOHeight


                    LblLWid.Visibility = Visibility.Visible
                    LCAWidth.Visibility = Visibility.Visible
                    ' The slope width follows the same rule as the other height: empty or "0"
                    ' becomes E2.eW, shown in gray.
                    If pan.LSlopeWidth = "" Or pan.LSlopeWidth = "0" Then
                        pan.LSlopeWidth = E2.eW
                        LCAWidth.Foreground = Brushes.Gray
                    End If

                    LCAWidth.Text = pan.LSlopeWidth
                    LblLOWid.Visibility = Visibility.Visible
                    LCAOWidth.Visibility = Visibility.Visible
                    ' The other width follows the same empty-or-"0" rule, using E2.eW and a gray
                    ' foreground.
                    If pan.LSlopeOWidth = "" Or pan.LSlopeOWidth = "0" Then
                        pan.LSlopeOWidth = E2.eW
                        LCAOWidth.Foreground = Brushes.Gray
                    End If

                    LCAOWidth.Text = pan.LSlopeOWidth

                    ChkLBWTW.Visibility = Visibility.Visible
                    ' The checkbox mirrors the arm's BotWbasedonTopW setting. WithDoubleSlope is
                    ' then set True so that later code treating this arm sees two slopes.
                    ChkLBWTW.IsChecked = pan.LeftArm.OArmSlope.BotWbasedonTopW
                    pan.LeftArm.WithDoubleSlope = True
                Else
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

                    pan.LeftArm.WithDoubleSlope = False
                End If
            Case WPFElements.CANameR.Name
                ' Right arm: the same steps as the left arm, applied to pan.RightArm, the
                ' R-prefixed controls and the panel's RSlope string fields, with the right-name
                ' flag set.
                posIndex = Pat_Enums.PanelPositionEnum.RCA

                pan.RightArm.PanelPattern = HCB.SelectedItem
                pan.RightArm.PanelType = panType
                AppGlobals.ViewModel.IsRightCANameSelected = True

                ' Offset crossarms on the right hide and disable the end-width input; otherwise it
                ' is shown and a zero EndWidth becomes 1 in the field and the model.
                If panType.Contains(PanelTypes.OffsetCrossarm) Then
                    LblREndWidth.Visibility = Visibility.Collapsed
                    RCAEndWidth.Visibility = Visibility.Collapsed
                    BtnRAutoEndW.Visibility = Visibility.Collapsed
                    RCAEndWidth.IsEnabled = False
                Else
                    LblREndWidth.Visibility = Visibility.Visible
                    RCAEndWidth.Visibility = Visibility.Visible
                    BtnRAutoEndW.Visibility = Visibility.Visible
                    RCAEndWidth.IsEnabled = True

                    If pan.RightArm.EndWidth = 0 Then
                        RCAEndWidth.Text = 1
                        pan.RightArm.EndWidth = 1
                    End If

                End If

                ' The text box is set to 0 for a zero tip height; the model value is untouched.
                If pan.RightArm.TipHeight = 0 Then
                    RCATipHeight.Text = 0
                End If


                ' Right other-slope inputs: zero lengths default to a quarter of
                ' RightArm.Projection, and empty or "0" RSlope strings default to E2.eW, drawn in
                ' gray.
                If panType.Contains(PanelTypes.OtherSlope) Then
                    LblRLen.Visibility = Visibility.Visible
                    RCALength.Visibility = Visibility.Visible
                    If pan.RightArm.OArmSlope.SlopeBotLength = 0 Then pan.RightArm.OArmSlope.SlopeBotLength = pan.RightArm.Projection * 0.25
                    RCALength.Text = pan.RightArm.OArmSlope.SlopeBotLength
                    LblROLen.Visibility = Visibility.Visible
                    RCAOLength.Visibility = Visibility.Visible
                    If pan.RightArm.OArmSlope.SlopeTopLength = 0 Then pan.RightArm.OArmSlope.SlopeTopLength = pan.RightArm.Projection * 0.25
                    RCAOLength.Text = pan.RightArm.OArmSlope.SlopeTopLength

                    LblRHgt.Visibility = Visibility.Visible
                    RCAHeight.Visibility = Visibility.Visible
                    RCAHeight.Text = pan.RightArm.OArmSlope.SlopeHeightShift
                    LblROHgt.Visibility = Visibility.Visible
                    RCAOHeight.Visibility = Visibility.Visible
                    If pan.RSlopeOHeight = "" Or pan.RSlopeOHeight = "0" Then
                        pan.RSlopeOHeight = E2.eW
                        RCAOHeight.Foreground = Brushes.Gray
                    End If
                    RCAOHeight.Text = pan.RSlopeOHeight

                    LblRWid.Visibility = Visibility.Visible
                    RCAWidth.Visibility = Visibility.Visible
                    If pan.RSlopeWidth = "" Or pan.RSlopeWidth = "0" Then
                        pan.RSlopeWidth = E2.eW
                        RCAWidth.Foreground = Brushes.Gray
                    End If
                    RCAWidth.Text = pan.RSlopeWidth
                    LblROWid.Visibility = Visibility.Visible
                    RCAOWidth.Visibility = Visibility.Visible
                    If pan.RSlopeOWidth = "" Or pan.RSlopeOWidth = "0" Then
                        pan.RSlopeOWidth = E2.eW
                        RCAOWidth.Foreground = Brushes.Gray
                    End If
                    RCAOWidth.Text = pan.RSlopeOWidth

                    ChkRBWTW.Visibility = Visibility.Visible
                    ChkRBWTW.IsChecked = pan.RightArm.OArmSlope.BotWbasedonTopW
                    pan.RightArm.WithDoubleSlope = True
                Else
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

                    pan.RightArm.WithDoubleSlope = False
                End If
            Case WPFElements.CANameB.Name
                ' Back arm: the same steps applied to pan.BackArm, the B-prefixed controls and the
                ' BSlope string fields, with the back-name flag set.
                posIndex = Pat_Enums.PanelPositionEnum.BCA
                pan.BackArm.PanelPattern = HCB.SelectedItem
                pan.BackArm.PanelType = panType
                AppGlobals.ViewModel.IsBackCANameSelected = True

                ' The end-width input is hidden and disabled for offset crossarms; otherwise it is
                ' shown and a zero width is seeded as 1.
                If panType.Contains(PanelTypes.OffsetCrossarm) Then
                    LblBEndWidth.Visibility = Visibility.Collapsed
                    BCAEndWidth.Visibility = Visibility.Collapsed
                    BtnBAutoEndW.Visibility = Visibility.Collapsed
                    BCAEndWidth.IsEnabled = False
                Else
                    LblBEndWidth.Visibility = Visibility.Visible
                    BCAEndWidth.Visibility = Visibility.Visible
                    BtnBAutoEndW.Visibility = Visibility.Visible
                    BCAEndWidth.IsEnabled = True

                    If pan.BackArm.EndWidth = 0 Then
                        BCAEndWidth.Text = 1
                        pan.BackArm.EndWidth = 1
                    End If

                End If

                ' The text box is set to 0 for a zero tip height; the model value is untouched.
                If pan.BackArm.TipHeight = 0 Then
                    BCATipHeight.Text = 0

                End If


                ' Back other-slope inputs: a zero bottom or top length defaults to
                ' BackArm.Projection times 0.25, and empty or "0" BSlope strings become E2.eW in
                ' gray.
                If panType.Contains(PanelTypes.OtherSlope) Then
                    LblBLen.Visibility = Visibility.Visible
                    BCALength.Visibility = Visibility.Visible
                    If pan.BackArm.OArmSlope.SlopeBotLength = 0 Then pan.BackArm.OArmSlope.SlopeBotLength = pan.BackArm.Projection * 0.25
                    BCALength.Text = pan.BackArm.OArmSlope.SlopeBotLength
                    LblBOLen.Visibility = Visibility.Visible
                    BCAOLength.Visibility = Visibility.Visible
                    If pan.BackArm.OArmSlope.SlopeTopLength = 0 Then pan.BackArm.OArmSlope.SlopeTopLength = pan.BackArm.Projection * 0.25
                    BCAOLength.Text = pan.BackArm.OArmSlope.SlopeTopLength

                    LblBHgt.Visibility = Visibility.Visible
                    BCAHeight.Visibility = Visibility.Visible
                    BCAHeight.Text = pan.BackArm.OArmSlope.SlopeHeightShift
                    LblBOHgt.Visibility = Visibility.Visible
                    BCAOHeight.Visibility = Visibility.Visible
                    If pan.BSlopeOHeight = "" Or pan.BSlopeOHeight = "0" Then
                        pan.BSlopeOHeight = E2.eW
                        BCAOHeight.Foreground = Brushes.Gray
                    End If
                    BCAOHeight.Text = pan.BSlopeOHeight

                    LblBWid.Visibility = Visibility.Visible
                    BCAWidth.Visibility = Visibility.Visible
                    If pan.BSlopeWidth = "" Or pan.BSlopeWidth = "0" Then
                        pan.BSlopeWidth = E2.eW
                        BCAWidth.Foreground = Brushes.Gray
                    End If

                    BCAWidth.Text = pan.BSlopeWidth
                    LblBOWid.Visibility = Visibility.Visible
                    BCAOWidth.Visibility = Visibility.Visible
                    If pan.BSlopeOWidth = "" Or pan.BSlopeOWidth = "0" Then
                        pan.BSlopeOWidth = E2.eW
                        BCAOWidth.Foreground = Brushes.Gray
                    End If
                    BCAOWidth.Text = pan.BSlopeOWidth

                    ChkBBWTW.Visibility = Visibility.Visible
                    ChkBBWTW.IsChecked = pan.BackArm.OArmSlope.BotWbasedonTopW
                    pan.BackArm.WithDoubleSlope = True
                Else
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
                    pan.BackArm.WithDoubleSlope = False
                End If
            Case WPFElements.CANameF.Name
                ' Front arm: the same steps applied to pan.FrontArm, the F-prefixed controls and
                ' the FSlope string fields, with the front-name flag set.
                posIndex = Pat_Enums.PanelPositionEnum.FCA

                pan.FrontArm.PanelPattern = HCB.SelectedItem
                pan.FrontArm.PanelType = panType
                AppGlobals.ViewModel.IsFrontCANameSelected = True

                ' The end-width input is hidden and disabled for offset crossarms; otherwise it is
                ' shown and a zero width is seeded as 1.
                If panType.Contains(PanelTypes.OffsetCrossarm) Then
                    LblFEndWidth.Visibility = Visibility.Collapsed
                    FCAEndWidth.Visibility = Visibility.Collapsed
                    BtnFAutoEndW.Visibility = Visibility.Collapsed
                    FCAEndWidth.IsEnabled = False
                Else
                    LblFEndWidth.Visibility = Visibility.Visible
                    FCAEndWidth.Visibility = Visibility.Visible
                    BtnFAutoEndW.Visibility = Visibility.Visible
                    FCAEndWidth.IsEnabled = True

                    If pan.FrontArm.EndWidth = 0 Then
                        FCAEndWidth.Text = 1
                        pan.FrontArm.EndWidth = 1
                    End If

                End If

                ' The text box is set to 0 for a zero tip height; the model value is untouched.
                If pan.FrontArm.TipHeight = 0 Then
                    FCATipHeight.Text = 0

                End If


                ' Front other-slope inputs: zero lengths default to a quarter of
                ' FrontArm.Projection, and empty or "0" FSlope strings become E2.eW in gray.
                If panType.Contains(PanelTypes.OtherSlope) Then
                    LblFLen.Visibility = Visibility.Visible
                    FCALength.Visibility = Visibility.Visible
                    If pan.FrontArm.OArmSlope.SlopeBotLength = 0 Then pan.FrontArm.OArmSlope.SlopeBotLength = pan.FrontArm.Projection * 0.25
                    FCALength.Text = pan.FrontArm.OArmSlope.SlopeBotLength
                    LblFOLen.Visibility = Visibility.Visible
                    FCAOLength.Visibility = Visibility.Visible
                    If pan.FrontArm.OArmSlope.SlopeTopLength = 0 Then pan.FrontArm.OArmSlope.SlopeTopLength = pan.FrontArm.Projection * 0.25
                    FCAOLength.Text = pan.FrontArm.OArmSlope.SlopeTopLength

                    LblFHgt.Visibility = Visibility.Visible
                    FCAHeight.Visibility = Visibility.Visible
                    FCAHeight.Text = pan.FrontArm.OArmSlope.SlopeHeightShift
                    LblFOHgt.Visibility = Visibility.Visible
                    FCAOHeight.Visibility = Visibility.Visible
                    If pan.FSlopeOHeight = "" Or pan.FSlopeOHeight = "0" Then
                        pan.FSlopeOHeight = E2.eW
                        FCAOHeight.Foreground = Brushes.Gray
                    End If
                    FCAOHeight.Text = pan.FSlopeOHeight

                    LblFWid.Visibility = Visibility.Visible
                    FCAWidth.Visibility = Visibility.Visible
                    If pan.FSlopeWidth = "" Or pan.FSlopeWidth = "0" Then
                        pan.FSlopeWidth = E2.eW
                        FCAWidth.Foreground = Brushes.Gray
                    End If
                    FCAWidth.Text = pan.FSlopeWidth
                    LblFOWid.Visibility = Visibility.Visible
                    FCAOWidth.Visibility = Visibility.Visible
                    If pan.FSlopeOWidth = "" Or pan.FSlopeOWidth = "0" Then
                        pan.FSlopeOWidth = E2.eW
                        FCAOWidth.Foreground = Brushes.Gray
                    End If
                    FCAOWidth.Text = pan.FSlopeOWidth

                    ChkFBWTW.Visibility = Visibility.Visible
                    ChkFBWTW.IsChecked = pan.FrontArm.OArmSlope.BotWbasedonTopW
                    pan.FrontArm.WithDoubleSlope = True
                Else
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
                    pan.FrontArm.WithDoubleSlope = False
                End If
        End Select

        ' The rebuild is gated by _RefreshCrossarms, so with it False the model and controls
        ' change but the arms are not rebuilt here. The panel and slope are fetched again from the
        ' view model using the same indices as pan, and posIndex names the arm that was edited.
        If _RefreshCrossarms = True Then BuildCrossArms(AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected), AppGlobals.ViewModel.SlopesList(SlopeSelected), True, posIndex)

    End Sub

    ''' <summary>
    ''' Runs when one of four invert checkboxes is checked or unchecked. It stores the new state on
    ''' the matching arm and always rebuilds, without the _RefreshCrossarms check used by the
    ''' selection handler.
    ''' </summary>
    Private Sub CrossArmInverted_CheckedChanged(sender As Object, e As RoutedEventArgs)
        If BlockHandlers = True Then Exit Sub
        If AppGlobals.ViewModel Is Nothing Then Exit Sub

        ' A direct cast of sender, unlike the selection handler, which reads e.Source with
        ' TryCast.
        Dim HCB = CType(sender, System.Windows.Controls.CheckBox)
        If HCB Is Nothing Then Exit Sub

        AppGlobals.ViewModel.IsSaveChanges = False

        Dim panel = AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
        Dim posIndex As Pat_Enums.PanelPositionEnum

        ' The checkbox name picks the arm. The back arm's checkbox is the one named ChkInvert,
        ' with no B prefix.
        If HCB.Name = WPFElements.ChkLInvert.Name Then
            ' IsChecked is a nullable Boolean and is converted to a plain Boolean before being
            ' stored on the arm.
            panel.LeftArm.IsInverted = CType(HCB.IsChecked, Boolean)
            posIndex = Pat_Enums.PanelPositionEnum.LCA
        ElseIf HCB.Name = WPFElements.ChkRInvert.Name Then
            panel.RightArm.IsInverted = CType(HCB.IsChecked, Boolean)
            posIndex = Pat_Enums.PanelPositionEnum.RCA
        ElseIf HCB.Name = WPFElements.ChkInvert.Name Then
            panel.BackArm.IsInverted = CType(HCB.IsChecked, Boolean)
            posIndex = Pat_Enums.PanelPositionEnum.BCA
        ElseIf HCB.Name = WPFElements.ChkFInvert.Name Then
            panel.FrontArm.IsInverted = CType(HCB.IsChecked, Boolean)
            posIndex = Pat_Enums.PanelPositionEnum.FCA
        End If


        ' Rebuilds the crossarms for the selected panel and slope, passing the position of the arm
        ' whose invert flag changed.
        BuildCrossArms(panel, AppGlobals.ViewModel.SlopesList(SlopeSelected), True, posIndex)

    End Sub

End Class
End Namespace
