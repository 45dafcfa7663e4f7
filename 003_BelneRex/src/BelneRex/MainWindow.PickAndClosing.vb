' Handles an interactive node-picking session in the 3D viewport, plus the window's close,
' new-file and open-file flows. StartBodyNodePick filters the candidate nodes, replaces any
' earlier session with a new BodyNodePickSession in _BodyNodePickSession and draws clickable point
' markers. HandleViewportClick turns a left click on a marker into a node name for
' ShowHitInfoAsync, which fills one or two combo boxes and then completes the selection. The
' session field is the shared state: markers, notification windows and every pick step read it,
' and EndBodyNodePick clears it. Closing saves view-model state to My.Settings and an XML mirror,
' deletes temp files and settles the Syleza job before ending the process.
Option Explicit On
Imports Fluent
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Media
Imports Xbim.Ifc
Imports System.Xml
Imports HelixToolkit.Wpf.SharpDX
Imports Ookii.Dialogs.Wpf
Imports System.ComponentModel
Imports AlreTor
Imports AlreTor.Pat_Enums
Imports System.Windows
Imports MemberTopology.AppGlobals

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Variables"

#Region "Temp Images Folder"
#End Region

#End Region

#Region "Body Node Pick"
    ''' <summary>
    ''' Clicks do nothing unless a session exists, is not already completing, and the left button
    ''' was used, so ordinary viewport clicks outside a pick never reach the selection logic.
    ''' </summary>
    Private Sub HandleViewportClick(e As MouseButtonEventArgs)
        If _BodyNodePickSession Is Nothing OrElse
                _BodyNodePickSession.IsCompleting OrElse
                e.ChangedButton <> MouseButton.Left Then
            Exit Sub
        End If

        Dim hits = MainView3D.FindHits(e.GetPosition(MainView3D))
        If hits Is Nothing OrElse hits.Count = 0 Then
            Exit Sub
        End If

        ' Only the first hit that has a model is examined. If that hit is not a marker, the click
        ' is ignored even when a marker lies behind it.
        Dim hit = hits.FirstOrDefault(Function(item) item IsNot Nothing AndAlso item.ModelHit IsNot Nothing)
        If hit Is Nothing OrElse hit.ModelHit Is Nothing OrElse
           String.IsNullOrWhiteSpace(hit.ModelHit.Name) OrElse
           Not hit.ModelHit.Name.StartsWith(ViewModel.TempBodyNodeName) Then
            Exit Sub
        End If

        ' Marker names are TempBodyNodeName followed by the node key (see AddBodyNodeMarkers), so
        ' removing the prefix gives back the dictionary key; a marker named prefix plus "N12"
        ' yields "N12".
        ShowHitInfoAsync(hit.ModelHit.Name.Substring(ViewModel.TempBodyNodeName.Length))
    End Sub

    ''' <summary>
    ''' A second combo box and a non-blank secondSelectionLabel together turn on two-node mode;
    ''' without either one, the pick finishes after the first node.
    ''' </summary>
    Private Sub StartBodyNodePick(allNodes As IEnumerable(Of Pat_Node),
                                  combo1 As System.Windows.Controls.ComboBox,
                                  combo2 As System.Windows.Controls.ComboBox,
                                  direction As PanelPositionEnum,
                                  directionText As String,
                                  firstSelectionLabel As String,
                                  secondSelectionLabel As String,
                                  duplicateSelectionMessage As String,
                                  successMessage As String,
                                  insufficientNodesMessage As String)
        If allNodes Is Nothing OrElse combo1 Is Nothing Then
            Exit Sub
        End If

        ' Keys compare case-insensitively, and ghost, unnamed and repeated names are skipped, so
        ' with nodes "n1" then "N1" only the first is kept.
        Dim candidateNodes As New Dictionary(Of String, Pat_Node)(StringComparer.OrdinalIgnoreCase)
        For Each node In allNodes
            If node Is Nothing OrElse node.IsGhost OrElse
                    String.IsNullOrWhiteSpace(node.Name) OrElse
                    candidateNodes.ContainsKey(node.Name) Then
                Continue For
            End If

            candidateNodes.Add(node.Name, node)
        Next

        ' The previous session is ended before the count check, so a start that fails for too few
        ' nodes still removes old markers and prompts.
        EndBodyNodePick()

        ' For example, one candidate in two-node mode gives 1 < 2, so only the insufficient-nodes
        ' message appears and no session is created.
        Dim requiredNodeCount = If(combo2 Is Nothing OrElse String.IsNullOrWhiteSpace(secondSelectionLabel), 1, 2)
        If candidateNodes.Count < requiredNodeCount Then
            ShowNotification(insufficientNodesMessage, TimeSpan.FromSeconds(2.5), False)
            Exit Sub
        End If

        _BodyNodePickSession = New BodyNodePickSession() With {
            .CandidateNodes = candidateNodes,
            .Combo1 = combo1,
            .Combo2 = combo2,
            .Direction = direction,
            .DirectionText = directionText,
            .DuplicateSelectionMessage = duplicateSelectionMessage,
            .FirstSelectionLabel = firstSelectionLabel,
            .SecondSelectionLabel = secondSelectionLabel,
            .SuccessMessage = successMessage
        }

        ' Markers are drawn after the session is assigned because AddBodyNodeMarkers reads the
        ' candidates and selections from it.
        AddBodyNodeMarkers()
        ' The prompt is persistent with no duration, so ShowNotification stores it as the
        ' session's PromptWindow for later reuse and closing.
        ShowNotification(String.Format(My.Resources.additionalString.BodyNodePromptFormat, _BodyNodePickSession.FirstSelectionLabel, directionText), Nothing, True)
    End Sub

    ''' <summary>
    ''' Blank or missing text falls back to the directionStr resource; otherwise whitespace and
    ''' trailing colons are trimmed, so "Base Width:" becomes "Base Width".
    ''' </summary>
    Private Shared Function GetTextBlockLabel(label As TextBlock) As String
        Dim text = If(label?.Text, String.Empty)
        If String.IsNullOrWhiteSpace(text) Then
            Return My.Resources.additionalString.directionStr
        End If

        Return text.Trim().TrimEnd(":"c)
    End Function

    ''' <summary>
    ''' Markers are redrawn first, then names that are not candidates of the current session are
    ''' rejected before any selection changes.
    ''' </summary>
    Private Async Sub ShowHitInfoAsync(nodeName As String)
        AddBodyNodeMarkers()

        If _BodyNodePickSession Is Nothing OrElse
           String.IsNullOrWhiteSpace(nodeName) OrElse
           Not _BodyNodePickSession.CandidateNodes.ContainsKey(nodeName) Then
            Exit Sub
        End If

        ' With no first selection yet, the clicked node becomes the first selection and is written
        ' into the first combo box.
        If _BodyNodePickSession.SelectedNode1Count = 0 Then
            _BodyNodePickSession.SelectedNode1 = nodeName
            _BodyNodePickSession.Combo1.Text = nodeName
            AddBodyNodeMarkers()

            If _BodyNodePickSession.Combo2 Is Nothing OrElse
               String.IsNullOrWhiteSpace(_BodyNodePickSession.SecondSelectionLabel) Then
                ' The success message is copied into a local before
                ' CompleteDimensionBodyNodeSelection runs, so what is shown afterwards does not
                ' rely on the session still being set.
                Dim successMessage = _BodyNodePickSession.SuccessMessage
                CompleteDimensionBodyNodeSelection()

                If Not String.IsNullOrWhiteSpace(successMessage) Then
                    ShowNotification(successMessage, TimeSpan.FromSeconds(2.5))
                End If

                Exit Sub
            End If

            ' The second prompt goes through the persistent path, so it reuses and updates the
            ' same prompt window as the first.
            ShowNotification(String.Format(My.Resources.additionalString.BodyNodePromptFormat, _BodyNodePickSession.SecondSelectionLabel, _BodyNodePickSession.DirectionText), Nothing, True)
            Exit Sub
        End If

        ' In single-node mode a click after the first selection completes the pick again without
        ' changing the stored selection.
        If _BodyNodePickSession.Combo2 Is Nothing OrElse
           String.IsNullOrWhiteSpace(_BodyNodePickSession.SecondSelectionLabel) Then
            Dim successMessage = _BodyNodePickSession.SuccessMessage
            CompleteDimensionBodyNodeSelection()

            If Not String.IsNullOrWhiteSpace(successMessage) Then
                ShowNotification(successMessage, TimeSpan.FromSeconds(2.5))
            End If

            Exit Sub
        End If

        ' Any first-selection count other than 0 or 1 stops here with a dimension error that
        ' passes the first node for both names.
        If _BodyNodePickSession.SelectedNode1Count <> 1 Then
            ShowIDBeamDialogDimensionError("InputNodeError", _BodyNodePickSession.SelectedNode1, _BodyNodePickSession.SelectedNode1)
            Exit Sub
        End If

        ' Picking the first node again (ignoring case) shows the duplicate message and leaves the
        ' session waiting for a second node. With no duration, that message is neither reused nor
        ' tracked.
        If String.Equals(_BodyNodePickSession.SelectedNode1, nodeName, StringComparison.OrdinalIgnoreCase) Then
            ShowNotification(_BodyNodePickSession.DuplicateSelectionMessage, Nothing)
            Exit Sub
        End If

        ' Only the session is updated here; the redraw that follows shows the second node enlarged
        ' and in the selected color.
        _BodyNodePickSession.SelectedNode2 = nodeName
        AddBodyNodeMarkers()
        Dim completionSuccessMessage = _BodyNodePickSession.SuccessMessage
        CompleteDimensionBodyNodeSelection()
        If Not String.IsNullOrWhiteSpace(completionSuccessMessage) Then
            ShowNotification(completionSuccessMessage, TimeSpan.FromSeconds(2.5))
        End If
    End Sub

    ''' <summary>
    ''' Blank messages are dropped. Persistent messages reuse and replace PromptWindow, and timed
    ''' non-persistent messages reuse TimeoutWindow. Untimed non-persistent messages open a window
    ''' the session does not track, so EndBodyNodePick will not close it.
    ''' </summary>
    Private Sub ShowNotification(message As String, duration As TimeSpan?, Optional isPersistent As Boolean = False)
        If String.IsNullOrWhiteSpace(message) Then Exit Sub

        Dim reusableWindow As CommonUI.Notifications.ViewerNotificationWindow = Nothing
        If isPersistent AndAlso _BodyNodePickSession IsNot Nothing Then
            reusableWindow = _BodyNodePickSession.PromptWindow
        End If
        If Not isPersistent AndAlso duration.HasValue AndAlso _BodyNodePickSession IsNot Nothing Then
            reusableWindow = _BodyNodePickSession.TimeoutWindow
        End If

        Dim updatedWindow = CommonUI.Notifications.ViewerNotificationService.ShowMessage(Me,
                                                                                         MainView3D,
                                                                                         message,
                                                                                         duration,
                                                                                         reusableWindow,
                                                                                         False,
                                                                                         False)

        ' The returned window is stored back so the next call updates it in place and
        ' EndBodyNodePick can close it.
        If isPersistent AndAlso _BodyNodePickSession IsNot Nothing Then
            _BodyNodePickSession.PromptWindow = updatedWindow
        End If
        If Not isPersistent AndAlso duration.HasValue AndAlso _BodyNodePickSession IsNot Nothing Then
            _BodyNodePickSession.TimeoutWindow = updatedWindow
        End If
    End Sub

    ''' <summary>
    ''' Existing markers are always removed first, so repeated calls never stack duplicates. Each
    ''' candidate gets one ellipse, and selected nodes are drawn at 0.19 instead of 0.15 in the
    ''' selected color.
    ''' </summary>
    Private Sub AddBodyNodeMarkers()
        RemoveBodyNodeMarkers()
        If _BodyNodePickSession Is Nothing Then Exit Sub

        For Each candidateNode In _BodyNodePickSession.CandidateNodes
            Dim nodeKey = candidateNode.Key
            Dim nodeValue = candidateNode.Value
            Dim isSelected = String.Equals(_BodyNodePickSession.SelectedNode1, candidateNode.Key, StringComparison.OrdinalIgnoreCase) OrElse
                             String.Equals(_BodyNodePickSession.SelectedNode2, candidateNode.Key, StringComparison.OrdinalIgnoreCase)

            Dim nodePoint As New PointGeometry3D
            With nodePoint
                .Indices = New IntCollection From {0}
                ' The node's x, y and z are converted to Single because SharpDX vectors hold
                ' single-precision values.
                .Positions = New Vector3Collection From {
                    New SharpDX.Vector3(Convert.ToSingle(nodeValue.x), Convert.ToSingle(nodeValue.y), Convert.ToSingle(nodeValue.z))
                }
            End With

            ' Name carries the node key for click lookup, and Tag marks the item for
            ' RemoveBodyNodeMarkers. HitTestThickness 22 widens the clickable area around the
            ' small point.
            MainView3D.Items.Add(New PointGeometryModel3D() With {
                .Geometry = nodePoint,
                .Figure = PointFigure.Ellipse,
                .Color = If(isSelected, _BodyNodePickSelectedColor, _BodyNodePickColor),
                .Size = New Size(If(isSelected, 0.19, 0.15), If(isSelected, 0.19, 0.15)),
                .HitTestThickness = 22,
                .IsHitTestVisible = True,
                .Name = ViewModel.TempBodyNodeName & nodeKey,
                .Tag = ViewModel.TempBodyNodeTag,
                .FixedSize = False
            })
        Next
    End Sub

    Private Sub RemoveBodyNodeMarkers()
        ' The loop runs backwards so RemoveAt does not shift items that have not been checked yet.
        For index = MainView3D.Items.Count - 1 To 0 Step -1
            If CStr(MainView3D.Items(index).Tag) = ViewModel.TempBodyNodeTag Then
                MainView3D.Items.RemoveAt(index)
            End If
        Next
    End Sub

    ''' <summary>
    ''' This is harmless without a session. Both tracked notification windows are closed, the
    ''' session is cleared, and then the markers are removed.
    ''' </summary>
    Private Sub EndBodyNodePick()
        If _BodyNodePickSession?.PromptWindow IsNot Nothing Then
            CommonUI.Notifications.ViewerNotificationService.CloseNotification(_BodyNodePickSession.PromptWindow)
        End If

        If _BodyNodePickSession?.TimeoutWindow IsNot Nothing Then
            CommonUI.Notifications.ViewerNotificationService.CloseNotification(_BodyNodePickSession.TimeoutWindow)
        End If

        _BodyNodePickSession = Nothing
        RemoveBodyNodeMarkers()
    End Sub
#End Region

#Region "Window"
    ''' <summary>
    ''' Unsaved changes prompt first. Yes runs Save with the A.FC parameter and cancels this close,
    ''' Cancel cancels, and No continues. Refusing to close the Mirilio inputs also cancels.
    ''' </summary>
    Private Sub MainWindow_Closing(sender As Object, e As CancelEventArgs)
        Try
            If Not ViewModel.IsSaveChanges Then
                Dim Q As MsgBoxResult = MsgBox(M.SaveMSG, MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question, "userSettings")
                If Q = MsgBoxResult.Yes Then
                    ApplicationCommands.Save.Execute(A.FC, Me)
                    e.Cancel = True
                    Exit Sub
                ElseIf Q = MsgBoxResult.Cancel Then
                    e.Cancel = True
                    Exit Sub
                End If
            End If

            If Not TryCloseMirilioInputs(ViewModel.DesignWorkbookName, False, False) Then
                e.Cancel = True
                Exit Sub
            End If

            ' Developer mode is stored only when it is available, so it is otherwise saved as
            ' False.
            My.Settings.DMode = If(ViewModel.IsDevAvailable, ViewModel.IsDevConfig, False)
            My.Settings.ModelColor = ViewModel.ModelColor
            ' The field order inside these line-joined strings is the stored format. The view model
            ' splits them on vbNewLine and reads each position, so MirilioSettings keeps index 4 empty.
            My.Settings.DrawBG = $"{ViewModel.BGBLack}{vbNewLine}{ViewModel.ShowAxes}{vbNewLine}{ViewModel.ShowText}{vbNewLine}{ViewModel.ShowViewCube}{vbNewLine}{ViewModel.ShowAngles}{vbNewLine}{ViewModel.ShowBaseWidthText}"
            ' Seventeen fields joined by line breaks. Positions are fixed, so inserting a field in
            ' the middle would shift every later value read back by the view model.
            My.Settings.Outputs = $"{ViewModel.AskOutputFolder}{vbNewLine}{ViewModel.OpenOutputFolder}{vbNewLine}{ViewModel.IncludeDescription}{vbNewLine}{ViewModel.UseCustomDimensions}{vbNewLine}{ViewModel.ColoredDwg}{vbNewLine}{ViewModel.ViewColumns}{vbNewLine}{ViewModel.IncludeUniqueAngleGroups}{vbNewLine}{ViewModel.CreateCommonNode}{vbNewLine}{ViewModel.SortAngleGroups}{vbNewLine}{ViewModel.DesignMembers}{vbNewLine}{ViewModel.AutoCloseConsole}{vbNewLine}{ViewModel.EnableSaveDiagnostics}{vbNewLine}{ViewModel.SaveDiagnosticsDisplayAlerts}{vbNewLine}{ViewModel.Create2DScr}{vbNewLine}{ViewModel.Create3DScr}{vbNewLine}{ViewModel.Create2DDxf}{vbNewLine}{ViewModel.Create3DDxf}"
            My.Settings.CreateIndividualTowFiles = ViewModel.CreateIndividualTowFiles
            ' Two fields, read back by position: the 3D elevation-angle check, then the
            ' add-new-leg-combination flag.
            My.Settings.Validations = $"{ViewModel.ElevAngle3D}{vbNewLine}{ViewModel.AddNewLegComb}"
            My.Settings.InputsUI = ViewModel.PreferImperialUnits
            My.Settings.CheckUpdate = ViewModel.CheckForUpdates
            ' Two fields, stored as last seen version followed by the show-changelog flag.
            My.Settings.UpdateLog = $"{ViewModel.LastSeenVersion}{vbNewLine}{ViewModel.ShowChangeLogOnUpdate}"
            ' Eight clearance display flags in a fixed order.
            My.Settings.DrawClearance = $"{ViewModel.ClearanceCheck}{vbNewLine}{ViewModel.ShowClearanceModel}{vbNewLine}{ViewModel.ShowHangarLines}{vbNewLine}{ViewModel.ShowInsulatorLines}{vbNewLine}{ViewModel.ShowConductorGeometry}{vbNewLine}{ViewModel.ShowSwingSpheres}{vbNewLine}{ViewModel.ShowOffsetPlanes}{vbNewLine}{ViewModel.ShowStrainPlateLines}"
            My.Settings.MirilioSettings = $"{ViewModel.IFC_ConnectionsMode}{vbNewLine}{ViewModel.RemoveTeklaObjects}{vbNewLine}{ViewModel.RefreshTeklaView}{vbNewLine}{ViewModel.DisplayTeklaConfirm}{vbNewLine}{vbNewLine}{ViewModel.ArmTipPlateWidth}{vbNewLine}{ViewModel.ArmTipBendLength}{vbNewLine}{ViewModel.OpenIFCFile}{vbNewLine}{ViewModel.AutoUploadDesignExcelFile}{vbNewLine}{ViewModel.PeakPlateWidth}{vbNewLine}{ViewModel.AutoCreateGADrawings}{vbNewLine}{ViewModel.AutoExportPDF}{vbNewLine}{ViewModel.AutoConnectSyleza}{vbNewLine}{ViewModel.SaveSylezaRefPoints}{vbNewLine}{ViewModel.FirstSylezaMarkNo}{vbNewLine}{ViewModel.ThicknessOffsetDifferenceRuleLength}{vbNewLine}{ViewModel.ThicknessOffsetDifferenceRuleOffset}{vbNewLine}{ViewModel.CheckSymmetryMemberLengthDifference}{vbNewLine}{ViewModel.CheckNonRedundantSymmetryMemberLengthDifference}{vbNewLine}{ViewModel.MemberFamilyAssignmentType}{vbNewLine}{ViewModel.FlangeClearanceGap}"
            My.Settings.MirilioIncrementalCalculationMode = ViewModel.MirilioIncrementalCalculationMode.ToString
            My.Settings.ShowBackmarkLinesByDefault = ViewModel.ShowBackmarkLinesByDefault
            My.Settings.AngleBackmarkGroup = ViewModel.AngleBackmarkGroup
            My.Settings.AddOnlySpliceConnectionsInSyleza = ViewModel.AddOnlySpliceConnectionsInSyleza
            ' Four license fields are joined with colons rather than line breaks.
            My.Settings.LicenseDetails = $"{UserName}:{CompanyName}:{EmailID}:{Location}"
            ' My.Settings is saved first; the XML file below mirrors its full property set.
            My.Settings.Save()

            ' The XML mirror is rebuilt from scratch when the file is missing, cannot be parsed,
            ' has no root, or lacks a userSettings element.
            Dim xmlDoc = New XmlDocument()
            Dim RecreateXML As Boolean
            If Not IO.File.Exists(M.AppSettingsLocation) Then
                RecreateXML = True
            Else
                Try
                    xmlDoc.Load(M.AppSettingsLocation)
                    If xmlDoc.DocumentElement Is Nothing OrElse
                    xmlDoc.DocumentElement.GetElementsByTagName("userSettings").Count = 0 Then
                        RecreateXML = True
                    End If
                Catch ex As System.Xml.XmlException
                    RecreateXML = True
                End Try
            End If

            If RecreateXML Then
                ' When no document was loaded, a new root named BelneRex.MainSettings is created
                ' to hold a single userSettings group.
                Dim root As XmlElement = If(xmlDoc.DocumentElement, xmlDoc.CreateElement("BelneRex.MainSettings"))
                Dim groupElement As XmlElement = xmlDoc.CreateElement("userSettings")

                ' Iterate through each setting in MainSettings and store it as a new XML element
                For Each prop As System.Configuration.SettingsPropertyValue In My.Settings.PropertyValues
                    Dim elem As XmlElement = xmlDoc.CreateElement(prop.Name)
                    ' Every value is written as its ToString text, with one element per setting
                    ' name.
                    elem.InnerText = prop.PropertyValue.ToString()
                    groupElement.AppendChild(elem)
                Next

                root.AppendChild(groupElement)
                xmlDoc.AppendChild(root)
                xmlDoc.Save(M.AppSettingsLocation)
            Else
                ' Existing elements are updated in place, missing ones are appended, and elements
                ' with no matching setting are left as they are.
                xmlDoc.Load(M.AppSettingsLocation)
                Dim groupElement As XmlElement = DirectCast(xmlDoc.DocumentElement.GetElementsByTagName("userSettings")(0), XmlElement)

                For Each prop As System.Configuration.SettingsPropertyValue In My.Settings.PropertyValues
                    If groupElement.GetElementsByTagName(prop.Name).Count <> 0 Then
                        Dim xmlElem As XmlElement = DirectCast(groupElement.GetElementsByTagName(prop.Name)(0), XmlElement)
                        xmlElem.InnerText = prop.PropertyValue.ToString()
                    Else
                        Dim elem As XmlElement = xmlDoc.CreateElement(prop.Name)
                        elem.InnerText = prop.PropertyValue.ToString()
                        groupElement.AppendChild(elem)
                    End If
                Next

                xmlDoc.Save(M.AppSettingsLocation)
            End If

            ' Temporary workbook and specs files are removed only if present, so a missing file
            ' raises nothing.
            If IO.File.Exists(TempEmptyExcelFile) Then IO.File.Delete(TempEmptyExcelFile)
            If IO.File.Exists(TempSpecsDataFile) Then IO.File.Delete(TempSpecsDataFile)

            LoggerFor(NameOf(MainWindow_Closing)).Debug(M.Title)

            ' Delete the temporary image files
            If TempImagePathsList.Any Then
                For Each Image In TempImagePathsList
                    If IO.File.Exists(Image) Then
                        IO.File.Delete(Image)
                    End If
                Next
            End If

            ' A job needing reconnection is abandoned rather than closed.
            If SylezaModel IsNot Nothing Then
                If AlreTor.StartSylezaAPI.IsSylezaReconnectionRequired Then
                    AlreTor.StartSylezaAPI.AbandonSylezaJob(SylezaModel)
                Else
                    AlreTor.StartSylezaAPI.CloseSylezaJob(SylezaModel)
                End If

            End If
        Catch ex As Exception
            ' Any failure during shutdown is logged and shown, but the close is not cancelled, so
            ' the process still ends below.
            LoggerFor(NameOf(MainWindow_Closing)).Error(ex, "[Closing] " & ex.Message)
            MessageBox.Show("Exception Found. " & vbCrLf & "Error Message: " & ex.Message, "Tekla Error", MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
        End Try

        LoggerFor(NameOf(MainWindow_Closing)).Information(M.vbLogShutDown)
        ' The log is flushed before End, which terminates the process whether or not the steps
        ' above succeeded.
        Serilog.Log.CloseAndFlush()
        End
    End Sub


#End Region

#Region "Tower Main Model Functionality"

    Private Sub CloseWindowCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' Close raises the window's Closing event, so the save prompt and cleanup in
        ' MainWindow_Closing still run.
        Close()
    End Sub
    Private Sub CheckTitle_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Commands bound to this stay disabled while the title equals M.None.
        e.CanExecute = ViewModel.Title <> M.None
    End Sub

    Private Sub OptiTower_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' AndAlso binds tighter than OrElse, so this is enabled when an open file is set, or when
        ' a view model exists and is not in OptiTower mode.
        e.CanExecute = _AppOpenFile <> M.None OrElse
                       ViewModel IsNot Nothing AndAlso
                       Not ViewModel.IsOptiTower

    End Sub

#Region "Ribbon Application"
    ''' <summary>
    ''' Yes runs Save with the A.NFTC parameter and stops here, so the reset below happens only
    ''' after No, or when there are no unsaved changes.
    ''' </summary>
    Private Sub RibBtnNew_Click(sender As Object, e As ExecutedRoutedEventArgs)
        If Not ViewModel.IsSaveChanges Then
            Dim Q As MsgBoxResult = MsgBox(M.SaveMSG, MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question, "userSettings")
            If Q = MsgBoxResult.Yes Then
                ApplicationCommands.Save.Execute(A.NFTC, Me)
                Exit Sub
            ElseIf Q = MsgBoxResult.Cancel Then
                Exit Sub
            End If
        End If
        Dim Res As Boolean = TryCloseMirilioInputs(ViewModel.DesignWorkbookName, False, False)
        If Not Res Then
            Exit Sub
        End If

        ' The input path and title go back to the default input workbook, the database is marked
        ' absent, and the interface is fully reset before Run is re-enabled.
        InputFileNameFull = M.DefaultInputExcel
        ViewModel.Title = M.DefaultInputExcel
        ViewModel.MainTitle = M.MainTitleStart + ViewModel.Title + If(ViewModel.IsDevConfig, M.MainTitleDev, M.None)
        IsInputDBExist = False
        ResetInterface(True, True)
        RibBtnRun.IsEnabled = True

    End Sub
    ''' <summary>
    ''' Yes runs Save with the A.OFTC parameter and stops here. A busy progress dialog also blocks a
    ''' second open.
    ''' </summary>
    Private Sub RibBtnOpen_Click(sender As Object, e As ExecutedRoutedEventArgs)
        If Not ViewModel.IsSaveChanges Then
            LoggerFor(NameOf(RibBtnOpen_Click)).Debug(M.OpenTower)
            Dim Q As MsgBoxResult = MsgBox(M.SaveMSG, MsgBoxStyle.YesNoCancel + MsgBoxStyle.Question, "userSettings")
            If Q = MsgBoxResult.Yes Then
                ApplicationCommands.Save.Execute(A.OFTC, Me)
                Exit Sub
            ElseIf Q = MsgBoxResult.Cancel Then
                Exit Sub
            End If
        End If

        If OpenProgress.IsBusy Then Exit Sub

        Dim inputPath As String
        ' A command parameter supplies the path directly; otherwise a file dialog starts in the
        ' last input folder, or in M.None when that folder no longer exists.
        If e.Parameter Is Nothing Then
            Dim InputDBPath As String = If(IO.Directory.Exists(My.Settings.OpenInputPath), My.Settings.OpenInputPath, M.None)
            LoggerFor(NameOf(RibBtnOpen_Click)).Debug(M.OpenInputDB, InputDBPath) ' Set the initial directory
            Dim Dialog As Microsoft.Win32.OpenFileDialog = New Microsoft.Win32.OpenFileDialog() With {
                .Title = M.DataSourceSelect, ' Set the dialog title
                .InitialDirectory = InputDBPath, ' Set the initial directory
                .Filter = M.InputDBPath_Filter, ' Filter Excel files or all 
                .Multiselect = False, ' Allow only one file selection
                .RestoreDirectory = True ' Restore the initial directory when the dialog closes
            }

            If Not Dialog.ShowDialog() Then Exit Sub
            inputPath = Dialog.FileName
        Else
            LoggerFor(NameOf(RibBtnOpen_Click)).Debug("[RibBtnOpen_Click] Open File Parameter selected")
            inputPath = e.Parameter
        End If

        ' Set the input db path
        Dim Res As Boolean = TryCloseMirilioInputs(ViewModel.DesignWorkbookName, False, False)
        If Not Res Then
            Exit Sub
        End If

        ' The interface is reset before the new path and title are set. The chosen folder is
        ' remembered in My.Settings for the next dialog.
        ResetInterface(False, False)
        InputFileNameFull = inputPath
        ViewModel.Title = IO.Path.GetFileNameWithoutExtension(inputPath)
        ViewModel.MainTitle = M.MainTitleStart + ViewModel.Title + If(ViewModel.IsDevConfig, M.MainTitleDev, M.None)
        IsInputDBExist = False
        My.Settings.OpenInputPath = IO.Path.GetDirectoryName(inputPath)
        LoggerFor(NameOf(RibBtnOpen_Click)).Debug("[RibBtnOpen_Click] Input folder: {OpenInputPath}", My.Settings.OpenInputPath)
        LoggerFor(NameOf(RibBtnOpen_Click)).Debug("[RibBtnOpen_Click] Opening input file")
        Cursor = Cursors.Wait
        ' An open clearance inputs window is closed because it belongs to the model being
        ' replaced.
        If ClearanceInputsWindow IsNot Nothing AndAlso ClearanceInputsWindow.IsVisible Then
            ClearanceInputsWindow.Close()
        End If
        LoggerFor(NameOf(RibBtnOpen_Click)).Debug("[RibBtnOpen_Click] Input file: {InputFile}", inputPath)
        ' Loading is handed to the progress dialog with the chosen path; the wait cursor set above
        ' is not restored here.
        OpenProgress.ShowDialog(Me, inputPath)

    End Sub
#End Region


#End Region

End Class
End Namespace
