' Captures the editor's panel and display state into PanelState snapshots for undo, restores a
' snapshot by rebuilding the drawing from its saved text lines, and compares snapshots by
' serializing them to text. CreateUndoSnapshot copies fields, node and member text, non-default
' views and effective-length settings, and CaptureViewState records view-model settings, member
' visibility, panel-view menu checks and toggle list selections. RestoreUndoSnapshot reverses this
' through ApplyViewState and then stores a fresh snapshot in _lastUndoSnapshot. Smaller helpers
' turn old and new states into lists of changed names: column parsers, key-building
' BuildGroupedTree overloads, and the order-preserving ordinal de-duplication of AddUniqueItem
' that they share.
Option Explicit On
Imports Fluent
Imports AlreTor
Imports CommonUI
Imports App.Text

Namespace PatGen
Partial Public Class MainPWindow
    Inherits RibbonWindow


    ''' <summary>
    ''' Counts occurrences of each string, with null entries counted under the fallback text. Keys
    ''' compare ordinally, so case matters; for example ["A","b","A",Nothing] gives A→2, b→1 and
    ''' fallback→1.
    ''' </summary>
    Private Function BuildGroupedTree(ByVal items As List(Of String)) As Dictionary(Of String, Integer)
        Dim counts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)

        For Each item As String In items
            Dim key As String = If(item, StringTable.GetFallbackText())
            If Not counts.ContainsKey(key) Then
                counts(key) = 0
            End If

            counts(key) += 1
        Next

        Return counts
    End Function

    ''' <summary>
    ''' Reads the seventh semicolon-delimited column, which is index 6 counting from zero.
    ''' </summary>
    Private Function ParseSeventhColumn(ByVal text As String) As List(Of String)
        Return Me.SplitColumnItems(text, 6)
    End Function

    ''' <summary>
    ''' The node and member parsers both read the first column, index 0, and return the same result
    ''' for the same text.
    ''' </summary>
    Private Function ParseNodeColumn(ByVal text As String) As List(Of String)
        Return Me.SplitColumnItems(text, 0)
    End Function

    Private Function ParseMemberColumn(ByVal text As String) As List(Of String)
        Return Me.SplitColumnItems(text, 0)
    End Function

    ''' <summary>
    ''' Returns the distinct, trimmed, comma-separated items of one semicolon-delimited column, in
    ''' the order they first appear. Null or whitespace-only text gives an empty list.
    ''' </summary>
    Private Function SplitColumnItems(ByVal text As String, ByVal columnIndex As Integer) As List(Of String)
        Dim result As New List(Of String)

        If String.IsNullOrWhiteSpace(text) Then
            Return result
        End If

        ' A column index past the last field gives an empty list rather than an error; "a;b" has
        ' only two columns, so index 6 returns nothing.
        Dim columns() As String = text.Split(";"c)
        If columnIndex >= columns.Length Then
            Return result
        End If

        ' RemoveEmptyEntries drops pieces left by doubled commas, but whitespace-only pieces
        ' survive the split and are dropped by AddUniqueItem after trimming. Example: "N1,
        ' N2,,N1;x" at index 0 splits into "N1", " N2", "N1" and yields N1, N2.
        Dim items() As String = columns(columnIndex).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries)
        For Each item As String In items
            Me.AddUniqueItem(result, item.Trim())
        Next

        Return result
    End Function

    ''' <summary>
    ''' Compares two view lists. Each list is flattened to one formatted line per view by the
    ''' PanelItem overload of BuildGroupedTree, and both line lists are passed to
    ''' CollectChangedLines together with ParseHeaderNames.
    ''' </summary>
    Private Function AddUniqueRange(ByVal oldViews As List(Of PanelItem), ByVal newViews As List(Of PanelItem)) As List(Of String)
        Return Me.CollectChangedLines(Me.BuildGroupedTree(oldViews), Me.BuildGroupedTree(newViews), AddressOf ParseHeaderNames)
    End Function

    ''' <summary>
    ''' Formats each view as one line from its SNum, name and three point names, with the fallback
    ''' text for any null name. A Nothing list gives no lines.
    ''' </summary>
    Private Function BuildGroupedTree(ByVal views As List(Of PanelItem)) As List(Of String)
        Dim lines As New List(Of String)
        If views Is Nothing Then
            Return lines
        End If

        For Each view As PanelItem In views
            lines.Add(String.Format(StringTable.GetString575(), view.SNum, If(view.Name, StringTable.GetFallbackText()), If(view.Point1Name, StringTable.GetFallbackText()), If(view.Point2Name, StringTable.GetFallbackText()), If(view.Point3Name, StringTable.GetFallbackText())))
        Next

        Return lines
    End Function

    ''' <summary>
    ''' Returns the trimmed text before the first "|" as the only item. A line without "|" yields
    ''' the whole trimmed line, and a blank first field yields an empty list.
    ''' </summary>
    Private Function ParseHeaderNames(ByVal text As String) As List(Of String)
        Dim result As New List(Of String)
        If String.IsNullOrWhiteSpace(text) Then
            Return result
        End If

        Dim parts() As String = text.Split("|"c)
        If parts.Length > 0 Then
            Me.AddUniqueItem(result, parts(0).Trim())
        End If

        Return result
    End Function

    ''' <summary>
    ''' Lists member numbers whose visibility differs between two settings, in order of first
    ''' appearance across the old keys, then the new keys. If either side has no visibility
    ''' dictionary, nothing is reported.
    ''' </summary>
    Private Function VisibilityChangedMembers(ByVal oldSettings As DisplaySettings, ByVal newSettings As DisplaySettings) As List(Of String)
        Dim changed As New List(Of String)
        If oldSettings?.MemberVisibility Is Nothing OrElse newSettings?.MemberVisibility Is Nothing Then
            Return changed
        End If

        Dim memberNums As New List(Of String)
        For Each memberNum As String In oldSettings.MemberVisibility.Keys
            Me.AddUniqueItem(memberNums, memberNum)
        Next
        For Each memberNum As String In newSettings.MemberVisibility.Keys
            Me.AddUniqueItem(memberNums, memberNum)
        Next

        ' TryGetValue leaves the Boolean False when a key is missing, so presence is compared on
        ' its own. A member stored as invisible in the old map and absent from the new one still
        ' counts as changed, because inOld <> inNew.
        For Each memberNum As String In memberNums
            Dim newVisible As Boolean
            Dim oldVisible As Boolean
            Dim inOld As Boolean = oldSettings.MemberVisibility.TryGetValue(memberNum, oldVisible)
            Dim inNew As Boolean = newSettings.MemberVisibility.TryGetValue(memberNum, newVisible)

            If inOld <> inNew OrElse oldVisible <> newVisible Then
                Me.AddUniqueItem(changed, memberNum)
            End If
        Next

        Return changed
    End Function

    ''' <summary>
    ''' Reports labels of panel-view entries that changed: entries in the old state that are missing
    ''' from the new one or checked differently, then entries only in the new state. Null settings
    ''' or null check lists act as empty, so a Nothing old state reports every new entry.
    ''' </summary>
    Private Function PanelViewChangedMembers(ByVal oldSettings As DisplaySettings, ByVal newSettings As DisplaySettings) As List(Of String)
        Dim changed As New List(Of String)
        Dim oldChecks As Dictionary(Of String, PanelViewCheck) = Me.BuildGroupedTree(oldSettings?.PanelViewChecks)
        Dim newChecks As Dictionary(Of String, PanelViewCheck) = Me.BuildGroupedTree(newSettings?.PanelViewChecks)

        For Each key As String In oldChecks.Keys
            Dim newCheck As PanelViewCheck = Nothing
            If newChecks.TryGetValue(key, newCheck) AndAlso oldChecks(key).IsChecked = newCheck.IsChecked Then
                Continue For
            End If

            Me.AddUniqueItem(changed, Me.PanelViewLabel(oldChecks(key)))
        Next

        For Each key As String In newChecks.Keys
            If Not oldChecks.ContainsKey(key) Then
                Me.AddUniqueItem(changed, Me.PanelViewLabel(newChecks(key)))
            End If
        Next

        Return changed
    End Function

    ''' <summary>
    ''' Indexes checks by a key formatted from tag and header, using the fallback text for nulls.
    ''' When two checks produce the same key the first one is kept, so later duplicates take no part
    ''' in comparisons.
    ''' </summary>
    Private Function BuildGroupedTree(ByVal checks As List(Of PanelViewCheck)) As Dictionary(Of String, PanelViewCheck)
        Dim result As New Dictionary(Of String, PanelViewCheck)(StringComparer.Ordinal)
        If checks Is Nothing Then
            Return result
        End If

        For Each check As PanelViewCheck In checks
            Dim key As String = String.Format(StringTable.GetString576(), If(check.Tag, StringTable.GetFallbackText()), If(check.Header, StringTable.GetFallbackText()))
            If Not result.ContainsKey(key) Then
                result(key) = check
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Picks a readable name for a check. It returns the trimmed tag unless that equals the
    ''' fallback text; otherwise it returns the header. A header that starts with the header prefix,
    ''' in any letter case, loses its first seven characters and is trimmed again.
    ''' </summary>
    Private Function PanelViewLabel(ByVal check As PanelViewCheck) As String
        If check Is Nothing Then
            Return StringTable.GetFallbackText()
        End If

        Dim checkTag As String = If(check.Tag, StringTable.GetFallbackText()).Trim()
        If checkTag <> StringTable.GetFallbackText() Then
            Return checkTag
        End If

        Dim checkHeader As String = If(check.Header, StringTable.GetFallbackText()).Trim()
        If checkHeader.StartsWith(StringTable.GetHeaderPrefix(), StringComparison.OrdinalIgnoreCase) Then
            Return checkHeader.Substring(7).Trim()
        End If

        Return checkHeader
    End Function

    ''' <summary>
    ''' Appends each item through AddUniqueItem, keeping target order and skipping duplicates and
    ''' blanks. A Nothing items list leaves target unchanged.
    ''' </summary>
    Private Sub AddUniqueRange(ByVal target As List(Of String), ByVal items As List(Of String))
        If items Is Nothing Then
            Exit Sub
        End If

        For Each item As String In items
            Me.AddUniqueItem(target, item)
        Next
    End Sub

    ''' <summary>
    ''' Adds item only if it is not null, empty or whitespace and no ordinal-equal string is already
    ''' present. The first occurrence keeps its position. The linear scan makes each call cost grow
    ''' with the target's length.
    ''' </summary>
    Private Sub AddUniqueItem(ByVal target As List(Of String), ByVal item As String)
        If String.IsNullOrWhiteSpace(item) Then
            Exit Sub
        End If

        For Each existing As String In target
            If String.Equals(existing, item, StringComparison.Ordinal) Then
                Exit Sub
            End If
        Next

        target.Add(item)
    End Sub

    ''' <summary>
    ''' Builds a snapshot of the current panel. The text lists are copied into new List instances
    ''' and DefVal is cloned, so later edits to the live lists do not reach the snapshot. HasPanel
    ''' is true only when PanelType differs from the fallback text and a CAD panel exists.
    ''' RestoreUndoSnapshot uses HasPanel to choose between resetting and rebuilding.
    ''' </summary>
    Private Function CreateUndoSnapshot() As PanelState
        Dim snapshot As New PanelState With {
            .HasPanel = PanelType <> StringTable.GetFallbackText() AndAlso CADPanel IsNot Nothing,
            .PanelName = PanelName,
            .PanelShape = PanelShape,
            .PanelType = PanelType,
            .TempPanelType = TempPanelType,
            .DefVal = Me.CloneDefaultValues(DefVal),
            .NodesText = New List(Of String)(NodesText),
            .MembersText = New List(Of String)(MembersText),
            .Views = New List(Of PanelItem),
            .EffecLenText = New List(Of String),
            .NodePrefix = NodePrefix,
            .MemberPrefix = MemberPrefix,
            .TempMemberPrefix = tempMemprefix,
            .MemGroup = MemGroup,
            .SNum = SNum,
            .LastClsIndex = LastClsIndex,
            .LastFaceIndex = LastFaceIndex,
            .LastSymmIndex = LastSymmIndex,
            .LastSurfIndex = LastSurfIndex,
            .LastDesgnIndex = LastDesgnIndex,
            .SaveChanges = SaveChanges,
            .Display = Me.CaptureViewState()}

        ' Without a CAD panel, the snapshot keeps empty Views and EffecLenText lists.
        If CADPanel Is Nothing Then
            Return snapshot
        End If

        ' Default views are skipped. The other views keep their points by node name rather than by
        ' object, so the restore can look them up in the rebuilt panel. A missing point is stored
        ' as Nothing.
        For Each view As Pat_View In CADPanel.Views.Where(Function(candidate As Pat_View) Not candidate.IsDefault)
            snapshot.Views.Add(New PanelItem With {
                       .SNum = view.SNum,
                       .Name = view.Name,
                       .Point1Name = view.Point1?.Name,
                       .Point2Name = view.Point2?.Name,
                       .Point3Name = view.Point3?.Name})
        Next

        ' Writes one line per member: the member number, then the effective-length type and four
        ' factors, joined by the field separator. The restore turns the separators into tabs
        ' before parsing.
        For Each member As Pat_Member In CADPanel.Members
            snapshot.EffecLenText.Add(String.Concat(member.MemberNum, StringTable.GetFieldSeparator(), member.PG_EffecLenType, StringTable.GetFieldSeparator(), member.PG_Rxfac, StringTable.GetFieldSeparator(), member.PG_Ryfac, StringTable.GetFieldSeparator(), member.PG_Rminfac, StringTable.GetFieldSeparator(), member.PG_Bendlenfac))
        Next

        Return snapshot
    End Function

    ''' <summary>
    ''' The three collections are always created, even when there is no view model, so callers such
    ''' as ApplyViewState and the change helpers get non-null collections.
    ''' </summary>
    Private Function CaptureViewState() As DisplaySettings
        Dim settings As New DisplaySettings With {
                          .MemberVisibility = New Dictionary(Of String, Boolean)(StringComparer.Ordinal),
                          .PanelViewChecks = New List(Of PanelViewCheck),
                          .ToggleButtonSelections = New List(Of ToggleSelection)}

        If ViewModel Is Nothing Then
            Return settings
        End If

        settings.ModelColor = ViewModel.ModelColor
        settings.BGBLack = ViewModel.BGBLack
        settings.ShowAxes = ViewModel.ShowAxes
        settings.ShowText = ViewModel.ShowText
        settings.ShowViewCube = ViewModel.ShowViewCube
        settings.NodeSize = ViewModel.NodeSize
        settings.NodeTextSize = ViewModel.NodeTextSize
        settings.MemberSize = ViewModel.MemberSize
        settings.MemberTextSize = ViewModel.MemberTextSize
        settings.FadeBacksideObjects = ViewModel.FadeBacksideObjects
        settings.ShowMemberTopologyNotifications = ViewModel.ShowMemberTopologyNotifications
        settings.ToggleNodes = ViewModel.ToggleNodes
        settings.ToggleNodesText = ViewModel.ToggleNodesText
        settings.ToggleSymmetryNodes = ViewModel.ToggleSymmetryNodes
        settings.ToggleMembersText = ViewModel.ToggleMembersText
        settings.ToggleGroupsText = ViewModel.ToggleGroupsText
        settings.ToggleSymmetryMembers = ViewModel.ToggleSymmetryMembers
        settings.ToggleRedundants = ViewModel.ToggleRedundants

        If CADPanel IsNot Nothing Then
            ' Visibility is read from AllMembers rather than Members. If a member number repeats,
            ' the last member's visibility is kept.
            For Each member As Pat_Member In CADPanel.AllMembers
                settings.MemberVisibility(member.MemberNum) = member.Visible
            Next
        End If

        ' Menu headers and tags are stored as strings, with the fallback text for nulls, so
        ' ApplyViewState can match them against the live menu items by the same conversion.
        If ViewModel.SplitPanelViews IsNot Nothing Then
            For Each menuItem As System.Windows.Controls.MenuItem In ViewModel.SplitPanelViews
                settings.PanelViewChecks.Add(New PanelViewCheck With {
                                       .Header = If(menuItem.Header?.ToString(), StringTable.GetFallbackText()),
                                       .Tag = If(menuItem.Tag?.ToString(), StringTable.GetFallbackText()),
                                       .IsChecked = menuItem.IsChecked})
            Next
        End If

        If ToggleButtonsList IsNot Nothing Then
            ' Toggle list items are recorded by name, content text and selection state, which are
            ' the keys ApplyViewState matches on.
            For Each listItem As System.Windows.Controls.ListBoxItem In ToggleButtonsList.Items
                settings.ToggleButtonSelections.Add(New ToggleSelection With {
                                          .Name = listItem.Name,
                                          .Content = If(listItem.Content?.ToString(), StringTable.GetFallbackText()),
                                          .IsSelected = listItem.IsSelected})
            Next
        End If

        Return settings
    End Function

    ''' <summary>
    ''' Rebuilds the editor from a snapshot. _isRestoringUndoState stays True for the whole restore
    ''' and is cleared in Finally, even when an exception or the early Exit Sub leaves the block.
    ''' Both paths end by storing a fresh snapshot in _lastUndoSnapshot, so the restored state
    ''' becomes the new baseline.
    ''' </summary>
    Private Sub RestoreUndoSnapshot(ByVal snapshot As PanelState)
        If snapshot Is Nothing Then
            Exit Sub
        End If

        _isRestoringUndoState = True
        Try
            Me.ClearSelection()

            PanelName = snapshot.PanelName
            PanelShape = snapshot.PanelShape
            PanelType = snapshot.PanelType
            TempPanelType = snapshot.TempPanelType
            ' DefVal is cloned again, so edits to the restored values cannot alter the snapshot,
            ' and the same snapshot can be restored more than once.
            DefVal = Me.CloneDefaultValues(snapshot.DefVal)

            ' When the snapshot has no panel, the method resets the panel and applies only the
            ' display state and SaveChanges, without any rebuild.
            If snapshot.HasPanel = False Then
                ResetPanel()
                Me.ApplyViewState(snapshot.Display)

                SaveChanges = snapshot.SaveChanges
                _lastUndoSnapshot = Me.CreateUndoSnapshot()

                Exit Sub
            End If

            ' The text lists are cleared both before and after NewDrawing, so they are empty when
            ' the snapshot lines are appended, whatever NewDrawing leaves in them.
            NodesText.Clear()
            MembersText.Clear()
            NewDrawing(False, False, False, False)
            NodesText.Clear()
            MembersText.Clear()

            ' When the panel type contains the marker and DefVal is not in the long direction,
            ' each line goes through Replace_X_Y_Symmetry before parsing. NodesText and
            ' MembersText keep the line exactly as saved, so a later snapshot stores the same
            ' unswapped text.
            Dim swapSymmetry As Boolean = PanelType.Contains(StringTable.GetPanelTypeMarker()) AndAlso DefVal IsNot Nothing AndAlso Not DefVal.IsLongDirection
            For Each nodeLine As String In snapshot.NodesText
                NodesText.Add(nodeLine)
                Dim nodeInput As String = If(Not swapSymmetry, nodeLine, Pat_Panel.Replace_X_Y_Symmetry(nodeLine))
                AddNodesFromString(nodeInput)
            Next

            For Each memberLine As String In snapshot.MembersText
                MembersText.Add(memberLine)
                Dim memberInput As String = If(Not swapSymmetry, memberLine, Pat_Panel.Replace_X_Y_Symmetry(memberLine))
                AddMembersFromString(memberInput)
            Next

            ' Each saved view becomes a new non-default Pat_View whose points are resolved by name
            ' in the rebuilt panel through FindNode. AddSurfacesFromString is given a fresh index
            ' of 0 for each view.
            For Each viewItem As PanelItem In snapshot.Views
                Dim restoredView As New Pat_View With {
                    .SNum = viewItem.SNum,
                    .Name = viewItem.Name,
                    .Point1 = CADPanel.FindNode(viewItem.Point1Name, Pat_Enums.NodeNameEnum.DefaultName, False),
                    .Point2 = CADPanel.FindNode(viewItem.Point2Name, Pat_Enums.NodeNameEnum.DefaultName, False),
                    .Point3 = CADPanel.FindNode(viewItem.Point3Name, Pat_Enums.NodeNameEnum.DefaultName, False),
                    .IsDefault = False}


                Dim surfaceIndex As Integer = 0
                AddSurfacesFromString(restoredView, surfaceIndex)
            Next

            ' Effective-length lines start with the member number, so they are applied only after
            ' all members are rebuilt. The snapshot joins their fields with the field separator (as
            ' Grouping reads them); AddEffecLenFromString splits on a tab, as in the library file.
            For Each effecLenLine As String In snapshot.EffecLenText
                AddEffecLenFromString(Replace(effecLenLine, StringTable.GetFieldSeparator(), ChrW(9)))
            Next

            ' With the null-conditional call, this step is skipped if no CAD panel exists after
            ' the rebuild.
            CADPanel?.SetAllNodesSurfaces()

            ' Prefixes and counters are assigned after the rebuild, so any values the rebuild
            ' leaves behind are replaced by the snapshot's values. SaveChanges is set after
            ' ApplyViewState for the same reason.
            NodePrefix = snapshot.NodePrefix
            MemberPrefix = snapshot.MemberPrefix
            tempMemprefix = snapshot.TempMemberPrefix
            MemGroup = snapshot.MemGroup
            SNum = snapshot.SNum
            LastClsIndex = snapshot.LastClsIndex
            LastFaceIndex = snapshot.LastFaceIndex
            LastSymmIndex = snapshot.LastSymmIndex
            LastSurfIndex = snapshot.LastSurfIndex
            LastDesgnIndex = snapshot.LastDesgnIndex
            Me.ApplyViewState(snapshot.Display)
            SaveChanges = snapshot.SaveChanges

            RefreshDrawing()
            ' The member details and view-editing windows reload only when they exist and are
            ' visible.
            If MemberDetailsWindow IsNot Nothing AndAlso MemberDetailsWindow.IsVisible Then MemberDetailsWindow.LoadContent()
            If EditViewsWindow IsNot Nothing AndAlso EditViewsWindow.IsVisible Then EditViewsWindow.LoadContent()

            _lastUndoSnapshot = Me.CreateUndoSnapshot()

        Finally
            _isRestoringUndoState = False
            ' InvalidateRequerySuggested makes WPF re-evaluate CanExecute for its commands, so
            ' command-bound controls update for the restored state.
            System.Windows.Input.CommandManager.InvalidateRequerySuggested()
        End Try
    End Sub

    ''' <summary>
    ''' Pushes saved display settings back into the view model and controls. If either the settings
    ''' or the view model is Nothing, nothing changes.
    ''' </summary>
    Private Sub ApplyViewState(ByVal settings As DisplaySettings)
        If settings Is Nothing OrElse ViewModel Is Nothing Then
            Exit Sub
        End If

        ViewModel.ModelColor = settings.ModelColor
        ViewModel.BGBLack = settings.BGBLack
        ViewModel.ShowAxes = settings.ShowAxes
        ViewModel.ShowText = settings.ShowText
        ViewModel.ShowViewCube = settings.ShowViewCube
        ViewModel.NodeSize = settings.NodeSize
        ViewModel.NodeTextSize = settings.NodeTextSize
        ViewModel.MemberSize = settings.MemberSize
        ViewModel.MemberTextSize = settings.MemberTextSize
        ViewModel.FadeBacksideObjects = settings.FadeBacksideObjects
        ViewModel.ShowMemberTopologyNotifications = settings.ShowMemberTopologyNotifications
        ViewModel.ToggleNodes = settings.ToggleNodes
        ViewModel.ToggleNodesText = settings.ToggleNodesText
        ViewModel.ToggleSymmetryNodes = settings.ToggleSymmetryNodes
        ViewModel.ToggleMembersText = settings.ToggleMembersText
        ViewModel.ToggleGroupsText = settings.ToggleGroupsText
        ViewModel.ToggleSymmetryMembers = settings.ToggleSymmetryMembers
        ViewModel.ToggleRedundants = settings.ToggleRedundants

        ' The two ribbon color buttons are checked from the restored ModelColor. If it matches
        ' neither key, both buttons end up unchecked.
        RibBtnBeamTruss.IsChecked = ViewModel.ModelColor = StringTable.GetString418()
        RibBtnPatGenColor.IsChecked = ViewModel.ModelColor = StringTable.GetPatGenColorKey()

        ' Only members with an entry in the saved map change. Members without one keep their
        ' current visibility.
        If CADPanel IsNot Nothing AndAlso settings.MemberVisibility IsNot Nothing Then
            For Each member As Pat_Member In CADPanel.AllMembers
                Dim visible As Boolean
                If settings.MemberVisibility.TryGetValue(member.MemberNum, visible) Then member.Visible = visible
            Next
        End If

        ' BlockHandlers is set while menu checks and list selections change, and Finally clears it
        ' even if an exception is thrown.
        BlockHandlers = True
        Try
            If ViewModel.SplitPanelViews IsNot Nothing AndAlso settings.PanelViewChecks IsNot Nothing Then
                For Each menuItem As System.Windows.Controls.MenuItem In ViewModel.SplitPanelViews

                    Dim itemTag As String = If(menuItem.Tag?.ToString(), StringTable.GetFallbackText())
                    Dim itemHeader As String = If(menuItem.Header?.ToString(), StringTable.GetFallbackText())

                    ' A menu item is matched on tag and header first, then on tag alone, so an
                    ' entry whose header text changed still gets its saved check. Items with no
                    ' match keep their current state.
                    Dim check As PanelViewCheck = settings.PanelViewChecks.FirstOrDefault(Function(candidate As PanelViewCheck) candidate.Tag = itemTag AndAlso candidate.Header = itemHeader)
                    If check Is Nothing Then check = settings.PanelViewChecks.FirstOrDefault(Function(candidate As PanelViewCheck) candidate.Tag = itemTag)
                    If check IsNot Nothing Then menuItem.IsChecked = check.IsChecked
                Next
            End If

            If ToggleButtonsList IsNot Nothing AndAlso settings.ToggleButtonSelections IsNot Nothing Then
                For Each listItem As System.Windows.Controls.ListBoxItem In ToggleButtonsList.Items
                    Dim itemContent As String = If(listItem.Content?.ToString(), StringTable.GetFallbackText())

                    ' List items are matched on name and content first, then on content alone.
                    ' Unmatched items keep their selection.
                    Dim selection As ToggleSelection = settings.ToggleButtonSelections.FirstOrDefault(Function(candidate As ToggleSelection) candidate.Name = listItem.Name AndAlso candidate.Content = itemContent)
                    If selection Is Nothing Then selection = settings.ToggleButtonSelections.FirstOrDefault(Function(candidate As ToggleSelection) candidate.Content = itemContent)
                    If selection IsNot Nothing Then listItem.IsSelected = selection.IsSelected
                Next
            End If
        Finally
            BlockHandlers = False
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new DefaultValues with 1D and uses reflection to copy every public property that
    ''' can be both read and written. Read-only properties keep the values set by the constructor,
    ''' and reference-typed values are shared with the source rather than duplicated. Nothing in
    ''' gives Nothing out.
    ''' </summary>
    Private Function CloneDefaultValues(ByVal source As DefaultValues) As DefaultValues
        If source Is Nothing Then
            Return Nothing
        End If

        Dim copy As New DefaultValues(1D)
        For Each prop As System.Reflection.PropertyInfo In GetType(DefaultValues).GetProperties()
            If prop.CanRead AndAlso prop.CanWrite Then
                prop.SetValue(copy, prop.GetValue(source, Nothing), Nothing)
            End If
        Next

        Return copy
    End Function

    ''' <summary>
    ''' Two snapshots are equal when their serialized texts match ordinally. Two Nothing snapshots
    ''' serialize the same and compare equal.
    ''' </summary>
    Private Function SnapshotsEqual(ByVal first As PanelState, ByVal second As PanelState) As Boolean
        Return String.Equals(Me.SerializeSnapshot(first), Me.SerializeSnapshot(second), StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Writes the snapshot as lines in a fixed order, so equal states give equal text. Prefixes,
    ''' group and SNum reuse the view-line format. The index counters and SaveChanges share a second
    ''' format line, and display settings come last.
    ''' </summary>
    Private Function SerializeSnapshot(ByVal snapshot As PanelState) As String
        If snapshot Is Nothing Then
            Return StringTable.GetFallbackText()
        End If

        Dim builder As New System.Text.StringBuilder
        builder.AppendLine(snapshot.HasPanel.ToString())
        builder.AppendLine(snapshot.PanelName)
        builder.AppendLine(snapshot.PanelShape)
        builder.AppendLine(snapshot.PanelType)
        builder.AppendLine(snapshot.TempPanelType)
        Me.AppendDefaultValues(builder, snapshot.DefVal)
        Me.AppendLines(builder, snapshot.NodesText)
        Me.AppendLines(builder, snapshot.MembersText)
        Me.AppendLines(builder, snapshot.Views)
        Me.AppendLines(builder, snapshot.EffecLenText)
        builder.AppendLine(String.Format(StringTable.GetString575(), snapshot.NodePrefix, snapshot.MemberPrefix, snapshot.TempMemberPrefix, snapshot.MemGroup, snapshot.SNum))

        builder.AppendLine(String.Format(StringTable.GetString577(), snapshot.LastClsIndex, snapshot.LastFaceIndex, snapshot.LastSymmIndex, snapshot.LastSurfIndex, snapshot.LastDesgnIndex, snapshot.SaveChanges))
        Me.WriteSettings(builder, snapshot.Display)

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Properties are written in name order, so the text does not depend on the order reflection
    ''' returns them. Each line is the name, the separator and the value, with null values printed
    ''' as the fallback text. A Nothing object writes a single marker line instead.
    ''' </summary>
    Private Sub AppendDefaultValues(ByVal builder As System.Text.StringBuilder, ByVal values As DefaultValues)
        If values Is Nothing Then
            builder.AppendLine(StringTable.GetString578())
            Exit Sub
        End If

        For Each prop As System.Reflection.PropertyInfo In GetType(DefaultValues).GetProperties().OrderBy(Function(candidate As System.Reflection.PropertyInfo) candidate.Name)
            builder.AppendLine(prop.Name & StringTable.GetString579() & If(prop.GetValue(values, Nothing), StringTable.GetFallbackText()).ToString())
        Next
    End Sub

    ''' <summary>
    ''' A Nothing list writes a marker line, while an empty list writes no lines at all.
    ''' </summary>
    Private Sub AppendLines(ByVal builder As System.Text.StringBuilder, ByVal lines As List(Of String))
        If lines Is Nothing Then
            builder.AppendLine(StringTable.GetString580())
            Exit Sub
        End If

        For Each line As String In lines
            builder.AppendLine(line)
        Next
    End Sub

    ''' <summary>
    ''' Uses the same line format as the PanelItem BuildGroupedTree overload, but null names are
    ''' passed to String.Format as they are rather than replaced by the fallback text.
    ''' </summary>
    Private Sub AppendLines(ByVal builder As System.Text.StringBuilder, ByVal views As List(Of PanelItem))
        If views Is Nothing Then
            builder.AppendLine(StringTable.GetString581())
            Exit Sub
        End If

        For Each view As PanelItem In views
            builder.AppendLine(String.Format(StringTable.GetString575(), view.SNum, view.Name, view.Point1Name, view.Point2Name, view.Point3Name))
        Next
    End Sub

End Class
End Namespace
