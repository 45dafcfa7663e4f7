' Rebuilds the 3D viewport from the loaded panel model and handles the window's keyboard and
' background-colour events. RefreshDrawing keeps the non-node, non-member items already in the
' viewport and regenerates point models for visible nodes and line models for visible members. It
' also regenerates the billboard text collections on the view model, then swaps everything into
' the viewport in one step. The selection-mode field is read while the models are built, so
' hit-testability reflects the mode in force at the last redraw. Escape and Space drive a pending
' selection awaited through a TaskCompletionSource, or repeat the last command.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports HelixToolkit.Wpf.SharpDX
Imports SharpDX
Imports AlreTor
Imports App.Text

Namespace PatGen
Partial Public Class MainPWindow
    Inherits Fluent.RibbonWindow


    ''' <summary>
    ''' RefreshDrawing reads IsVisible on this window whenever a panel is loaded, so it has to be
    ''' assigned before the first redraw with a panel.
    ''' </summary>
    Public MemberDetailsWindow As WinMemberDetails
    ''' <summary>
    ''' While True, Space no longer repeats the last command.
    ''' </summary>
    Public In_Middle_Of_a_Function As Boolean
    ''' <summary>
    ''' Executed with a Nothing parameter when Space is pressed outside a multi-selection.
    ''' </summary>
    Private Last_PatGen_Command As RoutedCommand
    ''' <summary>
    ''' Read when node and member models are built to set IsHitTestVisible; the two Multi modes also
    ''' make Space complete the selection.
    ''' </summary>
    Private _selectionMode As SelectionModeEnum
    ''' <summary>
    ''' Pending selection result: Escape cancels it, and Space sets it to True in the
    ''' multi-selection modes.
    ''' </summary>
    Private _selectionTcs As TaskCompletionSource(Of Boolean)
    Friend WithEvents BillBoardJointErrors As BillboardTextModel3D
    Friend WithEvents TxtStatusBar As TextBox

    ''' <summary>
    ''' Redraws nodes, members and their labels from CADPanel using the view-model toggles and the
    ''' checked split views, fading size and colour by depth from the camera.
    ''' </summary>
    Public Sub RefreshDrawing()
        ' Each call starts from empty text collections, so labels from the previous draw never
        ' accumulate.
        ViewModel.PanelText = New BillboardText3D()
        ViewModel.JointErrorCircles = New BillboardText3D()
        ViewModel.NodesText = New BillboardText3D()
        ViewModel.MembersText = New BillboardText3D()

        Try
            ' New items are gathered here and replace the viewport content only after all building
            ' succeeds, so an exception before the swap leaves the old scene on screen.
            Dim tmpItems As New ObservableElement3DCollection

            For Each item In MainPView3D.Items
                ' Keeps every item that is neither a point nor a line model, plus point and line
                ' models whose Tag equals the two kept strings; other points and lines are dropped
                ' and rebuilt below.
                If (item.GetType() <> GetType(PointGeometryModel3D) OrElse
                        (item.GetType() = GetType(PointGeometryModel3D) And item.Tag = StringTable.GetString428())) And
                    (item.GetType() <> GetType(LineGeometryModel3D) OrElse
                        (item.GetType() = GetType(LineGeometryModel3D) And item.Tag = StringTable.GetString429())) Then

                    tmpItems.Add(item)

                End If
            Next


            If IsNothing(CADPanel) = False Then

                ' The camera direction and the depth range bound the fade factor returned by each
                ' GetDepthFade call below.
                Dim myPoint As Vector3D = GetCameraDirection()
                Dim maxFontSize As Double = 0
                Dim minFontSize As Double = 0

                GetDepthRange(myPoint, maxFontSize, minFontSize)

                Dim tmp As String
                Dim UnknownDivider, UnknowMultiplier As Decimal
                For i As Int32 = 0 To CADPanel.AllNodes.Count - 1

                    Dim item = CADPanel.AllNodes(i)

                    ' Nodes are drawn only when ToggleNodes is on, and symmetry-side nodes only
                    ' when ToggleSymmetryNodes is also on.
                    If ViewModel.ToggleNodes Then

                        If ViewModel.ToggleSymmetryNodes = False And item.SymmetrySide Then
                            Continue For
                        End If

                        ' A node passes if, for any checked split view, its surface is the
                        ' single-surface name or contains the view's Tag. The view's tag must also
                        ' differ from the special value, or the header and direction test must
                        ' pass. InStr returns 0 when not found, which reads as False.
                        For Each DispMode In ViewModel.SplitPanelViews.Where(Function(x) x.IsChecked = True)
                            If (item.NodeSurface = StringTable.GetSingleSurfaceName() Or
                                InStr(item.NodeSurface, DispMode.Tag)) Then

                                If CStr(DispMode.Tag) <> StringTable.GetString430() OrElse
                                    (InStr(DispMode.Header, StringTable.GetString431()) And item.Direction <> StringTable.GetString432()) OrElse
                                    (InStr(DispMode.Header, StringTable.GetString433()) And item.Direction <> StringTable.GetString434()) Then
                                    ' Jumping past the Continue For below is what makes the node
                                    ' visible; one matching view is enough.
                                    GoTo NodeVisible
                                End If
                            End If
                        Next

                        ' Reached only when no checked view matched, so with no split view checked
                        ' every node is hidden.
                        Continue For
NodeVisible:

                        ' One-point geometry, shared by the ghost halo and the node itself.
                        Dim mymesh As PointGeometry3D = New PointGeometry3D
                        mymesh.Indices = New IntCollection(New Int32() {0})
                        mymesh.Positions = New Vector3Collection(New SharpDX.Vector3() {New SharpDX.Vector3(Convert.ToSingle(CADPanel.AllNodes(i).x), Convert.ToSingle(CADPanel.AllNodes(i).y), Convert.ToSingle(CADPanel.AllNodes(i).z))})

                        Dim myfontSize As Double = GetDepthFade(New Vector3D(Convert.ToDouble(CADPanel.AllNodes(i).x), Convert.ToDouble(CADPanel.AllNodes(i).y), Convert.ToDouble(CADPanel.AllNodes(i).z)), myPoint, maxFontSize, minFontSize)

                        ' Ghost nodes get an extra black-faded ellipse with RenderOrder 0 and
                        ' DepthBias 1. The node drawn next uses RenderOrder 1 and DepthBias -1 so
                        ' it sits over that halo.
                        If CADPanel.AllNodes(i).IsGhost = True Then
                            tmpItems.Add(New PointGeometryModel3D With {.Geometry = mymesh, .Figure = PointFigure.Ellipse, .Color = FadeColor(Colors.Black, myfontSize), .IsHitTestVisible = False, .Size = GetGhostNodeSize(myfontSize), .Name = StringTable.GetString435() + CADPanel.AllNodes(i).Name, .Tag = StringTable.GetString436(), .FixedSize = False, .RenderOrder = 0, .DepthBias = 1})
                        End If

                        ' Nodes are hit-testable only in the single- or multi-node selection
                        ' modes; the Tag separates framework nodes from the rest.
                        tmpItems.Add(New PointGeometryModel3D With {.Geometry = mymesh, .Figure = PointFigure.Ellipse, .Color = GetNodeColor(CADPanel.AllNodes(i), myfontSize), .IsHitTestVisible = _selectionMode = SelectionModeEnum.SingleNode OrElse _selectionMode = SelectionModeEnum.MultiNode,
                                              .Size = GetNodeSize(myfontSize), .HitTestThickness = 20, .Name = StringTable.GetString437() + CADPanel.AllNodes(i).Name, .Tag = If(CADPanel.AllNodes(i).FrameWorkNode, StringTable.GetString438(), StringTable.GetSingleSurfaceName()), .FixedSize = False, .RenderOrder = If(CADPanel.AllNodes(i).IsGhost, 1, 0), .DepthBias = If(CADPanel.AllNodes(i).IsGhost, -1, 0)})
                        If ViewModel.ToggleNodesText = True Then
                            Dim nt As New SharpDX.Vector3(Convert.ToSingle(CADPanel.AllNodes(i).x), Convert.ToSingle(CADPanel.AllNodes(i).y), Convert.ToSingle(CADPanel.AllNodes(i).z))
                            ' The label scale is NodeTextSize divided by 1000; for example, a size
                            ' of 20 gives 0.02. The colour is depth-cued against the background.
                            ViewModel.NodesText.TextInfo.Add(New TextInfo() With {.Text = CADPanel.AllNodes(i).Name,
                                .Origin = nt, .Offset = GetNodeTextOffset(CADPanel.AllNodes(i).Name), .Scale = Decimal.Divide(ViewModel.NodeTextSize, 1000),
                                               .Foreground = ComputeDepthCueColor(GetBackgroundColor(), GetDepthFade(New Vector3D(nt.X, nt.Y, nt.Z), myPoint, maxFontSize, minFontSize))})

                        End If
                    End If
                    item = Nothing
                Next

                For i As Int32 = 0 To CADPanel.AllMembers.Count - 1


                    Dim item = CADPanel.AllMembers(i)

                    ' With redundants hidden, redundant-class members are skipped and their
                    ' ToggleState is cleared, so they count as not drawn.
                    If ViewModel.ToggleRedundants = False And item.MClass = StringTable.GetRedundantClassName() Then
                        item.ToggleState = False
                        Continue For
                    End If

                    If ViewModel.ToggleSymmetryMembers = False And item.IsSymmetrySide = True Then
                        Continue For
                    End If
                    ' A symmetry-side member copies Visible from the member whose MemberNum equals
                    ' its MemberNumOnOtherSide, so the mirror follows its partner.
                    If item.IsSymmetrySide Then
                        item.Visible = CADPanel.AllMembers.FirstOrDefault(Function(x) x.MemberNum = item.MemberNumOnOtherSide).Visible
                    End If

                    If item.Visible = True Then

                        If item.IsSymmetrySide Then
                            ' ToggleState is also copied from the partner rather than recomputed
                            ' from the split views.
                            item.ToggleState = CADPanel.AllMembers.FirstOrDefault(Function(x) x.MemberNum = item.MemberNumOnOtherSide).ToggleState
                            If item.ToggleState = False Then
                                Continue For
                            End If
                        Else

                            ' For ordinary members, any checked view admits the member. A tag
                            ' equal to one special string admits only non-view members. A tag
                            ' contained in Surface admits it, subject to the direction test for
                            ' the special tag. A numeric tag admits it when the view with that
                            ' SNum passes MemberViewCheck for its end nodes.
                            For Each DispMode In ViewModel.SplitPanelViews.Where(Function(x) x.IsChecked = True)
                                If CStr(DispMode.Tag) = StringTable.GetString439() Then
                                    If item.IsNonViewMember = False Then
                                        Continue For
                                    End If

                                    GoTo jjj
                                End If

                                If item.Surface.Contains(DispMode.Tag) Then
                                    If DispMode.Tag = StringTable.GetString430() AndAlso
                                            Not ((InStr(DispMode.Header, StringTable.GetString431()) And
                                             item.MemDirection <> StringTable.GetString432()) OrElse
                                            (InStr(DispMode.Header, StringTable.GetString433()) And
                                             item.MemDirection <> StringTable.GetString434())) Then
                                        Continue For
                                    End If


                                    GoTo jjj
                                Else
                                    ' TryParse is used only as a test that the tag is numeric; the
                                    ' parsed value is discarded.
                                    If Integer.TryParse(DispMode.Tag, 0) AndAlso
                                            CADPanel.Views.FirstOrDefault(Function(x) x.SNum = DispMode.Tag)?.MemberViewCheck(item.StartNode, item.EndNode) Then
                                        GoTo jjj
                                    End If
                                End If
                            Next

                            ' No checked view matched, so the member is marked not drawn and
                            ' skipped.
                            item.ToggleState = False
                            Continue For
                        End If

jjj:
                        ' Marks the member as drawn; later redraws of its symmetry partner copy
                        ' this value.
                        item.ToggleState = True
                        Dim myPointsBuilder As New LineBuilder
                        myPointsBuilder.AddLine(New SharpDX.Vector3(Convert.ToSingle(item.StartNode.x), Convert.ToSingle(item.StartNode.y), Convert.ToSingle(item.StartNode.z)),
                                                                New SharpDX.Vector3(Convert.ToSingle(item.EndNode.x), Convert.ToSingle(item.EndNode.y), Convert.ToSingle(item.EndNode.z)))
                        ' The fade at the member's midpoint sets both its colour and its line
                        ' thickness.
                        Dim tmpf As Double = GetDepthFade(GetMemberMidpoint(CADPanel.AllMembers(i)), myPoint, maxFontSize, minFontSize)

                        ' Members are hit-testable only in the member selection modes, and the Tag
                        ' carries the member class.
                        tmpItems.Add(New LineGeometryModel3D With {.Geometry = myPointsBuilder.ToLineGeometry3D(), .Tag = CADPanel.AllMembers(i).MClass,
                                    .HitTestThickness = 15, .IsHitTestVisible = _selectionMode = SelectionModeEnum.SingleMember OrElse _selectionMode = SelectionModeEnum.MultiMember, .Name = StringTable.GetString440() + CADPanel.AllMembers(i).MemberNum,
                                                                    .Color = GetMemberColor(CADPanel.AllMembers(i), tmpf), .Thickness = GetMemberThickness(tmpf), .Smoothness = 4})

                        If ViewModel.ToggleMembersText = True Or
                                    ViewModel.ToggleGroupsText = True Then

                            ' The label is member number plus group, member number alone, or group
                            ' alone, depending on which of the two text toggles is on.
                            tmp = If(ViewModel.ToggleMembersText = True, If(ViewModel.ToggleGroupsText = True, item.MemberNum + StringTable.GetString443() +
                                CStr(item.GroupNum) + StringTable.GetString442(), item.MemberNum), StringTable.GetString441() +
                                            CStr(item.GroupNum) + StringTable.GetString442())

                            ' The label sits at the member midpoint, averaged in Decimal before
                            ' conversion; for example, start x 0 and end x 10 give 5.
                            Dim tmp4 As New SharpDX.Vector3(Convert.ToSingle(Decimal.Divide(Decimal.Add(CADPanel.AllMembers(i).StartNode.x, CADPanel.AllMembers(i).EndNode.x), 2)),
                                Convert.ToSingle(Decimal.Divide(Decimal.Add(CADPanel.AllMembers(i).StartNode.y, CADPanel.AllMembers(i).EndNode.y), 2)),
                                Convert.ToSingle(Decimal.Divide(Decimal.Add(CADPanel.AllMembers(i).StartNode.z, CADPanel.AllMembers(i).EndNode.z), 2)))


                            ViewModel.MembersText.TextInfo.Add(New TextInfo() With {.Text = tmp, .Origin = tmp4, .Offset = GetMemberTextOffset(tmp), .Scale = Decimal.Divide(ViewModel.MemberTextSize, 1000),
                                                                     .Foreground = ComputeDepthCueColor(GetBackgroundColor(), GetDepthFade(New Vector3D(tmp4.X, tmp4.Y, tmp4.Z), myPoint, maxFontSize, minFontSize))})
                        End If
                    End If
                Next

                ' Reloads the details window so it reflects the ToggleState values just
                ' recomputed.
                If MemberDetailsWindow.IsVisible = True Then
                    MemberDetailsWindow.LoadContent()
                End If

                ' The camera rotates about the z-axis point halfway between base and top heights;
                ' for example, 0 and 3 give 1.5.
                MainPView3D.FixedRotationPoint = New System.Windows.Media.Media3D.Point3D(0, 0, Convert.ToDouble(Decimal.Divide(Decimal.Add(CADPanel.BaseHeightZ, CADPanel.TopHeightZ), 2)))

                ' The four panel labels are added in a fixed order: two on the y-axis at plus and
                ' minus 0.85 times the larger of TY and BY, then two on the x-axis.
                ' CMenuBlack_TargetUpdated recolours them by index 0 to 3.
                UnknownDivider = Math.Max(DefVal.TY, DefVal.BY)
                ViewModel.PanelText.TextInfo.Add(New TextInfo() With {.Text = StringTable.GetString444(), .Origin = New SharpDX.Vector3(0, Convert.ToSingle(-0.85 * UnknownDivider), 0), .Foreground = GetBackgroundColor()})
                ViewModel.PanelText.TextInfo.Add(New TextInfo() With {.Text = CADPanel.PanelPattern, .Origin = New SharpDX.Vector3(0, Convert.ToSingle(0.85 * UnknownDivider), 0), .Foreground = GetBackgroundColor()})

                UnknowMultiplier = Math.Max(DefVal.TX, DefVal.BX)
                ' For projected panel types, the left x-axis label is placed at -1.2 times the
                ' projection instead of the mirrored 0.85 position.
                ViewModel.PanelText.TextInfo.Add(New TextInfo() With {.Text = StringTable.GetString445(), .Origin = If(InStr(PanelType, StringTable.GetProjectedPanelKey()), New SharpDX.Vector3(Convert.ToSingle(-1.2 * DefVal.Projection), 0, 0), New SharpDX.Vector3(Convert.ToSingle(-0.85 * UnknowMultiplier), 0, 0)), .Foreground = GetBackgroundColor()})

                ViewModel.PanelText.TextInfo.Add(New TextInfo() With {.Text = CADPanel.PanelType, .Origin = New SharpDX.Vector3(Convert.ToSingle(0.85 * UnknowMultiplier), 0, 0), .Foreground = GetBackgroundColor()})

            End If

            MainPView3D.Items.Clear()

            For Each item In tmpItems
                MainPView3D.Items.Add(item)
            Next

            ' The status bar colours follow the background setting, with white text on black or
            ' black text on white.
            TxtStatusBar.Foreground = If(ViewModel.BGBLack, Brushes.White, Brushes.Black)
            TxtStatusBar.Background = If(ViewModel.BGBLack, Brushes.Black, Brushes.White)

            RefreshDepthCues()

            RefreshScene()

        Catch ex As Exception
            ' After the message, CADPanel is set to Nothing, so later redraws skip all panel
            ' drawing.
            MsgBox(StringTable.GetString446() + ex.Message, MsgBoxStyle.Critical, StringTable.GetErrorCaption())
            CADPanel = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Text is hidden and the joint-error billboard collapsed while extents are computed. ShowText
    ''' is restored only if it was on before, and the billboard is made visible again in every case.
    ''' </summary>
    Private Sub ViewPort3D_ZoomExtents(sender As Object, e As Input.ExecutedRoutedEventArgs)
        Dim myText = False
        If ViewModel.ShowText = True Then
            ViewModel.ShowText = False
            myText = True
        End If

        BillBoardJointErrors.Visibility = Windows.Visibility.Collapsed

        If ViewModel.IsViewPatternOpen Then
            Dim bb = MainPView3D.FindBounds()
            ' In pattern-view mode the bounds' minimum X is pushed out by 3 units before zooming.
            MainPView3D.Camera.ZoomExtents(MainPView3D, New BoundingBox(New SharpDX.Vector3(bb.Minimum.X - 3, bb.Minimum.Y, bb.Minimum.Z),
                                                                        bb.Maximum))
        Else
            MainPView3D.ZoomExtents(200)
        End If
        ViewModel.ShowText = myText
        BillBoardJointErrors.Visibility = Windows.Visibility.Visible
    End Sub

    ''' <summary>
    ''' Applies the black or white scheme to the viewport and recolours the four panel labels. It
    ''' then redraws and records an undo state.
    ''' </summary>
    Private Sub CMenuBlack_TargetUpdated(sender As Object, e As System.Windows.Data.DataTransferEventArgs)
        With MainPView3D
            If ViewModel.BGBLack Then
                .BackgroundColor = Colors.Black
                .TextBrush = Brushes.White
                .CoordinateSystemLabelForeground = Colors.White
            Else
                .BackgroundColor = Colors.White
                .TextBrush = Brushes.Black
                .CoordinateSystemLabelForeground = Colors.Black
            End If

            If IsNothing(ViewModel.PanelText) = False AndAlso IsNothing(CADPanel) = False Then
                ' Indexes 0 to 3 are the four panel labels, in the order RefreshDrawing adds them.
                ViewModel.PanelText.TextInfo(0).Foreground = GetBackgroundColor()
                ViewModel.PanelText.TextInfo(1).Foreground = GetBackgroundColor()
                ViewModel.PanelText.TextInfo(2).Foreground = GetBackgroundColor()
                ViewModel.PanelText.TextInfo(3).Foreground = GetBackgroundColor()
            End If

            RefreshDrawing()
            RecordUndoState(StringTable.GetString447(), Nothing)

        End With
    End Sub

    ''' <summary>
    ''' Handles Z and Y only when a modifier is held. Ctrl runs undo or redo, and Ctrl+Alt runs the
    ''' z or y reference-node command. Any other modifier combination with Z or Y is marked handled
    ''' and so goes no further.
    ''' </summary>
    Private Sub RibbonWindow_PreviewKeyDown(sender As Object, e As Input.KeyEventArgs)

        Dim key As System.Windows.Input.Key = GetEffectiveKey(e)
        Dim modifiers = System.Windows.Input.Keyboard.Modifiers

        If modifiers = System.Windows.Input.ModifierKeys.None Then
            Return
        End If

        If key = Input.Key.Z OrElse key = Input.Key.Y Then
            If key = Input.Key.Z Then

                If modifiers = System.Windows.Input.ModifierKeys.Control Then
                    ExecuteCommand(ApplicationCommands.Undo, e)
                ElseIf modifiers = System.Windows.Input.ModifierKeys.Control + System.Windows.Input.ModifierKeys.Alt Then
                    ExecuteCommand(PatGen.PCommands.CmdZRefNode, e)
                Else
                    e.Handled = True
                End If

            ElseIf key = Input.Key.Y Then
                If modifiers = System.Windows.Input.ModifierKeys.Control Then
                    ExecuteCommand(ApplicationCommands.Redo, e)
                ElseIf modifiers = System.Windows.Input.ModifierKeys.Control + System.Windows.Input.ModifierKeys.Alt Then
                    ExecuteCommand(PatGen.PCommands.CmdYRefNode, e)
                Else
                    e.Handled = True
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' With Alt held, WPF reports Key.System and puts the real key in SystemKey; IME input likewise
    ''' reports ImeProcessed and puts it in ImeProcessedKey.
    ''' </summary>
    Private Function GetEffectiveKey(e As Input.KeyEventArgs) As Input.Key
        Dim result As Input.Key
        If e.Key = Input.Key.System Then
            result = e.SystemKey
        ElseIf e.Key = Input.Key.ImeProcessed Then
            result = e.ImeProcessedKey
        Else
            result = e.Key
        End If
        Return result
    End Function

    ''' <summary>
    ''' The key is marked handled even when the command cannot execute, so it does not reach other
    ''' handlers.
    ''' </summary>
    Private Sub ExecuteCommand(uiCommand As RoutedCommand, e As System.Windows.Input.KeyEventArgs)
        If uiCommand IsNot Nothing AndAlso uiCommand.CanExecute(Nothing, Me) Then
            uiCommand.Execute(Nothing, Me)
        End If

        e.Handled = True
    End Sub

    Private Sub RibbonWindow_KeyDown(sender As Object, e As Input.KeyEventArgs)
        If e.Key = Key.Escape Then

            ' --- ESC: Cancel current capture ---
            If _selectionTcs IsNot Nothing Then
                ' The pending source is kept in a local so it can still be cancelled after
                ' ClearSelection runs.
                Dim tcs = _selectionTcs
                ClearSelection()
                tcs.TrySetCanceled()
            Else
                ClearSelection()
            End If
            e.Handled = True

        ElseIf e.Key = Key.Space Then

            ' --- Space: Finish multi-selection OR re-run last command ---
            If _selectionMode = SelectionModeEnum.MultiNode OrElse
           _selectionMode = SelectionModeEnum.MultiMember Then
                ' Multi-capture active → space completes it
                _selectionTcs?.TrySetResult(True)
                ' Completing with True hands the collected selection back to whatever awaits the
                ' task.
                e.Handled = True
            ElseIf Not In_Middle_Of_a_Function Then
                ' No capture active → re-run last command
                If Last_PatGen_Command IsNot Nothing Then
                    ' Only this repeat branch leaves the key event unhandled.
                    Last_PatGen_Command.Execute(Nothing, Me)
                End If
            End If
        End If
    End Sub
End Class
End Namespace
