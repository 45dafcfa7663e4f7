' Drives the pattern-library flyout of the main window. It reads a view library text file of
' marker-delimited records and builds the PanelTree from them, either grouped by pattern type or
' as a single recent list. It then filters that tree by search text while remembering how the
' groups were expanded. Selecting a pattern item loads that pattern's text into the panel and
' picks which view toggle buttons are shown. Closing the flyout after OpenSelectedPattern_Click
' reloads that same text through the OpenFromView and ViewToOpenText handshake. The toggle
' handlers set a camera preset and member visibility by surface, and every handler respects the
' shared BlockHandlers guard.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Effects
Imports HelixToolkit.Wpf.SharpDX
Imports MahApps.Metro.Controls
Imports AlreTor
Imports App.Text

Namespace PatGen
Partial Public Class MainPWindow
    Inherits Fluent.RibbonWindow

#Region "Fields"

    ''' <summary>
    ''' Type of the last selected pattern; PanelTree_SelectedItemChanged compares against it so
    ''' Default_values and unhiding run only when the type actually changes.
    ''' </summary>
    Public TempPanelType As String

    ''' <summary>
    ''' Set by OpenSelectedPattern_Click and read when the flyout closes; ViewToOpenText holds the
    ''' pattern text last loaded by a tree selection, so the close path can load it again.
    ''' </summary>
    Private OpenFromView As Boolean
    Private ViewToOpenText As String
    ''' <summary>
    ''' Maps the header text of each top-level tree item to its IsExpanded value, captured when a
    ''' search filter starts and used to restore it when the filter is cleared.
    ''' </summary>
    Private ReadOnly _panelTreeExpansionStates As Dictionary(Of String, Boolean)
    ''' <summary>
    ''' True while a non-empty filter is applied, so expansion is captured only on the change into
    ''' filtering and restored only on the change out of it.
    ''' </summary>
    Private _isPanelTreeFilterActive As Boolean

#End Region

#Region "Handlers"
    ''' <summary>
    ''' Selects all text when a box is entered; when a TextBox shows the StringTable.bV text, that
    ''' text is replaced with StringTable.C and the foreground is set to black. A NumericUpDown
    ''' sender only gets its text selected.
    ''' </summary>
    Private Sub TextBox_SelectAll(sender As Object, e As RoutedEventArgs)
        Dim txtBox As TextBox = TryCast(sender, TextBox)
        If txtBox IsNot Nothing Then
            txtBox.SelectAll()
            If txtBox.Text = StringTable.bV() Then
                txtBox.Text = StringTable.C()
                txtBox.Foreground = Brushes.Black
            End If
        Else
            Dim numUpDown As NumericUpDown = TryCast(sender, NumericUpDown)
            If numUpDown IsNot Nothing Then numUpDown.SelectAll()
        End If
    End Sub

    ''' <summary>
    ''' Delete clears the combo's selection by setting SelectedIndex to -1, which raises its
    ''' selection-changed event with no item selected.
    ''' </summary>
    Private Sub ComboBox_KeyDown(sender As Object, e As KeyEventArgs)
        If BlockHandlers = True Or ViewModel Is Nothing Then Return

        Dim temp As ComboBox = CType(sender, ComboBox)
        If temp IsNot Nothing AndAlso e.Key = Key.Delete Then
            temp.SelectedIndex = -1
        End If
    End Sub

    ''' <summary>
    ''' On close, handlers are blocked while the panel is reset and every toggle item is deselected.
    ''' Then the saved text is loaded with the second argument True when the close came from
    ''' OpenSelectedPattern_Click, otherwise only the title is reset. On open, OpenFromView is
    ''' cleared so a plain close does not reload, and all toggle items are collapsed until a
    ''' selection shows the relevant ones.
    ''' </summary>
    Private Sub ViewFlyout_IsOpenChanged(sender As Object, e As RoutedEventArgs)
        If ViewModel Is Nothing Then Exit Sub
        If ViewModel.IsViewPatternOpen = False Then
            ' Stays set until after the load at the end of this branch, so deselecting the toggle
            ' items does not run their camera and visibility handlers.
            BlockHandlers = True
            ResetPanel()

            For Each item As ListBoxItem In ToggleButtonsList.Items
                item.IsSelected = False
            Next

            If OpenFromView = True Then
                LoadPanelFromText(ViewToOpenText, True)
            Else
                ViewModel.Title = StringTable.C()
            End If
            BlockHandlers = False
            PCommands.ZoomExtents.Execute(Nothing, Me)
        Else
            OpenFromView = False
            For Each item As ListBoxItem In ToggleButtonsList.Items
                item.Visibility = Visibility.Collapsed
            Next
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the tree from scratch, so the saved expansion states and filter flag are dropped
    ''' first. If the library file is missing, the user is asked for one, and a result equal to
    ''' StringTable.C leaves the tree empty.
    ''' </summary>
    Private Sub RefreshPanelTree()
        _panelTreeExpansionStates.Clear()
        _isPanelTreeFilterActive = False

        ' Sort descriptions are cleared as well as items because only grouped mode adds one; a
        ' leftover sort would reorder the recent list, which depends on insertion order.
        PanelTree.Items.SortDescriptions.Clear()
        PanelTree.Items.Clear()

        If File.Exists(My.Settings.ViewLibPath) = False Then
            MsgBox(StringTable.GetString483() + My.Settings.ViewLibPath + StringTable.GetString391(),
                   MsgBoxStyle.Critical,
                   Title:=StringTable.GetString484())
            ViewModel.TxtViewLibrary = LoadLibraryFile(StringTable.GetString485())

            If ViewModel.TxtViewLibrary = StringTable.C() Then
                Exit Sub
            End If
        End If

        Dim thisPanelsList As List(Of PanelsInfo) = ReadViewLibrary(My.Settings.ViewLibPath)

        If ViewModel.ShowRecentPatterns Then
            BuildRecentTree(thisPanelsList)
        Else
            BuildGroupedTree(thisPanelsList)
        End If

        ' Reapplies the current search text so a rebuilt tree keeps honouring an active filter.
        ApplyPatternFilter(ViewModel.PatternSearchText)
    End Sub

    ''' <summary>
    ''' Any line containing StringTable.GetString386 starts a record, and the next three lines are
    ''' read as name, description and type. StringTable.C stands in for any line past the end of the
    ''' file. Records with a blank name or type are dropped; for example a marker line followed by
    ''' "P1", "desc", "TypeA" yields PanelsInfo("P1", "desc", "TypeA").
    ''' </summary>
    Private Shared Function ReadViewLibrary(viewLibPath As String) As List(Of PanelsInfo)
        Dim thisPanelsList As New List(Of PanelsInfo)()
        Using sr As StreamReader = My.Computer.FileSystem.OpenTextFileReader(viewLibPath)
            While Not sr.EndOfStream
                If InStr(sr.ReadLine, StringTable.GetString386) > 0 Then
                    Dim patternName As String = If(sr.EndOfStream, StringTable.C(), sr.ReadLine)

                    Dim tempDesc As String = If(sr.EndOfStream, StringTable.C(), sr.ReadLine)

                    Dim patTypeName As String = If(sr.EndOfStream, StringTable.C(), sr.ReadLine)

                    If Not String.IsNullOrWhiteSpace(patternName) AndAlso
                       Not String.IsNullOrWhiteSpace(patTypeName) Then
                        thisPanelsList.Add(New PanelsInfo(patternName, tempDesc, patTypeName))
                    End If
                End If
            End While
        End Using
        Return thisPanelsList
    End Function

    ''' <summary>
    ''' Builds one group node (Tag 1) per distinct type and places each pattern under the type of
    ''' its last record, since later records overwrite patternToType. If "P1" appears under TypeA
    ''' and then TypeB, it is listed only under TypeB. A group left with no children is later
    ''' collapsed by ApplyPatternFilter because no child matches.
    ''' </summary>
    Private Sub BuildGroupedTree(thisPanelsList As List(Of PanelsInfo))
        Dim patternToType As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Dim typeToItem As New Dictionary(Of String, TreeViewItem)(StringComparer.Ordinal)

        For Each panel As PanelsInfo In thisPanelsList
            patternToType(panel.PanelPattern) = panel.PanelType

            If Not typeToItem.ContainsKey(panel.PanelType) Then
                Dim treeP As New TreeViewItem() With {
                    .Header = panel.PanelType,
                    .Tag = 1,
                    .Cursor = Cursors.Arrow
                }
                typeToItem(panel.PanelType) = treeP
                PanelTree.Items.Add(treeP)
            End If
        Next

        ' Sorts the top-level group items ascending by the property named by
        ' StringTable.GetString486; child items are ordered by the OrderBy below instead.
        PanelTree.Items.SortDescriptions.Add(New SortDescription(StringTable.GetString486, ListSortDirection.Ascending))

        For Each pat As String In patternToType.Keys _
                                   .OrderBy(Function(x) x)
            typeToItem(patternToType(pat)).Items.Add(CreatePatternItem(pat, patternToType(pat)))
        Next
    End Sub

    Private Sub BuildRecentTree(thisPanelsList As List(Of PanelsInfo))
        Dim recentPatternsItem As New TreeViewItem() With {
            .Header = StringTable.GetString487(),
            .Tag = 1,
            .Cursor = Cursors.Arrow,
            .IsExpanded = True
        }
        ' Uses ordinal matching, so pattern names differing only in case count as different
        ' patterns here.
        Dim seenPatterns As New HashSet(Of String)(StringComparer.Ordinal)

        PanelTree.Items.Add(recentPatternsItem)

        ' Walks the records newest-first, and the HashSet keeps only the first, newest occurrence
        ' of each name; records A, B, A show as A then B.
        For Each panel As PanelsInfo In thisPanelsList.AsEnumerable().Reverse()
            If seenPatterns.Add(panel.PanelPattern) Then
                recentPatternsItem.Items.Add(CreatePatternItem(panel.PanelPattern, panel.PanelType))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Tag 2 marks a pattern leaf for IsPatternItem, as opposed to Tag 1 on group nodes.
    ''' DataContext carries the pattern type so GetPatternName can read it without walking the
    ''' visual tree.
    ''' </summary>
    Private Function CreatePatternItem(panel As String, patType As String) As TreeViewItem
        Dim treeA As New TreeViewItem() With {
            .Header = panel,
            .Tag = 2,
            .DataContext = patType,
            .Cursor = Cursors.Hand
        }

        AddHandler treeA.MouseDoubleClick, AddressOf OnPatternItemDoubleClick

        Return treeA
    End Function

    ''' <summary>
    ''' Acts only while the flyout is open and only for the left button. Selecting the item first
    ''' lets PanelTree_SelectedItemChanged load it, and OpenSelectedPattern_Click then closes the
    ''' flyout with OpenFromView set.
    ''' </summary>
    Private Sub OnPatternItemDoubleClick(sender As Object, e As MouseButtonEventArgs)
        If BlockHandlers Then Exit Sub
        If ViewModel Is Nothing OrElse ViewModel.IsViewPatternOpen = False Then Exit Sub
        If e.ChangedButton <> MouseButton.Left Then Exit Sub

        Dim item As TreeViewItem = TryCast(sender, TreeViewItem)
        If Not IsPatternItem(item) Then Exit Sub

        item.IsSelected = True
        e.Handled = True
        OpenSelectedPattern_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Switching between grouped and recent display needs a full rebuild because the two modes
    ''' produce different tree shapes.
    ''' </summary>
    Private Sub ShowRecentPatternsToggle_Changed(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Then Exit Sub
        If ViewModel Is Nothing OrElse PanelTree Is Nothing Then Exit Sub

        RefreshPanelTree()
    End Sub

    Private Sub PatternSearchTextBox_TextChanged(sender As Object, e As TextChangedEventArgs)
        If ViewModel Is Nothing Then Exit Sub

        Dim searchTextBox As TextBox = TryCast(sender, TextBox)
        ' The null-conditional passes Nothing for a non-TextBox sender, which ApplyPatternFilter
        ' treats as StringTable.C.
        ApplyPatternFilter(searchTextBox?.Text)
    End Sub

    ''' <summary>
    ''' Walks the two-level tree. A child stays visible when its header contains the trimmed text,
    ''' ignoring case, and a parent stays visible only when at least one child does. Filtering also
    ''' expands parents that have matches. For example, the filter "ab" over children "Slab" and
    ''' "Beam" shows Slab, collapses Beam, and expands their parent. Without a filter every child
    ''' shows, so only childless parents are collapsed.
    ''' </summary>
    Private Sub ApplyPatternFilter(searchText As String)
        Dim filterText As String = If(searchText, StringTable.C()).Trim()
        Dim hasFilter As Boolean = filterText <> StringTable.C()
        Dim selectedItem As TreeViewItem = TryCast(PanelTree.SelectedItem, TreeViewItem)

        If hasFilter AndAlso Not _isPanelTreeFilterActive Then
            _panelTreeExpansionStates.Clear()

            ' Remember the expansion state before the filter changes it.
            For Each treeItem As TreeViewItem In PanelTree.Items
                _panelTreeExpansionStates(treeItem.Header.ToString()) = treeItem.IsExpanded
            Next
        ElseIf Not hasFilter AndAlso _isPanelTreeFilterActive Then
            ' Restore the pre-filter expansion state when the search is cleared.
            For Each treeItem As TreeViewItem In PanelTree.Items
                Dim wasExpanded As Boolean
                If _panelTreeExpansionStates.TryGetValue(treeItem.Header.ToString(), wasExpanded) Then
                    If treeItem.IsExpanded <> wasExpanded Then
                        treeItem.IsExpanded = wasExpanded
                    End If
                End If
            Next
        End If

        For Each parentItem As TreeViewItem In PanelTree.Items
            Dim childMatched As Boolean = False

            For Each child As TreeViewItem In parentItem.Items
                Dim childIsVisible As Boolean = Not hasFilter OrElse
                                                child.Header.ToString().IndexOf(filterText, StringComparison.OrdinalIgnoreCase) >= 0

                Dim desiredChildVisibility As Visibility = If(childIsVisible,
                                                             Visibility.Visible,
                                                             Visibility.Collapsed)

                ' Assigns only on a real change so unchanged items do not have their dependency
                ' property set again.
                If child.Visibility <> desiredChildVisibility Then
                    child.Visibility = desiredChildVisibility
                End If

                If childIsVisible Then childMatched = True

                ' A selected item that becomes hidden is deselected so the selection never rests
                ' on an invisible node.
                If ReferenceEquals(selectedItem, child) AndAlso Not childIsVisible Then
                    child.IsSelected = False
                End If
            Next

            Dim desiredParentVisibility As Visibility = If(childMatched,
                                                          Visibility.Visible,
                                                          Visibility.Collapsed)

            If parentItem.Visibility <> desiredParentVisibility Then
                parentItem.Visibility = desiredParentVisibility
            End If

            If hasFilter Then
                If childMatched AndAlso Not parentItem.IsExpanded Then
                    parentItem.IsExpanded = True
                End If
            End If

            If ReferenceEquals(selectedItem, parentItem) AndAlso Not childMatched Then
                parentItem.IsSelected = False
            End If
        Next

        ' Updated only after the walk so the next call can detect the transition into or out of
        ' filtering.
        _isPanelTreeFilterActive = hasFilter
        If hasFilter = False Then _panelTreeExpansionStates.Clear()
    End Sub

    ''' <summary>
    ''' Ignores group nodes and snapshots undo state before anything changes. It resets every toggle
    ''' button to a default layout, then shows a subset according to the pattern type. Finally it
    ''' loads the pattern text and records one undo step covering the whole selection.
    ''' </summary>
    Private Sub PanelTree_SelectedItemChanged(sender As Object, e As RoutedPropertyChangedEventArgs(Of Object))
        If BlockHandlers = True Or ViewModel Is Nothing Then Exit Sub
        Dim selectedItem As TreeViewItem = TryCast(PanelTree.SelectedItem, TreeViewItem)
        If Not IsPatternItem(selectedItem) Then Exit Sub

        Dim temp As PanelState = CreateUndoSnapshot()
        Dim patType As String = GetPatternName(selectedItem)

        TglBtnElev.Visibility = Visibility.Visible
        TglBtnDia.Visibility = Visibility.Collapsed
        TglBtnDia.Content = StringTable.bW()
        TglBtnHip.Visibility = Visibility.Collapsed
        TglBtnAbot.Visibility = Visibility.Collapsed
        TglBtnAtop.Visibility = Visibility.Collapsed
        TglBtnPInner.Visibility = Visibility.Collapsed
        TglBtnBotDia.Visibility = Visibility.Collapsed
        TglBtnWInner.Visibility = Visibility.Collapsed

        ' Branch order matters because the first match wins; the substring test on StringTable.bx
        ' runs before the exact comparisons, so a type containing it never reaches them.
        If InStr(patType, StringTable.bx) <> 0 Then
            TglBtnAbot.Visibility = Visibility.Visible
            TglBtnAtop.Visibility = Visibility.Visible
        ElseIf patType = StringTable.O Or patType.Contains(StringTable.bw) Then
            TglBtnPInner.Visibility = Visibility.Visible
        ElseIf patType = StringTable.m Then
            'NOP
        ElseIf patType = StringTable.q Then
            TglBtnDia.Visibility = Visibility.Visible
            TglBtnWInner.Visibility = Visibility.Visible
        ElseIf patType = StringTable.R Then
            TglBtnWInner.Visibility = Visibility.Visible
        ElseIf InStr(patType, StringTable.bZ) _
               Or patType = StringTable.k Then
            TglBtnDia.Visibility = Visibility.Visible
            TglBtnDia.Content = StringTable.GetString488()
            TglBtnBotDia.Visibility = Visibility.Visible
            ' The hip toggle appears only for an exact StringTable.k type, not for types that
            ' merely contain StringTable.bZ.
            TglBtnHip.Visibility = If(patType = StringTable.k, Visibility.Visible, Visibility.Collapsed)
        ElseIf patType = StringTable.bW() Then
            TglBtnElev.Visibility = Visibility.Collapsed
            TglBtnDia.Visibility = Visibility.Visible
        Else
            TglBtnDia.Visibility = Visibility.Visible
            TglBtnHip.Visibility = Visibility.Visible
        End If

        PanelName = selectedItem.Header.ToString()
        PanelType = patType

        If DefVal IsNot Nothing Then
            DefVal.BodySlopeNode = StringTable.C()
            DefVal.BodySlopeFaceNode = StringTable.C()
        End If

        ' VB string comparison treats Nothing as an empty string, so on the first selection
        ' Default_values runs for any non-empty type.
        If TempPanelType <> PanelType Then
            Default_values()
            PCommands.CmdUnhideMembers.Execute(False, Me)
        End If

        TempPanelType = PanelType

        ' Kept in ViewToOpenText so closing the flyout through OpenSelectedPattern_Click can load
        ' the same text again with the second argument True.
        ViewToOpenText = ReadPatternText(My.Settings.ViewLibPath, PanelName)
        LoadPanelFromText(ViewToOpenText, False)
        PCommands.ZoomExtents.Execute(Nothing, Me)
        RecordUndoState(StringTable.GetString489(), temp)
    End Sub

    ''' <summary>
    ''' Keeps the previous library value and puts it back when LoadLibraryFile returns
    ''' StringTable.C; otherwise the panel is reset, the tree rebuilt and one undo step recorded.
    ''' </summary>
    Private Sub BtnViewLibrary_Click(sender As Object, e As RoutedEventArgs)
        Dim temp As PanelState = CreateUndoSnapshot()
        Dim tmp As String = ViewModel.TxtViewLibrary
        ViewModel.TxtViewLibrary = LoadLibraryFile(StringTable.GetString485())

        If ViewModel.TxtViewLibrary = StringTable.C() Then
            ViewModel.TxtViewLibrary = tmp
        Else
            ResetPanel()

            RefreshPanelTree()
            RecordUndoState(StringTable.GetString490(), temp)
        End If
    End Sub

    Private Sub OpenSelectedPattern_Click(sender As Object, e As RoutedEventArgs)
        Dim _item As TreeViewItem = TryCast(PanelTree.SelectedItem, TreeViewItem)
        If Not IsPatternItem(_item) Then
            MsgBox(StringTable.GetString491(), MsgBoxStyle.Information, StringTable.BP())
        Else
            ' Must be set before IsViewPatternOpen changes, because the close path in
            ' ViewFlyout_IsOpenChanged reads it.
            OpenFromView = True
            ViewModel.IsViewPatternOpen = False
        End If
    End Sub

    ''' <summary>
    ''' Climbs the visual tree to the nearest TreeViewItem or TreeView ancestor. For a child this is
    ''' its group node; for a top-level item it is the TreeView, which GetPatternName's TryCast
    ''' turns into Nothing.
    ''' </summary>
    Private Shared Function FindParentContainer(Temp As TreeViewItem) As ItemsControl
        Dim presenter As DependencyObject = VisualTreeHelper.GetParent(Temp)
        While Not TypeOf presenter Is TreeViewItem AndAlso Not TypeOf presenter Is TreeView
            presenter = VisualTreeHelper.GetParent(presenter)
        End While
        Return TryCast(presenter, ItemsControl)
    End Function

    ''' <summary>
    ''' Object.Equals compares the boxed Integer 2 set by CreatePatternItem by value; a Tag of Long
    ''' 2 would not match.
    ''' </summary>
    Private Shared Function IsPatternItem(item As TreeViewItem) As Boolean
        Return item IsNot Nothing AndAlso _
               Object.Equals(item.Tag, 2)
    End Function

    ''' <summary>
    ''' Prefers the type stored in DataContext and falls back to the header of the parent group
    ''' node, whose header is the type in grouped mode; it returns StringTable.C when neither
    ''' exists.
    ''' </summary>
    Private Shared Function GetPatternName(item As TreeViewItem) As String
        Dim temp As String = TryCast(item.DataContext, String)

        If Not String.IsNullOrWhiteSpace(temp) Then Return temp

        Dim parentItem As TreeViewItem = TryCast(FindParentContainer(item), TreeViewItem)
        Return If(parentItem?.Header?.ToString(), StringTable.C())
    End Function

    ''' <summary>
    ''' Reads the file as a state machine. A marker line closes the previous record, keeping its
    ''' text if its name matches, and sets reading. The next line becomes the record name and the
    ''' first buffered line, and later lines are appended until the next marker. The marker line
    ''' itself is never included. For a marker followed by "P1", "d", "T", selecting "P1" returns
    ''' those three lines, each ending in a newline. The match is ordinal and case-sensitive, and if
    ''' a name repeats, the last record wins.
    ''' </summary>
    Private Shared Function ReadPatternText(viewLibPath As String,
                                            selectedPattern As String) As String
        Dim temp As String = StringTable.C()
        Dim filelines As StringBuilder = Nothing
        Dim currentPattern As String = StringTable.C()
        Dim reading As Boolean = False

        Using reader As StreamReader = My.Computer.FileSystem.OpenTextFileReader(viewLibPath)
            While Not reader.EndOfStream
                Dim currentLine As String = reader.ReadLine()

                If InStr(currentLine, StringTable.GetString386) > 0 Then
                    If filelines IsNot Nothing AndAlso
                        String.Equals(currentPattern,
                                      selectedPattern,
                                      StringComparison.Ordinal) Then
                        temp = filelines.ToString()
                    End If

                    filelines = Nothing
                    currentPattern = StringTable.C()
                    reading = True
                ElseIf reading Then
                    currentPattern = currentLine
                    filelines = New StringBuilder()
                    filelines.AppendLine(currentLine)
                    reading = False
                ElseIf filelines IsNot Nothing Then
                    filelines.AppendLine(currentLine)
                End If
            End While
        End Using

        ' The last record has no closing marker, so it is checked once more after the loop.
        If filelines IsNot Nothing AndAlso
            String.Equals(currentPattern,
                          selectedPattern,
                          StringComparison.Ordinal) Then
            temp = filelines.ToString()
        End If

        Return temp
    End Function

    ''' <summary>
    ''' A non-Nothing sender moves the camera onto the negative Y axis, looking along +Y with Z up;
    ''' a Nothing sender keeps the camera and only reapplies visibility. A member shows only when
    ''' its surface contains StringTable.GetString430 and it meets one of three member-number and
    ''' direction or class rules.
    ''' </summary>
    Private Sub TglBtnElev_SelectionChanged(sender As Object, e As RoutedEventArgs)
        If BlockHandlers = True Or ViewModel Is Nothing Then
        Else
            If CADPanel Is Nothing Then Exit Sub
            If sender IsNot Nothing Then
                ViewModel.Camera.Position = New System.Windows.Media.Media3D.Point3D(0, -200, 0)
                ViewModel.Camera.LookDirection = New System.Windows.Media.Media3D.Vector3D(0, 200, 0)
                ViewModel.Camera.UpDirection = New System.Windows.Media.Media3D.Vector3D(0, 0, 1)
            End If

            For N = 0 To CADPanel.AllMembers.Count - 1
                If CADPanel.AllMembers(N).Surface.Contains(StringTable.GetString430) Then
                    If Not CADPanel.AllMembers(N).MemberNum.Contains(StringTable.H) _
                       And CADPanel.AllMembers(N).MemDirection = StringTable.GetString434 Then
                        CADPanel.AllMembers(N).Visible = True
                    ElseIf Not CADPanel.AllMembers(N).MemberNum.Contains(StringTable.g) _
                           And CADPanel.AllMembers(N).MemDirection = StringTable.GetString432 Then
                        CADPanel.AllMembers(N).Visible = True
                    ElseIf Not CADPanel.AllMembers(N).MemberNum.Contains(StringTable.h) _
                           And CADPanel.AllMembers(N).MClass.Contains(StringTable.cZ) Then
                        CADPanel.AllMembers(N).Visible = True
                    Else
                        CADPanel.AllMembers(N).Visible = False
                    End If
                Else
                    CADPanel.AllMembers(N).Visible = False
                End If
            Next
            RefreshDrawing()
            PCommands.ZoomExtents.Execute(Nothing, Me)
            RecordUndoState(StringTable.GetString492, Nothing)
        End If
    End Sub

    Private Sub TglBtnDia_SelectionChanged(sender As Object, e As RoutedEventArgs)
        If BlockHandlers = True Or ViewModel Is Nothing Then
        Else
            If sender IsNot Nothing Then
                ViewModel.Camera.Position = New System.Windows.Media.Media3D.Point3D(0, 0, 200)
                ViewModel.Camera.LookDirection = New System.Windows.Media.Media3D.Vector3D(0, 0, -200)
                ViewModel.Camera.UpDirection = New System.Windows.Media.Media3D.Vector3D(0, 1, 0)
            End If

            If CADPanel IsNot Nothing Then
                ' InStr returns positions, so Or-ing them is nonzero when either text occurs;
                ' positions 0 and 3 give 3. The chosen surface text matches the caption the
                ' selection handler gave TglBtnDia.
                Dim patSurf As String = If((InStr(DirectCast(CADPanel, PanelsInfo).PanelType, StringTable.bZ) Or InStr(DirectCast(CADPanel, PanelsInfo).PanelType, StringTable.k)) <> 0,
                                           StringTable.GetString488,
                                           StringTable.bW)

                For N = 0 To CADPanel.AllMembers.Count - 1
                    CADPanel.AllMembers(N).Visible = InStr(CADPanel.AllMembers(N).Surface, patSurf) <> 0
                Next
                RefreshDrawing()
                PCommands.ZoomExtents.Execute(Nothing, Me)
                RecordUndoState(StringTable.GetString493, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses an oblique camera from (-200, -200, 200) looking back toward the origin. Members whose
    ''' number contains StringTable.g or StringTable.H are always hidden, and the rest show when
    ''' their surface contains StringTable.GetString494.
    ''' </summary>
    Private Sub TglBtnHip_SelectionChanged(sender As Object, e As RoutedEventArgs)
        If BlockHandlers = True Or ViewModel Is Nothing Then
        Else
            If sender IsNot Nothing Then
                ViewModel.Camera.Position = New System.Windows.Media.Media3D.Point3D(-200, -200, 200)
                ViewModel.Camera.LookDirection = New System.Windows.Media.Media3D.Vector3D(200, 200, -200)
                ViewModel.Camera.UpDirection = New System.Windows.Media.Media3D.Vector3D(0, 0, 1)
            End If

            If CADPanel IsNot Nothing Then
                For N = 0 To CADPanel.AllMembers.Count - 1
                    If (InStr(CADPanel.AllMembers(N).MemberNum, StringTable.g) Or InStr(CADPanel.AllMembers(N).MemberNum, StringTable.H)) <> 0 Then
                        CADPanel.AllMembers(N).Visible = False
                    Else
                        CADPanel.AllMembers(N).Visible = InStr(CADPanel.AllMembers(N).Surface, StringTable.GetString494) <> 0
                    End If
                Next
                RefreshDrawing()
                PCommands.ZoomExtents.Execute(Nothing, Me)
                RecordUndoState(StringTable.GetString495, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Top-down camera with Y up; shows exactly the members whose surface contains
    ''' StringTable.GetString496, and redraws even when no panel is loaded.
    ''' </summary>
    Private Sub TglBtnAbot_SelectionChanged(sender As Object, e As RoutedEventArgs)
        If BlockHandlers = True Or ViewModel Is Nothing Then
        Else
            If sender IsNot Nothing Then
                ViewModel.Camera.Position = New System.Windows.Media.Media3D.Point3D(0, 0, 200)
                ViewModel.Camera.LookDirection = New System.Windows.Media.Media3D.Vector3D(0, 0, -200)
                ViewModel.Camera.UpDirection = New System.Windows.Media.Media3D.Vector3D(0, 1, 0)
            End If

            If CADPanel IsNot Nothing Then
                For N = 0 To CADPanel.AllMembers.Count - 1
                    CADPanel.AllMembers(N).Visible = InStr(CADPanel.AllMembers(N).Surface, StringTable.GetString496) <> 0
                Next
            End If
            RefreshDrawing()
            PCommands.ZoomExtents.Execute(Nothing, Me)
            RecordUndoState(StringTable.GetString497, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Same top-down camera as the other plan toggles, filtering members on the
    ''' StringTable.GetString498 surface text.
    ''' </summary>
    Private Sub TglBtnAtop_SelectionChanged(sender As Object, e As RoutedEventArgs)
        If BlockHandlers = True Or ViewModel Is Nothing Then
        Else
            If sender IsNot Nothing Then
                ViewModel.Camera.Position = New System.Windows.Media.Media3D.Point3D(0, 0, 200)
                ViewModel.Camera.LookDirection = New System.Windows.Media.Media3D.Vector3D(0, 0, -200)
                ViewModel.Camera.UpDirection = New System.Windows.Media.Media3D.Vector3D(0, 1, 0)
            End If

            If CADPanel IsNot Nothing Then
                For N = 0 To CADPanel.AllMembers.Count - 1
                    CADPanel.AllMembers(N).Visible = InStr(CADPanel.AllMembers(N).Surface, StringTable.GetString498) <> 0
                Next
            End If
            RefreshDrawing()
            PCommands.ZoomExtents.Execute(Nothing, Me)
            RecordUndoState(StringTable.GetString499, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Camera on the negative X axis looking along +X. A member shows only when its surface
    ''' matches, its number lacks StringTable.g, and both end nodes have x at or below zero. A
    ''' member from x -5 to x 0 shows, while one ending at x 1 is hidden.
    ''' </summary>
    Private Sub TglBtnPInner_SelectionChanged(sender As Object, e As RoutedEventArgs)
        If BlockHandlers = True Or ViewModel Is Nothing Then
        Else
            If sender IsNot Nothing Then
                ViewModel.Camera.Position = New System.Windows.Media.Media3D.Point3D(-200, 0, 0)
                ViewModel.Camera.LookDirection = New System.Windows.Media.Media3D.Vector3D(200, 0, 0)
                ViewModel.Camera.UpDirection = New System.Windows.Media.Media3D.Vector3D(0, 0, 1)
            End If

            If CADPanel IsNot Nothing Then
                For N = 0 To CADPanel.AllMembers.Count - 1
                    CADPanel.AllMembers(N).Visible = (InStr(CADPanel.AllMembers(N).Surface, StringTable.GetString500) > 0 _
                                                      And InStr(CADPanel.AllMembers(N).MemberNum, StringTable.g) = 0 _
                                                      And CADPanel.AllMembers(N).StartNode.x <= 0 _
                                                      And CADPanel.AllMembers(N).EndNode.x <= 0)
                Next
            End If
            RefreshDrawing()
            PCommands.ZoomExtents.Execute(Nothing, Me)
            RecordUndoState(StringTable.GetString501, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Top-down camera; visibility follows the StringTable.GetString502 surface text, and an undo
    ''' step is recorded with no snapshot.
    ''' </summary>
    Private Sub TglBtnBotDia_SelectionChanged(sender As Object, e As RoutedEventArgs)
        If BlockHandlers = True Or ViewModel Is Nothing Then
        Else
            If sender IsNot Nothing Then
                ViewModel.Camera.Position = New System.Windows.Media.Media3D.Point3D(0, 0, 200)
                ViewModel.Camera.LookDirection = New System.Windows.Media.Media3D.Vector3D(0, 0, -200)
                ViewModel.Camera.UpDirection = New System.Windows.Media.Media3D.Vector3D(0, 1, 0)
            End If

            If CADPanel IsNot Nothing Then
                For N = 0 To CADPanel.AllMembers.Count - 1
                    CADPanel.AllMembers(N).Visible = InStr(CADPanel.AllMembers(N).Surface, StringTable.GetString502) <> 0
                Next
            End If
            RefreshDrawing()
            PCommands.ZoomExtents.Execute(Nothing, Me)
            RecordUndoState(StringTable.GetString503, Nothing)
        End If
    End Sub

#End Region
End Class
End Namespace
