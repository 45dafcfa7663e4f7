' Handles mouse picking of nodes and members in the 3D view, and redraws the selection highlights
' and the depth-based fading. A mouse-down hit adds or removes the picked name in one of two sets,
' completes the pending selection task in single modes, and calls RefreshScene. RefreshScene
' rebuilds the tagged highlight models from those sets and the current selection mode. Camera
' changes call RefreshDepthCues, which projects every node onto the normalized look direction to
' get a depth range and maps each node or member midpoint to a smoothed 0..1 fade. That fade
' drives the color, size and thickness helpers, which all return plain values when
' ViewModel.FadeBacksideObjects is off.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports HelixToolkit.Wpf.SharpDX
Imports KeyCabinet
Imports AlreTor

Namespace PatGen
Partial Public Class MainPWindow
    Inherits Fluent.RibbonWindow

    'Declare "CADPanel" as a variable for the panel with which to view graphics

    'Declare the dictionary to store the list of member colors for each member size.

    'Declaration of the data to be used in the properties panel

    '<-----Mouse Selection-------->
#Region "Mouse_Selection"

    ''' <summary>
    ''' Node names picked so far; being a set, a repeated click adds no duplicate, and removing an
    ''' absent name does nothing.
    ''' </summary>
    Private ReadOnly _selectedNodeNames As HashSet(Of String)
    ''' <summary>
    ''' Member numbers picked so far, already stripped of any shear or torsion suffix so that each
    ''' segment maps to one entry.
    ''' </summary>
    Private ReadOnly _selectedMemberNumbers As HashSet(Of String)
    ''' <summary>
    ''' Only disposed and cleared here, in ClearSelection.
    ''' </summary>
    Private _selectionCancellation As CancellationTokenSource
    ''' <summary>
    ''' At full fade, sizes and thicknesses shrink by this share: 1 - 0.35 = 0.65 of normal.
    ''' </summary>
    Private Const _DepthCueBackOpacity As Double = 0.35
    ''' <summary>
    ''' At full fade, the colour keeps 1 - 0.65 = 0.35 of its weight and alpha, and the rest is
    ''' background.
    ''' </summary>
    Private Const _DepthCueBackScale As Double = 0.65
    ''' <summary>
    ''' Below this, lengths, depth spans and fades count as zero, which avoids division by near-zero
    ''' values.
    ''' </summary>
    Private Const _DepthCueTolerance As Double = 0.000001
    ''' <summary>
    ''' Ghost node outlines are drawn 1.4 times the faded node size, so they ring the node drawn at
    ''' normal size.
    ''' </summary>
    Private Const _GhostNodeOutlineScale As Double = 1.4

    ''' <summary>
    ''' Only a MouseDown3DEventArgs with a hit is handled; clicks on empty space leave the selection
    ''' as it is.
    ''' </summary>
    Private Sub MainPView3D_MouseDown3D(sender As Object, e As RoutedEventArgs)
        If TypeOf e Is MouseDown3DEventArgs AndAlso CType(e, MouseDown3DEventArgs).HitTestResult IsNot Nothing Then
            Try
                Dim hitTestResult = CType(e, MouseDown3DEventArgs)?.HitTestResult
                Dim singleNodeSelection = _selectionMode = SelectionModeEnum.SingleNode
                Dim multiNodeSelection = _selectionMode = SelectionModeEnum.MultiNode
                Dim singleMemberSelection = _selectionMode = SelectionModeEnum.SingleMember
                Dim multiMemberSelection = _selectionMode = SelectionModeEnum.MultiMember
                ' Shift counts only in multi modes, so in single modes a Shift-click still selects
                ' instead of deselecting.
                Dim shiftPressed = (System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.LeftShift) OrElse
                                    System.Windows.Input.Keyboard.IsKeyDown(System.Windows.Input.Key.RightShift)) AndAlso
                                   (multiNodeSelection OrElse multiMemberSelection)

                ' Node picks are accepted only on models whose name carries the
                ' selected-ghost-node prefix, and only in a node mode.
                If (singleNodeSelection OrElse multiNodeSelection) AndAlso hitTestResult.ModelHit IsNot Nothing AndAlso hitTestResult.ModelHit.Name.StartsWith(HelperTexts.SelectedGhostNodePrefix) Then

                    ' Drops the first character of the model name to get the node name.
                    Dim node = hitTestResult.ModelHit.Name.Substring(1)
                    ' Single mode replaces the whole selection, including any selected members,
                    ' before adding the new node.
                    If singleNodeSelection Then
                        _selectedNodeNames.Clear()
                        _selectedMemberNumbers.Clear()
                    End If

                    If shiftPressed Then
                        ' Shift down, deselect the node
                        _selectedNodeNames.Remove(CStr(node))
                    Else
                        ' Shift up, select the node
                        _selectedNodeNames.Add(CStr(node))
                        ' Completing the task here, before RefreshScene, lets the code awaiting a
                        ' single pick continue as soon as the name is in the set.
                        If _selectionMode = SelectionModeEnum.SingleNode Then
                            ' Make sure we set this immediately to prevent race condition!
                            _selectionTcs?.TrySetResult(True)
                        End If
                    End If

                    ' Redraws highlights from the updated sets even after a deselect, so the
                    ' removed node loses its overlay.
                    RefreshScene()

                ElseIf (singleMemberSelection OrElse multiMemberSelection) AndAlso hitTestResult.ModelHit IsNot Nothing AndAlso hitTestResult.ModelHit.Name.StartsWith(HelperTexts.MemberPrefix) Then

                    ' Drops the first character of the model name, which leaves the member number
                    ' plus any segment suffix.
                    Dim member = hitTestResult.ModelHit.Name.Substring(1)
                    ' The end-torsion segment loses its last two characters and a shear segment
                    ' its last one, so every piece of a member resolves to the same base number.
                    If member.Contains(HelperTexts.EndTorsionSuffix) Then
                        member = member.Substring(0, member.Length - 2)
                    ElseIf member.Contains(HelperTexts.StartShearSuffix) OrElse member.Contains(HelperTexts.EndShearSuffix) Then
                        member = member.Substring(0, member.Length - 1)
                    End If

                    ' As with nodes, a single-member pick empties both sets first.
                    If singleMemberSelection Then
                        _selectedNodeNames.Clear()
                        _selectedMemberNumbers.Clear()
                    End If

                    If shiftPressed Then
                        ' Shift down, deselect the member
                        _selectedMemberNumbers.Remove(CStr(member))
                    Else
                        ' Shift up, select the member
                        _selectedMemberNumbers.Add(CStr(member))
                        ' Same early completion as for a single node pick.
                        If _selectionMode = SelectionModeEnum.SingleMember Then
                            ' Make sure we set this immediately to prevent race condition!
                            _selectionTcs?.TrySetResult(True)
                        End If
                    End If

                    RefreshScene()
                End If
            Catch ex As Exception
                ' Any failure during picking is reported to the user and leaves the selection as
                ' it was before the exception.
                MsgBox($"{ErrorTexts.ErrorSelectingObjectByMouse}{ex.Message}", MsgBoxStyle.Exclamation, General_Data.MessageTitleCaption)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Depth is measured along the camera's look direction, so every camera move must recompute the
    ''' fades.
    ''' </summary>
    Private Sub MainPView3D_CameraChanged(sender As Object, ev As RoutedEventArgs)
        RefreshDepthCues()
    End Sub

    ''' <summary>
    ''' Resets to mode None, so the following RefreshScene turns off hit testing on both points and
    ''' lines and, with both sets empty, draws no highlights.
    ''' </summary>
    Private Sub ClearSelection()
        Try
            _selectionCancellation?.Dispose()
            _selectionCancellation = Nothing
            _selectionTcs = Nothing
            _selectionMode = SelectionModeEnum.None
            _selectedNodeNames.Clear()
            _selectedMemberNumbers.Clear()
            RefreshScene()
        Catch ex As Exception
            MsgBox($"{ErrorTexts.ErrorCancelingObjectSelection}{ex.Message}", MsgBoxStyle.Exclamation, General_Data.MessageTitleCaption)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds all selection visuals from scratch: old highlight models are removed, hit testing
    ''' is set by mode, and fresh models are added for every selected node and member.
    ''' </summary>
    Private Sub RefreshScene()

        ' Clear any selected models.
        If MainPView3D IsNot Nothing Then
            ' Iterates backwards so that RemoveAt does not shift the indices of items still to be
            ' checked.
            For i = MainPView3D.Items.Count - 1 To 0 Step -1
                Dim tag = CStr(MainPView3D.Items(i).Tag)
                If tag = HelperTexts.SelectedNodeTag OrElse tag = HelperTexts.SelectedGhostNodeTag OrElse
                    tag = HelperTexts.SelectedMemberTag OrElse tag = HelperTexts.SelectedGhostMemberTag Then
                    MainPView3D.Items.RemoveAt(i)
                End If
            Next

            Dim isNodeSelection = _selectionMode = SelectionModeEnum.SingleNode OrElse _selectionMode = SelectionModeEnum.MultiNode
            Dim isMemberSelection = _selectionMode = SelectionModeEnum.SingleMember OrElse _selectionMode = SelectionModeEnum.MultiMember

            ' Set which elements to allow hit testing on.
            For Each model In MainPView3D.Items
                ' Points are clickable only in node modes and lines only in member modes, so a
                ' click cannot pick the wrong kind of element.
                If TypeOf model Is PointGeometryModel3D Then
                    model.IsHitTestVisible = isNodeSelection
                ElseIf TypeOf model Is LineGeometryModel3D Then
                    model.IsHitTestVisible = isMemberSelection
                End If
            Next

            ' Draw the elements with selection colors.
            If CADPanel IsNot Nothing Then
                ' Semi-transparent selection blue, alpha 150 of 255; the second colour is a darker
                ' backing for the member outline.
                Dim selectionColor = System.Windows.Media.Color.FromArgb(&H96, &H0, &H88, &HFF)
                Dim backgroundColor = System.Windows.Media.Color.FromArgb(&H64, &H64, &H64, &HFF)

                ' Node highlight size, floored at 0.14: NodeSize 5 gives 5/42 ≈ 0.119, so 0.14 is
                ' used, and NodeSize 42 gives 1.0.
                Dim nodeBaseSize = Math.Max(Convert.ToDouble(ViewModel.NodeSize) / 42, 0.14)
                ' Member highlight thickness, floored at 3: MemberSize 2 gives 2/2+1 = 2, so 3 is
                ' used, and MemberSize 6 gives 4.
                Dim memberBaseThickness = Math.Max(Convert.ToDouble(ViewModel.MemberSize) / 2 + 1, 3.0)
                ' One unit wider than the highlight, so the backing line shows along both edges of
                ' the selection line.
                Dim ghostMemberThickness = memberBaseThickness + 1

                For Each nodeName In _selectedNodeNames

                    ' Names that no longer match a node in CADPanel.AllNodes are skipped silently
                    ' but stay in the set.
                    Dim actualNode = CADPanel.AllNodes.FirstOrDefault(Function(x) x.Name = nodeName)
                    If actualNode IsNot Nothing Then

                        ' Only nodes currently shown as point models get a highlight; a
                        ' selected-prefix name is compared without its prefix.
                        Dim displayedNode = MainPView3D.Items.OfType(Of Element3D)().FirstOrDefault(Function(x)
                                                                                 Dim nameSansPrefix = If(x.Name IsNot Nothing AndAlso x.Name.StartsWith(HelperTexts.SelectedNodePrefix), x.Name.Substring(HelperTexts.SelectedNodePrefix.Length), x.Name)

                                                                                 Return (TypeOf x Is PointGeometryModel3D AndAlso nameSansPrefix = actualNode.Name)
                                                                             End Function)
                        If displayedNode IsNot Nothing Then

                            ' Add new visuals for node.
                            Dim nodeSelection As PointGeometry3D = New PointGeometry3D()
                            nodeSelection.Indices = New IntCollection From {0}
                            nodeSelection.Positions = New Vector3Collection From {
                                    New SharpDX.Vector3(Convert.ToSingle(actualNode.x), Convert.ToSingle(actualNode.y), Convert.ToSingle(actualNode.z))}
                            ' Added after the hit-test loop, so the overlay turns its own hit
                            ' testing off; the selected-node tag lets the next refresh remove it.
                            MainPView3D.Items.Add(New PointGeometryModel3D With {
                                                .Geometry = nodeSelection, .Figure = PointFigure.Ellipse, .Color = selectionColor, .Size = New System.Windows.Size(nodeBaseSize, nodeBaseSize), .IsHitTestVisible = False, .Name = HelperTexts.SelectedNodePrefix & nodeName, .Tag = HelperTexts.SelectedNodeTag, .FixedSize = False})

                        End If
                    End If
                Next

                For Each memberNumber In _selectedMemberNumbers

                    ' Tries the base number and each segment suffix, so every drawn piece of a
                    ' selected member is highlighted.
                    For Each mem In New List(Of String) From {memberNumber, memberNumber & HelperTexts.StartShearSuffix, memberNumber & HelperTexts.EndShearSuffix, memberNumber & HelperTexts.EndTorsionSuffix}
                        Dim actualMember = CADPanel.AllMembers.FirstOrDefault(Function(x) x.MemberNum = mem)
                        If actualMember IsNot Nothing Then

                            ' A highlight is drawn only if a line model with that member number is
                            ' in the view.
                            Dim displayedMember = MainPView3D.Items.OfType(Of Element3D)().FirstOrDefault(Function(x)
                                                                                       Dim nameSansPrefix = If(x.Name IsNot Nothing AndAlso x.Name.StartsWith(HelperTexts.SelectedMemberPrefix), x.Name.Substring(HelperTexts.SelectedMemberPrefix.Length), x.Name)

                                                                                       Return (TypeOf x Is LineGeometryModel3D AndAlso nameSansPrefix = actualMember.MemberNum)
                                                                                   End Function)
                            If displayedMember IsNot Nothing Then

                                Dim memberSelection As LineGeometry3D
                                Dim memberLineBuilder As LineBuilder = New LineBuilder()
                                ' A single line from the start node to the end node, built from
                                ' the member's current coordinates rather than the displayed
                                ' geometry.
                                memberLineBuilder.AddLine(New SharpDX.Vector3(Convert.ToSingle(actualMember.StartNode.x), Convert.ToSingle(actualMember.StartNode.y), Convert.ToSingle(actualMember.StartNode.z)), New SharpDX.Vector3(Convert.ToSingle(actualMember.EndNode.x), Convert.ToSingle(actualMember.EndNode.y), Convert.ToSingle(actualMember.EndNode.z)))
                                memberSelection = memberLineBuilder.ToLineGeometry3D()

                                ' Add new ghost visuals for member.
                                MainPView3D.Items.Add(New LineGeometryModel3D With {
                                                .Geometry = memberSelection, .Color = backgroundColor, .Thickness = ghostMemberThickness, .IsHitTestVisible = False, .Name = HelperTexts.SelectedGhostMemberNamePrefix & mem, .Tag = HelperTexts.SelectedGhostMemberTag}
                                )

                                ' Add new visuals for member.
                                MainPView3D.Items.Add(New LineGeometryModel3D With {
                                                .Geometry = memberSelection, .Color = selectionColor, .Thickness = memberBaseThickness, .IsHitTestVisible = False, .Name = HelperTexts.SelectedMemNamePrefix & mem, .Tag = HelperTexts.SelectedMemberTag}
                                )
                            End If
                        End If
                    Next

                Next
            End If
        End If

    End Sub

    ''' <summary>
    ''' Does nothing until the view, the panel and the view model all exist; after that it updates
    ''' every named point and every member line in one pass.
    ''' </summary>
    Private Sub RefreshDepthCues()
        If MainPView3D Is Nothing OrElse CADPanel Is Nothing OrElse ViewModel Is Nothing Then Return

        Dim cameraDirection = GetCameraDirection()
        Dim nodeMinDepth As Double = 0
        Dim nodeMaxDepth As Double = 0

        ' The depth range comes from nodes only; a member's midpoint depth is the mean of its end
        ' depths, so it stays in range when both ends are among the nodes.
        GetDepthRange(cameraDirection, nodeMinDepth, nodeMaxDepth)

        For Each model In MainPView3D.Items
            Dim nodeModel = TryCast(model, PointGeometryModel3D)
            If nodeModel IsNot Nothing AndAlso Not String.IsNullOrEmpty(nodeModel.Name) Then

                ' Ghost outlines are recognized by tag plus prefix; the name left after the prefix
                ' is used to look up the real node.
                Dim isGhostNode = String.Equals(CStr(nodeModel.Tag), HelperTexts.GhostNodeTag,
                                                StringComparison.Ordinal)
                Dim nodeName As String
                If isGhostNode AndAlso nodeModel.Name.StartsWith(HelperTexts.GhostNodePrefix, StringComparison.Ordinal) Then
                    nodeName = nodeModel.Name.Substring(HelperTexts.GhostNodePrefix.Length)
                ElseIf nodeModel.Name.StartsWith(HelperTexts.SelectedGhostNodePrefix, StringComparison.Ordinal) Then
                    nodeName = nodeModel.Name.Substring(1)
                Else
                    ' Models matching neither prefix are looked up under HelperTexts.NodeFPrefix.
                    nodeName = HelperTexts.NodeFPrefix
                End If

                If Not String.IsNullOrEmpty(nodeName) Then
                    Dim actualNode = CADPanel.AllNodes.FirstOrDefault(Function(x) x.Name = nodeName)
                    If actualNode IsNot Nothing Then
                        Dim nodePoint = New Vector3D(Convert.ToDouble(actualNode.x), Convert.ToDouble(actualNode.y), Convert.ToDouble(actualNode.z))
                        Dim fadeMultiplier = GetDepthFade(nodePoint, cameraDirection, nodeMinDepth, nodeMaxDepth)

                        ' Ghost outlines fade toward the background from black and are drawn 1.4
                        ' times larger; other nodes use their class colour.
                        If isGhostNode Then
                            ' Ghost nodes use black outline colors and larger size.
                            nodeModel.Color = FadeColor(Colors.Black, fadeMultiplier)
                            nodeModel.Size = GetGhostNodeSize(fadeMultiplier)
                        Else
                            nodeModel.Color = GetNodeColor(actualNode, fadeMultiplier)
                            nodeModel.Size = GetNodeSize(fadeMultiplier)
                        End If
                    End If
                End If
            Else
                Dim memberModel = TryCast(model, LineGeometryModel3D)
                ' Only member lines named with the member prefix are faded; selection overlays use
                ' other prefixes and keep their colour.
                If memberModel IsNot Nothing AndAlso Not String.IsNullOrEmpty(memberModel.Name) AndAlso memberModel.Name.StartsWith(HelperTexts.MemberPrefix) Then
                    Dim memberName = memberModel.Name.Substring(1)
                    Dim actualMember = CADPanel.AllMembers.FirstOrDefault(Function(x) x.MemberNum = memberName)
                    If actualMember IsNot Nothing Then
                        Dim midPoint = GetMemberMidpoint(actualMember)
                        Dim fadeMultiplier = GetDepthFade(midPoint, cameraDirection, nodeMinDepth, nodeMaxDepth)
                        memberModel.Color = GetMemberColor(actualMember, fadeMultiplier)
                        memberModel.Thickness = GetMemberThickness(fadeMultiplier)
                        ' Line smoothness is reset on every pass together with colour and
                        ' thickness.
                        memberModel.Smoothness = 4
                    End If
                End If
            End If
        Next

        ' Update the text fading.
        ApplyDepthCueToText(ViewModel.NodesText, cameraDirection, nodeMinDepth, nodeMaxDepth)
        ApplyDepthCueToText(ViewModel.MembersText, cameraDirection, nodeMinDepth, nodeMaxDepth)
    End Sub

    ''' <summary>
    ''' Returns a unit look vector, with (0,1,0) as the fallback for a missing camera or a near-zero
    ''' direction, so the dot products stay comparable.
    ''' </summary>
    Private Function GetCameraDirection() As Vector3D
        If ViewModel?.Camera Is Nothing Then
            Return New Vector3D(0, 1.0, 0)
        End If

        Dim direction = ViewModel.Camera.LookDirection
        If direction.Length < _DepthCueTolerance Then
            Return New Vector3D(0, 1.0, 0)
        End If

        direction.Normalize()
        Return direction
    End Function

    ''' <summary>
    ''' Projects every node onto the camera direction: an empty model gives 0..1, and a flat span,
    ''' such as all nodes in a plane facing the camera, is widened to min..min+1 so later divisions
    ''' stay finite.
    ''' </summary>
    Private Sub GetDepthRange(cameraDirection As Vector3D,
                              ByRef minDepth As Double,
                              ByRef maxDepth As Double)
        If CADPanel Is Nothing OrElse Not CADPanel.AllNodes.Any() Then
            minDepth = 0
            maxDepth = 1
            Return
        End If

        Dim first = True
        For Each node In CADPanel.AllNodes
            Dim depth = GetDepth(New Vector3D(Convert.ToDouble(node.x), Convert.ToDouble(node.y), Convert.ToDouble(node.z)), cameraDirection)
            If first Then
                minDepth = depth
                maxDepth = depth
                first = False
            Else
                minDepth = Math.Min(minDepth, depth)
                maxDepth = Math.Max(maxDepth, depth)
            End If
        Next

        If Math.Abs(maxDepth - minDepth) < _DepthCueTolerance Then
            maxDepth = minDepth + 1
        End If
    End Sub

    ''' <summary>
    ''' Larger values lie further along the look direction, that is, further from the viewer.
    ''' </summary>
    Private Function GetDepth(point As Vector3D, cameraDirection As Vector3D) As Double
        Return Vector3D.DotProduct(point, cameraDirection)
    End Function

    ''' <summary>
    ''' Returns 0 at the nearest node depth and 1 at the farthest, eased by smoothstep t²(3-2t):
    ''' t=0.5 gives 0.5 and t=0.25 gives 0.0625×2.5 = 0.15625.
    ''' </summary>
    Private Function GetDepthFade(point As Vector3D, cameraDirection As Vector3D,
                                  nodeMinDepth As Double, nodeMaxDepth As Double) As Double
        If Not ViewModel.FadeBacksideObjects Then Return 0

        Dim depthRange = nodeMaxDepth - nodeMinDepth
        If Math.Abs(depthRange) < _DepthCueTolerance Then
            Return 0
        End If

        Dim normalized = (GetDepth(point, cameraDirection) - nodeMinDepth) / depthRange
        ' Clamps to 0..1 so that points outside the node range, such as member midpoints, cannot
        ' overshoot the fade.
        normalized = Math.Max(0, Math.Min(1, normalized))
        Return normalized * normalized * (3 - 2 * normalized)
    End Function

    Private Function GetMemberMidpoint(member As Pat_Member) As Vector3D
        Return New Vector3D((Convert.ToDouble(member.StartNode.x) + Convert.ToDouble(member.EndNode.x)) / 2, (Convert.ToDouble(member.StartNode.y) + Convert.ToDouble(member.EndNode.y)) / 2, (Convert.ToDouble(member.StartNode.z) + Convert.ToDouble(member.EndNode.z)) / 2)
    End Function

    Private Function GetNodeColor(node As Pat_Node, fadeMultiplier As Double) As Color
        ' A ghost node is yellow even if it is also a framework node; otherwise framework nodes
        ' are blue, and plain nodes are white on a black background and black otherwise.
        Dim baseColor = If(node.IsGhost, System.Windows.Media.Colors.Yellow, If(node.FrameWorkNode, System.Windows.Media.Colors.Blue, If(ViewModel.BGBLack, System.Windows.Media.Colors.White, System.Windows.Media.Colors.Black)))
        Return FadeColor(baseColor, fadeMultiplier)
    End Function

    Private Function GetNodeSize(fadeMultiplier As Double) As System.Windows.Size
        ' NodeSize 50 gives 1.0, which shrinks to 0.65 at full fade.
        Dim nodeSize = Convert.ToDouble(ViewModel.NodeSize) / 50
        nodeSize *= GetDepthOpacity(fadeMultiplier)
        Return New System.Windows.Size(nodeSize, nodeSize)
    End Function

    Private Function GetGhostNodeSize(fadeMultiplier As Double) As System.Windows.Size
        ' Reuses the faded node size, so an outline keeps its ratio to the node: 0.65 × 1.4 = 0.91
        ' at full fade.
        Dim nodeSize = GetNodeSize(fadeMultiplier)
        Return New System.Windows.Size(nodeSize.Width * _GhostNodeOutlineScale,
                                       nodeSize.Height * _GhostNodeOutlineScale)
    End Function

    Private Function GetMemberColor(member As Pat_Member, fadeMultiplier As Double) As Color
        Dim baseColor As Color
        ' By class, design members are green and all others light blue; in the other mode the
        ' colour comes from MemColorList for the member's class.
        If ViewModel.ModelColor = General_Data.ModelColoring.ByClass Then
            baseColor = If(member.DesignType = General_Data.Design, System.Windows.Media.Color.FromRgb(0, 255, 0), System.Windows.Media.Color.FromRgb(100, 100, 255))
        Else
            Dim selectedColor = MemColorList(member.MClass)
            ' The entry must hold three space-separated numbers for red, green and blue; "255 128
            ' 0" gives R=255, G=128, B=0, and values outside 0..255 make CByte throw.
            Dim rColor = Split(selectedColor, " ")
            baseColor = System.Windows.Media.Color.FromRgb(CByte(rColor(0)), CByte(rColor(1)), CByte(rColor(2)))
        End If

        Return FadeColor(baseColor, fadeMultiplier)
    End Function

    Private Function GetMemberThickness(fadeMultiplier As Double) As Double
        ' MemberSize 4 gives 2, which shrinks to 1.3 at full fade.
        Return Convert.ToDouble(ViewModel.MemberSize) / 2 * GetDepthOpacity(fadeMultiplier)
    End Function

    Private Function GetNodeTextOffset(text As String) As SharpDX.Vector2
        Return GetTextOffset(Convert.ToDouble(ViewModel.NodeSize) / 100, text, Convert.ToDouble(ViewModel.NodeTextSize) / 1000)
    End Function

    Private Function GetMemberTextOffset(text As String) As SharpDX.Vector2
        Return GetTextOffset(Convert.ToDouble(ViewModel.MemberSize) / 250, text, Convert.ToDouble(ViewModel.MemberTextSize) / 1000)
    End Function

    ''' <summary>
    ''' Places a label beside its element: for text "12", textScale 0.01 and baseSize 0.1, the width
    ''' is 0.14, the height 0.12 and the padding max(0.03, 0.025) = 0.03, giving offset (0.2, 0.19).
    ''' </summary>
    Private Function GetTextOffset(baseSize As Double, text As String, textScale As Double) As SharpDX.Vector2
        ' A null label is measured as the fallback prefix, and an empty one as one character wide.
        Dim label = If(text, HelperTexts.NodeFPrefix)
        Dim textWidth = Math.Max(1, label.Length) * textScale * 7
        Dim textHeight = textScale * 12
        Dim padding = Math.Max(textScale * 3, baseSize * 0.25)
        Return New SharpDX.Vector2(CSng(baseSize + textWidth / 2 + padding), CSng(baseSize + textHeight / 2 + padding))
    End Function

    ''' <summary>
    ''' Used as a size factor: fade 0 keeps full size, and fade 1 gives 1 - 0.35 = 0.65.
    ''' </summary>
    Private Function GetDepthOpacity(fadeMultiplier As Double) As Double
        If Not ViewModel.FadeBacksideObjects Then Return 1
        Return 1 - _DepthCueBackOpacity * fadeMultiplier
    End Function

    ''' <summary>
    ''' Used as both colour weight and alpha: fade 1 gives 0.35.
    ''' </summary>
    Private Function GetDepthScale(fadeMultiplier As Double) As Double
        If Not ViewModel.FadeBacksideObjects Then Return 1
        Return 1 - _DepthCueBackScale * fadeMultiplier
    End Function

    ''' <summary>
    ''' Blends a colour toward the background and lowers its alpha by the same scale, so distant
    ''' items both darken or lighten and become more transparent.
    ''' </summary>
    Private Function FadeColor(baseColor As Color, fadeMultiplier As Double) As Color
        ' With fading off or a negligible fade, the colour is returned fully opaque, which drops
        ' any alpha the base colour had.
        If Not ViewModel.FadeBacksideObjects OrElse fadeMultiplier <= _DepthCueTolerance Then
            Return System.Windows.Media.Color.FromArgb(255, baseColor.R, baseColor.G, baseColor.B)
        End If

        Dim background = If(ViewModel.BGBLack, System.Windows.Media.Colors.Black, System.Windows.Media.Colors.White)
        Dim scale = GetDepthScale(fadeMultiplier)
        ' At fade 1 on a black background, red 255 becomes 255 × 0.35 = 89.25, which CByte rounds
        ' to 89; the clamp keeps the blend within a byte.
        Dim red = CByte(Math.Max(0, Math.Min(255, baseColor.R * scale + background.R * (1 - scale))))
        Dim green = CByte(Math.Max(0, Math.Min(255, baseColor.G * scale + background.G * (1 - scale))))
        Dim blue = CByte(Math.Max(0, Math.Min(255, baseColor.B * scale + background.B * (1 - scale))))
        ' Alpha follows the same scale: 255 × 0.35 rounds to 89 at full fade.
        Return System.Windows.Media.Color.FromArgb(CByte(255 * scale), red, green, blue)
    End Function

#End Region

End Class
End Namespace
