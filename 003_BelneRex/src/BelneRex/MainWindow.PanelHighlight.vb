' Drives the 3D viewport's panel highlighting and a few viewport utilities: switching the
' background colour, opening the input folder, showing annotations by camera position, and opening
' dropped files. Mouse moves and clicks over the viewport turn into a panel ID, first by casting a
' ray against the PanelBounds boxes and otherwise by FindHits followed by a point-in-box test.
' HighlightPanel then draws a padded box outline and marks matching rows in the panel, extension,
' leg-comb and tower-comb grids. The state is shared through HighlightedPanelId, HighlightedRow
' and the per-grid item and row fields, and the row-loading handlers reapply the highlight when
' row containers are regenerated. While _BodyNodePickSession is set, hovering does nothing and
' clicks go to HandleViewportClick.
Imports System.ComponentModel
Imports MahApps.Metro.Controls
Imports System.Windows.Input
Imports MahApps.Metro.Actions
Imports MemberTopology.AppGlobals

Imports System.Windows.Media.Animation
Imports System.Windows.Media.Media3D

Imports BelneRex.CustomDialog
Imports System.IO
Imports Microsoft.Win32
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Documents
Imports Fluent
Imports MahApps.Metro
Imports System.Collections.ObjectModel
Imports System.Windows.Data
Imports MahApps.Metro.Controls.Dialogs
Imports System.Windows.Threading
Imports Tekla.Structures
Imports Tekla.Structures.Catalogs
Imports Tekla.Structures.Geometry3d
Imports Tekla.Structures.Model
Imports KeyCabinet

Imports SharpDX
Imports HelixToolkit
Imports HelixToolkit.Wpf.SharpDX

Imports ClosedXML
Imports ClosedXML.Excel
Imports Ookii.Dialogs.Wpf
Imports System.Runtime.CompilerServices
Imports Microsoft.Win32.SafeHandles

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Fields"

    ' --- Panel highlight lookup ---

    ' PanelID -> PanelGrid (view model row)

    ' Transient highlight state (also used for hover)

    ' selection highlight colour

#End Region

#Region "Methods"

    ''' <summary>
    ''' Shows an exclamation message box with the translated Ttr.ChgAppBG text, using the
    ''' application name as the caption.
    ''' </summary>
    Private Sub ShowWarning(ByVal sender As Object, ByVal e As RoutedEventArgs)
        MsgBox(Ttr.ChgAppBG, MsgBoxStyle.Exclamation, My.Resources.AppName)
    End Sub


    ''' <summary>
    ''' Applies ViewModel.BGBLack to the viewport's background, text and axis-label colours and to
    ''' the panel-edge and slope line colours. It then rebuilds every billboard text set so its
    ''' foreground matches the new background.
    ''' </summary>
    Private Sub CMenuBlack_TargetUpdated(sender As Object, e As System.Windows.Data.DataTransferEventArgs)

        Dim ViewPort As Viewport3DX
        ' With no viewport the handler does nothing at all, including the text rebuild further
        ' down.
        If Me.MainView3D IsNot Nothing Then
                ViewPort = MainView3D

                ' Line entities take the colour opposite to the background so the panel edges stay
                ' visible. Slopes use the lighter LightGreen on black and plain Green on white.
                If ViewModel.BGBLack = True Then  ' Switch From white to black

                    ViewPort.BackgroundColor = System.Windows.Media.Colors.Black
                    ViewPort.TextBrush = Brushes.White
                    ViewPort.CoordinateSystemLabelForeground = System.Windows.Media.Colors.White

                    ' Solid entities vs line entities
                    PanelsGeometryModel3D.Color = System.Windows.Media.Colors.White ' Panel Edge lines
                    SlopesGeometryModel3D.Color = System.Windows.Media.Colors.LightGreen

                Else    ' Switch From Black to white

                    ViewPort.BackgroundColor = System.Windows.Media.Colors.White
                    ViewPort.TextBrush = Brushes.Black
                    ViewPort.CoordinateSystemLabelForeground = System.Windows.Media.Colors.Black

                    ' Solid entities vs line entities
                    PanelsGeometryModel3D.Color = System.Windows.Media.Colors.Black ' Panel Edge lines
                    SlopesGeometryModel3D.Color = System.Windows.Media.Colors.Green

                End If

                ' Here extract over then update
                Dim TempTanTextList As ObservableCollection(Of TextInfo) = ViewModel.TranAnglesText.TextInfo
                Dim TempLongAngTextList As ObservableCollection(Of TextInfo) = ViewModel.LongAnglesText.TextInfo

                ViewModel.TranAnglesText = New BillboardText3D
                ViewModel.LongAnglesText = New BillboardText3D
                For Each ti As TextInfo In TempTanTextList
                    ' Text, Origin and Scale are copied unchanged, and only Foreground changes.
                    ' GetTextColor reads the same BGBLack flag as above, so black background gives
                    ' white text.
                    ViewModel.TranAnglesText.TextInfo.Add(New TextInfo With {.Text = ti.Text, .Origin = ti.Origin, .Scale = ti.Scale, .Foreground = GetTextColor()})
                Next
                For Each ti As TextInfo In TempLongAngTextList
                    ViewModel.LongAnglesText.TextInfo.Add(New TextInfo With {.Text = ti.Text, .Origin = ti.Origin, .Scale = ti.Scale, .Foreground = GetTextColor()})
                Next

            ' When TowerText is set, TowerText must hold at least two items and TextBaseWidthX and
            ' TextBaseWidthY at least one each; otherwise the indexing here throws.
            If ViewModel.TowerText IsNot Nothing Then
                Dim TempTextInfo1 As TextInfo = ViewModel.TowerText.TextInfo(0)
                Dim TempTextInfo2 As TextInfo = ViewModel.TowerText.TextInfo(1)
                ViewModel.TowerText = New BillboardText3D
                ViewModel.TowerText.TextInfo.Add(New TextInfo With {.Text = TempTextInfo1.Text, .Origin = TempTextInfo1.Origin, .Scale = TempTextInfo1.Scale, .Foreground = GetTextColor()})
                ViewModel.TowerText.TextInfo.Add(New TextInfo With {.Text = TempTextInfo2.Text, .Origin = TempTextInfo2.Origin, .Scale = TempTextInfo2.Scale, .Foreground = GetTextColor()})

                Dim TempTextInfoW1 As TextInfo = ViewModel.TextBaseWidthX.TextInfo(0)
                Dim TempTextInfoW2 As TextInfo = ViewModel.TextBaseWidthY.TextInfo(0)
                ViewModel.TextBaseWidthX = New BillboardText3D
                ViewModel.TextBaseWidthX.TextInfo.Add(New TextInfo With {.Text = TempTextInfoW1.Text, .Origin = TempTextInfoW1.Origin, .Scale = TempTextInfoW1.Scale, .Foreground = GetTextColor()})
                ViewModel.TextBaseWidthY = New BillboardText3D
                ViewModel.TextBaseWidthY.TextInfo.Add(New TextInfo With {.Text = TempTextInfoW2.Text, .Origin = TempTextInfoW2.Origin, .Scale = TempTextInfoW2.Scale, .Foreground = GetTextColor()})

            End If
        End If

    End Sub

#Region "Open Input Folder"
    ''' <summary>
    ''' The command is enabled only when the file actually exists on disk, so a stored name whose
    ''' file was moved or deleted also disables it.
    ''' </summary>
    Private Sub CmdOpenInputFolder_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Bound commands like this are disabled when InputFileName is null or empty
        e.CanExecute = System.IO.File.Exists(InputFileNameFull)
    End Sub

    Private Sub CmdOpenInputFolder_Click(sender As Object, e As ExecutedRoutedEventArgs)
        ' The folder is taken from the full input path. It is checked separately so a missing
        ' folder gives a formatted message instead of an error from starting the process.
        Dim Folder As String = (Path.GetDirectoryName(InputFileNameFull))
        If Directory.Exists(Folder) Then
            ' Starts the program named by the WinFileExplorer resource with the folder as its
            ' argument. The Using block only releases the Process object, and the started window
            ' stays open.
            Using FoIP = Process.Start(My.Resources.WinFileExplorer, Folder)
                FoIP.Refresh()
            End Using
        Else
            ' The message resource is formatted with the folder label as the first argument and
            ' the folder path as the second.
            MsgBox(String.Format(My.Resources.NoInputFilePath, My.Resources.InputFolder, Folder), MsgBoxStyle.Exclamation, My.Resources.AppName)
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Returns black text for the white background and white text for the black background. It is
    ''' shared, so it depends only on the view model's BGBLack flag.
    ''' </summary>
    Private Shared Function GetTextColor() As Color4
        If ViewModel.BGBLack = False Then
            Return SharpDX.Color4.Black
        Else
            Return SharpDX.Color4.White
        End If
    End Function

    ''' <summary>
    ''' Chooses which angle and base-width labels are shown from the camera's X and Y. For example,
    ''' camera (-1, -5) passes the first test (-1 &gt; -5 and 1 &lt; 5) and shows the transverse
    ''' set. Camera (-5, 1) passes the second test and shows the longitudinal set. Cameras such as
    ''' (1, 5) or (5, 1), and ties in absolute value, hide all four labels.
    ''' </summary>
    Private Sub ViewPort_CameraChanged(sender As Object, e As RoutedEventArgs)
        Dim LocalCamPos As Vector3 = MainView3D.CameraCore.Position
        If LocalCamPos.X > LocalCamPos.Y And Math.Abs(LocalCamPos.X) < Math.Abs(LocalCamPos.Y) Then
            ViewModel.ShowTranAngle = True
            ViewModel.ShowBaseWidthX = True
            ViewModel.ShowLongAngle = False
            ViewModel.ShowBaseWidthY = False

        ElseIf LocalCamPos.X < LocalCamPos.Y And Math.Abs(LocalCamPos.X) > Math.Abs(LocalCamPos.Y) Then
            ViewModel.ShowTranAngle = False
            ViewModel.ShowBaseWidthX = False
            ViewModel.ShowLongAngle = True
            ViewModel.ShowBaseWidthY = True
        Else
            ViewModel.ShowTranAngle = False
            ViewModel.ShowBaseWidthX = False
            ViewModel.ShowLongAngle = False
            ViewModel.ShowBaseWidthY = False

        End If


    End Sub

    ''' <summary>
    ''' Only the first dropped file is used. Its extension, which GetExtension returns with the
    ''' leading dot, must equal the JSON or XML resource string, and the path is then passed as the
    ''' parameter of ApplicationCommands.Open with this window as the target.
    ''' </summary>
    Private Sub ViewPort_Drop(sender As Object, e As DragEventArgs)
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then

            ' Note that you can have more than one file.
            Dim files As String() = DirectCast(e.Data.GetData(DataFormats.FileDrop), String())

            ' Assuming you have one file that you care about, pass it off to whatever
            ' handling code you have defined.
            If (Path.GetExtension(files(0)) = My.Resources.AppJson) Or (Path.GetExtension(files(0)) = My.Resources.XmlFile) Then
                ApplicationCommands.Open.Execute(files(0), Me)
            Else
                MsgBox(Ttr.XmlJsonOutput, MsgBoxStyle.Exclamation, My.Resources.AppName)
            End If
        End If
    End Sub

#Region "#3 Highlight Panel Id From 3D View"


    ' MainView_MouseMove, MainView_MouseLeave, MainView_MouseDown
    Private Sub MainView3D_MouseMove(sender As Object, e As MouseEventArgs)

        ' Only respond when the toggle is ON
        If ViewModel Is Nothing Then
            ' Hovering is ignored without a view model, during a body-node pick session, or when
            ' highlight mode is off. In those cases the current highlight is left unchanged.
            Return
        End If
        If _BodyNodePickSession IsNot Nothing Then Return  ' locking
        If Not ViewModel.HighlightPanelMode Then
            Return
        End If

        ' Make sure dictionary is ready
        If PanelBounds Is Nothing OrElse PanelBounds.Count = 0 Then
            ' Fallback hit testing is usually too expensive to rebuild on every move.
            ' So only clear when dictionary hasn't been built yet.
            ClearHighlight()
            Return
        End If

        ' The panel ID stays Nothing until one of the two hit strategies below finds a panel.
        Dim panelId As String = Nothing

        ' 1) Try Ray hit test first (fast when returns ray)
        Dim nullableRay = ScreenToRay(e)
        ' ScreenToRay may return no ray. When it does return one, HitTestPanelByRay picks the
        ' nearest panel box the ray enters.
        If nullableRay.HasValue Then
            panelId = HitTestPanelByRay(nullableRay.Value)
        End If

        ' 2) Fallback: Classic FindHits (robust when ray is null / setups differ)
        If String.IsNullOrWhiteSpace(panelId) Then
            ' FindHits reports PointHit either as a SharpDX Vector3 or as a WPF Point3D, so both
            ' are turned into a single-precision Vector3. Any other type clears the highlight and
            ' stops.
            Dim hits = MainView3D.FindHits(e.GetPosition(MainView3D))
            If hits IsNot Nothing AndAlso hits.Count > 0 Then
                Dim p As SharpDX.Vector3
                If TypeOf hits(0).PointHit Is SharpDX.Vector3 Then
                    p = DirectCast(hits(0).PointHit, SharpDX.Vector3)
                ElseIf TypeOf hits(0).PointHit Is System.Windows.Media.Media3D.Point3D Then
                    Dim hp As System.Windows.Media.Media3D.Point3D = DirectCast(hits(0).PointHit, System.Windows.Media.Media3D.Point3D)
                    p = New SharpDX.Vector3(CSng(hp.X), CSng(hp.Y), CSng(hp.Z))
                Else
                    ClearHighlight()
                    Return
                End If

                ' The point test returns the first containing box, trying panels in TowerPanels
                ' order first, not the box nearest the camera.
                panelId = HitTestPanelByPoint(p)
            End If
        End If

        ' Moving off every panel removes both the outline and the row highlights.
        If String.IsNullOrWhiteSpace(panelId) Then
            ClearHighlight()
            Return
        End If


        ' 3) Per-move cheap: only apply when changed
        If panelId <> HighlightedPanelId Then
            ' HighlightPanel rebuilds the outline geometry and searches the grids, so it runs only
            ' when the hovered ID changes. ShouldScroll is True, so hovering in 3D brings the
            ' matching grid row into view.
            HighlightPanel(panelId, Nothing, True)
        End If

    End Sub

    ''' <summary>
    ''' Leaving the viewport clears the highlight only under the same conditions as hovering. During
    ''' a pick session the highlight stays as it is.
    ''' </summary>
    Private Sub MainView3D_MouseLeave(sender As Object, e As MouseEventArgs)

        If ViewModel Is Nothing OrElse _BodyNodePickSession IsNot Nothing OrElse Not ViewModel.HighlightPanelMode Then
            Return
        End If
        ClearHighlight()

    End Sub

    ''' <summary>
    ''' A click resolves a panel the same way as hovering, then opens the input flyout on the right
    ''' tab before highlighting. A pick session takes the click first, even when highlight mode is
    ''' off.
    ''' </summary>
    Private Sub MainView3D_MouseDown(sender As Object, e As MouseButtonEventArgs)
        If ViewModel Is Nothing Then Return

        ' =======================================
        ' CRITICAL LOCKING CHECK
        ' If the session is active, hand off the click and STOP.
        ' This overrides the "HighlightPanelMode" check.
        ' =======================================
        If _BodyNodePickSession IsNot Nothing Then
            HandleViewportClick(e)
            Return
        End If
        ' =======================================

        ' Only proceed if we are supposed to be in Highlight Mode
        If Not ViewModel.HighlightPanelMode Then Return

        ' =========================================================
        ' Hit detection & highlighting logic
        ' =========================================================

        Dim panelId As String = Nothing

        ' 1. Try Ray hit test
        Dim nullableRay = ScreenToRay(CType(e, MouseEventArgs))
        ' Same ray-first lookup as on hover.
        If nullableRay.HasValue Then
            panelId = HitTestPanelByRay(nullableRay.Value)
        End If

        ' 2. Fallback: classic FindHits
        If String.IsNullOrWhiteSpace(panelId) Then
            ' Unlike hovering, an unrecognised PointHit type returns without clearing the existing
            ' highlight.
            Dim hits = MainView3D.FindHits(e.GetPosition(MainView3D))
            If hits IsNot Nothing AndAlso hits.Count > 0 Then
                Dim p As SharpDX.Vector3
                If TypeOf hits(0).PointHit Is SharpDX.Vector3 Then
                    p = DirectCast(hits(0).PointHit, SharpDX.Vector3)
                ElseIf TypeOf hits(0).PointHit Is Media3D.Point3D Then
                    Dim hp As Media3D.Point3D = CType(hits(0).PointHit, Media3D.Point3D)
                    p = New SharpDX.Vector3(CSng(hp.X), CSng(hp.Y), CSng(hp.Z))
                Else
                    Return
                End If
                panelId = HitTestPanelByPoint(p)
            End If
        End If

        ' 3. Apply Highlight and Update UI
        If Not String.IsNullOrWhiteSpace(panelId) Then

            ' A panel counts as an extension when its view-model row has a non-blank
            ' ExtnPanelCode. A panel that cannot be found is treated as a standard panel.
            Dim clickedPanel As MainViewModel.PanelGrid = FindPanel(panelId)

            ' Check for Extension
            Dim isExtension As Boolean = clickedPanel IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(clickedPanel.ExtnPanelCode)

            ' --- A. Open Flyout ---
            If Not MainFlyOutInput.IsOpen Then MainFlyOutInput.IsOpen = True
            ' Forcing layout after opening gives ActualWidth a measured value for the margin
            ' calculation below.
            MainFlyOutInput.UpdateLayout()


            ' --- B. Switch Tab & ENFORCE MARGIN ---
            If isExtension Then
                ' The sub-flyout's left margin is the main flyout's width, plus 110 when that
                ' width is under 500. For example, a width of 400 gives 510 and a width of 600
                ' gives 600.
                TabExtensions.IsSelected = True

                ' Apply the margin (110px offset) explicitly every time we switch to Extensions.
                ' This prevents the "Invisible Flyout" problem by resetting any weird state from the Panels tab.
                FlyOutTowCombInputs.Margin = New Thickness(MainFlyOutInput.ActualWidth + If(MainFlyOutInput.ActualWidth < 500, 110, 0), 0, 0, 0)

                ' Update SelectedTowCombRow
                If ViewModel.TowCombSelected IsNot Nothing Then
                    ' Tower-comb panels are reloaded only when a tower comb is selected.
                    LoadSelectedTowCombPanels()
                End If

                ' Open Sub-Flyout
                If Not FlyOutTowCombInputs.IsOpen Then
                    FlyOutTowCombInputs.IsOpen = True
                    ' The flag is set only when this click opened the sub-flyout, not when it was
                    ' already open.
                    OpenTowCombInputFlag = True
                End If

            Else
                ' REVERT to standard tab (margin resets to Inputs tab width)
                TabPanels.IsSelected = True

                ' FindPanelGrid can return no grid, so the parent lookup is null-conditional.
                ' SetCurrentValue expands the Expander without replacing any binding on
                ' IsExpanded.
                Dim targetGrid As DataGrid = FindPanelGrid(panelId).Item1
                Dim parentExpander As Expander = TryCast(targetGrid?.Parent, Expander)
                ' Expand the Expander safely
                If parentExpander IsNot Nothing Then
                    parentExpander.SetCurrentValue(Expander.IsExpandedProperty, True)
                End If
            End If

            ' --- C. Force Layout Update ---
            MainFlyOutInput.UpdateLayout()

            ' --- D. Apply Highlight ---
            HighlightPanel(panelId, Nothing, True)

        End If
    End Sub

    ''' <summary>
    ''' Row containers are recycled by the grid, so each load clears the old background. Handlers
    ''' are removed before being added so a reused row never ends up with two subscriptions. The
    ''' highlight is reapplied when the row's PanelID equals HighlightedPanelId, which keeps it
    ''' after scrolling.
    ''' </summary>
    Private Sub AttachRowHandlers(sender As Object, e As DataGridRowEventArgs)
        e.Row.ClearValue(Control.BackgroundProperty)
        RemoveHandler e.Row.MouseEnter, AddressOf OnRowMouseEnter
        RemoveHandler e.Row.MouseLeave, AddressOf OnRowMouseLeave
        AddHandler e.Row.MouseEnter, AddressOf OnRowMouseEnter
        AddHandler e.Row.MouseLeave, AddressOf OnRowMouseLeave
        Dim rowPanel As MainViewModel.PanelGrid = TryCast(e.Row.Item, MainViewModel.PanelGrid)
        If rowPanel IsNot Nothing AndAlso Not String.IsNullOrEmpty(HighlightedPanelId) AndAlso rowPanel.PanelID = HighlightedPanelId Then
            HighlightRow(e.Row)
        End If
    End Sub

    ''' <summary>
    ''' Same recycling rule as AttachRowHandlers, but the row is matched by reference to
    ''' HighlightedExtnItem. It is also recorded in HighlightedExtnRow so ResetRowHighlights can
    ''' clear it.
    ''' </summary>
    Private Sub ExtnPanelsGrid_LoadingRow(sender As Object, e As DataGridRowEventArgs)
        e.Row.ClearValue(Control.BackgroundProperty)
        RemoveHandler e.Row.MouseEnter, AddressOf OnRowMouseEnter
        RemoveHandler e.Row.MouseLeave, AddressOf OnRowMouseLeave
        AddHandler e.Row.MouseEnter, AddressOf OnRowMouseEnter
        AddHandler e.Row.MouseLeave, AddressOf OnRowMouseLeave
        If HighlightedExtnItem IsNot Nothing AndAlso ReferenceEquals(e.Row.Item, HighlightedExtnItem) Then
            e.Row.Background = PanelHighlightBrush
            HighlightedExtnRow = e.Row
        End If
    End Sub

    ''' <summary>
    ''' Leg-comb version of the same pattern, matching HighlightedLegCombItem by reference and
    ''' recording HighlightedLegCombRow.
    ''' </summary>
    Private Sub GridLegComb_LoadingRow(sender As Object, e As DataGridRowEventArgs)
        e.Row.ClearValue(Control.BackgroundProperty)
        RemoveHandler e.Row.MouseEnter, AddressOf OnRowMouseEnter
        RemoveHandler e.Row.MouseLeave, AddressOf OnRowMouseLeave
        AddHandler e.Row.MouseEnter, AddressOf OnRowMouseEnter
        AddHandler e.Row.MouseLeave, AddressOf OnRowMouseLeave
        If HighlightedLegCombItem IsNot Nothing AndAlso ReferenceEquals(e.Row.Item, HighlightedLegCombItem) Then
            e.Row.Background = PanelHighlightBrush
            HighlightedLegCombRow = e.Row
        End If
    End Sub

    ''' <summary>
    ''' Tower-comb version of the same pattern, matching HighlightedTowCombItem by reference and
    ''' recording HighlightedTowCombRow.
    ''' </summary>
    Private Sub GridTowerCombPanels_LoadingRow(sender As Object, e As DataGridRowEventArgs)
        e.Row.ClearValue(Control.BackgroundProperty)
        RemoveHandler e.Row.MouseEnter, AddressOf OnRowMouseEnter
        RemoveHandler e.Row.MouseLeave, AddressOf OnRowMouseLeave
        AddHandler e.Row.MouseEnter, AddressOf OnRowMouseEnter
        AddHandler e.Row.MouseLeave, AddressOf OnRowMouseLeave
        If HighlightedTowCombItem IsNot Nothing AndAlso ReferenceEquals(e.Row.Item, HighlightedTowCombItem) Then
            e.Row.Background = PanelHighlightBrush
            HighlightedTowCombRow = e.Row
        End If
    End Sub

    ''' <summary>
    ''' Only rows whose item is a PanelGrid trigger a highlight. The hovered row is passed in so
    ''' SelectPanelRow skips its lookup, and ShouldScroll is False so the grid does not move under
    ''' the pointer.
    ''' </summary>
    Private Sub OnRowMouseEnter(sender As Object, e As MouseEventArgs)
        If ViewModel IsNot Nothing AndAlso ViewModel.HighlightPanelMode Then
            Dim hoveredRow As DataGridRow = TryCast(sender, DataGridRow)
            Dim hoveredPanel As MainViewModel.PanelGrid = TryCast(hoveredRow?.Item, MainViewModel.PanelGrid)
            If hoveredPanel IsNot Nothing Then
                HighlightPanel(hoveredPanel.PanelID, hoveredRow, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Leaving any row clears everything, including the 3D outline, not just that row.
    ''' </summary>
    Private Sub OnRowMouseLeave(sender As Object, e As MouseEventArgs)
        If ViewModel IsNot Nothing AndAlso ViewModel.HighlightPanelMode Then
            ClearHighlight()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing without a view model, with highlight mode off, or with a blank ID. Otherwise it
    ''' records the ID, draws the outline, marks the panel row, then marks the related extension,
    ''' leg-comb and tower-comb rows.
    ''' </summary>
    Private Sub HighlightPanel(panelId As String, Optional row As DataGridRow = Nothing, Optional ByVal ShouldScroll As Boolean = False)
        ' 1. Apply highlight FIRST
        If ViewModel Is Nothing Then
            Return
        End If
        If Not ViewModel.HighlightPanelMode Then
            Return
        End If
        If String.IsNullOrWhiteSpace(panelId) Then
            Return
        End If
        ' The ID is stored before any scrolling or layout pass. That way, rows generated during
        ' SelectPanelRow already see the new value in AttachRowHandlers.
        HighlightedPanelId = panelId
        ShowPanelBounds(panelId)
        SelectPanelRow(panelId, row, ShouldScroll)
        Dim allPanel As MainViewModel.PanelGrid = FindPanel(panelId)
        ' FindLegCombForPanel returns Nothing for non-extension panels, and that Nothing is passed
        ' on to both calls below.
        Dim selectedLegComb As MainViewModel.LegCombGrid = FindLegCombForPanel(allPanel)
        HighlightPanelRow(allPanel, ShouldScroll)
        HighlightLegCombRow(selectedLegComb, ShouldScroll) ' Extension data of Leg Comb
        HighlightTowCombRow(allPanel, selectedLegComb, ShouldScroll) ' Must be the last line

    End Sub
    ''' <summary>
    ''' An ID missing from PanelBounds clears the outline instead of leaving the previous panel's
    ''' box.
    ''' </summary>
    Private Sub ShowPanelBounds(panelId As String)
        If PanelBounds Is Nothing Then
            Return
        End If

        Dim bbox As SharpDX.BoundingBox
        If PanelBounds.TryGetValue(panelId, bbox) Then

            ' 1. Update Data
            ViewModel.HighlightPanelBounds = BuildBoxOutline(bbox)

        Else

            ViewModel.HighlightPanelBounds = Nothing
        End If
    End Sub


    ''' <summary>
    ''' With no row given, the grid and item are located from the ID, and the grid scrolls only if
    ''' it is visible. UpdateLayout then runs so a container exists for ContainerFromItem, which
    ''' returns nothing for rows that are not realised. On any failure all row highlights are reset,
    ''' but HighlightedPanelId and the outline are kept.
    ''' </summary>
    Private Sub SelectPanelRow(ByVal panelId As String, ByVal row As DataGridRow, ByVal shouldScroll As Boolean)
        Dim targetGrid As DataGrid = Nothing
        Dim targetPanel As MainViewModel.PanelGrid = Nothing

        If row Is Nothing Then
            Dim tuple = FindPanelGrid(panelId)
            targetGrid = tuple.Item1
            targetPanel = tuple.Item2

            ' 2. Perform V/H Scroll and Layout Update
            If targetGrid Is Nothing OrElse targetPanel Is Nothing Then
                ' control target not found in UI
                ResetRowHighlights()
                Return
            End If

            If shouldScroll AndAlso targetGrid.IsVisible Then
                targetGrid.ScrollIntoView(targetPanel)
            End If

            targetGrid.UpdateLayout()
            row = TryCast(targetGrid.ItemContainerGenerator.ContainerFromItem(targetPanel), DataGridRow)
        Else
            ' With a row given, its grid and item are taken from the row container itself.
            targetGrid = TryCast(ItemsControl.ItemsControlFromItemContainer(row), DataGrid)
            targetPanel = TryCast(row.Item, MainViewModel.PanelGrid)
        End If

        If row Is Nothing Then
            ' fail to get row container
            ResetRowHighlights()
            Return
        End If
        ' 3. Remove highlight from previously highlighted row, if any and sets new one
        If HighlightedRow IsNot Nothing AndAlso Not ReferenceEquals(HighlightedRow, row) Then
            ResetRowHighlights()
        End If
        HighlightRow(row)

    End Sub

    ''' <summary>
    ''' The ID is split on underscores. The second and third parts are read as a one-based zone
    ''' number and a one-based row index, and any further parts are ignored. For example, "P_2_3"
    ''' selects the second Expander in PanelStackContainer and the third item in its grid. The row
    ''' is chosen by position, so grid order must match the index in the ID. An out-of-range index
    ''' still returns the grid, with no panel.
    ''' </summary>
    Private Function FindPanelGrid(panelId As String) As (DataGrid As DataGrid, PanelGrid As MainViewModel.PanelGrid)
        Dim parts = panelId.Split("_"c)
        If parts.Length < 3 Then
            Return (Nothing, Nothing)
        End If

        Dim panelOrderNum As Integer
        Dim indexWithinZone As Integer
        ' go to the expander corresponding to the sloped and horizontal panel
        If Not Integer.TryParse(parts(1), panelOrderNum) OrElse Not Integer.TryParse(parts(2), indexWithinZone) Then
            Return (Nothing, Nothing)
        End If

        Dim zoneIndex As Integer = panelOrderNum - 1

        If PanelStackContainer Is Nothing OrElse zoneIndex < 0 OrElse zoneIndex >= PanelStackContainer.Children.Count Then
            Return (Nothing, Nothing)
        End If

        Dim stackedGroupContentAsExpander As Expander = TryCast(PanelStackContainer.Children(zoneIndex), Expander)
        Dim targetGrid As DataGrid = TryCast(stackedGroupContentAsExpander?.Content, DataGrid)
        If targetGrid Is Nothing Then
            Return (Nothing, Nothing)
        End If

        Dim targetPanel As MainViewModel.PanelGrid = Nothing
        If indexWithinZone > 0 AndAlso indexWithinZone <= targetGrid.Items.Count Then
            targetPanel = TryCast(targetGrid.Items(indexWithinZone - 1), MainViewModel.PanelGrid)
        End If

        Return (targetGrid, targetPanel)
    End Function
    ''' <summary>
    ''' Sets the background on a single row and remembers it for the next reset. It does not clear
    ''' any earlier row, so callers do that first.
    ''' </summary>
    Private Sub HighlightRow(ByVal row As DataGridRow)
        row.Background = PanelHighlightBrush
        HighlightedRow = row
    End Sub
    ''' <summary>
    ''' Looks the ID up in PanelLookup first, then falls back to a linear search of TowerPanels by
    ''' PanelID. It returns Nothing for a blank ID, for no match, or when both sources are missing.
    ''' </summary>
    Private Function FindPanel(ByVal panelId As String) As MainViewModel.PanelGrid
        Dim capturedPanelId = panelId
        Dim panel As MainViewModel.PanelGrid

        If String.IsNullOrWhiteSpace(capturedPanelId) Then
            panel = Nothing    ' Nothing match
        Else
            If PanelLookup IsNot Nothing AndAlso PanelLookup.ContainsKey(capturedPanelId) Then
                panel = PanelLookup(capturedPanelId)
            Else
                panel = TowerPanels?.FirstOrDefault(Function(p) p.PanelID = capturedPanelId)
            End If
        End If
        Return panel
    End Function

    ''' <summary>
    ''' Clears the stored ID, the outline geometry and every row highlight. The other highlight
    ''' methods return to this state on a miss.
    ''' </summary>
    Private Sub ClearHighlight()

        HighlightedPanelId = Nothing
        If ViewModel IsNot Nothing Then ViewModel.HighlightPanelBounds = Nothing

        ResetRowHighlights()
    End Sub

    ''' <summary>
    ''' ClearValue is used instead of setting a brush so the row's style or default background
    ''' applies again. Each row reference and item reference is dropped so the loading handlers stop
    ''' reapplying the highlight.
    ''' </summary>
    Private Sub ResetRowHighlights()
        If Me.HighlightedRow IsNot Nothing Then
            Me.HighlightedRow.ClearValue(Control.BackgroundProperty)
            Me.HighlightedRow = Nothing
        End If
        If Me.HighlightedExtnRow IsNot Nothing Then
            Me.HighlightedExtnRow.ClearValue(Control.BackgroundProperty)
            Me.HighlightedExtnRow = Nothing
        End If
        Me.HighlightedExtnItem = Nothing
        If Me.HighlightedLegCombRow IsNot Nothing Then
            Me.HighlightedLegCombRow.ClearValue(Control.BackgroundProperty)
            Me.HighlightedLegCombRow = Nothing
        End If
        Me.HighlightedLegCombItem = Nothing
        If Me.HighlightedTowCombRow IsNot Nothing Then
            Me.HighlightedTowCombRow.ClearValue(Control.BackgroundProperty)
            Me.HighlightedTowCombRow = Nothing
        End If
        Me.HighlightedTowCombItem = Nothing
    End Sub

    ''' <summary>
    ''' Each side of the box is pushed out by 0.2 units so the outline sits just outside the panel
    ''' edges instead of on top of them. For example, X from 0 to 10 becomes -0.2 to 10.2.
    ''' </summary>
    Private Function BuildBoxOutline(ByVal bbox As SharpDX.BoundingBox) As HelixToolkit.Wpf.SharpDX.LineGeometry3D
        Dim paddingValue As Single = 0.2F
        Dim padding As New SharpDX.Vector3(paddingValue, paddingValue, paddingValue)
        Dim min As SharpDX.Vector3 = bbox.Minimum - padding
        Dim max As SharpDX.Vector3 = bbox.Maximum + padding
        Dim paddedBbox As New SharpDX.BoundingBox(min, max)
        Dim corners As SharpDX.Vector3() = paddedBbox.GetCorners()

        Dim lb As New HelixToolkit.Wpf.SharpDX.LineBuilder()

        ' Corners 0 to 3 form one face and 4 to 7 the opposite face, so the twelve pairs trace
        ' both faces and join corner i to corner i + 4.
        Dim lineSegments As System.ValueTuple(Of Integer, Integer)() = {
        (0, 1), (1, 2), (2, 3), (3, 0),   ' bottom
        (4, 5), (5, 6), (6, 7), (7, 4),   ' top
        (0, 4), (1, 5), (2, 6), (3, 7)    ' verticals
    }

        For Each seg In lineSegments
            lb.AddLine(corners(seg.Item1), corners(seg.Item2))
        Next


        Return lb.ToLineGeometry3D()
    End Function

    ''' <summary>
    ''' Tests every panel box and keeps the one the ray enters closest to its origin. For example,
    ''' hits at distances 12 and 7 pick the box at 7, and on equal distances the first one found
    ''' wins. The cost grows with the number of panels on every mouse move.
    ''' </summary>
    Private Function HitTestPanelByRay(rayWS As SharpDX.Ray) As String
        If PanelBounds Is Nothing OrElse PanelBounds.Count = 0 Then
            Return Nothing
        End If

        Dim bestId As String = Nothing
        Dim bestDistance As Single = Single.MaxValue

        For Each kvp As KeyValuePair(Of String, SharpDX.BoundingBox) In PanelBounds
            Dim bbox As SharpDX.BoundingBox = kvp.Value
            Dim dist As Single
            If SharpDX.Collision.RayIntersectsBox(ray:=rayWS, box:=bbox, distance:=dist) Then
                ' any Ray-AABB intersection
                ' pick the nearest intersection distance to camera
                If dist < bestDistance Then
                    bestDistance = dist
                    bestId = kvp.Key
                End If
            End If
        Next


        Return bestId
    End Function

    ''' <summary>
    ''' Runs in two passes. The first follows TowerPanels order, so IDs that have a view-model row
    ''' win when boxes overlap. The second returns the first PanelBounds entry containing the point.
    ''' </summary>
    Private Function HitTestPanelByPoint(p As SharpDX.Vector3) As String
        If PanelBounds Is Nothing OrElse PanelBounds.Count = 0 Then
            Return Nothing
        End If

        ' Prefer panels that actually exist in TowerPanels (so you don't highlight "wrong" IDs)
        If TowerPanels IsNot Nothing Then
            For Each pg As MainViewModel.PanelGrid In TowerPanels
                Dim bbox As SharpDX.BoundingBox
                If PanelBounds.TryGetValue(pg.PanelID, bbox) Then
                    If IsPointInBox(bbox, p) Then Return pg.PanelID
                End If
            Next
        End If

        ' Fallback: return first match
        For Each kvp As KeyValuePair(Of String, SharpDX.BoundingBox) In PanelBounds
            If IsPointInBox(kvp.Value, p) Then Return kvp.Key
        Next

        Return Nothing
    End Function
    ''' <summary>
    ''' Returns Nothing for a missing panel, a missing view model, a blank ExtnPanelCode or a
    ''' missing LegCombsList. A single comb whose LegCode equals the panel's code is returned
    ''' directly. With several matches, it prefers the first one whose LegCode appears as a TowPanel
    ''' in the selected tower comb's panel list, and otherwise returns the first match.
    ''' </summary>
    Private Function FindLegCombForPanel(ByVal ExtnPanelP As MainViewModel.PanelGrid) As MainViewModel.LegCombGrid
        Dim localPanel As MainViewModel.PanelGrid = ExtnPanelP
        If localPanel Is Nothing OrElse ViewModel Is Nothing OrElse String.IsNullOrWhiteSpace(localPanel.ExtnPanelCode) Then
            Return Nothing
        End If

        Dim matchingCombs As List(Of MainViewModel.LegCombGrid) =
        ViewModel.LegCombsList?.Where(Function(lc) lc.LegCode = localPanel.ExtnPanelCode).ToList()

        If matchingCombs Is Nothing OrElse matchingCombs.Count = 0 Then
            Return Nothing
        End If

        If matchingCombs.Count = 1 Then
            Return matchingCombs(0)
        End If

        ' Disambiguate using the selected tower-comb, if available
        If ViewModel.TowCombSelected IsNot Nothing AndAlso ViewModel.TowCombSelected.TowCPanelsList IsNot Nothing Then
            Dim chosen As MainViewModel.LegCombGrid =
            matchingCombs.FirstOrDefault(Function(lc) ViewModel.TowCombSelected.TowCPanelsList.Any(Function(level) level.TowPanel = lc.LegCode))
            If chosen IsNot Nothing Then Return chosen
        End If

        ' Fallback: use the first if multiple found
        Return matchingCombs(0)
    End Function
#End Region

#End Region

End Class
End Namespace
