' Shows the view model's dependency expansion snapshot as a left-to-right tree of clickable cards,
' with a side panel for the selected member. LoadSnapshot rebuilds the node and child maps
' whenever the DataContext changes or the view model reports an expansion change. RenderGraph then
' lays out only the nodes allowed by _VisibleIds, and SelectNode highlights one of them and fills
' the panel. _Positions and _Cards describe only the cards drawn by the latest RenderGraph.
' Search, the list boxes, the branch filter and card clicks all go through SelectNode, which
' switches to a branch view when its target has no card on the canvas.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Resources2.ResourceStrings

Namespace BelneRex
Partial Public Class IFCDependencyGraphWindow
	Inherits Window

	''' <summary>
	''' Card size and layout steps. LayoutNode, DrawConnector and CreateCard write the same numbers
	''' as literals, so a size change must be made there as well.
	''' </summary>
	Private Const _CardWidth As Double = 220.0
	Private Const _CardHeight As Double = 112.0
	Private Const _ColumnStep As Double = 286.0
	Private Const _RowStep As Double = 132.0

	''' <summary>
	''' Every snapshot node gets an entry in both maps, including an empty child list for leaves, so
	''' lookups by any node Id succeed. A repeated Id in the snapshot makes Add throw.
	''' </summary>
	Private ReadOnly _Nodes As Dictionary(Of Integer, IFCDependencyExpansionNode) = New Dictionary(Of Integer, IFCDependencyExpansionNode)()
	Private ReadOnly _Children As Dictionary(Of Integer, List(Of IFCDependencyExpansionNode)) = New Dictionary(Of Integer, List(Of IFCDependencyExpansionNode))()
	''' <summary>
	''' Both maps hold only nodes drawn by the latest RenderGraph. A node hidden by the filter has
	''' no position or card.
	''' </summary>
	Private ReadOnly _Positions As Dictionary(Of Integer, Point) = New Dictionary(Of Integer, Point)()
	Private ReadOnly _Cards As Dictionary(Of Integer, Button) = New Dictionary(Of Integer, Button)()

	Private _ViewModel As MainViewModel
	Private _Snapshot As IFCDependencyExpansionSnapshot
	Private _SelectedNodeId As Integer?
	''' <summary>
	''' Nothing means no filter. Otherwise only these Ids are laid out.
	''' </summary>
	Private _VisibleIds As HashSet(Of Integer)
	''' <summary>
	''' Set while list sources are swapped in code, so MemberList_SelectionChanged ignores the
	''' selection events that the swap raises.
	''' </summary>
	Private _IsUpdatingSelection As Boolean
	''' <summary>
	''' Remember the last search term and the index of the last match, so repeated Finds can cycle
	''' through the matches.
	''' </summary>
	Private _LastSearch As String = String.Empty
	Private _SearchIndex As Integer = -1

	Public Sub New()
		InitializeComponent()
		AddHandler DataContextChanged, AddressOf Window_DataContextChanged
		AddHandler Closed, AddressOf Window_Closed
	End Sub

	''' <summary>
	''' The old view model is detached before the new one is attached, so a replaced view model no
	''' longer reloads this window.
	''' </summary>
	Private Sub Window_DataContextChanged(ByVal c As Object, ByVal d As DependencyPropertyChangedEventArgs)
		If _ViewModel IsNot Nothing Then
			RemoveHandler _ViewModel.PropertyChanged, AddressOf ViewModel_PropertyChanged
		End If
		_ViewModel = TryCast(d.NewValue, MainViewModel)
		If _ViewModel IsNot Nothing Then
			AddHandler _ViewModel.PropertyChanged, AddressOf ViewModel_PropertyChanged
		End If
		LoadSnapshot()
	End Sub

	''' <summary>
	''' Unsubscribing on close keeps the view model from holding on to the window and reloading it.
	''' </summary>
	Private Sub Window_Closed(ByVal c As Object, ByVal d As EventArgs)
		If _ViewModel IsNot Nothing Then
			RemoveHandler _ViewModel.PropertyChanged, AddressOf ViewModel_PropertyChanged
		End If
	End Sub

	Private Sub ViewModel_PropertyChanged(ByVal c As Object, ByVal d As PropertyChangedEventArgs)
		' A null or empty property name means every property changed, so the snapshot is reloaded
		' in that case too. The event may come from another thread, so the reload is sent to the
		' UI thread.
		If d.PropertyName = DependencyExpansionPropertyName OrElse String.IsNullOrEmpty(d.PropertyName) Then
			If Dispatcher.CheckAccess() Then
				LoadSnapshot()
			Else
				Dispatcher.BeginInvoke(New Action(AddressOf LoadSnapshot))
			End If
		End If
	End Sub

	''' <summary>
	''' Resets all graph, search and selection state before filling it again, so nothing from a
	''' previous snapshot survives.
	''' </summary>
	Private Sub LoadSnapshot()
		_Snapshot = If(_ViewModel Is Nothing, Nothing, _ViewModel.MirilioDependencyExpansion)
		_Nodes.Clear()
		_Children.Clear()
		_VisibleIds = Nothing
		_SelectedNodeId = Nothing
		_SearchIndex = -1
		_LastSearch = String.Empty
		ClearSelection()
		DescriptionText.Text = If(_Snapshot Is Nothing, String.Empty, _Snapshot.Description)
		CapturedText.Text = String.Empty
		SummaryText.Text = NoDependencySummary
		If _Snapshot IsNot Nothing AndAlso _Snapshot.IsAvailable Then
			For Each ifcDependencyExpansionNode In _Snapshot.Nodes
				_Nodes.Add(ifcDependencyExpansionNode.Id, ifcDependencyExpansionNode)
				_Children.Add(ifcDependencyExpansionNode.Id, New List(Of IFCDependencyExpansionNode)())
			Next
			' Children are linked in a second pass so a child listed before its parent still gets
			' attached. A node whose parent is not in the snapshot is linked to nothing and is
			' laid out as a top-level node.
			For Each ifcDependencyExpansionNode2 In _Snapshot.Nodes
				If ifcDependencyExpansionNode2.ParentId IsNot Nothing AndAlso _Children.ContainsKey(ifcDependencyExpansionNode2.ParentId.Value) Then
					_Children(ifcDependencyExpansionNode2.ParentId.Value).Add(ifcDependencyExpansionNode2)
				End If
			Next
			' The root count and calculated count choose the summary. For example, 2 roots and 0
			' calculated nodes use SummaryFormat without a calculation figure.
			Dim num As Integer = _Snapshot.Nodes.AsEnumerable().Count(Function(ByVal c) c.IsRoot)
			Dim num2 As Integer = _Snapshot.Nodes.AsEnumerable().Count(Function(ByVal c) c.CalculationPassCount > 0)
			SummaryText.Text = If(num2 > 0, String.Format(SummaryWithCalculationsFormat, num, num2, _Nodes.Count, _Snapshot.TotalMemberCount), String.Format(SummaryFormat, num, _Nodes.Count, _Snapshot.TotalMemberCount))
			CapturedText.Text = String.Format(CapturedAtFormat, _Snapshot.CapturedAt.ToLocalTime())
			' Above 30 nodes the first view shows only the root branches: each root, its direct
			' children and its ancestors.
			If _Nodes.Count > 30 Then
				_VisibleIds = GetBranchIds(From c In _Snapshot.Nodes
					Where c.IsRoot
					Select c.Id)
			End If
		End If
		RenderGraph()
		' Selects and scrolls to the first node flagged IsRoot.
		If _Nodes.Count > 0 Then
			SelectNode(_Snapshot.Nodes.First(Function(ByVal c) c.IsRoot).Id, True)
		End If
	End Sub

	''' <summary>
	''' Rebuilds the whole canvas. A top-level node is one with no parent, or whose parent is
	''' missing from _Nodes. Each drawn tree adds a 0.35-row gap before the next one.
	''' </summary>
	Private Sub RenderGraph()
		GraphCanvas.Children.Clear()
		_Positions.Clear()
		_Cards.Clear()
		EmptyState.Visibility = If(_Nodes.Count = 0, Visibility.Visible, Visibility.Collapsed)
		FindButton.IsEnabled = _Nodes.Count > 0
		AllMembersButton.IsEnabled = _Nodes.Count > 0
		GraphCanvas.Width = 0.0
		GraphCanvas.Height = 0.0
		If _Nodes.Count = 0 Then Return
		Dim num As Double = 0.0
		For Each ifcDependencyExpansionNode In _Snapshot.Nodes.Where(Function(ByVal c) Not c.ParentId.HasValue OrElse Not _Nodes.ContainsKey(c.ParentId.Value))
			If _VisibleIds Is Nothing OrElse _VisibleIds.Contains(ifcDependencyExpansionNode.Id) Then
				LayoutNode(ifcDependencyExpansionNode, 0, num)
				num += 0.35
			End If
		Next
		' Connectors are added before cards so the cards sit above the lines in the canvas's
		' drawing order.
		For Each ifcDependencyExpansionNode2 In _Snapshot.Nodes.Where(Function(ByVal c) _Positions.ContainsKey(c.Id))
			If ifcDependencyExpansionNode2.ParentId IsNot Nothing AndAlso _Positions.ContainsKey(ifcDependencyExpansionNode2.ParentId.Value) Then
				DrawConnector(ifcDependencyExpansionNode2.ParentId.Value, ifcDependencyExpansionNode2.Id)
			End If
		Next
		For Each ifcDependencyExpansionNode3 In _Snapshot.Nodes.Where(Function(ByVal c) _Positions.ContainsKey(c.Id))
			Dim button As Button = CreateCard(ifcDependencyExpansionNode3)
			Dim point As Point = _Positions(ifcDependencyExpansionNode3.Id)
			Canvas.SetLeft(button, point.X)
			Canvas.SetTop(button, point.Y)
			_Cards.Add(ifcDependencyExpansionNode3.Id, button)
			GraphCanvas.Children.Add(button)
		Next
		' The canvas reaches one card and a 24 px margin past the farthest card.
		GraphCanvas.Width = _Positions.Values.Max(Function(ByVal c) c.X) + _CardWidth + 24.0
		GraphCanvas.Height = _Positions.Values.Max(Function(ByVal c) c.Y) + _CardHeight + 24.0
		' In the filtered case the status compares drawn cards with total nodes.
		NavigationStatusText.Text = If(_VisibleIds Is Nothing, String.Format(AllMembersStatusFormat, _Nodes.Count), String.Format(FilteredMembersStatusFormat, _Positions.Count, _Nodes.Count))
	End Sub

	''' <summary>
	''' Places a subtree. d is the depth, which sets the column. e is a running row counter shared
	''' through ByRef. Each leaf takes the next row and moves e on by 1. A parent is centred between
	''' the rows of its first and last visible children. Example: a root at depth 0 with two leaf
	''' children and e starting at 0 puts child 1 on row 0 and child 2 on row 1, so the root gets
	''' row 0.5. The root's Y is 24 + 0.5 × 132 = 90, and the children's X is 24 + 286 = 310.
	''' </summary>
	Private Function LayoutNode(ByVal c As IFCDependencyExpansionNode, ByVal d As Integer, ByRef e As Double) As Double
		Dim list As List(Of IFCDependencyExpansionNode) = _Children(c.Id).Where(Function(ByVal l) _VisibleIds Is Nothing OrElse _VisibleIds.Contains(l.Id)).ToList()
		Dim num As Double
		If list.Count = 0 Then
			num = e
			e += 1.0
		Else
			Dim num2 As Double = LayoutNode(list(0), d + 1, e)
			Dim num3 As Double = num2
			For i As Integer = 1 To list.Count - 1
				num3 = LayoutNode(list(i), d + 1, e)
			Next
			num = (num2 + num3) * 0.5
		End If
		' Children are stored before their parent. A node reached twice would make Add throw.
		_Positions.Add(c.Id, New Point(24.0 + CDbl(d) * 286.0, 24.0 + num * 132.0))
		Return num
	End Function

	''' <summary>
	''' Draws an elbow line from the middle of the parent's right edge to 4 px before the middle of
	''' the child's left edge. The line turns at the horizontal midpoint. Example: a parent at X 24
	''' and a child at X 310 give X 244 to X 306, with the bend at X 275.
	''' </summary>
	Private Sub DrawConnector(ByVal c As Integer, ByVal d As Integer)
		Dim point As Point = _Positions(c)
		Dim point2 As Point = _Positions(d)
		Dim point3 As Point = New Point(point.X + 220.0, point.Y + 112.0 / 2.0)
		Dim point4 As Point = New Point(point2.X - 4.0, point2.Y + 112.0 / 2.0)
		Dim num As Double = (point3.X + point4.X) / 2.0
		GraphCanvas.Children.Add(New Polyline() With {
			.Points = New PointCollection() From {
				point3,
				New Point(num, point3.Y),
				New Point(num, point4.Y),
				point4
			},
			.Stroke = Brushes.SlateGray,
			.StrokeThickness = 1.5,
			.IsHitTestVisible = False
		})
		' The arrowhead is 7 px long and 8 px tall, with its tip on the end point. Neither shape
		' is hit-testable, so clicks reach the cards underneath.
		GraphCanvas.Children.Add(New Polygon() With {
			.Points = New PointCollection() From {
				point4,
				New Point(point4.X - 7.0, point4.Y - 4.0),
				New Point(point4.X - 7.0, point4.Y + 4.0)
			},
			.Fill = Brushes.SlateGray,
			.IsHitTestVisible = False
		})
	End Sub

	Private Function CreateCard(ByVal c As IFCDependencyExpansionNode) As Button
		Dim stackPanel As StackPanel = New StackPanel()
		Dim dockPanel As DockPanel = New DockPanel()
		' Counts children hidden by the current filter. With no filter this is always 0, so no
		' badge is shown.
		Dim num As Integer = _Children(c.Id).Where(Function(ByVal k) _VisibleIds IsNot Nothing AndAlso Not _VisibleIds.Contains(k.Id)).Count()
		If num > 0 Then
			Dim textBlock As TextBlock = New TextBlock() With {
				.Text = String.Format(HiddenChildrenFormat, num),
				.FontSize = 10.0,
				.Margin = New Thickness(6.0, 2.0, 0.0, 0.0),
				.Foreground = If(c.IsRoot, Brushes.WhiteSmoke, Brushes.SlateGray),
				.ToolTip = HiddenChildrenToolTip
			}
			DockPanel.SetDock(textBlock, Dock.Right)
			dockPanel.Children.Add(textBlock)
		End If
		dockPanel.Children.Add(New TextBlock() With {
			.Text = c.MemberName,
			.FontWeight = FontWeights.SemiBold,
			.FontSize = 14.0,
			.TextTrimming = TextTrimming.CharacterEllipsis,
			.Foreground = If(c.IsRoot, Brushes.White, Brushes.DarkSlateGray)
		})
		stackPanel.Children.Add(dockPanel)
		' Root cards show the edited fields, and other cards show the reason.
		stackPanel.Children.Add(New TextBlock() With {
			.Text = If(c.IsRoot, EditedFieldsPrefix & c.EditedFields, c.Reason),
			.Margin = New Thickness(0.0, 5.0, 0.0, 0.0),
			.FontSize = 11.0,
			.TextWrapping = TextWrapping.Wrap,
			.MaxHeight = 32.0,
			.TextTrimming = TextTrimming.CharacterEllipsis,
			.Foreground = If(c.IsRoot, Brushes.WhiteSmoke, Brushes.SlateGray)
		})
		' The calculation text is always built because the tooltip uses it even when the card
		' hides that line.
		Dim text As String = DescribeCalculation(c)
		If c.CalculationPassCount > 0 Then
			stackPanel.Children.Add(New TextBlock() With {
				.Text = text,
				.Margin = New Thickness(0.0, 5.0, 0.0, 0.0),
				.FontSize = 10.0,
				.TextWrapping = TextWrapping.Wrap,
				.MaxHeight = 32.0,
				.TextTrimming = TextTrimming.CharacterEllipsis,
				.Foreground = If(c.IsRoot, Brushes.WhiteSmoke, Brushes.DarkSlateGray)
			})
		End If
		Dim text2 As String = If(String.IsNullOrWhiteSpace(c.ProjectedMemberNames), String.Empty, Environment.NewLine & ProjectedMembersPrefix & c.ProjectedMemberNames)
		' Tag carries the node so Card_Click can find it again.
		Dim button As Button = New Button() With {
			.Content = stackPanel,
			.Tag = c,
			.Width = 220.0,
			.Height = 112.0,
			.Padding = New Thickness(10.0, 8.0, 10.0, 8.0),
			.Background = If(c.IsRoot, Brushes.RoyalBlue, Brushes.AliceBlue),
			.BorderBrush = If(c.IsRoot, Brushes.RoyalBlue, Brushes.LightSteelBlue),
			.BorderThickness = New Thickness(1.0),
			.HorizontalContentAlignment = HorizontalAlignment.Stretch,
			.VerticalContentAlignment = VerticalAlignment.Center,
			.ToolTip = c.MemberName & text2 & Environment.NewLine & c.Reason & Environment.NewLine & text & Environment.NewLine & c.MemberIdentity
		}
		AddHandler button.Click, AddressOf Card_Click
		Return button
	End Function

	''' <summary>
	''' Returns the not-calculated text when there were no passes or the outcome is unknown. The
	''' pass count is added only above one. Example: 3 passes with output changed give
	''' OutputChangedText followed by the formatted count 3.
	''' </summary>
	Private Shared Function DescribeCalculation(ByVal c As IFCDependencyExpansionNode) As String
		If c.CalculationPassCount = 0 OrElse c.OutputChanged Is Nothing Then
			Return NotCalculatedText
		End If
		Dim text As String = If(c.OutputChanged.Value, OutputChangedText, OutputUnchangedText)
		If c.CalculationPassCount > 1 Then
			text &= String.Format(CalculationPassesFormat, c.CalculationPassCount)
		End If
		Return text
	End Function

	''' <summary>
	''' The card is already on screen, so no scrolling is asked for.
	''' </summary>
	Private Sub Card_Click(ByVal c As Object, ByVal d As RoutedEventArgs)
		Dim ifcDependencyExpansionNode As IFCDependencyExpansionNode = TryCast(DirectCast(c, Button).Tag, IFCDependencyExpansionNode)
		SelectNode(ifcDependencyExpansionNode.Id, False)
	End Sub

	''' <summary>
	''' d says whether to scroll to the node. If the node has no card, the view switches to its
	''' branch and redraws first. This replaces _Cards, so the previous selection may no longer have
	''' a card, which is why that check uses ContainsKey.
	''' </summary>
	Private Sub SelectNode(ByVal c As Integer, ByVal d As Boolean)
		If Not _Nodes.ContainsKey(c) Then Return
		If Not _Cards.ContainsKey(c) Then
			_VisibleIds = GetBranchIds(New Integer() { c })
			RenderGraph()
		End If
		If _SelectedNodeId IsNot Nothing AndAlso _Cards.ContainsKey(_SelectedNodeId.Value) Then
			Dim button As Button = _Cards(_SelectedNodeId.Value)
			button.BorderThickness = New Thickness(1.0)
			button.BorderBrush = If(_Nodes(_SelectedNodeId.Value).IsRoot, Brushes.RoyalBlue, Brushes.LightSteelBlue)
		End If
		_SelectedNodeId = c
		Dim ifcDependencyExpansionNode As IFCDependencyExpansionNode = _Nodes(c)
		Dim button2 As Button = _Cards(c)
		button2.BorderBrush = Brushes.DarkOrange
		button2.BorderThickness = New Thickness(3.0)
		SelectedNameText.Text = ifcDependencyExpansionNode.MemberName
		SelectedReasonText.Text = ifcDependencyExpansionNode.Reason
		SelectedCalculationText.Text = DescribeCalculation(ifcDependencyExpansionNode)
		SelectedFieldsText.Text = If(String.IsNullOrWhiteSpace(ifcDependencyExpansionNode.EditedFields), String.Empty, SelectedFieldsPrefix & ifcDependencyExpansionNode.EditedFields)
		SelectedIdentityText.Text = If(String.IsNullOrWhiteSpace(ifcDependencyExpansionNode.ProjectedMemberNames), String.Empty, SelectedProjectedPrefix & ifcDependencyExpansionNode.ProjectedMemberNames & Environment.NewLine & Environment.NewLine) & ifcDependencyExpansionNode.MemberIdentity & Environment.NewLine & TopologyNodePrefix & ifcDependencyExpansionNode.TopologyNodeID
		' Walks from the node up through known parents, then reverses the list so the path reads
		' from the top-level node down.
		Dim list As List(Of IFCDependencyExpansionNode) = New List(Of IFCDependencyExpansionNode)()
		Dim ifcDependencyExpansionNode2 As IFCDependencyExpansionNode = ifcDependencyExpansionNode
		Do
			list.Add(ifcDependencyExpansionNode2)
			If Not ifcDependencyExpansionNode2.ParentId.HasValue OrElse Not _Nodes.ContainsKey(ifcDependencyExpansionNode2.ParentId.Value) Then Exit Do
			ifcDependencyExpansionNode2 = _Nodes(ifcDependencyExpansionNode2.ParentId.Value)
		Loop
		list.Reverse()
		_IsUpdatingSelection = True
		PathList.ItemsSource = list
		ChildrenList.ItemsSource = _Children(c)
		PathList.SelectedItem = Nothing
		ChildrenList.SelectedItem = Nothing
		_IsUpdatingSelection = False
		ChildrenCountText.Text = If(_Children(c).Count = 0, NoChildrenText, String.Format(ChildrenCountFormat, _Children(c).Count))
		FocusBranchButton.IsEnabled = True
		' UpdateLayout makes the ScrollViewer see the new canvas size before scrolling. Positions
		' are multiplied by the zoom. The card is placed 24 px from the left edge and a third of
		' the way down the viewport.
		If d Then
			GraphCanvas.UpdateLayout()
			GraphScroll.ScrollToHorizontalOffset(Math.Max(0.0, _Positions(c).X * GraphScale.ScaleX - 24.0))
			GraphScroll.ScrollToVerticalOffset(Math.Max(0.0, _Positions(c).Y * GraphScale.ScaleY - GraphScroll.ViewportHeight / 3.0))
		End If
	End Sub

	''' <summary>
	''' Resets the side panel and disables branch focus until a node is selected.
	''' </summary>
	Private Sub ClearSelection()
		_IsUpdatingSelection = True
		PathList.ItemsSource = Nothing
		ChildrenList.ItemsSource = Nothing
		_IsUpdatingSelection = False
		SelectedNameText.Text = NoSelectionText
		SelectedReasonText.Text = String.Empty
		SelectedCalculationText.Text = String.Empty
		SelectedFieldsText.Text = String.Empty
		SelectedIdentityText.Text = String.Empty
		ChildrenCountText.Text = String.Empty
		FocusBranchButton.IsEnabled = False
		NavigationStatusText.Text = NavigationHintText
	End Sub

	''' <summary>
	''' The sender's ListBox supplies the chosen node. Picks made in code are ignored through
	''' _IsUpdatingSelection.
	''' </summary>
	Private Sub MemberList_SelectionChanged(ByVal _Sender As Object, ByVal _Event As SelectionChangedEventArgs)
		If _IsUpdatingSelection Then Return
		Dim ifcDependencyExpansionNode As IFCDependencyExpansionNode = TryCast(DirectCast(_Sender, ListBox).SelectedItem, IFCDependencyExpansionNode)
		If ifcDependencyExpansionNode IsNot Nothing Then
			SelectNode(ifcDependencyExpansionNode.Id, True)
		End If
	End Sub

	''' <summary>
	''' Narrows the view to the selected node, its direct children and its ancestors. Grandchildren
	''' are not included.
	''' </summary>
	Private Sub FocusBranchButton_Click(ByVal _Sender As Object, ByVal _Event As RoutedEventArgs)
		If _SelectedNodeId Is Nothing Then Return
		Dim num As Integer = _SelectedNodeId.Value
		_VisibleIds = GetBranchIds(New Integer() { num })
		RenderGraph()
		SelectNode(num, True)
	End Sub

	''' <summary>
	''' For each start Id, collects the node, its direct children and every ancestor reachable
	''' through known parents. Example: in a chain 1 → 2 → 3 where node 3 has children 4 and 5,
	''' passing {3} returns {3, 4, 5, 2, 1}.
	''' </summary>
	Private Function GetBranchIds(ByVal c As IEnumerable(Of Integer)) As HashSet(Of Integer)
		Dim hashSet As HashSet(Of Integer) = New HashSet(Of Integer)()
		For Each num As Integer In c
			hashSet.Add(num)
			For Each ifcDependencyExpansionNode In _Children(num)
				hashSet.Add(ifcDependencyExpansionNode.Id)
			Next
			Dim ifcDependencyExpansionNode2 As IFCDependencyExpansionNode = _Nodes(num)
			While ifcDependencyExpansionNode2.ParentId IsNot Nothing AndAlso _Nodes.ContainsKey(ifcDependencyExpansionNode2.ParentId.Value)
				ifcDependencyExpansionNode2 = _Nodes(ifcDependencyExpansionNode2.ParentId.Value)
				hashSet.Add(ifcDependencyExpansionNode2.Id)
			End While
		Next
		Return hashSet
	End Function

	''' <summary>
	''' Removes the filter and keeps the current selection in view.
	''' </summary>
	Private Sub AllMembersButton_Click(ByVal _Sender As Object, ByVal _Event As RoutedEventArgs)
		_VisibleIds = Nothing
		RenderGraph()
		If _SelectedNodeId IsNot Nothing Then
			SelectNode(_SelectedNodeId.Value, True)
		End If
	End Sub

	''' <summary>
	''' Matches are case-insensitive substrings of the name, the identity or the projected names.
	''' Repeating the same term, ignoring case, moves to the next match. A new term restarts at the
	''' first match.
	''' </summary>
	Private Sub FindButton_Click(ByVal _Sender As Object, ByVal _Event As RoutedEventArgs)
		Dim searchTerm As String = SearchText.Text.Trim()
		If String.IsNullOrEmpty(searchTerm) OrElse _Snapshot Is Nothing Then Return
		If Not String.Equals(searchTerm, _LastSearch, StringComparison.OrdinalIgnoreCase) Then
			_SearchIndex = -1
		End If
		_LastSearch = searchTerm
		Dim list As List(Of IFCDependencyExpansionNode) = _Snapshot.Nodes.Where(Function(ByVal c As IFCDependencyExpansionNode) c.MemberName.IndexOf(searchTerm, StringComparison.OrdinalIgnoreCase) >= 0 OrElse c.MemberIdentity.IndexOf(searchTerm, StringComparison.OrdinalIgnoreCase) >= 0 OrElse c.ProjectedMemberNames.IndexOf(searchTerm, StringComparison.OrdinalIgnoreCase) >= 0).ToList()
		If list.Count = 0 Then
			NavigationStatusText.Text = String.Format(NoMatchFormat, searchTerm)
		Else
			' Wraps around the matches. With 3 matches the index goes 0, 1, 2, 0.
			_SearchIndex = (_SearchIndex + 1) Mod list.Count
			SelectNode(list(_SearchIndex).Id, True)
			' Built after SelectNode, so the drawn count includes any branch switch made for this
			' match.
			NavigationStatusText.Text = String.Format(MatchStatusFormat, _SearchIndex + 1, list.Count, list(_SearchIndex).MemberName, _Positions.Count, _Nodes.Count)
		End If
	End Sub

	Private Sub SearchText_KeyDown(ByVal _Sender As Object, ByVal _Event As KeyEventArgs)
		' Enter runs Find and is marked handled so it goes no further.
		If _Event.Key = Key.[Return] Then
			FindButton_Click(FindButton, New RoutedEventArgs())
			_Event.Handled = True
		End If
	End Sub

	''' <summary>
	''' The slider can raise ValueChanged while the XAML is still loading, before GraphScale is set.
	''' The value is a percentage, so 150 gives a scale of 1.5.
	''' </summary>
	Private Sub ZoomSlider_ValueChanged(ByVal _Sender As Object, ByVal _Event As RoutedPropertyChangedEventArgs(Of Double))
		If GraphScale IsNot Nothing Then
			GraphScale.ScaleX = _Event.NewValue / 100.0
			GraphScale.ScaleY = _Event.NewValue / 100.0
		End If
	End Sub

	Private Sub CloseButton_Click(ByVal _Sender As Object, ByVal _Event As RoutedEventArgs)
		Close()
	End Sub

End Class
End Namespace
