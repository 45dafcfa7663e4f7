' Handles focus loss on the cross-arm text boxes. It tidies the typed value, reads from the box's
' name which arm of the selected panel and which property the box edits, writes the value into
' that arm or panel, and then rebuilds the cross-arms when _RefreshCrossarms is set. The name is
' read twice through CAFieldTag substrings: once for the side (f to j), which picks the arm with
' its length box, angle box and grid, and once for the field (l to v). For the clearance length
' and angle fields it keeps the two values in step through the insulator chord relation and looks
' up the node the new length reaches, updating the side's C3 combo box. Zero or unusable values
' jump to the CrossArmVal_Lost_Reset block, which restores defaults or recomputes the value from
' the clearance nodes.
Imports System.Runtime.CompilerServices
Imports Tekla.Structures.Catalogs
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Microsoft.Win32
Imports Tekla.Structures
Imports Tekla.Structures.Model
Imports Tekla.Structures.Geometry3d
Imports BelneRex.BelneRexAPI
Imports CrossArmEditor
Imports BelneRex.MainViewModel
Imports AlreTor
Imports AlreTor.Pat_Enums
Imports AlreTor.Pat_Math
Imports PatGen
Imports System.Windows.Threading
Imports System.Security.Cryptography
Imports HelixToolkit.Wpf.SharpDX
Imports SharpDX
Imports Fluent
Imports Ookii.Dialogs.Wpf
Imports System.Text.Encodings.Web
Imports System.Text.Json
Imports Serilog
Imports MemberTopology

Namespace BelneRex
Partial Public Class MainWindow
    Inherits RibbonWindow

    Private Sub CrossArmValue_LostFocus(sender As Object, e As RoutedEventArgs)

        ' Does nothing while BlockHandlers is raised (this method raises it itself around the
        ' control updates below) or before a view model exists.
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Return

        ' Only TextBox senders are handled; any other sender ends the call.
        Dim CASelectedTextBox As TextBox = TryCast(sender, TextBox)
        If CASelectedTextBox Is Nothing Then Return

        ' Text equal to en is replaced by 0 so that the numeric checks below see a number.
        If CASelectedTextBox.Text = en Then
            CASelectedTextBox.Text = 0
        End If

        ' Numeric text is rewritten through FormatDecimalTrimmed, and every assignment below reads
        ' this rewritten text rather than what was typed.
        If IsNumeric(CASelectedTextBox.Text) Then CASelectedTextBox.Text = FormatDecimalTrimmed(CType(CASelectedTextBox.Text, Decimal))

        ' The panel being edited is the one chosen by SlopeSelected and PanelSelected in the view
        ' model's slope list.
        Dim SelectedPanel As PanelGrid = AppGlobals.ViewModel.SlopesList(SlopeSelected).PanelsList(PanelSelected)
        ' rpd is passed to BuildCrossArms at the end to name the edited arm position; it keeps its
        ' default if no side tag matches.
        Dim rpd As PanelPositionEnum
        Dim Arm As Pat_Arm = Nothing
        Dim Panel As Pat_Panel = Nothing
        Dim LenTxt As TextBox = Nothing
        Dim AngTxt As TextBox = Nothing

        ' Side dispatch: the first of CAFieldTag f, g, h, i, j found in the box name sets the arm,
        ' the position for BuildCrossArms, the paired length and angle boxes, and the grid that is
        ' searched for nodes. The j case uses the panel itself as that grid.
        If InStr(CASelectedTextBox.Name, CAFieldTag.f) Then
            Arm = SelectedPanel.LeftArm
            rpd = PanelPositionEnum.LCA
            LenTxt = TxtLCACLen
            AngTxt = TxtLCACAng
            Panel = SelectedPanel.LeftCrossArmGrid
        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.g) Then
            Arm = SelectedPanel.RightArm
            rpd = PanelPositionEnum.RCA
            LenTxt = TxtRCACLen
            AngTxt = TxtRCACAng
            Panel = SelectedPanel.RightCrossArmGrid
        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.h) Then
            Arm = SelectedPanel.BackArm
            rpd = PanelPositionEnum.BCA
            LenTxt = TxtBCACLen
            AngTxt = TxtBCACAng
            Panel = SelectedPanel.BackCrossArmGrid
        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.i) Then
            Arm = SelectedPanel.FrontArm
            rpd = PanelPositionEnum.FCA
            LenTxt = TxtFCACLen
            AngTxt = TxtFCACAng
            Panel = SelectedPanel.FrontCrossArmGrid
        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.j) Then
            Arm = SelectedPanel.HorzBeamArm
            rpd = PanelPositionEnum.Horz
            LenTxt = TxtHzCLen
            AngTxt = TxtHzCAng
            Panel = SelectedPanel
        End If

        ' Text still equal to en at this point goes to the reset block instead of being stored.
        If CASelectedTextBox.Text = en Then GoTo CrossArmVal_Lost_Reset

        ' Non-numeric text leaves the model untouched and skips the rebuild, with one exception: a
        ' CAFieldTag.t box whose text equals dp passes through to the t branch below.
        If Not IsNumericText(CASelectedTextBox.Text) AndAlso (InStr(CASelectedTextBox.Name, CAFieldTag.t) = 0 OrElse CASelectedTextBox.Text <> dp) Then Return

        ' Field dispatch: the first of CAFieldTag l to v found in the name decides which value is
        ' written. Text is assigned straight to typed properties, so the code depends on VB's
        ' implicit string conversion.
        If InStr(CASelectedTextBox.Name, CAFieldTag.l) Then

            ' The l, m and n fields write to the arm itself, while o, p and r write into its
            ' OArmSlope.
            Arm.Projection = CASelectedTextBox.Text

        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.m) Then

            Arm.EndWidth = CASelectedTextBox.Text

        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.n) Then

            Arm.TipHeight = CASelectedTextBox.Text

        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.o) Then

            Arm.OArmSlope.SlopeTopLength = CASelectedTextBox.Text

        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.p) Then

            Arm.OArmSlope.SlopeBotLength = CASelectedTextBox.Text

        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.q) Then

            ' The q, s and t fields are stored on the panel, one property per side. Text equal to
            ' Dj is replaced by dp and shown gray; any other value is stored as typed and shown
            ' black, so gray marks the dp placeholder.
            If CASelectedTextBox.Text = Dj Then

                If InStr(CASelectedTextBox.Name, CAFieldTag.f) Then
                    SelectedPanel.LSlopeOHeight = dp

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.g) Then
                    SelectedPanel.RSlopeOHeight = dp

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.h) Then
                    SelectedPanel.BSlopeOHeight = dp

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.i) Then
                    SelectedPanel.FSlopeOHeight = dp
                End If

                ' Writes dp back into the box as well, so the text matches what was stored.
                CASelectedTextBox.Text = dp
                CASelectedTextBox.Foreground = Brushes.Gray

            Else

                ' The side is read from the name again because these values live on the panel. The
                ' j side has no such property, so only the text colour changes for it.
                If InStr(CASelectedTextBox.Name, CAFieldTag.f) Then
                    SelectedPanel.LSlopeOHeight = CASelectedTextBox.Text

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.g) Then
                    SelectedPanel.RSlopeOHeight = CASelectedTextBox.Text

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.h) Then
                    SelectedPanel.BSlopeOHeight = CASelectedTextBox.Text

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.i) Then
                    SelectedPanel.FSlopeOHeight = CASelectedTextBox.Text
                End If

                CASelectedTextBox.Foreground = Brushes.Black
            End If

        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.r) Then

            ' The r field edits the OArmSlope height shift directly, with no placeholder handling,
            ' like l to p.
            Arm.OArmSlope.SlopeHeightShift = CASelectedTextBox.Text

        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.s) Then

            ' Same placeholder handling as the q field, applied to the per-side SlopeOWidth
            ' values.
            If CASelectedTextBox.Text = Dj Then

                If InStr(CASelectedTextBox.Name, CAFieldTag.f) Then
                    SelectedPanel.LSlopeOWidth = dp

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.g) Then
                    SelectedPanel.RSlopeOWidth = dp

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.h) Then
                    SelectedPanel.BSlopeOWidth = dp

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.i) Then
                    SelectedPanel.FSlopeOWidth = dp
                End If

                CASelectedTextBox.Text = dp
                CASelectedTextBox.Foreground = Brushes.Gray

            Else

                If InStr(CASelectedTextBox.Name, CAFieldTag.f) Then
                    SelectedPanel.LSlopeOWidth = CASelectedTextBox.Text

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.g) Then
                    SelectedPanel.RSlopeOWidth = CASelectedTextBox.Text

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.h) Then
                    SelectedPanel.BSlopeOWidth = CASelectedTextBox.Text

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.i) Then
                    SelectedPanel.FSlopeOWidth = CASelectedTextBox.Text
                End If

                CASelectedTextBox.Foreground = Brushes.Black

            End If

        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.t) Then

            ' Same again for SlopeWidth, the only field that the non-numeric check above lets
            ' through with dp text.
            If CASelectedTextBox.Text = Dj Then

                If InStr(CASelectedTextBox.Name, CAFieldTag.f) Then
                    SelectedPanel.LSlopeWidth = dp

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.g) Then
                    SelectedPanel.RSlopeWidth = dp

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.h) Then
                    SelectedPanel.BSlopeWidth = dp

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.i) Then
                    SelectedPanel.FSlopeWidth = dp
                End If

                CASelectedTextBox.Text = dp
                CASelectedTextBox.Foreground = Brushes.Gray

            Else

                If InStr(CASelectedTextBox.Name, CAFieldTag.f) Then
                    SelectedPanel.LSlopeWidth = CASelectedTextBox.Text

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.g) Then
                    SelectedPanel.RSlopeWidth = CASelectedTextBox.Text

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.h) Then
                    SelectedPanel.BSlopeWidth = CASelectedTextBox.Text

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.i) Then
                    SelectedPanel.FSlopeWidth = CASelectedTextBox.Text
                End If

                CASelectedTextBox.Foreground = Brushes.Black

            End If

        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.u) Then

            ' Clearance length field. CSelectedID is one-based, so one is taken off to index
            ' ClearanceList.
            Dim ClearanceCT As Pat_Arm.ClearanceData = Arm.ClearanceList(Arm.CSelectedID - 1)

            ' The length goes to the V-string or the Y-string value according to the conductor
            ' clearance type; any type other than VString is treated as a Y string here. A zero
            ' length is not kept but sent to the reset block, which rebuilds it from the nodes or
            ' the angle.
            If ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.VString Then
                ClearanceCT.VStringLength = LenTxt.Text
                If ClearanceCT.VStringLength = 0 Then GoTo CrossArmVal_Lost_Reset
            Else
                ClearanceCT.YStringLength = LenTxt.Text
                If ClearanceCT.YStringLength = 0 Then GoTo CrossArmVal_Lost_Reset
            End If

            ' Raised before the angle box and the C3 combo box are changed, so handlers that check
            ' BlockHandlers ignore those changes; it is lowered again before the rebuild.
            BlockHandlers = True

            ' Without a Clearance2P node only the length is stored: there is no node search and no
            ' angle update.
            If Not ClearanceCT.Clearance2P = en Then

                ' Clearance2P is the base node. The far node is searched at the base moved by the
                ' string length along the arm's axis: +x for f, -x for g, -y for h, and +y for i
                ' and j. For example, a base at x 2000 on the g side with length 600 is searched
                ' at x 1400, with y and z unchanged.
                Dim RefNodeBase1 As Pat_Node = Panel.FindNode(ClearanceCT.Clearance2P)

                If InStr(CASelectedTextBox.Name, CAFieldTag.f) Then

                    Dim RefNodeTop As Pat_Node = SelectedPanel.LeftCrossArmGrid.FindNode(RefNodeBase1.x + If(ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.VString, ClearanceCT.VStringLength, ClearanceCT.YStringLength), RefNodeBase1.y, RefNodeBase1.z)
                    ' When a node exists at that point it becomes Clearance3P and is selected in
                    ' the side's C3 combo box; otherwise Clearance3P is set to en and the combo
                    ' box selection is cleared.
                    If Not RefNodeTop.Name = Nothing Then
                        ClearanceCT.Clearance3P = RefNodeTop.Name
                        CmbLCAC3.SelectedValue = RefNodeTop.Name
                    Else
                        ClearanceCT.Clearance3P = en
                        CmbLCAC3.SelectedItem = Nothing
                    End If


                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.g) Then

                    Dim RefNodeTop As Pat_Node = SelectedPanel.RightCrossArmGrid.FindNode(RefNodeBase1.x - If(ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.VString, ClearanceCT.VStringLength, ClearanceCT.YStringLength), RefNodeBase1.y, RefNodeBase1.z)
                    If Not RefNodeTop.Name = Nothing Then
                        ClearanceCT.Clearance3P = RefNodeTop.Name
                        CmbRCAC3.SelectedValue = RefNodeTop.Name
                    Else
                        ClearanceCT.Clearance3P = en
                        CmbRCAC3.SelectedItem = Nothing
                    End If

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.h) Then

                    Dim RefNodeTop As Pat_Node = SelectedPanel.BackCrossArmGrid.FindNode(RefNodeBase1.x, RefNodeBase1.y - If(ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.VString, ClearanceCT.VStringLength, ClearanceCT.YStringLength), RefNodeBase1.z)
                    If Not RefNodeTop.Name = Nothing Then
                        ClearanceCT.Clearance3P = RefNodeTop.Name
                        CmbBCAC3.SelectedValue = RefNodeTop.Name
                    Else
                        ClearanceCT.Clearance3P = en
                        CmbBCAC3.SelectedItem = Nothing
                    End If

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.i) Then

                    Dim RefNodeTop As Pat_Node = SelectedPanel.FrontCrossArmGrid.FindNode(RefNodeBase1.x, RefNodeBase1.y + If(ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.VString, ClearanceCT.VStringLength, ClearanceCT.YStringLength), RefNodeBase1.z)
                    If Not RefNodeTop.Name = Nothing Then
                        ClearanceCT.Clearance3P = RefNodeTop.Name
                        CmbFCAC3.SelectedValue = RefNodeTop.Name
                    Else
                        ClearanceCT.Clearance3P = en
                        CmbFCAC3.SelectedItem = Nothing
                    End If

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.j) Then

                    ' The j side searches the panel grid itself, using the same +y offset as the i
                    ' side.
                    Dim RefNodeTop As Pat_Node = SelectedPanel.FindNode(RefNodeBase1.x, RefNodeBase1.y + If(ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.VString, ClearanceCT.VStringLength, ClearanceCT.YStringLength), RefNodeBase1.z)
                    If Not RefNodeTop.Name = Nothing Then
                        ClearanceCT.Clearance3P = RefNodeTop.Name
                        CmbHzC3.SelectedValue = RefNodeTop.Name
                    Else
                        ClearanceCT.Clearance3P = en
                        CmbHzC3.SelectedItem = Nothing
                    End If

                End If

                ' The length is the base of an isosceles triangle whose two sides are
                ' TotalInsulatorLength, so the apex angle is 2·asin((length/2)/insulator length)
                ' in degrees. For example, length 1000 with insulator 1000 gives ratio 0.5, asin
                ' 30°, angle 60°. A zero insulator length gives ratio 0. A ratio outside the open
                ' range -1 to 1 (length 2400 against 1000 gives 1.2) shows 0 instead of calling
                ' Asin.
                If ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.VString Then
                    Dim ratio As Decimal = If(ClearanceCT.ConductorClearance.VStringInsulator.TotalInsulatorLength = 0, 0, (ClearanceCT.VStringLength / 2) / (ClearanceCT.ConductorClearance.VStringInsulator.TotalInsulatorLength))
                    AngTxt.Text = If((ratio > -1 And ratio < 1), 2 * ToDeg(Math.Asin(ratio)), 0)
                    ' The stored angle is read back from the box text, so model and box hold the
                    ' same value.
                    ClearanceCT.VStringAngle = AngTxt.Text
                Else
                    Dim ratio As Decimal = If(ClearanceCT.ConductorClearance.YStringInsulator.TotalInsulatorLength = 0, 0, (ClearanceCT.YStringLength / 2) / ClearanceCT.ConductorClearance.YStringInsulator.TotalInsulatorLength)
                    AngTxt.Text = If((ratio > -1 And ratio < 1), 2 * ToDeg(Math.Asin(ratio)), 0)
                    ClearanceCT.YStringAngle = AngTxt.Text
                End If

            End If

            BlockHandlers = False


        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.v) Then

            ' Clearance angle field, the mirror of the length field: the angle is stored and, when
            ' a base node exists, the length and far node are derived from it. A zero angle is
            ' sent to the reset block.
            Dim ClearanceCT As Pat_Arm.ClearanceData = Arm.ClearanceList(Arm.CSelectedID - 1)

            If ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.VString Then
                ClearanceCT.VStringAngle = AngTxt.Text
                If ClearanceCT.VStringAngle = 0 Then GoTo CrossArmVal_Lost_Reset
            Else
                ClearanceCT.YStringAngle = AngTxt.Text
                If ClearanceCT.YStringAngle = 0 Then GoTo CrossArmVal_Lost_Reset
            End If

            BlockHandlers = True

            If Not ClearanceCT.Clearance2P = en Then

                ' The length is 2 × TotalInsulatorLength × Sin(angle / 2), the inverse of the
                ' angle formula in the length branch. It is stored from the box text so box and
                ' model agree.
                If ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.VString Then
                    LenTxt.Text = 2 * ClearanceCT.ConductorClearance.VStringInsulator.TotalInsulatorLength * Sin(ClearanceCT.VStringAngle / 2)
                    ClearanceCT.VStringLength = LenTxt.Text
                Else
                    LenTxt.Text = 2 * ClearanceCT.ConductorClearance.YStringInsulator.TotalInsulatorLength * Sin(ClearanceCT.YStringAngle / 2)
                    ClearanceCT.YStringLength = LenTxt.Text
                End If

                ' The far-node search repeats the length field's per-side offsets with the new
                ' length, so both fields leave Clearance3P and the C3 combo box consistent with
                ' each other.
                Dim RefNodeBase1 As Pat_Node = Panel.FindNode(ClearanceCT.Clearance2P)

                If InStr(CASelectedTextBox.Name, CAFieldTag.f) Then

                    Dim RefNodeTop As Pat_Node = SelectedPanel.LeftCrossArmGrid.FindNode(RefNodeBase1.x + If(ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.VString, ClearanceCT.VStringLength, ClearanceCT.YStringLength), RefNodeBase1.y, RefNodeBase1.z)
                    If Not RefNodeTop.Name = Nothing Then
                        ClearanceCT.Clearance3P = RefNodeTop.Name
                        CmbLCAC3.SelectedValue = RefNodeTop.Name
                    Else
                        ClearanceCT.Clearance3P = en
                        CmbLCAC3.SelectedItem = Nothing
                    End If


                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.g) Then

                    Dim RefNodeTop As Pat_Node = SelectedPanel.RightCrossArmGrid.FindNode(RefNodeBase1.x - If(ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.VString, ClearanceCT.VStringLength, ClearanceCT.YStringLength), RefNodeBase1.y, RefNodeBase1.z)
                    If Not RefNodeTop.Name = Nothing Then
                        ClearanceCT.Clearance3P = RefNodeTop.Name
                        CmbRCAC3.SelectedValue = RefNodeTop.Name
                    Else
                        ClearanceCT.Clearance3P = en
                        CmbRCAC3.SelectedItem = Nothing
                    End If

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.h) Then

                    Dim RefNodeTop As Pat_Node = SelectedPanel.BackCrossArmGrid.FindNode(RefNodeBase1.x, RefNodeBase1.y - If(ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.VString, ClearanceCT.VStringLength, ClearanceCT.YStringLength), RefNodeBase1.z)
                    If Not RefNodeTop.Name = Nothing Then
                        ClearanceCT.Clearance3P = RefNodeTop.Name
                        CmbBCAC3.SelectedValue = RefNodeTop.Name
                    Else
                        ClearanceCT.Clearance3P = en
                        CmbBCAC3.SelectedItem = Nothing
                    End If

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.i) Then

                    Dim RefNodeTop As Pat_Node = SelectedPanel.FrontCrossArmGrid.FindNode(RefNodeBase1.x, RefNodeBase1.y + If(ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.VString, ClearanceCT.VStringLength, ClearanceCT.YStringLength), RefNodeBase1.z)
                    If Not RefNodeTop.Name = Nothing Then
                        ClearanceCT.Clearance3P = RefNodeTop.Name
                        CmbFCAC3.SelectedValue = RefNodeTop.Name
                    Else
                        ClearanceCT.Clearance3P = en
                        CmbFCAC3.SelectedItem = Nothing
                    End If

                ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.j) Then

                    Dim RefNodeTop As Pat_Node = SelectedPanel.FindNode(RefNodeBase1.x, RefNodeBase1.y + If(ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.VString, ClearanceCT.VStringLength, ClearanceCT.YStringLength), RefNodeBase1.z)
                    If Not RefNodeTop.Name = Nothing Then
                        ClearanceCT.Clearance3P = RefNodeTop.Name
                        CmbHzC3.SelectedValue = RefNodeTop.Name
                    Else
                        ClearanceCT.Clearance3P = en
                        CmbHzC3.SelectedItem = Nothing
                    End If

                End If

            End If

            BlockHandlers = False

        End If

        ' Rebuilds the selected panel's cross-arms for position rpd only when _RefreshCrossarms is
        ' set; otherwise only the model has changed.
        If _RefreshCrossarms Then BuildCrossArms(SelectedPanel, AppGlobals.ViewModel.SlopesList(SlopeSelected), True, rpd)
        ' Return keeps the normal path from falling into the reset block.
        Return

' Reset block, reached only by GoTo: plain arm values go back to 0, per-side panel values go back
' to dp in gray, and the clearance length or angle is recomputed.
CrossArmVal_Lost_Reset:

        ' Each plain arm value is reset to 0 in both the model and the box.
        If InStr(CASelectedTextBox.Name, CAFieldTag.l) Then

            Arm.Projection = 0
            CASelectedTextBox.Text = 0

        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.m) Then

            Arm.EndWidth = 0
            CASelectedTextBox.Text = 0

        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.n) Then

            Arm.TipHeight = 0
            CASelectedTextBox.Text = 0

        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.o) Then

            Arm.OArmSlope.SlopeTopLength = 0
            CASelectedTextBox.Text = 0

        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.p) Then

            Arm.OArmSlope.SlopeBotLength = 0
            CASelectedTextBox.Text = 0

        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.q) Then

            ' As in the main branch, the j side has no per-side q value, so only its box text and
            ' colour change.
            If InStr(CASelectedTextBox.Name, CAFieldTag.f) Then
                SelectedPanel.LSlopeOHeight = dp

            ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.g) Then
                SelectedPanel.RSlopeOHeight = dp

            ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.h) Then
                SelectedPanel.BSlopeOHeight = dp

            ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.i) Then
                SelectedPanel.FSlopeOHeight = dp
            End If

            CASelectedTextBox.Text = dp
            CASelectedTextBox.Foreground = Brushes.Gray

        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.r) Then

            Arm.OArmSlope.SlopeHeightShift = 0
            CASelectedTextBox.Text = 0

        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.s) Then

            If InStr(CASelectedTextBox.Name, CAFieldTag.f) Then
                SelectedPanel.LSlopeOWidth = dp

            ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.g) Then
                SelectedPanel.RSlopeOWidth = dp

            ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.h) Then
                SelectedPanel.BSlopeOWidth = dp

            ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.i) Then
                SelectedPanel.FSlopeOWidth = dp
            End If

            CASelectedTextBox.Text = dp
            CASelectedTextBox.Foreground = Brushes.Gray

        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.t) Then

            If InStr(CASelectedTextBox.Name, CAFieldTag.f) Then
                SelectedPanel.LSlopeWidth = dp

            ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.g) Then
                SelectedPanel.RSlopeWidth = dp

            ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.h) Then
                SelectedPanel.BSlopeWidth = dp

            ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.i) Then
                SelectedPanel.FSlopeWidth = dp
            End If

            CASelectedTextBox.Text = dp
            CASelectedTextBox.Foreground = Brushes.Gray

        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.u) Then

            ' Recomputing the length rewrites the length box, so BlockHandlers is raised for the
            ' whole recomputation.
            BlockHandlers = True

            Dim ClearanceCT As Pat_Arm.ClearanceData = Arm.ClearanceList(Arm.CSelectedID - 1)

            ' Nothing is recomputed without a base node.
            If Not ClearanceCT.Clearance2P = en Then

                Dim RefNodeBase1 As Pat_Node = Panel.FindNode(ClearanceCT.Clearance2P)

                ' The length comes from, in order: the straight distance between the Clearance2P
                ' and Clearance3P nodes (nodes at (0,0,0) and (300,400,0) give 500); otherwise the
                ' stored angle through the chord formula when the angle box is not en; otherwise
                ' 0.
                If Not ClearanceCT.Clearance3P = en Then
                    Dim RefNodeBase2 As Pat_Node = Panel.FindNode(ClearanceCT.Clearance3P)
                    LenTxt.Text = Math.Sqrt((RefNodeBase1.x - RefNodeBase2.x) ^ 2 + (RefNodeBase1.y - RefNodeBase2.y) ^ 2 + (RefNodeBase1.z - RefNodeBase2.z) ^ 2)
                ElseIf Not AngTxt.Text = en Then
                    ' Unlike the main branch, these checks name YString explicitly, so any other
                    ' clearance type leaves the length box as it was.
                    If ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.VString Then
                        LenTxt.Text = 2 * ClearanceCT.ConductorClearance.VStringInsulator.TotalInsulatorLength * Sin(ClearanceCT.VStringAngle / 2)
                    ElseIf ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.YString Then
                        LenTxt.Text = 2 * ClearanceCT.ConductorClearance.YStringInsulator.TotalInsulatorLength * Sin(ClearanceCT.YStringAngle / 2)
                    End If
                Else
                    LenTxt.Text = 0
                End If

                ' The result is stored from the box text, for the current clearance type only.
                If ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.VString Then
                    ClearanceCT.VStringLength = LenTxt.Text
                ElseIf ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.YString Then
                    ClearanceCT.YStringLength = LenTxt.Text
                End If

            End If

            BlockHandlers = False

        ElseIf InStr(CASelectedTextBox.Name, CAFieldTag.v) Then

            ' Angle reset, mirroring the length reset and likewise wrapped in BlockHandlers.
            BlockHandlers = True

            Dim ClearanceCT As Pat_Arm.ClearanceData = Arm.ClearanceList(Arm.CSelectedID - 1)
            Dim ratio As Decimal

            If Not ClearanceCT.Clearance2P = en Then

                Dim RefNodeBase1 As Pat_Node = Panel.FindNode(ClearanceCT.Clearance2P)

                ' With both nodes set, the node distance takes the place of the length in
                ' 2·asin((distance/2)/insulator length); a distance of 1000 against an insulator
                ' of 1000 gives 60°. Otherwise the stored length is used when the angle box is not
                ' en, and failing that the angle is 0.
                If Not ClearanceCT.Clearance3P = en Then
                    Dim RefNodeBase2 As Pat_Node = Panel.FindNode(ClearanceCT.Clearance3P)
                    Dim NodeDistance As Double = Math.Sqrt((RefNodeBase1.x - RefNodeBase2.x) ^ 2 + (RefNodeBase1.y - RefNodeBase2.y) ^ 2 + (RefNodeBase1.z - RefNodeBase2.z) ^ 2)
                    If ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.VString Then
                        ratio = CDec(If(ClearanceCT.ConductorClearance.VStringInsulator.TotalInsulatorLength = 0, 0, NodeDistance / 2 / ClearanceCT.ConductorClearance.VStringInsulator.TotalInsulatorLength))
                    ElseIf ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.YString Then
                        ratio = CDec(If(ClearanceCT.ConductorClearance.YStringInsulator.TotalInsulatorLength = 0, 0, NodeDistance / 2 / ClearanceCT.ConductorClearance.YStringInsulator.TotalInsulatorLength))
                    End If
                    ' The same open-range check on ratio gives 0 for ratios where Asin is
                    ' undefined; a clearance type that matches neither branch leaves ratio at 0
                    ' and so also gives 0.
                    AngTxt.Text = If((ratio > -1 And ratio < 1), 2 * ToDeg(Math.Asin(ratio)), 0)
                ElseIf Not AngTxt.Text = en Then
                    If ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.VString Then
                        ratio = If(ClearanceCT.ConductorClearance.VStringInsulator.TotalInsulatorLength = 0, 0, (ClearanceCT.VStringLength / 2) / ClearanceCT.ConductorClearance.VStringInsulator.TotalInsulatorLength)
                    ElseIf ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.YString Then
                        ratio = If(ClearanceCT.ConductorClearance.YStringInsulator.TotalInsulatorLength = 0, 0, (ClearanceCT.YStringLength / 2) / ClearanceCT.ConductorClearance.YStringInsulator.TotalInsulatorLength)
                    End If
                    AngTxt.Text = If((ratio > -1 And ratio < 1), 2 * ToDeg(Math.Asin(ratio)), 0)
                Else
                    AngTxt.Text = 0
                End If

                ' The stored angle is read back from the box text, for the current clearance type
                ' only.
                If ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.VString Then
                    ClearanceCT.VStringAngle = AngTxt.Text
                ElseIf ClearanceCT.ConductorClearance.ClearanceType = ClearanceTypeEnum.YString Then
                    ClearanceCT.YStringAngle = AngTxt.Text
                End If

            End If

            BlockHandlers = False

        End If

        ' The reset path ends with the same conditional rebuild as the normal path, so the reset
        ' values are also passed to BuildCrossArms.
        If _RefreshCrossarms Then BuildCrossArms(SelectedPanel, AppGlobals.ViewModel.SlopesList(SlopeSelected), True, rpd)

    End Sub


End Class
End Namespace
