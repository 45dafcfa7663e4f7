' Shows the members of the parent window's CAD panel in a grid and lets the user reorder whole
' groups by drag and drop or auto-arrange before committing. LoadContent builds one ViewMember per
' panel member and keeps its loaded member and group numbers in the Original fields. Entering
' reorder mode seeds _stagedGroupOrder from PanelNumbering.BuildRenumberPlan. Each drop or
' auto-arrange edits that list and calls RefreshStagedPreview, which asks the same plan builder
' for new numbers and re-sorts the rows. The panel changes only when Apply hands the staged order
' to ParentWin.ApplyMemberSelection; Cancel, Escape or closing discards it by reloading. Closing
' only hides the window, so LoadContent runs again each time it becomes visible.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports Grouping
Imports PatGen.Properties
Imports AlreTor

Namespace PatGen
Partial Public Class WinMemberDetails
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' One grid row. The Original fields keep the values read at load time and are never changed by
    ''' the preview, while MemberNum, MGroup and the two sort ids show the previewed numbers. The
    ''' drag flags drive row highlighting. Every setter returns early on an unchanged value, so
    ''' rebuilding the preview raises PropertyChanged only for cells that actually change.
    ''' </summary>
    Public Class ViewMember
        Implements INotifyPropertyChanged
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' CallerMemberName fills in the name of the calling property, so each setter raises the
        ''' event under its own name without passing it.
        ''' </summary>
        Private Sub NotifyPropertyChanged(<CallerMemberName> Optional _propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(_propertyName))
        End Sub

        ''' <summary>
        ''' Member number as parsed at load. It is the key looked up in the renumber plan's
        ''' MemberMap and the tie-breaker that orders rows inside a group.
        ''' </summary>
        Public Property OriginalMemberId As Integer
            Get
                Return _OriginalMemberId
            End Get
            Set(value As Integer)
                If _OriginalMemberId = value Then Return
                _OriginalMemberId = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _OriginalMemberId As Integer

        ''' <summary>
        ''' Member number text as loaded. RefreshStagedPreview puts it back into MemberNum when the
        ''' plan has no entry for this member.
        ''' </summary>
        Public Property OriginalMemberNum As String
            Get
                Return _OriginalMemberNum
            End Get
            Set(value As String)
                If String.Equals(_OriginalMemberNum, value, StringComparison.Ordinal) Then Return
                _OriginalMemberNum = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _OriginalMemberNum As String

        ''' <summary>
        ''' Group number as loaded. It identifies the row's group during drag, drop and
        ''' highlighting, because MGroup holds the previewed number instead.
        ''' </summary>
        Public Property OriginalGroupNumber As Integer
            Get
                Return _OriginalGroupNumber
            End Get
            Set(value As Integer)
                If _OriginalGroupNumber = value Then Return
                _OriginalGroupNumber = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _OriginalGroupNumber As Integer

        ''' <summary>
        ''' Numeric twin of MemberNum, updated together with it so the column sorts by number rather
        ''' than by text.
        ''' </summary>
        Public Property MemberSortId As Integer
            Get
                Return _memberSortId
            End Get
            Set(value As Integer)
                If _memberSortId = value Then Return
                _memberSortId = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _memberSortId As Integer

        ''' <summary>
        ''' Numeric twin of MGroup, updated together with it by the preview.
        ''' </summary>
        Public Property GroupSortId As Integer
            Get
                Return _groupSortId
            End Get
            Set(value As Integer)
                If _groupSortId = value Then Return
                _groupSortId = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _groupSortId As Integer

        Public Property MemberNum As String
            Get
                Return _memberNum
            End Get
            Set(value As String)
                If String.Equals(_memberNum, value, StringComparison.Ordinal) Then Return
                If (_memberNum = value) Then Return
                _memberNum = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _memberNum As String

        Public Property MGroup As String
            Get
                Return _memberGroup
            End Get
            Set(value As String)
                If String.Equals(_memberGroup, value, StringComparison.Ordinal) Then Return
                If (_memberGroup = value) Then Return
                _memberGroup = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _memberGroup As String

        ''' <summary>
        ''' Set on every row of the group being dragged when a drag starts, and cleared by
        ''' ClearDragState when it ends.
        ''' </summary>
        Public Property IsDraggedGroup As Boolean
            Get
                Return _isDraggedGroup
            End Get
            Set(value As Boolean)
                If _isDraggedGroup = value Then Return
                _isDraggedGroup = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _isDraggedGroup As Boolean

        ''' <summary>
        ''' Set only on the first row of the target group when the pending drop would land before
        ''' that group.
        ''' </summary>
        Public Property IsDropBefore As Boolean
            Get
                Return _isDropBefore
            End Get
            Set(value As Boolean)
                If _isDropBefore = value Then Return
                _isDropBefore = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _isDropBefore As Boolean

        ''' <summary>
        ''' Set only on the last row of the target group when the pending drop would land after that
        ''' group.
        ''' </summary>
        Public Property IsDropAfter As Boolean
            Get
                Return _isDropAfter
            End Get
            Set(value As Boolean)
                If _isDropAfter = value Then Return
                _isDropAfter = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _isDropAfter As Boolean

        Public Property MClass As String
            Get
                Return _MClass
            End Get
            Set(value As String)
                If String.Equals(_MClass, value, StringComparison.Ordinal) Then Return
                _MClass = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _MClass As String

        Public Property StartNodeName As String
            Get
                Return _StartNodeName
            End Get
            Set(value As String)
                If String.Equals(_StartNodeName, value, StringComparison.Ordinal) Then Return
                _StartNodeName = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _StartNodeName As String

        Public Property EndNodeName As String
            Get
                Return _EndNodeName
            End Get
            Set(value As String)
                If String.Equals(_EndNodeName, value, StringComparison.Ordinal) Then Return
                _EndNodeName = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _EndNodeName As String

        Public Property StartNodeName2 As String
            Get
                Return _StartNodeName2
            End Get
            Set(value As String)
                If String.Equals(_StartNodeName2, value, StringComparison.Ordinal) Then Return
                _StartNodeName2 = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _StartNodeName2 As String

        Public Property EndNodeName2 As String
            Get
                Return _EndNodeName2
            End Get
            Set(value As String)
                If String.Equals(_EndNodeName2, value, StringComparison.Ordinal) Then Return
                _EndNodeName2 = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _EndNodeName2 As String

        Public Property Symmetry As String
            Get
                Return _Symmetry
            End Get
            Set(value As String)
                If String.Equals(_Symmetry, value, StringComparison.Ordinal) Then Return
                _Symmetry = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _Symmetry As String

        Public Property Surface As String
            Get
                Return _Surface
            End Get
            Set(value As String)
                If String.Equals(_Surface, value, StringComparison.Ordinal) Then Return
                _Surface = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _Surface As String

        Public Property DesignType As String
            Get
                Return _DesignType
            End Get
            Set(value As String)
                If String.Equals(_DesignType, value, StringComparison.Ordinal) Then Return
                _DesignType = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _DesignType As String

        Public Property PG_EffecLenType As String
            Get
                Return _PG_EffecLenType
            End Get
            Set(value As String)
                If String.Equals(_PG_EffecLenType, value, StringComparison.Ordinal) Then Return
                _PG_EffecLenType = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _PG_EffecLenType As String

        Public Property PG_Rxfac As String
            Get
                Return _PG_Rxfac
            End Get
            Set(value As String)
                If String.Equals(_PG_Rxfac, value, StringComparison.Ordinal) Then Return
                _PG_Rxfac = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _PG_Rxfac As String

        Public Property PG_Ryfac As String
            Get
                Return _PG_Ryfac
            End Get
            Set(value As String)
                If String.Equals(_PG_Ryfac, value, StringComparison.Ordinal) Then Return
                _PG_Ryfac = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _PG_Ryfac As String

        Public Property PG_Rminfac As String
            Get
                Return _PG_Rminfac
            End Get
            Set(value As String)
                If String.Equals(_PG_Rminfac, value, StringComparison.Ordinal) Then Return
                _PG_Rminfac = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _PG_Rminfac As String

        Public Property PG_Bendlenfac As String
            Get
                Return _PG_Bendlenfac
            End Get
            Set(value As String)
                If String.Equals(_PG_Bendlenfac, value, StringComparison.Ordinal) Then Return
                _PG_Bendlenfac = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _PG_Bendlenfac As String

        ''' <summary>
        ''' Filled at load with the visible text only when the member is both Visible and
        ''' ToggleState; otherwise it gets the hidden text.
        ''' </summary>
        Public Property State As String
            Get
                Return _State
            End Get
            Set(value As String)
                If String.Equals(_State, value, StringComparison.Ordinal) Then Return
                _State = value
                NotifyPropertyChanged()
            End Set
        End Property
        Private _State As String

    End Class

    Private _winTitle As String

    ''' <summary>
    ''' Rows bound to the grid. In this window the collection is only ever replaced as a whole
    ''' through Reset with a fully built list; rows are never added or removed one by one.
    ''' </summary>
    Public ReadOnly Property PanelMembers As ObservableCollectionFast(Of ViewMember)
        Get
            Return _panelMembers
        End Get
    End Property

    ''' <summary>
    ''' Owning window. Every loading and reorder path returns early while it or its CADPanel is
    ''' Nothing, so it must be set before the window shows data.
    ''' </summary>
    Public ParentWin As MainPWindow

    Private _isReorderMode As Boolean
    Private _hasStagedChanges As Boolean
    Private _isAutoArrangeVisible As Boolean

    Private _panelMembers As New ObservableCollectionFast(Of ViewMember)()
    ''' <summary>
    ''' Group numbers in the order the user is staging. It is seeded from the panel's current
    ''' layout, edited by MoveStagedGroup and auto-arrange, read by BuildRenumberPlan for the
    ''' preview, and copied to ApplyMemberSelection on apply.
    ''' </summary>
    Private _stagedGroupOrder As New List(Of Integer)()
    ''' <summary>
    ''' Row whose group handle was pressed. It is cleared on every press and when the button is
    ''' released, and reset after each drag.
    ''' </summary>
    Private _dragSource As ViewMember
    Private _dragStartPoint As Point
    ''' <summary>
    ''' Integer.MinValue means there is no valid drop target. DragOver and ClearDragState set it
    ''' back, and Drop ignores the event while it holds this value.
    ''' </summary>
    Private _dropTargetGroupNumber As Integer = Integer.MinValue
    Private _dropBeforeTarget As Boolean
    Private _memberScrollViewer As ScrollViewer
    ''' <summary>
    ''' Time of the last auto-scroll step during a drag, used to allow at most one line of scrolling
    ''' per 50 ms.
    ''' </summary>
    Private _lastAutoScrollAt As Date = Date.MinValue

    Public Property WinTitle As String
        Get
            Return _winTitle
        End Get
        Set(value As String)
            If (String.Equals(_winTitle, value, StringComparison.Ordinal)) Then Return
            _winTitle = value
            Me.NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Entering or leaving reorder mode also shows or collapses the drag-handle column. The Nothing
    ''' check skips that step when the column element is not available.
    ''' </summary>
    Public Property IsReorderMode As Boolean
        Get
            Return _isReorderMode
        End Get
        Private Set(value As Boolean)
            If _isReorderMode = value Then Return
            _isReorderMode = value
            If GroupDragColumn IsNot Nothing Then GroupDragColumn.Visibility = If(value, Visibility.Visible, Visibility.Collapsed)
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' Mirrors the plan's HasChanges for the staged order. Apply does nothing while it is False.
    ''' </summary>
    Public Property HasStagedChanges As Boolean
        Get
            Return _hasStagedChanges
        End Get
        Private Set(value As Boolean)
            If _hasStagedChanges = value Then Return
            _hasStagedChanges = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' True while PanelNumbering reports that the staged order is not stable. Recomputed after
    ''' every load and preview.
    ''' </summary>
    Public Property IsAutoArrangeVisible As Boolean
        Get
            Return _isAutoArrangeVisible
        End Get
        Private Set(value As Boolean)
            If _isAutoArrangeVisible = value Then Return
            _isAutoArrangeVisible = value
            NotifyPropertyChanged()
        End Set
    End Property

    Protected Sub NotifyPropertyChanged(<CallerMemberName> Optional _propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(_propertyName))
    End Sub

    ''' <summary>
    ''' The ScrollViewer sits inside the grid's template, so it is looked up only after load. It is
    ''' then cached for wheel and drag scrolling.
    ''' </summary>
    Private Sub Window_Loaded(_sender As Object, _e As RoutedEventArgs)
        Me.LoadContent()
        Me._memberScrollViewer = Me.FindVisualChild(Of ScrollViewer)(Me.MemberDataGrid)
    End Sub

    ''' <summary>
    ''' Closing only hides the window, so each time it is shown again the rows are rebuilt from the
    ''' current panel.
    ''' </summary>
    Private Sub WinMemberDetails_IsVisibleChanged(_sender As Object, _e As DependencyPropertyChangedEventArgs)
        If Me.IsVisible Then Me.LoadContent()
    End Sub

    ''' <summary>
    ''' Returns early in reorder mode so that a visibility change cannot wipe a staged order.
    ''' CancelReorderMode therefore has to clear the mode before it calls this method.
    ''' </summary>
    Public Sub LoadContent()
        If Me.IsReorderMode OrElse Me.ParentWin Is Nothing OrElse Me.ParentWin.CADPanel Is Nothing Then Return

        Me.WinTitle = TextInfo.WinMemberDetails_Title & Me.ParentWin.CADPanel.PanelPattern

        ' Passing Nothing as the order gives the panel's current layout. Its group order becomes
        ' the staged baseline that UpdateAutoArrangeVisibility checks.
        Dim panelGroupLayout = PanelNumbering.BuildRenumberPlan(Me.ParentWin.CADPanel, Nothing)
        Me._stagedGroupOrder = New List(Of Integer)(panelGroupLayout.OrderedGroupNumbers)

        Dim loadedMembers As New List(Of ViewMember)()
        ' Rows are ordered by parsed member number. Members whose number cannot be parsed get
        ' Integer.MaxValue and follow all the others, keeping their relative order because OrderBy
        ' is stable.
        For Each member In Me.ParentWin.CADPanel.Members.OrderBy(Function(d) Me.GetMemberSortKey(d))
            Dim memberOrderId As Integer
            ' The result is ignored, so a member whose number does not parse still gets a row; its
            ' ids then take whatever value the call leaves in the local.
            PanelNumbering.TryParseMemberNum(member.MemberNum, memberOrderId)

            loadedMembers.Add(New ViewMember() With {
                    .OriginalMemberId = memberOrderId,
                    .OriginalMemberNum = member.MemberNum,
                    .OriginalGroupNumber = member.GroupNum,
                    .MemberNum = member.MemberNum,
                    .MemberSortId = memberOrderId,
                    .MClass = member.MClass,
                    .StartNodeName = If(member.StartNode Is Nothing, TextInfo.N_A, member.StartNode.Name),
                    .EndNodeName = If(member.EndNode Is Nothing, TextInfo.N_A, member.EndNode.Name),
                    .StartNodeName2 = If(member.CrossP1 Is Nothing, TextInfo.N_A, member.CrossP1.Name),
                    .EndNodeName2 = If(member.CrossP2 Is Nothing, TextInfo.N_A, member.CrossP2.Name),
                    .DesignType = member.DesignType,
                    .Symmetry = member.Symmetry,
                    .MGroup = member.GroupNum.ToString(),
                    .GroupSortId = member.GroupNum,
                    .Surface = member.Surface,
                    .PG_EffecLenType = member.PG_EffecLenType,
                    .PG_Rxfac = member.PG_Rxfac,
                    .PG_Ryfac = member.PG_Ryfac,
                    .PG_Rminfac = member.PG_Rminfac,
                    .PG_Bendlenfac = member.PG_Bendlenfac,
                    .State = If(member.Visible AndAlso member.ToggleState, TextInfo.VisibleMembers_VisibleState, TextInfo.VisibleMembers_HiddenState)
                })
        Next

        ' The rows now show the real panel numbers, so there is nothing staged, and the
        ' auto-arrange button is re-evaluated against the fresh baseline.
        Me.PanelMembers.Reset(loadedMembers)
        Me.HasStagedChanges = False
        Me.UpdateAutoArrangeVisibility()
    End Sub

    ''' <summary>
    ''' A missing member or a number that TryParseMemberNum rejects maps to Integer.MaxValue, which
    ''' sorts it after every parsed number.
    ''' </summary>
    Private Function GetMemberSortKey(member As Pat_Member) As Integer
        If member Is Nothing Then Return Integer.MaxValue

        Dim memberOrderId As Integer
        If PanelNumbering.TryParseMemberNum(member.MemberNum, memberOrderId) Then
            Return memberOrderId
        End If

        Return Integer.MaxValue
    End Function

    ''' <summary>
    ''' Cancelling the close and hiding keeps this instance reusable. Any open reorder is cancelled
    ''' first so the next showing starts from the panel's real numbers.
    ''' </summary>
    Private Sub Window_Closing(_sender As Object, _e As CancelEventArgs)
        If Me.IsReorderMode Then Me.CancelReorderMode()
        _e.Cancel = True
        Me.Hide()
    End Sub

    Private Sub CloseButton_Click(_sender As Object, _e As RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Escape leaves reorder mode without applying anything. The event is marked handled only in
    ''' that case.
    ''' </summary>
    Private Sub Window_PreviewKeyDown(_sender As Object, _e As KeyEventArgs)
        If Me.IsReorderMode AndAlso _e.Key = Key.Escape Then
            Me.CancelReorderMode()
            _e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Scrolls by a third of the wheel delta in the viewer's offset units, so a delta of 120 moves
    ''' 40. A negative delta (wheel down) raises the offset. Marking the event handled stops the
    ''' grid from scrolling a second time.
    ''' </summary>
    Private Sub DataGrid_PreviewMouseWheel(_sender As Object, _e As MouseWheelEventArgs)
        If Me._memberScrollViewer Is Nothing Then
            Me._memberScrollViewer = Me.FindVisualChild(Of ScrollViewer)(Me.MemberDataGrid)
        End If

        If Me._memberScrollViewer Is Nothing Then Return

        Me._memberScrollViewer.ScrollToVerticalOffset(Me._memberScrollViewer.VerticalOffset - (_e.Delta / 3.0R))
        _e.Handled = True
    End Sub

    Private Sub ReorderGroupsButton_Click(_sender As Object, _e As RoutedEventArgs)
        Me.StartReorderMode()
    End Sub

    ''' <summary>
    ''' Does nothing when the panel has no groups, leaving the window out of reorder mode.
    ''' AutoArrangeButton_Click checks the mode afterwards for exactly this case.
    ''' </summary>
    Private Sub StartReorderMode()
        If Me.ParentWin Is Nothing OrElse Me.ParentWin.CADPanel Is Nothing Then Return

        Dim panelGroupLayout = PanelNumbering.BuildRenumberPlan(Me.ParentWin.CADPanel, Nothing)
        If panelGroupLayout.OrderedGroupNumbers.Count = 0 Then Return

        Me._stagedGroupOrder = New List(Of Integer)(panelGroupLayout.OrderedGroupNumbers)
        Me.IsReorderMode = True
        Me.RefreshStagedPreview()
    End Sub

    Private Sub CancelReorderButton_Click(_sender As Object, _e As RoutedEventArgs)
        Me.CancelReorderMode()
    End Sub

    ''' <summary>
    ''' Order matters: IsReorderMode must be False before LoadContent, because LoadContent returns
    ''' at once in reorder mode and the previewed numbers would stay on screen.
    ''' </summary>
    Private Sub CancelReorderMode()
        Me.ClearDragState()
        Me.IsReorderMode = False
        Me.HasStagedChanges = False
        Me.LoadContent()
    End Sub

    ''' <summary>
    ''' The staged order is copied and the mode flags are cleared before the parent is called, so
    ''' the LoadContent in Finally really reloads. If ApplyMemberSelection throws, its message is
    ''' shown and the rows are still rebuilt from the panel.
    ''' </summary>
    Private Sub ApplyReorderButton_Click(_sender As Object, _e As RoutedEventArgs)
        If Not Me.IsReorderMode OrElse Not Me.HasStagedChanges Then Return

        Dim orderedGroupNumbers As New List(Of Integer)(Me._stagedGroupOrder)
        Me.ClearDragState()
        Me.IsReorderMode = False
        Me.HasStagedChanges = False

        Try
            Me.ParentWin.ApplyMemberSelection(orderedGroupNumbers)
        Catch ex As Exception
            MessageBox.Show(ex.Message, TextInfo.Common_Error, MessageBoxButton.OK, MessageBoxImage.Error)
        Finally
            Me.LoadContent()
        End Try
    End Sub

    ''' <summary>
    ''' Enters reorder mode when needed and stops if that failed, for example with no panel or no
    ''' groups. GetOrderedGroupNumbers receives the current staged order and returns the arranged
    ''' order, which is then previewed.
    ''' </summary>
    Private Sub AutoArrangeButton_Click(_sender As Object, _e As RoutedEventArgs)
        If Not Me.IsReorderMode Then Me.StartReorderMode()
        If Not Me.IsReorderMode Then Return

        Me.StabilizeGridInteractionForReorder()
        Me._stagedGroupOrder = PanelNumbering.GetOrderedGroupNumbers(Me.ParentWin.CADPanel, Me._stagedGroupOrder)
        Me.RefreshStagedPreview()
    End Sub

    ''' <summary>
    ''' For each row, takes the new member and group numbers from the plan. A member or group
    ''' missing from a map falls back to its loaded value, so such rows show their original numbers.
    ''' </summary>
    Private Sub RefreshStagedPreview()
        If Me.ParentWin Is Nothing OrElse Me.ParentWin.CADPanel Is Nothing Then Return

        Dim panelReorderPreview = PanelNumbering.BuildRenumberPlan(Me.ParentWin.CADPanel, Me._stagedGroupOrder)
        For Each member In Me.PanelMembers
            Dim memberOrderId As Integer
            If panelReorderPreview.MemberMap.TryGetValue(member.OriginalMemberId, memberOrderId) Then
                member.MemberNum = memberOrderId.ToString()
                member.MemberSortId = memberOrderId
            Else
                member.MemberNum = member.OriginalMemberNum
                member.MemberSortId = member.OriginalMemberId
            End If

            Dim groupOrderId As Integer
            If panelReorderPreview.GroupMap.TryGetValue(member.OriginalGroupNumber, groupOrderId) Then
                member.MGroup = groupOrderId.ToString()
                member.GroupSortId = groupOrderId
            Else
                member.MGroup = member.OriginalGroupNumber.ToString()
                member.GroupSortId = member.OriginalGroupNumber
            End If
        Next

        ' Maps each group to its position in the staged list. If a group number appears twice, the
        ' later position wins.
        Dim groupOrderIndex As New Dictionary(Of Integer, Integer)()
        For index = 0 To Me._stagedGroupOrder.Count - 1
            groupOrderIndex(Me._stagedGroupOrder(index)) = index
        Next

        ' Rows are sorted by their group's staged position, then by loaded member id. With a
        ' staged order of 3, 1, 2, every row of group 3 comes first. Groups missing from the list
        ' get Integer.MaxValue and go last.
        Dim updatedMembers = Me.PanelMembers _
            .OrderBy(Function(member) If(groupOrderIndex.ContainsKey(member.OriginalGroupNumber), groupOrderIndex(member.OriginalGroupNumber), Integer.MaxValue)) _
            .ThenBy(Function(member) member.OriginalMemberId) _
            .ToList()

        Me.PanelMembers.Reset(updatedMembers)
        ' The plan decides whether anything differs from the current numbering, which enables or
        ' disables Apply.
        Me.HasStagedChanges = panelReorderPreview.HasChanges
        Me.UpdateAutoArrangeVisibility()
    End Sub

    Private Sub UpdateAutoArrangeVisibility()
        ' The result is False when there is no parent or panel, so the button is hidden then.
        Me.IsAutoArrangeVisible = (Me.ParentWin IsNot Nothing AndAlso Me.ParentWin.CADPanel IsNot Nothing AndAlso Not PanelNumbering.IsGroupOrderStable(Me.ParentWin.CADPanel, Me._stagedGroupOrder))
    End Sub

    ''' <summary>
    ''' Each press clears any earlier drag source. A source is recorded only in reorder mode and
    ''' only when the press lands on, or inside, an element tagged GroupReorderHandle. The event is
    ''' handled only when that row's group is in the staged order, which keeps the grid from
    ''' selecting the row or starting an edit.
    ''' </summary>
    Private Sub MemberDataGrid_PreviewMouseLeftButtonDown(_sender As Object, _e As MouseButtonEventArgs)
        _dragSource = Nothing
        If Me.IsReorderMode Then
            Dim groupHandle = Me.FindAncestorWithTag(TryCast(_e.OriginalSource, DependencyObject), "GroupReorderHandle")
            If groupHandle IsNot Nothing Then
                Dim row = TryCast(ItemsControl.ContainerFromElement(Me.MemberDataGrid, groupHandle), DataGridRow)
                _dragSource = TryCast(row?.Item, ViewMember)
                If _dragSource IsNot Nothing AndAlso Me._stagedGroupOrder.Contains(_dragSource.OriginalGroupNumber) Then
                    Me._dragStartPoint = _e.GetPosition(Me.MemberDataGrid)
                    _e.Handled = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Releasing the button cancels a pending drag. A drag starts only once the pointer has moved
    ''' at least the system drag distance on either axis; below that on both axes the handler just
    ''' returns.
    ''' </summary>
    Private Sub MemberDataGrid_PreviewMouseMove(_sender As Object, _e As MouseEventArgs)
        If _e.LeftButton <> MouseButtonState.Pressed Then
            _dragSource = Nothing
            Return
        End If

        If Me.IsReorderMode AndAlso _dragSource IsNot Nothing Then
            Dim pos = _e.GetPosition(Me.MemberDataGrid)
            If Math.Abs(pos.X - Me._dragStartPoint.X) < SystemParameters.MinimumHorizontalDragDistance AndAlso Math.Abs(pos.Y - Me._dragStartPoint.Y) < SystemParameters.MinimumVerticalDragDistance Then Return
            ' Sorting and edits are cleared and the preview is rebuilt so that every group's rows
            ' are contiguous. The first-row and last-row drop markers rely on this.
            Me.StabilizeGridInteractionForReorder()
            Me.RefreshStagedPreview()
            For Each member In Me.PanelMembers.Where(Function(d) d.OriginalGroupNumber = Me._dragSource.OriginalGroupNumber)
                member.IsDraggedGroup = True
            Next
            Try
                ' DoDragDrop blocks until the drop or cancel. Its payload is the dragged group's
                ' original number as an Integer, which DragOver and Drop read back. Finally clears
                ' highlights and the source whether or not a drop happened.
                DragDrop.DoDragDrop(Me.MemberDataGrid, Me._dragSource.OriginalGroupNumber, DragDropEffects.Move)
            Finally
                Me.ClearDragState()
                Me._dragSource = Nothing
            End Try
            _e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Rejects the drag outside reorder mode or when the payload is not an Integer. Otherwise it
    ''' picks a target row and a before or after side, and stores them in fields for Drop.
    ''' </summary>
    Private Sub MemberDataGrid_DragOver(_sender As Object, _e As DragEventArgs)
        If Not Me.IsReorderMode OrElse Not _e.Data.GetDataPresent(GetType(Integer)) Then
            _e.Effects = DragDropEffects.None
            _e.Handled = True
            Return
        End If

        Dim pos = _e.GetPosition(Me.MemberDataGrid)
        Me.ScrollDataGridDuringDrag(pos)

        Dim draggedGroup = CType(_e.Data.GetData(GetType(Integer)), Integer)
        Dim targetRow = TryCast(ItemsControl.ContainerFromElement(Me.MemberDataGrid, TryCast(_e.OriginalSource, DependencyObject)), DataGridRow)
        Dim targetItem = TryCast(targetRow?.Item, ViewMember)
        If targetItem Is Nothing Then
            ' With no row under the pointer, the upper half of the grid targets the first row and
            ' the lower half the last row. For example, at Y 350 in a 400-high grid the last row
            ' is chosen, and the drop goes after it.
            targetItem = If(pos.Y < (MemberDataGrid.ActualHeight / 2.0R), Me.PanelMembers.FirstOrDefault(), Me.PanelMembers.LastOrDefault())
            Me._dropBeforeTarget = targetItem IsNot Nothing AndAlso Object.ReferenceEquals(targetItem, Me.PanelMembers.FirstOrDefault())
        Else
            ' Over a row, the upper half of that row means before its group and the lower half
            ' means after it.
            Me._dropBeforeTarget = _e.GetPosition(targetRow).Y < (targetRow.ActualHeight / 2.0R)
        End If

        ' Dropping onto the dragged group itself is refused, and its target is cleared so a later
        ' Drop is ignored.
        If targetItem Is Nothing OrElse targetItem.OriginalGroupNumber = draggedGroup Then
            Me.ClearDropHighlightOnly()
            Me._dropTargetGroupNumber = Integer.MinValue
            _e.Effects = DragDropEffects.None
            _e.Handled = True
            Return
        End If

        Me._dropTargetGroupNumber = targetItem.OriginalGroupNumber
        Me.UpdateDropHighlight(Me._dropTargetGroupNumber, Me._dropBeforeTarget)
        _e.Effects = DragDropEffects.Move
        _e.Handled = True
    End Sub

    ''' <summary>
    ''' The drop uses the target and side stored by the last DragOver, not the position of the drop
    ''' event.
    ''' </summary>
    Private Sub MemberDataGrid_Drop(_sender As Object, _e As DragEventArgs)
        If Not Me.IsReorderMode OrElse Not _e.Data.GetDataPresent(GetType(Integer)) OrElse Me._dropTargetGroupNumber = Integer.MinValue Then Return

        Dim draggedGroup = CType(_e.Data.GetData(GetType(Integer)), Integer)
        Me.MoveStagedGroup(draggedGroup, Me._dropTargetGroupNumber, Me._dropBeforeTarget)
        Me.ClearDropHighlightOnly()
        _e.Handled = True
    End Sub

    ''' <summary>
    ''' Removes the dragged group first, then looks up the target's index in the shortened list.
    ''' Example: in 1, 2, 3, 4, dropping 1 after 3 leaves 2, 3, 4; 3 is at index 1, plus one gives
    ''' 2, so the result is 2, 3, 1, 4. Dropping 4 before 2 instead gives 1, 4, 2, 3.
    ''' </summary>
    Private Sub MoveStagedGroup(draggedGroup As Integer, targetGroup As Integer, dropBeforeTarget As Boolean)
        If draggedGroup = targetGroup Then Return
        If Not Me._stagedGroupOrder.Contains(draggedGroup) OrElse Not Me._stagedGroupOrder.Contains(targetGroup) Then Return

        Me._stagedGroupOrder.Remove(draggedGroup)
        Dim targetIndex = Me._stagedGroupOrder.IndexOf(targetGroup)
        If Not dropBeforeTarget Then targetIndex += 1
        Me._stagedGroupOrder.Insert(targetIndex, draggedGroup)
        Me.RefreshStagedPreview()
    End Sub

    ''' <summary>
    ''' Clears the old markers first so only one insertion line shows. It marks the first row of the
    ''' target group for before and the last row for after, and relies on the preview sort keeping
    ''' each group's rows together.
    ''' </summary>
    Private Sub UpdateDropHighlight(targetGroupNumber As Integer, dropBeforeTarget As Boolean)
        Me.ClearDropHighlightOnly()
        Dim targetItems As List(Of ViewMember) = PanelMembers.Where(Function(d) d.OriginalGroupNumber = targetGroupNumber).ToList()
        If targetItems.Count = 0 Then Return

        If dropBeforeTarget Then
            targetItems.First().IsDropBefore = True
        Else
            targetItems.Last().IsDropAfter = True
        End If
    End Sub

    ''' <summary>
    ''' Leaves IsDraggedGroup alone so the dragged group stays highlighted while the pointer moves
    ''' between targets.
    ''' </summary>
    Private Sub ClearDropHighlightOnly()
        For Each member In Me.PanelMembers
            member.IsDropBefore = False
            member.IsDropAfter = False
        Next
    End Sub

    ''' <summary>
    ''' Resets every drag flag and the stored target. Used when a drag ends and when reorder mode is
    ''' left.
    ''' </summary>
    Private Sub ClearDragState()
        For Each member In Me.PanelMembers
            member.IsDraggedGroup = False
            member.IsDropBefore = False
            member.IsDropAfter = False
        Next
        Me._dropTargetGroupNumber = Integer.MinValue
    End Sub

    ''' <summary>
    ''' Cancels any cell, row or add-new edit because a collection view cannot re-sort while an edit
    ''' transaction is open. Clearing the sort descriptions lets the collection's own order, set by
    ''' the preview, show in the grid. Column sort arrows are reset so none suggests a stale sort.
    ''' </summary>
    Private Sub StabilizeGridInteractionForReorder()
        MemberDataGrid.CancelEdit(DataGridEditingUnit.Cell)
        MemberDataGrid.CancelEdit(DataGridEditingUnit.Row)

        Dim view = CollectionViewSource.GetDefaultView(Me.PanelMembers)
        Dim editableView = TryCast(view, IEditableCollectionView)
        If editableView IsNot Nothing Then
            If editableView.IsAddingNew Then editableView.CancelNew()
            If editableView.IsEditingItem Then
                If editableView.CanCancelEdit Then editableView.CancelEdit() Else editableView.CommitEdit()
            End If
        End If

        If view IsNot Nothing AndAlso view.CanSort Then view.SortDescriptions.Clear()

        For Each column In MemberDataGrid.Columns
            column.SortDirection = Nothing
        Next
    End Sub

    ''' <summary>
    ''' Scrolls one line when the pointer is within 36 units of the grid's top or bottom edge, at
    ''' most once per 50 ms. Example: in a 500-high grid, Y 480 is past 464, so the grid scrolls
    ''' down. The timestamp changes only when a scroll happened.
    ''' </summary>
    Private Sub ScrollDataGridDuringDrag(pos As Point)
        If Me._memberScrollViewer Is Nothing Then Me._memberScrollViewer = Me.FindVisualChild(Of ScrollViewer)(Me.MemberDataGrid)
        If Me._memberScrollViewer Is Nothing Then Return
        If (Date.UtcNow - Me._lastAutoScrollAt).TotalMilliseconds < 50 Then Return

        If pos.Y < 36 Then
            Me._memberScrollViewer.LineUp()
        ElseIf pos.Y > (Me.MemberDataGrid.ActualHeight - 36) Then
            Me._memberScrollViewer.LineDown()
        Else
            Return
        End If

        Me._lastAutoScrollAt = Date.UtcNow
    End Sub

    ''' <summary>
    ''' Walks up the visual tree from the element under the pointer and returns the first
    ''' FrameworkElement whose Tag is the given string, compared ordinally, or Nothing when no
    ''' ancestor matches.
    ''' </summary>
    Private Function FindAncestorWithTag(d As DependencyObject, tag As String) As FrameworkElement
        Dim current = d
        While current IsNot Nothing
            Dim element = TryCast(current, FrameworkElement)
            If element IsNot Nothing AndAlso String.Equals(TryCast(element.Tag, String), tag, StringComparison.Ordinal) Then Return element
            current = VisualTreeHelper.GetParent(current)
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Searches depth-first. Each child is tested before its subtree is searched, and the first
    ''' match found in that order is returned.
    ''' </summary>
    Private Function FindVisualChild(Of T As DependencyObject)(d As DependencyObject) As T
        If d Is Nothing Then Return Nothing
        For index = 0 To VisualTreeHelper.GetChildrenCount(d) - 1
            Dim child = VisualTreeHelper.GetChild(d, index)
            Dim match = TryCast(child, T)
            If match IsNot Nothing Then Return match
            match = Me.FindVisualChild(Of T)(child)
            If match IsNot Nothing Then Return match
        Next
        Return Nothing
    End Function
End Class
End Namespace
