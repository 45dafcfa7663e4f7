' The code runs the main window's startup steps, completes a one- or two-node pick for the plate
' body edit form, and handles the New, Update and Browse file commands. Startup awaits the shared
' library-load task in _StartupPatternLoadTask before clearing _IsStartupInitializing, so opening
' a launch file, checking for updates, connecting to Tekla and showing release notes all wait
' until loading has finished. Node picking keeps its state in _BodyNodePickSession: the first pick
' fills Combo1 and then either ends the session or asks for a second pick, which fills Combo2.
' Each file command ends by reloading the calculation library.
Imports Tekla.Structures.Model
Imports AlreTor
Imports System.Data
Imports Microsoft.Win32
Imports System.IO
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Xml.Serialization
Imports AlreTor.PatCreation
Imports Ookii.Dialogs.Wpf
Imports CommonUI
Imports CommonUI.Notifications

Imports KeyCabinet

Imports Serilog

Imports System.Windows.Threading
Imports Tekla.Structures.Dialog

Imports HelixToolkit.Wpf.SharpDX
Imports SharpDX
Imports System.Threading.Tasks
Imports System.Text.Json
Imports System.Web
Imports Tekla.Structures.Drawing
Imports System.Collections.Concurrent
Imports MemberTopology

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Startup and Closing"

    Private Async Sub RibbonWindow_Loaded()
        Try

            CType(System.Windows.Application.Current, Application).CloseStartupSplash(False)

            ' The load task may already have been started elsewhere, so it is reused instead of
            ' starting a second load.
            If _StartupPatternLoadTask Is Nothing Then _StartupPatternLoadTask = LoadCalculationLibraryAsync(False)
            Await _StartupPatternLoadTask

            _IsStartupInitializing = False
            AppGlobals.ViewModel.IsSaveChanges = True

            ' A file requested at launch is opened through the Open command, and the field is then
            ' reset so the request runs only once.
            If _AppOpenFile <> cs1b1 Then
                AppGlobals.LoggerFor(cv7Q).Debug(cvrt)
                ApplicationCommands.Open.Execute(_AppOpenFile, Me)
            End If
            _AppOpenFile = cs1b1

            If My.Settings.CheckUpdate Then ' Do a check for updates
                AppGlobals.LoggerFor(cv7Q).Debug(cvsB)
                Dim MyUpdate = New ExternalUpdaterWindow(AppGlobals.ViewModel.AppVersion)
                MyUpdate.Show()
                MyUpdate.UpdateStatus(cvx4, 0, False, cs1b1)
                ' Awaited so the updater window stays open while UpdateStatus receives progress,
                ' and it is closed only after the update call returns.
                Await AppGlobals.KEYCABINETCLIENTCONNECTION.AutoUpdateAsync(New KeyCabinetClient.ProgressReporter(AddressOf MyUpdate.UpdateStatus), False, AppGlobals.LICENSEPLAN, AppGlobals.LoggerFor(cv7Q), True, False)
                MyUpdate.Close()
            End If

            ' Tekla is connected automatically only in the dev configuration, and only when a
            ' process with this name is running.
            If AppGlobals.ViewModel.IsDevConfig AndAlso Process.GetProcessesByName(cvtx).Any Then

                AppGlobals.LoggerFor(cv7Q).Debug(cv1D)
                ConnectToTekla(True)
            End If

            ' #97 - Open the dialog to show change log if needed.
            If AppGlobals.ViewModel.ShowChangeLogOnUpdate Or AppGlobals.ViewModel.LastSeenVersion <> AppGlobals.ViewModel.AppVersion Then
                If AppGlobals.ViewModel.Notes Is Nothing Then AppGlobals.ViewModel.Notes = AppGlobals.ViewModel.LoadEmbeddedReleaseNotes()
                ' The checkbox starts as the inverse of ShowChangeLogOnUpdate and is written back
                ' after the dialog closes; ticking it also stores the current version as seen.
                Dim win As New WhatsNewWindow With {.Owner = Me, .DataContext = AppGlobals.ViewModel, .DontShowAgainThisVersion = Not AppGlobals.ViewModel.ShowChangeLogOnUpdate}
                win.ShowDialog()
                AppGlobals.ViewModel.ShowChangeLogOnUpdate = Not win.DontShowAgainThisVersion
                If win.DontShowAgainThisVersion Then AppGlobals.ViewModel.LastSeenVersion = AppGlobals.ViewModel.AppVersion
            End If

        Catch ex As Exception
            ' A startup failure is logged and shown to the user but not rethrown, because an
            ' exception escaping an Async Sub goes to the dispatcher.
            AppGlobals.LoggerFor(cv7Q).Error(ex, cvyW)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, cvyW)
        End Try

    End Sub

#End Region

#Region "Plate Body Edit Form"

    Friend Async Sub HandleBodyNodePicked(caption As String)

        ' A caption is ignored when there is no session or the caption is not one of the candidate
        ' nodes.
        If _BodyNodePickSession Is Nothing OrElse String.IsNullOrWhiteSpace(caption) Then Return
        If Not _BodyNodePickSession.CandidateNodes.ContainsKey(caption) Then Return

        If String.IsNullOrWhiteSpace(_BodyNodePickSession.SelectedNode1) Then

            _BodyNodePickSession.SelectedNode1 = caption

            ' A session with no second combo box or no second label needs only one node, so it is
            ' completed right away.
            If _BodyNodePickSession.Combo2 Is Nothing OrElse String.IsNullOrWhiteSpace(_BodyNodePickSession.SecondSelectionLabel) Then
                Dim completedSession = _BodyNodePickSession
                Dim comboBox = _BodyNodePickSession.Combo1
                completedSession.IsCompleting = True
                AddBodyNodeMarkers()
                If completedSession.PromptWindow IsNot Nothing Then
                    ViewerNotificationService.CloseNotification(completedSession.PromptWindow)
                    completedSession.PromptWindow = Nothing
                End If
                comboBox.SelectedValue = caption
                ShowNotification(completedSession.SuccessMessage, TimeSpan.FromMilliseconds(completedSession.HoldDelayMilliseconds), False)

                ' Other picks can run during the hold delay, so the session is ended only if the
                ' field still holds the same session object.
                Await System.Threading.Tasks.Task.Delay(completedSession.HoldDelayMilliseconds)
                If Not ReferenceEquals(_BodyNodePickSession, completedSession) Then Return
                EndBodyNodePick()

                Return
            End If

            ' Otherwise the markers are refreshed and a prompt with no duration asks for the
            ' second node and direction.
            AddBodyNodeMarkers()
            ShowNotification(
                String.Format(MTxt8.Lg("BqKL5QL9oud4LrF"), _BodyNodePickSession.SecondSelectionLabel, _BodyNodePickSession.DirectionText),
                Nothing,
                True)

            Return
        End If

        ' The comparison ignores case, so picking "N1" and then "n1" shows the duplicate message
        ' for 2.5 seconds and the session keeps waiting for another node.
        If String.Equals(_BodyNodePickSession.SelectedNode1, caption, StringComparison.OrdinalIgnoreCase) Then
            ShowNotification(_BodyNodePickSession.DuplicateSelectionMessage, TimeSpan.FromSeconds(2.5), False)
        Else

            ' Locals are captured first because _BodyNodePickSession can change or be cleared
            ' while the delay below is awaited.
            Dim completedSession = _BodyNodePickSession
            Dim firstComboBox = _BodyNodePickSession.Combo1
            Dim secondComboBox = _BodyNodePickSession.Combo2
            Dim firstNodeName = _BodyNodePickSession.SelectedNode1

            completedSession.SelectedNode2 = caption
            completedSession.IsCompleting = True
            AddBodyNodeMarkers()
            If completedSession.PromptWindow IsNot Nothing Then
                ViewerNotificationService.CloseNotification(completedSession.PromptWindow)
                completedSession.PromptWindow = Nothing
            End If
            firstComboBox.SelectedValue = firstNodeName
            secondComboBox.SelectedValue = caption
            ShowNotification(completedSession.SuccessMessage, TimeSpan.FromMilliseconds(completedSession.HoldDelayMilliseconds), False)

            Await System.Threading.Tasks.Task.Delay(completedSession.HoldDelayMilliseconds)
            If ReferenceEquals(_BodyNodePickSession, completedSession) Then EndBodyNodePick()
        End If

    End Sub

#End Region

#Region "Application Commands"

#Region "File"

    Private Async Sub CmdFileNew_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' The library is reloaded with True, which differs from the startup load, which passes
        ' False.
        Await LoadCalculationLibraryAsync(True)
    End Sub

    Private Async Sub CmdFileUpdate_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        Dim MyUpdate = New ExternalUpdaterWindow(AppGlobals.ViewModel.AppVersion)
        MyUpdate.Show()
        MyUpdate.UpdateStatus(cvx4, 0, False, cs1b1)
        ' The current AllowUpdateFlag and the unsaved-changes state are passed in, and the flag is
        ' replaced with the result; a True result triggers a Save.
        AllowUpdateFlag = Await AppGlobals.KEYCABINETCLIENTCONNECTION.AutoUpdateAsync(New KeyCabinetClient.ProgressReporter(AddressOf MyUpdate.UpdateStatus), True, AppGlobals.LICENSEPLAN, AppGlobals.LoggerFor(cvS7), AppGlobals.ViewModel.IsSaveChanges, AllowUpdateFlag)
        MyUpdate.Close()

        If AllowUpdateFlag Then ApplicationCommands.Save.Execute(Resources2.ResourceStrings.lU(), Me)

    End Sub

    Private Async Sub CmdFileBrowse_Executed(sender As Object, e As ExecutedRoutedEventArgs)

        ' When the input path is blank or equals one resource value, the browser opens on a
        ' different resource path instead.
        Dim BrowseWindow As New BrowseFilesWindow With {.Owner = Me, .InputFilePath = If(String.IsNullOrWhiteSpace(InputFileNameFull) OrElse InputFileNameFull = Resources2.ResourceStrings.Be(), Resources2.ResourceStrings.amk(), InputFileNameFull)}
        BrowseWindow.ShowDialog()

        ' The save-changes flag is taken from the browse window only when the title matches
        ' neither of these two values.
        If Not (AppGlobals.ViewModel.Title = cs1b1 Or AppGlobals.ViewModel.Title = Resources2.ResourceStrings.aCo()) Then
            AppGlobals.ViewModel.IsSaveChanges = BrowseWindow.IsSaveChanges
        End If

        Await LoadCalculationLibraryAsync(True)

    End Sub

#End Region

#End Region

End Class
End Namespace
