' Keeps the CAIP sub-panels and the slope/panel stack of the main window in step with the shared
' view model. UpdateCaipPanels handles up to four CAIP sides in turn: left, right, back and front.
' For each side it finds two named nodes in the matching cross-arm grid, rebuilds that side's
' geometry from them, mirrors the right and front sides, and refreshes the CAIP sheet; the drawing
' can be refreshed once at the end. UpdatePanelStack either rewrites a slope's expander header or
' resizes that slope's panel list, resets wind load levels and rebinds its DataGrid.
' CopyPanelProperties pushes BWT length, BWT height and BMH shift from a panel back to the type C
' panel just before it. All three read and write AppGlobals.ViewModel.SlopesList, and the header
' update expects PanelStackContainer to hold one child per slope, in slope order.
Imports System.Collections.ObjectModel
Imports MemberTopology
Imports AlreTor

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    '***** Subproutines *****'

    Private Overloads Sub UpdateCaipPanels(ByVal PanelGrid As MainViewModel.PanelGrid, ByVal ParentSlope As MainViewModel.SlopeGrid, Optional ByVal b_RefreshDrawing As Boolean = True, Optional ByVal PanelPos As Pat_Enums.PanelPositionEnum = Nothing)
        'CALL PROCEDURE: 1. RefreshDrawing()
        '				 2. RefreshPanelCAIP()
        '				 3. UpdateCAIPSheet()

        '*****Left CAIP Panels*****'
        If PanelGrid.WithLeftCAIP AndAlso DirectCast(PanelGrid.LeftCAIPGrid, PanelsInfo).PanelType IsNot Nothing And _
         (PanelPos = Nothing Or PanelPos = Pat_Enums.PanelPositionEnum.LCAIP) Then

            ' Each side block runs only when its With flag is set, its CAIP grid has a PanelType,
            ' and PanelPos matches that side or is left at its default. The Optional Nothing gives
            ' the enum its zero value, so omitting PanelPos lets every enabled side through.
            ' RefreshPanelCAIP is called with False before any validation, so the side is
            ' refreshed even when its settings later prove unusable.
            RefreshPanelCAIP(PanelGrid, Pat_Enums.PanelPositionEnum.LCAIP, False)

            ' Geometry is built only when there is a pattern other than L_None, a non-negative
            ' height, a positive width and both node names. If any of these is missing, control
            ' goes to the final Else, which resets the peak and hides the side.
            If DirectCast(PanelGrid.LeftCAIPGrid, PanelsInfo).PanelPattern <> My.Resources.L_None AndAlso PanelGrid.LeftCAIPHeight >= 0 And PanelGrid.LeftCAIPWidth > 0 _
             And PanelGrid.LeftCAIP1 <> My.Resources.L_None And PanelGrid.LeftCAIP2 <> My.Resources.L_None Then

                'Determine the threepoint peak coordinates if exists
                Dim LCAIPNode1 As Pat_Node = PanelGrid.LeftCrossArmGrid.AllNodes.FirstOrDefault(Function(x) x.Name = PanelGrid.LeftCAIP1)
                ' FirstOrDefault takes the first node in the left cross-arm grid whose Name
                ' matches the stored name. It yields Nothing when no node has that name.
                Dim LCAIPNode2 As Pat_Node = PanelGrid.LeftCrossArmGrid.AllNodes.FirstOrDefault(Function(x) x.Name = PanelGrid.LeftCAIP2)

                ' Geometry is attempted only when both named nodes exist. If either is missing,
                ' the Else branch clears just the missing name or names.
                If LCAIPNode1 IsNot Nothing And LCAIPNode2 IsNot Nothing Then 'Found the three point coordinates

                    ' Old panel objects are cleared before the face is worked out, so the rebuild
                    ' below starts from an empty panel.
                    PanelGrid.LeftCAIPGrid.ClearPanelObjects()

                    ' The face index comes from the two nodes and the side. ApplyThreePointMode is
                    ' paired with ResetThreePointInclinedPeak in the Finally block, so this mode
                    ' is in effect only during CreateGeometry and UpdateCAIPSheet.
                    Dim tpFace As Integer = Pat_Panel.GetCAIPThreePointFace(LCAIPNode1, LCAIPNode2, Pat_Enums.PanelPositionEnum.LCAIP)
                    PanelGrid.LeftCAIPGrid.ApplyThreePointMode(Pat_Enums.PanelPositionEnum.LCAIP, tpFace)

                    Try
                        'Construct Left CAIP 
                        PanelGrid.LeftCAIPGrid.PanelID = PanelGrid.PanelID & My.Resources.L_CAIPLeft
                        ' The CAIP ID is the parent PanelID with the left suffix resource
                        ' appended, and it shares the parent's OuterDim.
                        PanelGrid.LeftCAIPGrid.OuterDim = PanelGrid.OuterDim
                        ' Node 1's x and y are doubled and made positive, so x = -1.5 and y = 2
                        ' become 3 and 4. The CAIP width is doubled in the same way, so 0.8
                        ' becomes 1.6. The height is added to node 1's z, so z = 10 with height 2
                        ' passes 10 and 12. Node 2 contributes only absolute values, apart from
                        ' its z.
                        PanelGrid.LeftCAIPGrid.CreateGeometry(CType(PanelGrid.LeftCAIPGrid, PanelsInfo).PanelPattern, My.Settings.DefLibPath,
                                                                Math.Abs(2 * LCAIPNode1.x), Math.Abs(2 * LCAIPNode1.y), 2 * PanelGrid.LeftCAIPWidth,
                                                                0, LCAIPNode1.z, LCAIPNode1.z + PanelGrid.LeftCAIPHeight, 0, 0, 0, 0, 0, False, My.Resources.L_CFS,
                                                                Math.Abs(LCAIPNode2.y), 0, Math.Abs(LCAIPNode2.x), LCAIPNode2.z, 0, 0,
                                                                My.Resources.L_None, 0, 0, 0, 0, Nothing, (Not AppGlobals.ViewModel.WithRedundants), False)
                        ' Render is set only after CreateGeometry returns. If it throws, this line
                        ' is skipped and the Catch block sets Render to False.
                        PanelGrid.LeftCAIPGrid.Render = True

                        ' The sheet update is inside the Try block, so an exception here is
                        ' reported and handled exactly like a geometry failure.
                        UpdateCAIPSheet(PanelGrid, Pat_Enums.PanelPositionEnum.LCAIP)
                    Catch ex As Exception
                        ' The message is filled from a resource format with the slope ID, panel ID
                        ' and pattern, plus L_Invalid twice and the exception text.
                        Dim msg As String = String.Format(My.Resources.L_UpdateCAIPLeftMsg, ParentSlope.ID, PanelGrid.ID, DirectCast(PanelGrid.LeftCAIPGrid, PanelsInfo).PanelPattern, My.Resources.L_Invalid, My.Resources.L_Invalid, ex.Message)
                        AppGlobals.LoggerFor(My.Resources.L_LogContext).Error(ex, msg)
                        MsgBox(msg, vbCritical, My.Resources.L_CWS)
                        ' Resetting the pattern to L_None makes the next call for this side fail
                        ' the pattern test and take the invalid-pattern branch, until the pattern
                        ' is set again.
                        DirectCast(PanelGrid.LeftCAIPGrid, PanelsInfo).PanelPattern = My.Resources.L_None
                        PanelGrid.LeftCAIPGrid.Render = False
                    Finally
                        ' Runs on success and on failure, so the three-point mode applied before
                        ' the Try never outlives this block.
                        PanelGrid.LeftCAIPGrid.ResetThreePointInclinedPeak()
                    End Try
                Else
                    'Different point node selection
                    If LCAIPNode1 Is Nothing Then
                        ' Only a name whose node was not found is cleared. A valid name on the
                        ' other node is kept for the next attempt.
                        PanelGrid.LeftCAIP1 = My.Resources.L_None
                    End If

                    If LCAIPNode2 Is Nothing Then
                        PanelGrid.LeftCAIP2 = My.Resources.L_None
                    End If

                    'Reset Threepoint peak
                    PanelGrid.LeftCAIPGrid.ResetThreePointInclinedPeak()
                    ' No geometry is built here, so the side is hidden and its peak reset, the
                    ' same as in the invalid-pattern case.
                    PanelGrid.LeftCAIPGrid.Render = False
                End If
            Else
                'Invalid Left CAIP Pattern
                PanelGrid.LeftCAIPGrid.ResetThreePointInclinedPeak()
                ' Reached when the pattern, height, width or either node name fails the test
                ' above.
                PanelGrid.LeftCAIPGrid.Render = False
            End If
        End If

        '*****Right CAIP Panels*****'
        If PanelGrid.WithRightCAIP AndAlso DirectCast(PanelGrid.RightCAIPGrid, PanelsInfo).PanelType IsNot Nothing And _
         (PanelPos = Nothing Or PanelPos = Pat_Enums.PanelPositionEnum.RCAIP) Then

            ' Same steps as the left side, using the right cross-arm grid and RCAIP names. The
            ' extra step is that the finished geometry is mirrored in x.
            RefreshPanelCAIP(PanelGrid, Pat_Enums.PanelPositionEnum.RCAIP, False)

            If DirectCast(PanelGrid.RightCAIPGrid, PanelsInfo).PanelPattern <> My.Resources.L_None AndAlso PanelGrid.RightCAIPHeight >= 0 And PanelGrid.RightCAIPWidth > 0 _
             And PanelGrid.RightCAIP1 <> My.Resources.L_None And PanelGrid.RightCAIP2 <> My.Resources.L_None Then

                'Determine the threepoint peak coordinates if exists
                Dim RCAIPNode1 As Pat_Node = PanelGrid.RightCrossArmGrid.AllNodes.FirstOrDefault(Function(x) x.Name = PanelGrid.RightCAIP1)
                Dim RCAIPNode2 As Pat_Node = PanelGrid.RightCrossArmGrid.AllNodes.FirstOrDefault(Function(x) x.Name = PanelGrid.RightCAIP2)

                If RCAIPNode1 IsNot Nothing And RCAIPNode2 IsNot Nothing Then 'Found the three point coordinates

                    PanelGrid.RightCAIPGrid.ClearPanelObjects()

                    Dim tpFace As Integer = Pat_Panel.GetCAIPThreePointFace(RCAIPNode1, RCAIPNode2, Pat_Enums.PanelPositionEnum.RCAIP)
                    PanelGrid.RightCAIPGrid.ApplyThreePointMode(Pat_Enums.PanelPositionEnum.RCAIP, tpFace)

                    Try
                        'Construct Right CAIP 
                        PanelGrid.RightCAIPGrid.PanelID = PanelGrid.PanelID & My.Resources.L_CAIPRight
                        PanelGrid.RightCAIPGrid.OuterDim = PanelGrid.OuterDim
                        ' The arguments are laid out exactly as for the left side: width in the
                        ' third numeric slot and False as the last flag.
                        PanelGrid.RightCAIPGrid.CreateGeometry(CType(PanelGrid.RightCAIPGrid, PanelsInfo).PanelPattern, My.Settings.DefLibPath,
                                                                Math.Abs(2 * RCAIPNode1.x), Math.Abs(2 * RCAIPNode1.y), 2 * PanelGrid.RightCAIPWidth,
                                                                0, RCAIPNode1.z, RCAIPNode1.z + PanelGrid.RightCAIPHeight, 0, 0, 0, 0, 0, False, My.Resources.L_CFS,
                                                                Math.Abs(RCAIPNode2.y), 0, Math.Abs(RCAIPNode2.x), RCAIPNode2.z, 0, 0,
                                                                My.Resources.L_None, 0, 0, 0, 0, Nothing, (Not AppGlobals.ViewModel.WithRedundants), False)
                        ' Render is turned on before the mirror loops. If they throw, the Catch
                        ' block still turns it off.
                        PanelGrid.RightCAIPGrid.Render = True

                        'Negative the node x coordinate
                        For i As Integer = 0 To PanelGrid.RightCAIPGrid.AllNodes.Count - 1
                            ' Mirrors every node across x = 0, so a node built at x = 1.5 ends at
                            ' -1.5. This runs before UpdateCAIPSheet, so the sheet sees the
                            ' mirrored coordinates.
                            PanelGrid.RightCAIPGrid.AllNodes(i).x = -PanelGrid.RightCAIPGrid.AllNodes(i).x
                        Next

                        'Negative the member x coordinate
                        For i As Integer = 0 To PanelGrid.RightCAIPGrid.IFC_Members.Count - 1
                            ' Members keep their own end coordinates, so they are negated
                            ' separately from the nodes; otherwise they would stay on the
                            ' unmirrored side.
                            PanelGrid.RightCAIPGrid.IFC_Members(i).StartX = PanelGrid.RightCAIPGrid.IFC_Members(i).StartX * -1
                            PanelGrid.RightCAIPGrid.IFC_Members(i).EndX = PanelGrid.RightCAIPGrid.IFC_Members(i).EndX * -1
                        Next

                        ' Called only after both mirror loops have finished.
                        UpdateCAIPSheet(PanelGrid, Pat_Enums.PanelPositionEnum.RCAIP)
                    Catch ex As Exception
                        Dim msg As String = String.Format(My.Resources.L_UpdateCAIPRightMsg, ParentSlope.ID, PanelGrid.ID, DirectCast(PanelGrid.RightCAIPGrid, PanelsInfo).PanelPattern, My.Resources.L_Invalid, My.Resources.L_Invalid, ex.Message)
                        AppGlobals.LoggerFor(My.Resources.L_LogContext).Error(ex, msg)
                        MsgBox(msg, vbCritical, My.Resources.L_CWS)
                        ' As on the left, clearing the pattern routes later calls for this side
                        ' into the invalid-pattern branch.
                        DirectCast(PanelGrid.RightCAIPGrid, PanelsInfo).PanelPattern = My.Resources.L_None
                        PanelGrid.RightCAIPGrid.Render = False
                    Finally
                        PanelGrid.RightCAIPGrid.ResetThreePointInclinedPeak()
                    End Try
                Else
                    'Different point node selection
                    If RCAIPNode1 Is Nothing Then
                        ' Only an unresolved right node name is cleared.
                        PanelGrid.RightCAIP1 = My.Resources.L_None
                    End If

                    If RCAIPNode2 Is Nothing Then
                        PanelGrid.RightCAIP2 = My.Resources.L_None
                    End If

                    PanelGrid.RightCAIPGrid.ResetThreePointInclinedPeak()
                    PanelGrid.RightCAIPGrid.Render = False
                End If
            Else
                'Invalid Right CAIP Pattern
                PanelGrid.RightCAIPGrid.ResetThreePointInclinedPeak()
                ' Reached when any right-side setting fails the test above.
                PanelGrid.RightCAIPGrid.Render = False
            End If
        End If


        '*****Back CAIP Panels*****'
        If PanelGrid.WithBackCAIP AndAlso DirectCast(PanelGrid.BackCAIPGrid, PanelsInfo).PanelType IsNot Nothing And _
         (PanelPos = Nothing Or PanelPos = Pat_Enums.PanelPositionEnum.BCAIP) Then

            ' Same steps as the left side, using the back cross-arm grid. Unlike the right side,
            ' no coordinates are mirrored afterwards.
            RefreshPanelCAIP(PanelGrid, Pat_Enums.PanelPositionEnum.BCAIP, False)

            If DirectCast(PanelGrid.BackCAIPGrid, PanelsInfo).PanelPattern <> My.Resources.L_None AndAlso PanelGrid.BackCAIPHeight >= 0 And PanelGrid.BackCAIPWidth > 0 _
            And PanelGrid.BackCAIP1 <> My.Resources.L_None And PanelGrid.BackCAIP2 <> My.Resources.L_None Then

                'Determine the threepoint peak coordinates if exists
                Dim BCAIPNode1 As Pat_Node = PanelGrid.BackCrossArmGrid.AllNodes.FirstOrDefault(Function(x) x.Name = PanelGrid.BackCAIP1)
                Dim BCAIPNode2 As Pat_Node = PanelGrid.BackCrossArmGrid.AllNodes.FirstOrDefault(Function(x) x.Name = PanelGrid.BackCAIP2)

                If BCAIPNode1 IsNot Nothing And BCAIPNode2 IsNot Nothing Then 'Found the three point coordinates

                    PanelGrid.BackCAIPGrid.ClearPanelObjects()

                    Dim tpFace As Integer = Pat_Panel.GetCAIPThreePointFace(BCAIPNode1, BCAIPNode2, Pat_Enums.PanelPositionEnum.BCAIP)
                    PanelGrid.BackCAIPGrid.ApplyThreePointMode(Pat_Enums.PanelPositionEnum.BCAIP, tpFace)

                    Try
                        'Construct Back CAIP 
                        PanelGrid.BackCAIPGrid.PanelID = PanelGrid.PanelID & My.Resources.L_CAIPBack
                        PanelGrid.BackCAIPGrid.OuterDim = PanelGrid.OuterDim
                        ' Back and front differ from left and right in two ways. They pass 0 in
                        ' the third numeric slot and put the doubled width in the fourth, so width
                        ' 0.8 gives 0 and 1.6. Their last flag is True instead of False.
                        PanelGrid.BackCAIPGrid.CreateGeometry(CType(PanelGrid.BackCAIPGrid, PanelsInfo).PanelPattern, My.Settings.DefLibPath,
                                                                Math.Abs(2 * BCAIPNode1.x), Math.Abs(2 * BCAIPNode1.y), 0,
                                                                2 * PanelGrid.BackCAIPWidth, BCAIPNode1.z, BCAIPNode1.z + PanelGrid.BackCAIPHeight, 0, 0, 0, 0, 0, False, My.Resources.L_CFS,
                                                                Math.Abs(BCAIPNode2.y), 0, Math.Abs(BCAIPNode2.x), BCAIPNode2.z, 0, 0,
                                                                My.Resources.L_None, 0, 0, 0, 0, Nothing, (Not AppGlobals.ViewModel.WithRedundants), True)
                        PanelGrid.BackCAIPGrid.Render = True


                        ' The back side goes straight to the sheet update with unmirrored
                        ' geometry.
                        UpdateCAIPSheet(PanelGrid, Pat_Enums.PanelPositionEnum.BCAIP)
                    Catch ex As Exception
                        Dim msg As String = String.Format(My.Resources.L_UpdateCAIPBackMsg, ParentSlope.ID, PanelGrid.ID, DirectCast(PanelGrid.BackCAIPGrid, PanelsInfo).PanelPattern, My.Resources.L_Invalid, My.Resources.L_Invalid, ex.Message)
                        AppGlobals.LoggerFor(My.Resources.L_LogContext).Error(ex, msg)
                        MsgBox(msg, vbCritical, My.Resources.L_CWS)
                        ' Clearing the pattern routes later calls for the back side into the
                        ' invalid-pattern branch.
                        DirectCast(PanelGrid.BackCAIPGrid, PanelsInfo).PanelPattern = My.Resources.L_None
                        PanelGrid.BackCAIPGrid.Render = False
                    Finally
                        PanelGrid.BackCAIPGrid.ResetThreePointInclinedPeak()
                    End Try
                Else
                    'Different point node selection
                    If BCAIPNode1 Is Nothing Then
                        ' Only an unresolved back node name is cleared.
                        PanelGrid.BackCAIP1 = My.Resources.L_None
                    End If

                    If BCAIPNode2 Is Nothing Then
                        PanelGrid.BackCAIP2 = My.Resources.L_None
                    End If

                    PanelGrid.BackCAIPGrid.ResetThreePointInclinedPeak()
                    PanelGrid.BackCAIPGrid.Render = False
                End If
            Else
                'Invalid Back CAIP Pattern
                PanelGrid.BackCAIPGrid.ResetThreePointInclinedPeak()
                ' Reached when any back-side setting fails the test above.
                PanelGrid.BackCAIPGrid.Render = False
            End If
        End If


        '*****Front CAIP Panels*****'
        If PanelGrid.WithFrontCAIP AndAlso DirectCast(PanelGrid.FrontCAIPGrid, PanelsInfo).PanelType IsNot Nothing And _
         (PanelPos = Nothing Or PanelPos = Pat_Enums.PanelPositionEnum.FCAIP) Then

            ' Same steps as the back side, using the front cross-arm grid. The finished geometry
            ' is then mirrored in y.
            RefreshPanelCAIP(PanelGrid, Pat_Enums.PanelPositionEnum.FCAIP, False)

            If DirectCast(PanelGrid.FrontCAIPGrid, PanelsInfo).PanelPattern <> My.Resources.L_None AndAlso PanelGrid.FrontCAIPHeight >= 0 And PanelGrid.FrontCAIPWidth > 0 _
             And PanelGrid.FrontCAIP1 <> My.Resources.L_None And PanelGrid.FrontCAIP2 <> My.Resources.L_None Then

                'Determine the threepoint peak coordinates if exists
                Dim FCAIPNode1 As Pat_Node = PanelGrid.FrontCrossArmGrid.AllNodes.FirstOrDefault(Function(x) x.Name = PanelGrid.FrontCAIP1)
                Dim FCAIPNode2 As Pat_Node = PanelGrid.FrontCrossArmGrid.AllNodes.FirstOrDefault(Function(x) x.Name = PanelGrid.FrontCAIP2)

                If FCAIPNode1 IsNot Nothing And FCAIPNode2 IsNot Nothing Then 'Found the three point coordinates

                    PanelGrid.FrontCAIPGrid.ClearPanelObjects()

                    Dim tpFace As Integer = Pat_Panel.GetCAIPThreePointFace(FCAIPNode1, FCAIPNode2, Pat_Enums.PanelPositionEnum.FCAIP)
                    PanelGrid.FrontCAIPGrid.ApplyThreePointMode(Pat_Enums.PanelPositionEnum.FCAIP, tpFace)

                    Try
                        'Construct Front CAIP 
                        PanelGrid.FrontCAIPGrid.PanelID = PanelGrid.PanelID & My.Resources.L_CAIPFront
                        PanelGrid.FrontCAIPGrid.OuterDim = PanelGrid.OuterDim
                        ' Takes the same width slot and True flag as the back side.
                        PanelGrid.FrontCAIPGrid.CreateGeometry(CType(PanelGrid.FrontCAIPGrid, PanelsInfo).PanelPattern, My.Settings.DefLibPath,
                                                                Math.Abs(2 * FCAIPNode1.x), Math.Abs(2 * FCAIPNode1.y), 0,
                                                                2 * PanelGrid.FrontCAIPWidth, FCAIPNode1.z, FCAIPNode1.z + PanelGrid.FrontCAIPHeight, 0, 0, 0, 0, 0, False, My.Resources.L_CFS,
                                                                Math.Abs(FCAIPNode2.y), 0, Math.Abs(FCAIPNode2.x), FCAIPNode2.z, 0, 0,
                                                                My.Resources.L_None, 0, 0, 0, 0, Nothing, (Not AppGlobals.ViewModel.WithRedundants), True)

                        PanelGrid.FrontCAIPGrid.Render = True

                        'Negative the node y coordinate
                        For i As Integer = 0 To PanelGrid.FrontCAIPGrid.AllNodes.Count - 1
                            ' Mirrors every node across y = 0, so y = 2 becomes -2. The sheet
                            ' update below sees the mirrored values.
                            PanelGrid.FrontCAIPGrid.AllNodes(i).y = -PanelGrid.FrontCAIPGrid.AllNodes(i).y
                        Next

                        'Negative the member y coordinate
                        For i As Integer = 0 To PanelGrid.FrontCAIPGrid.IFC_Members.Count - 1
                            ' Member ends are negated in y to match the nodes they connect.
                            PanelGrid.FrontCAIPGrid.IFC_Members(i).StartY = PanelGrid.FrontCAIPGrid.IFC_Members(i).StartY * -1
                            PanelGrid.FrontCAIPGrid.IFC_Members(i).EndY = PanelGrid.FrontCAIPGrid.IFC_Members(i).EndY * -1
                        Next

                        UpdateCAIPSheet(PanelGrid, Pat_Enums.PanelPositionEnum.FCAIP)
                    Catch ex As Exception
                        Dim msg As String = String.Format(My.Resources.L_UpdateCAIPFrontMsg, ParentSlope.ID, PanelGrid.ID, DirectCast(PanelGrid.FrontCAIPGrid, PanelsInfo).PanelPattern, My.Resources.L_Invalid, My.Resources.L_Invalid, ex.Message)
                        AppGlobals.LoggerFor(My.Resources.L_LogContext).Error(ex, msg)
                        MsgBox(msg, vbCritical, My.Resources.L_CWS)
                        ' Clearing the pattern routes later calls for the front side into the
                        ' invalid-pattern branch.
                        DirectCast(PanelGrid.FrontCAIPGrid, PanelsInfo).PanelPattern = My.Resources.L_None
                        PanelGrid.FrontCAIPGrid.Render = False
                    Finally
                        PanelGrid.FrontCAIPGrid.ResetThreePointInclinedPeak()
                    End Try
                Else
                    'Different point node selection
                    If FCAIPNode1 Is Nothing Then
                        ' Only an unresolved front node name is cleared.
                        PanelGrid.FrontCAIP1 = My.Resources.L_None
                    End If

                    If FCAIPNode2 Is Nothing Then
                        PanelGrid.FrontCAIP2 = My.Resources.L_None
                    End If

                    PanelGrid.FrontCAIPGrid.ResetThreePointInclinedPeak()
                    PanelGrid.FrontCAIPGrid.Render = False
                End If
            Else
                'Invalid Front CAIP Pattern
                PanelGrid.FrontCAIPGrid.ResetThreePointInclinedPeak()
                ' Reached when any front-side setting fails the test above.
                PanelGrid.FrontCAIPGrid.Render = False
            End If
        End If


        ' The drawing is refreshed once, after all selected sides. A caller updating several
        ' panels can pass False and redraw later.
        If b_RefreshDrawing Then RefreshDrawing(True, True)

    End Sub


    ''' <summary>
    ''' Type chooses the job by comparing it with resource strings: the slope header or the panel
    ''' rows. Any other value does nothing. PanelCount is used only for the panel-rows job.
    ''' </summary>
    Private Sub UpdatePanelStack(ByVal Type As String, ByVal SlopeGridIndex As Integer, Optional ByVal PanelCount As Integer = 0)

        Dim LenUnit As String

        If Type = My.Resources.L_UpdateSlopeHeader Then
            ' The length unit is worked out from the mm resource in the current unit system, and
            ' it labels both heights in the header.
            LenUnit = Pat_Enums.GetUnit(My.Resources.L_mm, AppGlobals.ViewModel.UnitSystem, False)

            Dim SlopIndex As Integer = SlopeGridIndex
            ' The child is picked by position, so children must be in slope order. TryCast gives
            ' Nothing for a non-Expander, and ?. then gives Nothing for the label, which skips the
            ' update. An index past the end of Children still throws.
            Dim expander As System.Windows.Controls.Expander = TryCast(PanelStackContainer.Children(SlopIndex), System.Windows.Controls.Expander)
            Dim headerLabel As System.Windows.Controls.Label = TryCast(expander?.Header, System.Windows.Controls.Label)

            If headerLabel IsNot Nothing Then
                ' The slope is shown 1-based, so index 0 appears as 1. Only the used height goes
                ' through FormatDecimalTrimmed; the total height is formatted as it is.
                headerLabel.Content = String.Format(My.Resources.L_SlopeLabel, SlopeGridIndex + 1,
                                                    FormatDecimalTrimmed(AppGlobals.ViewModel.SlopesList(SlopeGridIndex).UsedHeight), LenUnit, AppGlobals.ViewModel.SlopesList(SlopeGridIndex).Height, LenUnit)
            End If

        ElseIf Type = My.Resources.L_UpdatePanelRows Then
            ' All children are scanned and the slope's grid is matched by name, so this branch
            ' does not depend on child order.
            For Each panelStackChild As System.Windows.UIElement In PanelStackContainer.Children
                Dim expander As System.Windows.Controls.Expander = TryCast(panelStackChild, System.Windows.Controls.Expander)
                Dim datagrid As System.Windows.Controls.DataGrid = TryCast(expander?.Content, System.Windows.Controls.DataGrid)

                ' In VB + binds tighter than &, so SlopeGridIndex 2 matches the grid named
                ' L_PanelGrid followed by 3.
                If datagrid IsNot Nothing AndAlso datagrid.Name = My.Resources.L_PanelGrid & SlopeGridIndex + 1 Then
                    ' Panels are added when the list is shorter than PanelCount and removed when
                    ' it is longer. When the counts are equal, the grid is only rebound.
                    If AppGlobals.ViewModel.SlopesList(SlopeGridIndex).PanelsList.Count < PanelCount Then 'New panel 

                        ' New panels are numbered 1-based from one past the current count, so
                        ' growing 2 panels to 4 creates panels 3 and 4.
                        For i = AppGlobals.ViewModel.SlopesList(SlopeGridIndex).PanelsList.Count + 1 To PanelCount
                            ' The ID is the 1-based slope number, the delimiter and the panel
                            ' number. For slope index 1 and i = 4 it is 2, the delimiter, then 4.
                            Dim newPanel As New MainViewModel.PanelGrid(SlopeGridIndex + 1 & My.Resources.L_PanelGridDelimeter & i)
                            AppGlobals.ViewModel.SlopesList(SlopeGridIndex).PanelsList.Add(newPanel)

                            'The former last panel of the last slope is no longer the bottom panel
                            If SlopeGridIndex = AppGlobals.ViewModel.SlopesList.Count - 1 AndAlso i > 1 AndAlso AppGlobals.ViewModel.SlopesList(SlopeGridIndex).PanelsList(i - 2).WindLoadLevel = My.Resources.L_WindLoadLevel_Bottom Then
                                ' Only on the last slope. The panel before the new one loses
                                ' Bottom: it becomes Top if it was the first panel of slope 0,
                                ' otherwise it takes the new panel's default level. Tracing slope
                                ' 0 as the only slope, growing from 1 to 3: the lone panel is
                                ' Bottom. At i = 2 it becomes Top. At i = 3 the second panel keeps
                                ' its default. The third panel becomes Bottom.
                                AppGlobals.ViewModel.SlopesList(SlopeGridIndex).PanelsList(i - 2).WindLoadLevel = If(SlopeGridIndex = 0 And i = 2, My.Resources.L_WindLoadLevel_Top, newPanel.WindLoadLevel)
                            End If

                            'Determine the top wind load level of the first panel
                            If SlopeGridIndex = 0 And i = 1 Then
                                ' The first panel of the first slope is Top. If it is also the
                                ' only panel of the last slope, the Bottom rule below overrides
                                ' this.
                                AppGlobals.ViewModel.SlopesList(SlopeGridIndex).PanelsList(i - 1).WindLoadLevel = My.Resources.L_WindLoadLevel_Top
                            End If

                            'Determine the bottom wind load level of the very last panel
                            If SlopeGridIndex = AppGlobals.ViewModel.SlopesList.Count - 1 And i = PanelCount Then
                                ' Only the last panel added on the last slope is marked Bottom, so
                                ' intermediate new panels keep their default level.
                                AppGlobals.ViewModel.SlopesList(SlopeGridIndex).PanelsList(i - 1).WindLoadLevel = My.Resources.L_WindLoadLevel_Bottom
                            End If
                        Next
                    ElseIf AppGlobals.ViewModel.SlopesList(SlopeGridIndex).PanelsList.Count > PanelCount Then 'Remove panel

                        ' The loop bounds come from this copy, fixed before the removals change
                        ' the live list's Count.
                        Dim PanelsList As ObservableCollection(Of MainViewModel.PanelGrid) = New ObservableCollection(Of MainViewModel.PanelGrid)(AppGlobals.ViewModel.SlopesList(SlopeGridIndex).PanelsList)

                        ' Removes from the end down to index PanelCount. Working downwards keeps
                        ' lower indices valid; for example, 5 panels trimmed to 3 removes indices
                        ' 4 and then 3.
                        For i As Integer = PanelsList.Count - 1 To PanelCount Step -1
                            AppGlobals.ViewModel.SlopesList(SlopeGridIndex).PanelsList.RemoveAt(i)
                        Next

                        ' On the last slope, if panels remain, the new last panel is marked
                        ' Bottom; in the 5-to-3 example that is index 2.
                        If SlopeGridIndex = AppGlobals.ViewModel.SlopesList.Count - 1 AndAlso AppGlobals.ViewModel.SlopesList(SlopeGridIndex).PanelCount > 0 Then
                            AppGlobals.ViewModel.SlopesList(SlopeGridIndex).PanelsList(PanelCount - 1).WindLoadLevel = My.Resources.L_WindLoadLevel_Bottom
                        End If
                    End If

                    ' The grid is reassigned to the slope's live collection every time this grid
                    ' matches, including when nothing was added or removed.
                    datagrid.ItemsSource = AppGlobals.ViewModel.SlopesList(SlopeGridIndex).PanelsList
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' -1 in either index means the current selection. Values flow only backwards, from the chosen
    ''' panel to the type C panel just before it. That panel is either the last panel of the
    ''' previous slope, when the chosen panel opens its slope, or the previous panel in the same
    ''' slope. If neither is type C, nothing is copied.
    ''' </summary>
    Private Sub CopyPanelProperties(Optional ByVal Type As String = "", Optional ByVal SlopeGridIndex As Integer = -1, Optional ByVal PanelGridIndex As Integer = -1)
        If SlopeGridIndex = -1 Then SlopeGridIndex = SlopeSelected
        If PanelGridIndex = -1 Then PanelGridIndex = PanelSelected

        ' Looks up the chosen panel once and reads its values in both branches.
        Dim ItemPanelGrid As MainViewModel.PanelGrid = AppGlobals.ViewModel.SlopesList(SlopeGridIndex).PanelsList(PanelGridIndex)

        ' The And is evaluated first and AndAlso short-circuits. As a result, the previous-slope
        ' lookup runs only when SlopeGridIndex > 0, so index SlopeGridIndex - 1 is never -1 here.
        If SlopeGridIndex > 0 And PanelGridIndex = 0 AndAlso DirectCast(AppGlobals.ViewModel.SlopesList(SlopeGridIndex - 1).PanelsList(AppGlobals.ViewModel.SlopesList(SlopeGridIndex - 1).PanelCount - 1), PanelsInfo).PanelType = My.Resources.L_PanelTypeC Then

            '1. PANEL C IS THE LAST PANEL OF THE PREVIOUS SLOPE
            If Type = My.Resources.L_None Or Type = My.Resources.L_BH_MH_Shift Then
                ' Type decides what is copied. L_None copies all three values. L_BH_MH_Shift
                ' copies the length, L_BH_Shift the height and L_MH_Shift the shift.
                AppGlobals.ViewModel.SlopesList(SlopeGridIndex - 1).PanelsList(AppGlobals.ViewModel.SlopesList(SlopeGridIndex - 1).PanelCount - 1).BWTLength = ItemPanelGrid.BWTLength 'B.W.T. Length
            End If

            If Type = My.Resources.L_None Or Type = My.Resources.L_BH_Shift Then
                ' Height goes to the previous slope's last panel.
                AppGlobals.ViewModel.SlopesList(SlopeGridIndex - 1).PanelsList(AppGlobals.ViewModel.SlopesList(SlopeGridIndex - 1).PanelCount - 1).BWTHeight = ItemPanelGrid.BWTHeight 'B.W.T. Height
            End If

            If Type = My.Resources.L_None Or Type = My.Resources.L_MH_Shift Then
                ' Shift goes to the previous slope's last panel.
                AppGlobals.ViewModel.SlopesList(SlopeGridIndex - 1).PanelsList(AppGlobals.ViewModel.SlopesList(SlopeGridIndex - 1).PanelCount - 1).BMHShift = ItemPanelGrid.BMHShift 'B.M.H. Shift
            End If

        ElseIf PanelGridIndex > 0 AndAlso DirectCast(AppGlobals.ViewModel.SlopesList(SlopeGridIndex).PanelsList(PanelGridIndex - 1), PanelsInfo).PanelType = My.Resources.L_PanelTypeC Then

            '2. PANEL C IS THE PREVIOUS PANEL IN THE SAME SLOPE
            If Type = My.Resources.L_None Or Type = My.Resources.L_BH_MH_Shift Then
                ' The same Type mapping as above, aimed at the preceding panel of the same slope.
                AppGlobals.ViewModel.SlopesList(SlopeGridIndex).PanelsList(PanelGridIndex - 1).BWTLength = ItemPanelGrid.BWTLength 'B.W.T. Length
            End If

            If Type = My.Resources.L_None Or Type = My.Resources.L_BH_Shift Then
                ' Height goes to the preceding panel of the same slope.
                AppGlobals.ViewModel.SlopesList(SlopeGridIndex).PanelsList(PanelGridIndex - 1).BWTHeight = ItemPanelGrid.BWTHeight 'B.W.T. Height
            End If

            If Type = My.Resources.L_None Or Type = My.Resources.L_MH_Shift Then
                ' Shift goes to the preceding panel of the same slope.
                AppGlobals.ViewModel.SlopesList(SlopeGridIndex).PanelsList(PanelGridIndex - 1).BMHShift = ItemPanelGrid.BMHShift 'B.M.H. Shift
            End If

        End If


        ' Clears only the local reference; the panel stays in its list.
        ItemPanelGrid = Nothing
    End Sub

End Class
End Namespace
