' Handles the main window's ribbon commands, which find the design output workbook beside the
' input file and then run export, model update and drawing tasks through progress dialogs, plus a
' few tab, flyout and input-control handlers. ResolveDesignOutputFile sets
' UpdatedDesignOutputFileName, and the DWG, IFC and GA drawing commands build their target paths
' from that name, so the output must be read first. Each long task goes to a progress dialog whose
' IsBusy flag stops a second start. The Syleza handlers share the cached SylezaModel and the job
' status from StartSylezaAPI, and close or abandon a job before reconnecting. BlockHandlers is set
' while tabs switch and cleared after layout, so the input handlers ignore events in between.
Imports MahApps.Metro.Controls
Imports MemberTopology
Imports Ookii.Dialogs.Wpf
Imports AlreTor
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    ' Controls end-of-startup-initialization activity
    ' Progress dialog for reading output file
    ' Progress dialog for updating Tekla model
    ' Progress dialogs for creating GA drawings in Tekla
    ' Progress dialogs for exporting drawings

    ' Progress dialogs for refreshing Syleza connection and updating Syleza model

    ' Cached Tekla model object
    Dim TeklaModel As Tekla.Structures.Model.Model
    ' Cached Syleza Model object
    Dim SylezaModel As API_Interface.FunctionalityLayer.JobFunctionality

    ''' <summary>
    ''' Not Nothing while connection nodes are being picked; RibbonWindow_KeyDown ends the session
    ''' when Escape is pressed.
    ''' </summary>
    Private _BodyNodePickSession As BodyNodePickSession



    ''' <summary>
    ''' Builds the workbook path from InputFileNameFull, stores it in UpdatedDesignOutputFileName
    ''' and returns True only if that file exists. On a blank input name or a missing file it clears
    ''' the stored name and returns False, and it shows an error box only when AlertUser is True.
    ''' For example, an input of "C:\Jobs\T1.xyz" with no tower combinations gives "C:\Jobs\T1"
    ''' followed by the resource suffix.
    ''' </summary>
    Private Function ResolveDesignOutputFile(ByVal AlertUser As Boolean) As Boolean

        If Not String.IsNullOrWhiteSpace(InputFileNameFull) AndAlso InputFileNameFull <> String.Empty Then
            Dim drawingInFileName As String
            Dim designOutputFile As String

            ' When any tower combination exists, the selected combination's ID and description go
            ' between the input base name and the resource suffix, so TowCombSelected must not be
            ' Nothing here.
            If AppGlobals.ViewModel.TowCombsList.Any Then
                ' The file name suffix is "_TC_" plus the selected tower combination ID padded to
                ' two digits, then "_" and the description if IncludeDescription is set and the
                ' description is not empty. For example, ID 3 with description "Tension" gives
                ' "_TC_03_Tension", and ID 12 with no description gives "_TC_12". IDs of 100 or more
                ' are not trimmed.
                Dim designOutputFileSuffix As String = $"_TC_{If(AppGlobals.ViewModel.TowCombSelected.ID < 10, "0" & AppGlobals.ViewModel.TowCombSelected.ID, AppGlobals.ViewModel.TowCombSelected.ID)}{If(AppGlobals.ViewModel.IncludeDescription, If(AppGlobals.ViewModel.TowCombSelected.Description = String.Empty, String.Empty, "_" & AppGlobals.ViewModel.TowCombSelected.Description), String.Empty)}"
                drawingInFileName = Path.GetFileNameWithoutExtension(InputFileNameFull)
                ' The name is the base name, then the combination suffix, then the resource
                ' suffix, for example "T1_TC_03_Tension" plus the suffix, and it goes in the input
                ' file's folder.
                designOutputFile = $"{drawingInFileName}{designOutputFileSuffix}{My.Resources.ReadDesignOutput_FileNameSuffix_BelneRexDesignOutputXLSM}"
                AppGlobals.ViewModel.UpdatedDesignOutputFileName = Path.Combine(Path.GetDirectoryName(InputFileNameFull), designOutputFile)
            Else
                designOutputFile = Path.GetFileNameWithoutExtension(InputFileNameFull) & My.Resources.ReadDesignOutput_FileNameSuffix_BelneRexDesignOutputXLSM
                AppGlobals.ViewModel.UpdatedDesignOutputFileName = Path.Combine(Path.GetDirectoryName(InputFileNameFull), designOutputFile)
            End If

            ' A missing file clears the stored path, so later commands get no path to a workbook
            ' that is not there.
            If Not File.Exists(AppGlobals.ViewModel.UpdatedDesignOutputFileName) Then
                If AlertUser Then
                    ' The format string receives the missing path, then the window title twice.
                    MsgBox(String.Format(My.Resources.ReadDesignOutput_UpdatedDesignOutputFileDoesNotExist, AppGlobals.ViewModel.UpdatedDesignOutputFileName, My.Resources.MainWindow_WindowTitleBase, My.Resources.MainWindow_WindowTitleBase),
                           vbCritical,
                           My.Resources.MainWindow_MsgBoxTitleError)
                End If
                AppGlobals.ViewModel.UpdatedDesignOutputFileName = String.Empty
                Return False
            Else
                Return True
            End If

        Else
            AppGlobals.ViewModel.UpdatedDesignOutputFileName = String.Empty
            Return False
        End If

    End Function


    ''' <summary>
    ''' Displays Mirilio Settings window.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub CmdMirilioSettings_Click(sender As Object, e As ExecutedRoutedEventArgs)
        Dim settingsWindow As New MirilioSettingsWindow With {
            .DataContext = AppGlobals.ViewModel,
            .Owner = Me
            }
        AddHandler settingsWindow.LibrariesSaved, AddressOf OnRefreshLibraryClicked
        Try
            settingsWindow.ShowDialog()
        Finally
            RemoveHandler settingsWindow.LibrariesSaved, AddressOf OnRefreshLibraryClicked
        End Try
    End Sub

    ''' <summary>
    ''' A Boolean True in e.Parameter runs the read silently, with no missing-file alert and no
    ''' error box. The wait cursor and the suppress flag are reset here only when the file is
    ''' missing or an exception occurs. After ShowDialog returns normally, both are left as they
    ''' are.
    ''' </summary>
    Private Sub RibBtnUploadExcel_Click(sender As Object, e As ExecutedRoutedEventArgs)

        ' A read already in progress ignores the click.
        If ReadOutputProgress.IsBusy Then Exit Sub

        ' Object.Equals matches only a boxed Boolean True, so Nothing or a parameter of another
        ' type gives False.
        Dim bSuppress = Object.Equals(e.Parameter, True)
        Dim ok = False

        _SuppressReadOutputErrorMessages = bSuppress

        Try
            ' Return inside Try still runs Finally with ok False, so the cursor and the suppress
            ' flag are reset.
            If Not ResolveDesignOutputFile(Not bSuppress) Then Return

            Cursor = Cursors.Wait
            _ReadOutputCancelled = False

            ReadOutputProgress.ShowDialog(Me)
            ' ok becomes True only when ShowDialog returns without throwing.
            ok = True

        Catch ex As Exception
            ' The full exception is logged, but the user sees only the innermost exception's
            ' message.
            Dim baseException As Exception = ex.GetBaseException
            ' Handle un-cancelled errors here
            AppGlobals.LoggerFor(NameOf(MainWindow)).Error(ex, My.Resources.ReadDesignOutput_InvalidOutputFile)
            ' Marks the read as cancelled and clears the workbook path, so the export checks no
            ' longer find a file.
            _ReadOutputCancelled = True
            AppGlobals.ViewModel.UpdatedDesignOutputFileName = String.Empty
            If Not _SuppressReadOutputErrorMessages Then
                MessageBox.Show(Me, baseException.Message, My.Resources.ReadOutput_ProgressTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Finally
            If Not ok Then
                ' Reset mouse cursor after exception or manual close
                Cursor = Cursors.Arrow
                _SuppressReadOutputErrorMessages = False
            End If
        End Try

    End Sub

    ''' <summary>
    ''' Opens the IFC viewer modally only when TowerIFCMembers has at least one member. Any
    ''' exception is logged and shown in an error box.
    ''' </summary>
    Private Sub RibBtnIFCViewer_Click(sender As Object, e As ExecutedRoutedEventArgs)

        Try
            If AppGlobals.ViewModel.TowerIFCMembers.Any Then
                ' Open a new window
                Dim IFCWindow As New IFCViewerWindow With {
                    .DataContext = AppGlobals.ViewModel,
                    .Owner = Me
                }
                ' Show the window
                IFCWindow.ShowDialog()
            Else
                MsgBox(My.Resources.MainWindow_MainRibbon_CmdIFCViewer_EmptyOrInvalidModel, MsgBoxStyle.Exclamation, My.Resources.MainWindow_WindowTitleBase)
            End If
        Catch ex As Exception
            AppGlobals.LoggerFor(NameOf(MainWindow)).Error(ex, ex.Message)
            MsgBox(ex.Message, MsgBoxStyle.Critical, My.Resources.MainWindow_MsgBoxTitleIFCViewer)
        End Try
    End Sub

    ''' <summary>
    ''' Export is enabled only when the workbook path exists on disk and no member of
    ''' TowerIFCMembers has IsValid set. An empty member list also passes the second test.
    ''' </summary>
    Private Sub RibBtnExport_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = If(File.Exists(AppGlobals.ViewModel.UpdatedDesignOutputFileName), Not AppGlobals.ViewModel.TowerIFCMembers.Any(Function(m) m.IsValid), False)
    End Sub

    ''' <summary>
    ''' Because AndAlso short-circuits, GetSylezaJobOpenStatus is called only when the earlier
    ''' conditions hold and SylezaModel is not Nothing.
    ''' </summary>
    Private Sub RibBtnUpdateSyleza_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' Besides the export conditions, a Syleza update needs a cached SylezaModel and a non-zero
        ' job open status.
        e.CanExecute = If(File.Exists(AppGlobals.ViewModel.UpdatedDesignOutputFileName), If(Not AppGlobals.ViewModel.TowerIFCMembers.Any(Function(m) m.IsValid) AndAlso SylezaModel IsNot Nothing AndAlso StartSylezaAPI.GetSylezaJobOpenStatus <> 0, True, False), False)
    End Sub

    ''' <summary>
    ''' Only the last extension of the workbook name is replaced by ".dwg", and the file goes in the
    ''' same folder.
    ''' </summary>
    Private Sub RibBtnExportDWG_Click(sender As Object, e As ExecutedRoutedEventArgs)
        If ExportDWGProgress.IsBusy Then Exit Sub
        Dim fileName As String = Path.Combine(Path.GetDirectoryName(AppGlobals.ViewModel.UpdatedDesignOutputFileName), Path.GetFileNameWithoutExtension(AppGlobals.ViewModel.UpdatedDesignOutputFileName) & ".dwg")
        ExportDWGProgress.ShowDialog(Me, fileName)
    End Sub

    ''' <summary>
    ''' Each IFC command sets the split button's caption and command to its own schema, so the next
    ''' click on the button repeats the last chosen export. The file name takes a schema-specific
    ''' ending such as ".IFC2x3.ifc".
    ''' </summary>
    Private Sub RibBtnExportIFC2x3_Click(sender As Object, e As ExecutedRoutedEventArgs)
        RibBtnSplitIFC.Header = My.Resources.MainWindow_MainRibbon_BtnSplit_CmdExportIFC2x3_Caption
        RibBtnSplitIFC.Command = RibbonCommands.CmdExportIFC2x3
        Dim fileName As String = Path.Combine(Path.GetDirectoryName(AppGlobals.ViewModel.UpdatedDesignOutputFileName), Path.GetFileNameWithoutExtension(AppGlobals.ViewModel.UpdatedDesignOutputFileName) & ".IFC2x3.ifc")
        ExportIfcFile(fileName, Xbim.Common.Step21.XbimSchemaVersion.Ifc2X3)
    End Sub


    Private Sub RibBtnExportIFC4_Click(sender As Object, e As ExecutedRoutedEventArgs)
        RibBtnSplitIFC.Header = My.Resources.MainWindow_MainRibbon_BtnSplit_CmdExportIFC4_Caption
        RibBtnSplitIFC.Command = RibbonCommands.CmdExportIFC4
        Dim fileName As String = Path.Combine(Path.GetDirectoryName(AppGlobals.ViewModel.UpdatedDesignOutputFileName), Path.GetFileNameWithoutExtension(AppGlobals.ViewModel.UpdatedDesignOutputFileName) & ".IFC4.ifc")
        ExportIfcFile(fileName, Xbim.Common.Step21.XbimSchemaVersion.Ifc4)
    End Sub

    Private Sub RibBtnExportIFC4x3_Click(sender As Object, e As ExecutedRoutedEventArgs)
        RibBtnSplitIFC.Header = My.Resources.MainWindow_MainRibbon_BtnSplit_CmdExportIFC4x3_Caption
        RibBtnSplitIFC.Command = RibbonCommands.CmdExportIFC4x3
        Dim fileName As String = Path.Combine(Path.GetDirectoryName(AppGlobals.ViewModel.UpdatedDesignOutputFileName), Path.GetFileNameWithoutExtension(AppGlobals.ViewModel.UpdatedDesignOutputFileName) & ".IFC4x3.ifc")
        ExportIfcFile(fileName, Xbim.Common.Step21.XbimSchemaVersion.Ifc4x3)
    End Sub

    ''' <summary>
    ''' Passes the path and the schema to the progress dialog as a two-item list, in that order, so
    ''' the receiving work must read them by position.
    ''' </summary>
    Private Sub ExportIfcFile(fileName As String, schema As Xbim.Common.Step21.XbimSchemaVersion)
        If ExportIFCProgress.IsBusy Then Exit Sub
        AppGlobals.LoggerFor(NameOf(MainWindow)).Debug("ExportIFC Start. Path: {Path}", fileName)
        ExportIFCProgress.ShowDialog(Me, New List(Of Object) From {fileName, schema})
        AppGlobals.LoggerFor(NameOf(MainWindow)).Debug("ExportIFC Done.")
    End Sub

    Private Sub RibBtnRefreshTekla_Click(sender As Object, e As ExecutedRoutedEventArgs)
        ' A Nothing parameter becomes False, and any other value goes through CBool before it is
        ' passed to ConnectToTekla.
        ConnectToTekla(CBool(If(e.Parameter, False)))
    End Sub

    Private Sub RibBtnUpdateTekla_Click(sender As Object, e As ExecutedRoutedEventArgs)
        If UpdateTeklaModelProgress.IsBusy Then Exit Sub
        ' An update needs a cached TeklaModel with a live connection. Otherwise the user is told,
        ' and the displayed Tekla model name is reset to the unknown text.
        If TeklaModel Is Nothing OrElse Not TeklaModel.GetConnectionStatus Then
            MessageBox.Show(My.Resources.MainWindow_MainRibbon_BtnUpdateTekla_NoConnectionToTeklaModel)
            AppGlobals.ViewModel.TeklaModelName = My.Resources.MainWindow_MainRibbon_TeklaModelName_Unknown
            Exit Sub
        End If
        UpdateTeklaModelProgress.ShowDialog(Me)
    End Sub

    Private Sub RibBtnCreateGADrawings_Click(sender As Object, e As ExecutedRoutedEventArgs)
        If CreateGADrawingProgress.IsBusy Then Exit Sub
        ' GA drawings go into a subfolder, named by a resource, under the workbook's folder.
        ' CreateDirectory does nothing when the folder already exists.
        Dim directoryPath As String = Path.Combine(Path.GetDirectoryName(AppGlobals.ViewModel.UpdatedDesignOutputFileName), My.Resources.Directories.GADrawings)
        Directory.CreateDirectory(directoryPath)
        CreateGADrawingProgress.ShowDialog(Me, directoryPath)
    End Sub

    ''' <summary>
    ''' A new model is requested only when e.Parameter is a Boolean True. If a model is already
    ''' cached and its job is open, the user must agree to close it, and answering No ends the
    ''' command. If the job is not open, the open error is logged and the job abandoned before
    ''' reconnecting.
    ''' </summary>
    Private Sub RibBtnRefreshSyleza_Click(sender As Object, e As ExecutedRoutedEventArgs)
        If _RefreshSylezaConnectionProgress.IsBusy Then Exit Sub

        Dim newModel As Boolean = If(TypeOf e.Parameter Is Boolean, CBool(e.Parameter), False)
        Dim askUserToCloseProject As Boolean = False

        ' The value saved here is restored in Finally. The exit at the Yes/No prompt happens
        ' before AutoConnectSyleza is changed, so nothing needs restoring there.
        Dim prevAutoConnect As Boolean = AppGlobals.ViewModel.AutoConnectSyleza

        ' Check if a connected model already exists
        If SylezaModel IsNot Nothing Then
            ' A non-zero job status counts as an open job.
            If StartSylezaAPI.GetSylezaJobOpenStatus <> 0 Then
                If MessageBox.Show(
                    String.Format(My.Resources.SylezaMessages.SylezaRefreshConnection_ClosePreviousProject, StartSylezaAPI.GetSylezaProjectName, My.Resources.MainWindow_WindowTitleBase),
                    My.Resources.MainWindow_WindowTitleBase,
                    MessageBoxButton.YesNo,
                    MessageBoxImage.Question) = MessageBoxResult.Yes Then

                    StartSylezaAPI.CloseSylezaJob(SylezaModel)
                    askUserToCloseProject = True

                Else
                    Exit Sub
                End If

            Else
                AppGlobals.LoggerFor(NameOf(MainWindow)).Warning(My.Resources.TaskUnsuccessfulManualFix, StartSylezaAPI.GetSylezaLastOpenError)

                ' A model without an open job is abandoned instead of closed, and the displayed
                ' name is reset.
                StartSylezaAPI.AbandonSylezaJob(SylezaModel)
                AppGlobals.ViewModel.SylezaModelName = My.Resources.MainWindow_MainRibbon_TeklaModelName_Unknown
            End If
        End If

        ' Reset AutoConnectSyleza to false so that the user closing Syleza doesn't trigger the dialog again
        If askUserToCloseProject Then
            AppGlobals.ViewModel.AutoConnectSyleza = False
        End If

        Dim sylezaModelPath As String = String.Empty
        Try ' Finally ensures AutoConnectSyleza is set to the value it had when the user clicked the ribbon button
            ' If ValidateSylezaPaths returns False the command stops, but Finally still restores
            ' AutoConnectSyleza.
            If Not ValidateSylezaPaths(newModel, sylezaModelPath) Then Return
            ' The dialog receives the new-model flag and the model path as a tuple.
            _RefreshSylezaConnectionProgress.ShowDialog(Me, Tuple.Create(newModel, sylezaModelPath))
        Finally
            AppGlobals.ViewModel.AutoConnectSyleza = prevAutoConnect
        End Try

    End Sub

    ''' <summary>
    ''' Closes the job when its status is non-zero and abandons it otherwise, then resets the
    ''' displayed model name in both cases. If StartSylezaAPI then reports that a reconnection is
    ''' required, the user is asked to close the project by hand. Otherwise the message says whether
    ''' an open project was closed.
    ''' </summary>
    Private Sub RibBtnCloseSylezaJob_Click(sender As Object, e As ExecutedRoutedEventArgs)
        If SylezaModel Is Nothing Then
            MessageBox.Show(My.Resources.MainWindow_MainRibbon_CmdRefreshSylezaNoConnected, My.Resources.MainWindow_WindowTitleBase)
        Else
            Dim isJobOpen As Boolean = StartSylezaAPI.GetSylezaJobOpenStatus <> 0
            If isJobOpen Then
                StartSylezaAPI.CloseSylezaJob(SylezaModel)
            Else
                StartSylezaAPI.AbandonSylezaJob(SylezaModel)
            End If
            AppGlobals.ViewModel.SylezaModelName = My.Resources.MainWindow_MainRibbon_TeklaModelName_Unknown
            If StartSylezaAPI.IsSylezaReconnectionRequired() Then
                MessageBox.Show(My.Resources.SylezaMessages.SylezaUpdateConnection_ClosePreviousProjectManualClose,
                                My.Resources.MainWindow_WindowTitleBase,
                                MessageBoxButton.OK,
                                MessageBoxImage.Information)
            Else
                MessageBox.Show(If(isJobOpen, My.Resources.MainWindow_MainRibbon_CmdCloseSyleza_OpenProjectClosed, My.Resources.MainWindow_MainRibbon_CmdCloseSyleza_NoOpenProjectFound), My.Resources.MainWindow_WindowTitleBase)
            End If
        End If
    End Sub

    Private Sub RibBtnUpdateSyleza_Click(sender As Object, e As ExecutedRoutedEventArgs)
        If UpdateSylezaModelProgress.IsBusy Then Exit Sub
        ' The status is read only when a model is cached, so a missing model counts as status 0.
        Dim sylezaJobOpenStatus As Integer = If(SylezaModel IsNot Nothing, StartSylezaAPI.GetSylezaJobOpenStatus, 0)
        ' The update needs a cached model, a non-zero status and at least 16 job properties.
        ' Failing any of these shows the open error instead of starting the update.
        If SylezaModel Is Nothing OrElse sylezaJobOpenStatus = 0 _
            OrElse SylezaModel.JobProperties Is Nothing OrElse SylezaModel.JobProperties.Count < 16 Then
            Dim errorMessage As String = StartSylezaAPI.GetSylezaLastOpenError
            Dim openError As String = My.Resources.SylezaMessages.SylezaUpdateConnection_OpenFailure
            ' A positive status marks the model as needing reconnection, with a message that
            ' includes the status, and the error text is read again afterwards. A status of zero
            ' or below abandons the job instead.
            If sylezaJobOpenStatus > 0 Then
                StartSylezaAPI.RequireSylezaReconnection(SylezaModel, String.Format(My.Resources.SylezaMessages.SylezaUpdateConnection_Reconnect, sylezaJobOpenStatus))
                errorMessage = StartSylezaAPI.GetSylezaLastOpenError
            Else
                StartSylezaAPI.AbandonSylezaJob(SylezaModel)
            End If

            ' The error label and text are appended only when the error text is not empty.
            If errorMessage <> String.Empty Then
                openError &= My.Resources.SylezaMessages.ErrorLabel & errorMessage
            End If

            MessageBox.Show(openError, My.Resources.MainWindow_WindowTitleBase, MessageBoxButton.OK, MessageBoxImage.Error)

            AppGlobals.ViewModel.SylezaModelName = My.Resources.MainWindow_MainRibbon_TeklaModelName_Unknown
            ' Forces the commands to check CanExecute again, so the Syleza update button reflects
            ' the failed state.
            CommandManager.InvalidateRequerySuggested()
        Else
            ' Reset out-of-range mark nos
            Pat_IFC_Member.AssignSylezaMark(AppGlobals.ViewModel.TowerIFCMembers, AppGlobals.ViewModel.FirstSylezaMarkNo)

            UpdateSylezaModelProgress.ShowDialog(Me)
        End If
    End Sub

    Private Sub RibBtnAutoMarking_Click(sender As Object, e As ExecutedRoutedEventArgs)
    End Sub


    ''' <summary>
    ''' The additional-input and extension flyouts always close. The tower-combination flyout stays
    ''' open only when the main flyout is open and OpenTowCombInputFlag is set, and the flag is
    ''' cleared after one use.
    ''' </summary>
    Private Sub MainFlyOutInput_IsOpenChanged(sender As Object, e As RoutedEventArgs) 'NFED 83
        FlyOutAdditionalInputs.IsOpen = False

        If Not (MainFlyOutInput.IsOpen And OpenTowCombInputFlag) Then
            FlyOutTowCombInputs.IsOpen = False
        End If
        If OpenTowCombInputFlag = True Then
            OpenTowCombInputFlag = False
        End If

        FlyOutExtnAddlInputs.IsOpen = False
    End Sub

    ' NFED 95
    Private Sub MetroTabControl_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' SelectionChanged is a routed event, so changes that bubble up from selectors inside the
        ' tabs are ignored here.
        If Not e.Source Is MetroTabControl Then Exit Sub
        ' Handlers stay blocked until MetroTabControl_LayoutUpdated runs, or are unblocked at once
        ' below when a file is being opened.
        BlockHandlers = True
        If TabSlopes.IsSelected Then
            FlyOutAdditionalInputs.IsOpen = False
            FlyOutTowCombInputs.IsOpen = False
            FlyOutExtnAddlInputs.IsOpen = False

            ' The selected tab gets a bottom border of 5 as an underline, and only the first tab
            ' keeps a left border.
            TabSlopes.BorderThickness = New Thickness(1, 0, 1, 5)
            TabPanels.BorderThickness = New Thickness(0, 0, 1, 1)
            TabExtensions.BorderThickness = New Thickness(0, 0, 1, 1)
        ElseIf TabPanels.IsSelected Then
            ' The Panels tab leaves the additional-input flyout as it was and closes the other
            ' two.
            FlyOutTowCombInputs.IsOpen = False
            FlyOutExtnAddlInputs.IsOpen = False

            TabSlopes.BorderThickness = New Thickness(1, 0, 1, 1)
            TabPanels.BorderThickness = New Thickness(0, 0, 1, 5)
            TabExtensions.BorderThickness = New Thickness(0, 0, 1, 1)
        ElseIf TabExtensions.IsSelected Then
            ' The Extensions tab closes only the additional-input flyout and leaves the others as
            ' they were.
            FlyOutAdditionalInputs.IsOpen = False

            TabSlopes.BorderThickness = New Thickness(1, 0, 1, 1)
            TabPanels.BorderThickness = New Thickness(0, 0, 1, 1)
            TabExtensions.BorderThickness = New Thickness(0, 0, 1, 5)
        End If

        If IsOpeningFile Then
            BlockHandlers = False
        End If
    End Sub

    Private Sub MetroTabControl_LayoutUpdated(sender As Object, e As System.EventArgs)
        ' LayoutUpdated runs after each layout pass, so the block set by a tab change lasts until
        ' the new tab has been laid out.
        BlockHandlers = False
        ' No events allowed during the initial screen load. Specified controls will have their code activated on every form load. 
    End Sub

    ''' <summary>
    ''' Selects the focused text box's text. For a rectangular panel, it then disables three cells
    ''' in that panel's row of the slope's grid and clears their values.
    ''' </summary>
    Private Sub PanelTextBoxGotFocus(sender As Object, e As RoutedEventArgs)
        Dim bDataGrid As DataGrid

        Dim SendingTextBox As TextBox = TryCast(sender, TextBox)
        ' Application.Current must be a BelneRex.Application, or DirectCast throws.
        DirectCast(System.Windows.Application.Current, BelneRex.Application).TextBox_SelectAll(SendingTextBox, e)

        Dim PanelHeightCellGrid As MainViewModel.PanelGrid = TryCast(SendingTextBox?.DataContext, MainViewModel.PanelGrid)
        If PanelHeightCellGrid Is Nothing Then Exit Sub
        ' Location is "row,col" and both parts are 1-based. For example, "2,3" gives Row 1 and Col
        ' 2. A Location without a "," throws IndexOutOfRangeException when part 1 is read.
        Dim Row As Integer = CDbl(Split(PanelHeightCellGrid.Location, Coma)(0)) - 1
        ' Col indexes both PanelsList and the rows of the DataGrid, so each panel of a slope is
        ' one row of that slope's grid.
        Dim Col As Integer = CDbl(Split(PanelHeightCellGrid.Location, Coma)(1)) - 1

        Dim CurrentList As MainViewModel.PanelGrid = AppGlobals.ViewModel.SlopesList(Row).PanelsList(Col)

        ' The comparison is exact and case-sensitive, so any other spelling skips the cell
        ' changes.
        If CurrentList.PanelType = "Rectangular" Then
            For Each child As UIElement In PanelStackContainer.Children
                Dim panelExpander As Expander = TryCast(child, Expander)
                bDataGrid = TryCast(panelExpander?.Content, DataGrid)

                ' Grid names use the 1-based row. For example, Row 1 matches "PGrid2".
                If bDataGrid IsNot Nothing AndAlso bDataGrid.Name = My.Resources.L_PanelGrid & CStr(Row + 1) Then

                    Dim ColPanelHeight As DataGridRow = TryCast(bDataGrid.ItemContainerGenerator.ContainerFromIndex(Col), DataGridRow)
                    ' The column 0 cell is disabled, and the panel's height text becomes "xxxx"
                    ' with a numeric height of 0.
                    Dim PanelHeightCell As DataGridCell = TryCast(bDataGrid.Columns(0).GetCellContent(ColPanelHeight).Parent, DataGridCell)
                    PanelHeightCell.IsEnabled = False
                    CurrentList.StrPanelHeight = "xxxx"
                    CurrentList.PanelHeight = 0

                    Dim ColWindLoadLevel As DataGridRow = TryCast(bDataGrid.ItemContainerGenerator.ContainerFromIndex(Col), DataGridRow)
                    ' The column 2 cell is disabled and the panel's wind load level is cleared.
                    Dim WindLoadLevelCell As DataGridCell = TryCast(bDataGrid.Columns(2).GetCellContent(ColWindLoadLevel).Parent, DataGridCell)
                    WindLoadLevelCell.IsEnabled = False
                    CurrentList.WindLoadLevel = ""

                    Dim ColPanelType As DataGridRow = TryCast(bDataGrid.ItemContainerGenerator.ContainerFromIndex(Col), DataGridRow)
                    Dim PanelTypeCell As DataGridCell = TryCast(bDataGrid.Columns(3).GetCellContent(ColPanelType).Parent, DataGridCell)
                    PanelTypeCell.IsEnabled = False

                    ' When the first panel of the first slope is rectangular and the slope has at
                    ' least two panels, the second panel's wind load level is set to "CP-B".
                    If Row = 0 And Col = 0 Then
                        If AppGlobals.ViewModel.SlopesList(Row).PanelsList.Count > 1 Then
                            AppGlobals.ViewModel.SlopesList(Row).PanelsList(Col + 1).WindLoadLevel = "CP-B"
                        End If
                    End If

                    ' Only one grid can match the row's name, so the search stops there.
                    Exit For
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' Stores the value one step up or down in Tag, sets NumericUpDownRoute and raises LostFocus on
    ''' the control, so the lost-focus handling runs as if an edit had finished. For example, with
    ''' Value 4 an increment puts 5 in Tag. Other routed events leave Tag unchanged.
    ''' </summary>
    Private Sub NumericUpDown_ValueChanged(sender As Object, args As NumericUpDownChangedRoutedEventArgs)

        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub
        NumericUpDownRoute = True
        With DirectCast(sender, NumericUpDown)
            If args.RoutedEvent.Name = "ValueIncrement" Then
                .Tag = .Value + 1
            ElseIf args.RoutedEvent.Name = "ValueDecrement" Then
                .Tag = .Value - 1
            End If
            .RaiseEvent(New RoutedEventArgs(LostFocusEvent))
        End With
    End Sub

    Private Sub ComboBox_KeyDown(sender As Object, e As KeyEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing Then Exit Sub

        If TypeOf sender Is ComboBox Then
            If e.Key = Key.Delete Then
                ' Delete clears the selection by setting the index to -1.
                DirectCast(sender, ComboBox).SelectedIndex = -1
            End If
        End If
    End Sub

    ' Handle Escape key during picking of the connection nodes
    Private Sub RibbonWindow_KeyDown(sender As Object, e As KeyEventArgs)
        ' Escape ends only an active node pick, and Handled stops further handling of the key.
        If e.Key = Key.Escape AndAlso _BodyNodePickSession IsNot Nothing Then
            EndBodyNodePick()
            e.Handled = True
        End If
    End Sub

    Private Sub RdoRedYes_Checked(sender As Object, e As RoutedEventArgs)
        If BlockHandlers Or AppGlobals.ViewModel Is Nothing OrElse _IsStartupInitializing Then Exit Sub ' or if the MainWindow hasn't loaded yet
        RefreshDrawing(True, True)
    End Sub

End Class
End Namespace
