' Builds and starts the main window: the constructor stores the user and license details, wires
' each background progress dialog to its work handler, reads the XML options file into the
' settings and the member colour map, and creates the shared view model before the XAML is built.
' It then writes any missing default library and specification files from embedded resources,
' applies the OptiTower command-line flags, and prepares a hidden temp workbook plus a specs file
' path for this window. After that it loads the libraries and sets the ribbon colour toggles. Any
' exception during this sequence is logged, shown, and ends the process. A shared helper resolves
' a gusset plate's three clearance node names against a panel and blanks any name it cannot find.
Option Strict On
Imports Syleza.TekUp.API.Interface
Imports HelixToolkit.Wpf.SharpDX
Imports MemberTopology
Imports Ookii.Dialogs.Wpf
Imports AlreTor
Imports AlreTor.CacheRebuildContext
Imports AlreTor.Viewmodels
Imports PatGen
Imports Serilog
Imports SharpDX
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Media
Imports System.Xml

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

#Region "Private Variable Declarations"
    ''' <summary>
    ''' The per-variant maps below compare keys with StringComparer.OrdinalIgnoreCase, so variant
    ''' names that differ only in letter case share one entry.
    ''' </summary>
    Private ReadOnly _ifcMemberTopologyCanonicalMembersByVariant As New Dictionary(Of String, List(Of AlreTor.Pat_IFC_Member))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _ifcMemberTopologyReplayContextsByVariant As New Dictionary(Of String, ParticipantStore)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _ifcMemberTopologyReplayMembersByVariant As New Dictionary(Of String, Dictionary(Of String, Pat_IFC_Member))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _ifcMemberTopologyRollbackStates As New Dictionary(Of String, RollbackState)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly _pendingIFCMemberTopologyChangedNodeIDs As New List(Of String)
    Private ReadOnly _mirilioInputSession As New ModelInputSession
    ''' <summary>
    ''' The pending save-as source and target paths start empty and the target status starts as
    ''' Missing, so no save-as is treated as pending until these are assigned.
    ''' </summary>
    Private _pendingMirilioSaveAsSourceTgiPath As String = String.Empty
    Private _pendingMirilioSaveAsTargetTgiPath As String = String.Empty
    Private _pendingMirilioSaveAsTargetStatus As MirilioModelInputLoadStatus = MirilioModelInputLoadStatus.Missing
    Public IsOpeningFile As Boolean = False ' Used to designate something is being loaded into the GUI Therefore to be ignored.
    Private _AppOpenFile As String ' App opened our file
    ''' <summary>
    ''' ReadOnly, so it can only be set in the constructor, where it copies the view model's
    ''' IsOptiTower flag once the command-line arguments are parsed.
    ''' </summary>
    Private ReadOnly _OptiTowerRun As Boolean = False
    ''' <summary>
    ''' Both temp paths are ReadOnly and are assigned once in the constructor: the first is a real
    ''' hidden file, and the second is derived from the first's name.
    ''' </summary>
    Private ReadOnly TempEmptyExcelFile As String
    Private ReadOnly TempSpecsDataFile As String
    Private PanelBounds As New Dictionary(Of String, SharpDX.BoundingBox)
    Private PanelLookup As New Dictionary(Of String, MainViewModel.PanelGrid)

    Private OpenTowCombInputFlag As Boolean = False
    Private IsInputDBExist As Boolean = False
    Private AllowUpdateFlag As Boolean = False
    Private CumulativeHeight As Decimal = 0
    Private NormalTowerHeight As Decimal = 0
    Private ExtensionsHeight As Decimal = 0
    Private UniqueLegCombID As Integer
    Private NumericUpDownRoute As Boolean = False
    Private _OldFormat As Boolean = False
    Private NewLegCode As String = String.Empty
    ''' <summary>
    ''' Filled with the default member colours first, then overridden entry by entry from the
    ''' MemberColors text in the options XML.
    ''' </summary>
    Private ReadOnly MemColorList As Dictionary(Of String, String)
    ''' <summary>
    ''' Declared as Object but assigned from the string constructor argument.
    ''' </summary>
    Private ReadOnly LicenseEndDate As Object
    Private ReadOnly UserName As String
    Private ReadOnly CompanyName As String
    Private ReadOnly EmailID As String
    Private ReadOnly Location As String
    Private _IsStartupInitializing As Boolean = True
    Private ReadOnly TempImagePathsList As New List(Of String)
    Private ReadOnly _AngleBackmarksLibrary As New AlreTor.AngleBackmarkLibrary
    Private ReadOnly _UnsupportedNonTerminalLegCombWarningKeys As New HashSet(Of String)
    Private ReadOnly OpenProgress As New ProgressDialog
    Private ReadOnly SaveProgress As New ProgressDialog
    Private ReadOnly RunProgress As New ProgressDialog
    Private ReadOnly ReadOutputProgress As New ProgressDialog
    Private ReadOnly UpdateTeklaModelProgress As New ProgressDialog
    Private ReadOnly CreateGADrawingProgress As New ProgressDialog
    Private ReadOnly ExportDWGProgress As New ProgressDialog
    Private ReadOnly ExportIFCProgress As New ProgressDialog
    Private ReadOnly _RefreshSylezaConnectionProgress As New ProgressDialog
    Private ReadOnly UpdateSylezaModelProgress As New ProgressDialog
    Private _ReadOutputCancelled As Boolean = False
    Private _SuppressReadOutputErrorMessages As Boolean = False
    Private _MirilioIncrementalDisabledModelSignature As String = String.Empty
    Private _MirilioIncrementalDisabledReason As String = String.Empty
    Private _MirilioIncrementalSettingsSignature As String = String.Empty
    Private _MirilioIncrementalTopologySignature As String = String.Empty
    Private _MirilioIncrementalProjectionSignature As String = String.Empty
    ''' <summary>
    ''' While True, the handlers raised as the XAML builds and binds the window stay quiet; the
    ''' constructor sets it only around InitializeComponent and the DataContext assignment.
    ''' </summary>
    Private Property BlockHandlers As Boolean = False
    Private _RefreshCrossarms As Boolean = True
    Private _RefreshCAIP As Boolean = True
    Private _WindLoadAt As String = String.Empty
    ''' <summary>
    ''' Unlike the dialogs wired in the constructor, this one is fully configured in its
    ''' initializer, and no DoWork or completion handler is attached to it here.
    ''' </summary>
    Private ReadOnly _MirilioLibraryRefreshProgress As New ProgressDialog With {
                .WindowTitle = My.Resources.BGW_Title_Updating_Angles_Library,
                .MinimizeBox = False,
                .ShowCancelButton = False,
                .ProgressBarStyle = ProgressBarStyle.ProgressBar
            }

#End Region

#Region "Public Subs and Functions"
    ''' <summary>
    ''' MainArgs is read by position: index 0 is a file to open, index 1 is the OptiTower flag, and
    ''' index 2 is the OptiTower offline flag; any that are absent fall back to empty or False.
    ''' </summary>
    Public Sub New(ByVal _vers As String,
                   ByVal _UserName As String,
                   ByVal _CompanyName As String,
                   ByVal _EmailID As String,
                   ByVal _Location As String,
                   ByVal _LicenseEndDate As String,
                   ByVal MainArgs() As String)
        AppGlobals.LoggerFor().Information("Running MainWindow.New")
        Try
            UserName = _UserName
            CompanyName = _CompanyName
            EmailID = _EmailID
            Location = _Location
            LicenseEndDate = _LicenseEndDate

            AppGlobals.LoggerFor().Debug("App Arguments = {Arguments}", MainArgs)
            ' With no arguments the file to open is String.Empty rather than Nothing.
            _AppOpenFile = If(MainArgs.Length > 0, MainArgs(0), String.Empty)

            ' Each dialog runs exactly one DoWork handler, and all of them share
            ' OnBackgroundWorkCompleted. The cancel button is shown only for run, read output,
            ' Syleza update and GA drawing.
            OpenProgress.MinimizeBox = False
            OpenProgress.ProgressBarStyle = ProgressBarStyle.ProgressBar
            OpenProgress.UseCompactPathsForText = True
            OpenProgress.WindowTitle = My.Resources.BGW_Title_Opening_Input_File
            OpenProgress.ShowCancelButton = False
            AddHandler OpenProgress.DoWork, AddressOf ReadTowerWorkbook
            AddHandler OpenProgress.RunWorkerCompleted, AddressOf OnBackgroundWorkCompleted

            SaveProgress.MinimizeBox = False
            SaveProgress.ProgressBarStyle = ProgressBarStyle.ProgressBar
            SaveProgress.UseCompactPathsForText = True
            SaveProgress.WindowTitle = My.Resources.BGW_Title_Saving_Input_File
            SaveProgress.ShowCancelButton = False
            AddHandler SaveProgress.DoWork, AddressOf ProgressDialog_DoWork
            AddHandler SaveProgress.RunWorkerCompleted, AddressOf OnBackgroundWorkCompleted

            RunProgress.MinimizeBox = False
            ' The marquee style is used for the run, DWG, IFC and connection-refresh dialogs,
            ' whose work reports no measurable progress; the other dialogs use a normal bar.
            RunProgress.ProgressBarStyle = ProgressBarStyle.MarqueeProgressBar
            RunProgress.UseCompactPathsForText = True
            RunProgress.WindowTitle = My.Resources.BGW_Title_Generating_Output_Files
            RunProgress.ShowCancelButton = True
            AddHandler RunProgress.DoWork, AddressOf RunProcessInBackground
            AddHandler RunProgress.RunWorkerCompleted, AddressOf OnBackgroundWorkCompleted

            ReadOutputProgress.MinimizeBox = False
            ReadOutputProgress.ProgressBarStyle = ProgressBarStyle.ProgressBar
            ReadOutputProgress.UseCompactPathsForText = True
            ReadOutputProgress.WindowTitle = My.Resources.BGW_Title_Reading_Output_file
            ReadOutputProgress.ShowCancelButton = True
            AddHandler ReadOutputProgress.DoWork, AddressOf ReadOutputDoWork
            AddHandler ReadOutputProgress.RunWorkerCompleted, AddressOf OnBackgroundWorkCompleted

            ExportDWGProgress.MinimizeBox = False
            ExportDWGProgress.ProgressBarStyle = ProgressBarStyle.MarqueeProgressBar
            ExportDWGProgress.UseCompactPathsForText = True
            ExportDWGProgress.WindowTitle = My.Resources.BGW_Title_Creating_DWG_Model
            ExportDWGProgress.ShowCancelButton = False
            ' The DWG export dialog runs WriteMemberReport as its work handler.
            AddHandler ExportDWGProgress.DoWork, AddressOf WriteMemberReport
            AddHandler ExportDWGProgress.RunWorkerCompleted, AddressOf OnBackgroundWorkCompleted

            ExportIFCProgress.MinimizeBox = False
            ExportIFCProgress.ProgressBarStyle = ProgressBarStyle.MarqueeProgressBar
            ExportIFCProgress.UseCompactPathsForText = True
            ExportIFCProgress.WindowTitle = My.Resources.BGW_Title_Creating_IFC_Model
            ExportIFCProgress.ShowCancelButton = False
            AddHandler ExportIFCProgress.DoWork, AddressOf ExportIfcInBackground
            AddHandler ExportIFCProgress.RunWorkerCompleted, AddressOf OnBackgroundWorkCompleted

            UpdateTeklaModelProgress.MinimizeBox = False
            UpdateTeklaModelProgress.ProgressBarStyle = ProgressBarStyle.ProgressBar
            UpdateTeklaModelProgress.UseCompactPathsForText = True
            UpdateTeklaModelProgress.WindowTitle = My.Resources.BGW_Title_Updating_Tekla_Model
            UpdateTeklaModelProgress.ShowCancelButton = False
            AddHandler UpdateTeklaModelProgress.DoWork, AddressOf RunModelUpdate
            AddHandler UpdateTeklaModelProgress.RunWorkerCompleted, AddressOf OnBackgroundWorkCompleted

            UpdateSylezaModelProgress.MinimizeBox = False
            UpdateSylezaModelProgress.ProgressBarStyle = ProgressBarStyle.ProgressBar
            UpdateSylezaModelProgress.UseCompactPathsForText = True
            UpdateSylezaModelProgress.WindowTitle = My.Resources.BGW_Title_Updating_Syleza_Model
            UpdateSylezaModelProgress.ShowCancelButton = True
            AddHandler UpdateSylezaModelProgress.DoWork, AddressOf UpdateSylezaModel
            AddHandler UpdateSylezaModelProgress.RunWorkerCompleted, AddressOf OnBackgroundWorkCompleted

            _RefreshSylezaConnectionProgress.MinimizeBox = False
            _RefreshSylezaConnectionProgress.ProgressBarStyle = ProgressBarStyle.MarqueeProgressBar
            _RefreshSylezaConnectionProgress.UseCompactPathsForText = True
            _RefreshSylezaConnectionProgress.WindowTitle = My.Resources.BGW_Title_Refreshing_Syleza_Model
            _RefreshSylezaConnectionProgress.ShowCancelButton = False
            ' The connection-refresh dialog runs ReadDialogSettings as its work.
            AddHandler _RefreshSylezaConnectionProgress.DoWork, AddressOf ReadDialogSettings
            AddHandler _RefreshSylezaConnectionProgress.RunWorkerCompleted, AddressOf OnBackgroundWorkCompleted

            CreateGADrawingProgress.MinimizeBox = False
            CreateGADrawingProgress.ProgressBarStyle = ProgressBarStyle.ProgressBar
            CreateGADrawingProgress.UseCompactPathsForText = True
            CreateGADrawingProgress.WindowTitle = My.Resources.BGW_Title_Creating_GA_Drawing
            CreateGADrawingProgress.ShowCancelButton = True
            AddHandler CreateGADrawingProgress.DoWork, AddressOf CreateGaDrawings
            AddHandler CreateGADrawingProgress.RunWorkerCompleted, AddressOf OnBackgroundWorkCompleted

            AppGlobals.LoggerFor().Debug("Setting Default Colors")
            ' Defaults go in before the XML is read, so colours the options file does not name
            ' keep their default value.
            MemColorList = New Dictionary(Of String, String)
            DefaultValues.SetDefaultMemberColors(MemColorList)

            'Read Application Options XML File
            AppGlobals.LoggerFor().Debug("Reading XML Options")
            My.Settings.Dummy = String.Empty
            Dim Doc As New XmlDocument
            ' With no options file the settings keep their stored values and the colour map keeps
            ' its defaults.
            If File.Exists(XML_App_Options) Then
                Try
                    Doc.Load(XML_App_Options)
                    ' Only the first element with the SectionName tag is read. Each child's
                    ' element name selects a settings property, and its inner text becomes the
                    ' value.
                    If Doc.DocumentElement IsNot Nothing AndAlso Doc.DocumentElement.GetElementsByTagName(SectionName).Count <> 0 Then
                        Dim UserSettingsNode As XmlElement = DirectCast(Doc.DocumentElement.GetElementsByTagName(SectionName)(0), XmlElement)
                        For Each Node As XmlElement In UserSettingsNode.ChildNodes
                            'Assign Values from XML File
                            If Not My.Settings.PropertyValues(Node.Name) Is Nothing Then My.Settings.PropertyValues(Node.Name).PropertyValue = Node.InnerText
                        Next
                    End If

                    ' Member colours live under the first OtherSettings element as one text value:
                    ' entries separated by "|", each entry written as key_colour.
                    If Doc.DocumentElement IsNot Nothing AndAlso Doc.DocumentElement.GetElementsByTagName(OtherSettings).Count <> 0 Then
                        Dim OtherSettingsNode As XmlElement = DirectCast(Doc.DocumentElement.GetElementsByTagName(OtherSettings)(0), XmlElement)
                        If OtherSettingsNode.GetElementsByTagName(MemberColors).Count <> 0 AndAlso OtherSettingsNode.GetElementsByTagName(MemberColors)(0).HasChildNodes Then
                            ' Worked example: the text "Leg_Red|Brace_Blue" sets
                            ' MemColorList("Leg") = "Red" and MemColorList("Brace") = "Blue". In
                            ' an entry such as "Main_Leg_Red", only the first two parts are used,
                            ' giving key "Main" and value "Leg".
                            Dim MemList() As String = Split(OtherSettingsNode.GetElementsByTagName(MemberColors)(0).InnerText, "|")
                            For Each mem In MemList
                                'Assign Values from XML File  
                                MemColorList(Split(mem, "_")(0)) = Split(mem, "_")(1)
                            Next
                        End If
                    End If

                Catch ex As Exception
                    ' Any failure while reading the options file is logged, and startup continues
                    ' with whatever values were assigned before the failure.
                    AppGlobals.LoggerFor().Error(ex, ex.Message)
                End Try
            End If

            AppGlobals.LoggerFor().Debug("Initializing VM")
            AppGlobals.ViewModel = New MainViewModel
            ' This call is required by the designer. It runs once the view model exists, because the
            ' clearance rows of the XAML read it through {x:Static MainWindow.BO}. BlockHandlers keeps
            ' the handlers that the XAML raises while it builds and binds the window (IsChecked="True",
            ' the unit radios taking UnitSystem) quiet.
            BlockHandlers = True
            InitializeComponent()
            ' DataContext is set while handlers are still blocked, so changes pushed by the newly
            ' active bindings also stay quiet.
            DataContext = AppGlobals.ViewModel ' Bind the Central VM to the Main Window
            BlockHandlers = False
            AppGlobals.ViewModel.AppVersion = _vers ' Set the Properties on The now global VM
            AppGlobals.LoggerFor().Debug("setting VM AppVersion = {AppVersion}", AppGlobals.ViewModel.AppVersion)

            ' CBool accepts "True", "False" or numeric text. Any other text throws, which the
            ' outer handler turns into a logged shutdown.
            AppGlobals.ViewModel.IsOptiTower = If(MainArgs.Length > 1, CBool(MainArgs(1)), False)
            AppGlobals.ViewModel.IsOptiTowerOffline = If(MainArgs.Length > 2, CBool(MainArgs(2)), False)

            ' Copied into the ReadOnly field here because a ReadOnly field can only be assigned in
            ' the constructor.
            _OptiTowerRun = AppGlobals.ViewModel.IsOptiTower

            'Setup Default Library
            Directory.CreateDirectory(AppDataDir)
            ' The InputDBIsEmpty marker file is deleted on every start, so a marker left by an
            ' earlier session never carries over.
            If File.Exists(InputDBIsEmpty) Then
                File.Delete(InputDBIsEmpty)
                AppGlobals.LoggerFor().Debug("Deleting InputDB_Is_Empty File")
            End If
            If Not File.Exists(XML_Library_Path) Then
                ' Each default file is written from embedded bytes to a temp file, then moved into
                ' place. This runs only when the target is missing, because File.Move throws if
                ' the destination already exists.
                Dim TempFile As String = Path.GetTempFileName
                File.WriteAllBytes(TempFile, My.Resources.Resources.Library)
                File.Move(TempFile, XML_Library_Path)
                AppGlobals.LoggerFor().Debug("Moving Temp file to XML_Library_Path")
            End If

            'Check for Angle Library Data
            If Not File.Exists(My.Settings.DefLibPath) Then
                AppGlobals.LoggerFor().Debug("Angle Library File Not Found: {LibPath}", My.Settings.DefLibPath)
                MessageBox.Show("The Angle Library File:" & Environment.NewLine & My.Settings.DefLibPath & Environment.NewLine &
                                "was not found or could not be accessed." & Environment.NewLine & Environment.NewLine &
                                "Default Library will be used.", "Application Settings",
                                MessageBoxButton.OK, MessageBoxImage.Exclamation, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
                My.Settings.DefLibPath = XML_Library_Path
            End If

            'Check for Specs Data File
            If Not File.Exists(DefaultSpecs_M_File) Then
                Dim TempFile As String = Path.GetTempFileName
                File.WriteAllBytes(TempFile, My.Resources.Default_Specs_M)
                File.Move(TempFile, DefaultSpecs_M_File)
                AppGlobals.LoggerFor().Debug("Moving Temp file to DefaultSpecs_M_File")
            End If
            If Not File.Exists(DefaultSpecs_I_File) Then
                Dim TempFile As String = Path.GetTempFileName
                File.WriteAllBytes(TempFile, My.Resources.Default_Specs_I)
                File.Move(TempFile, DefaultSpecs_I_File)
                AppGlobals.LoggerFor().Debug("Moving Temp file to DefaultSpecs_I_File")
            End If
            'Create Angle_Backmarks Data File
            If AppGlobals.ViewModel.IsDevConfig Then
                If Not File.Exists(Angle_Backmarks_File) Then
                    Dim TempFile As String = Path.GetTempFileName
                    File.WriteAllBytes(TempFile, My.Resources.Angle_Backmarks)
                    File.Move(TempFile, Angle_Backmarks_File)
                    AppGlobals.LoggerFor().Debug("Moving Temp file to Angle_Backmarks_File")
                End If
            End If

            'Create SpliceConnection Data File
            If AppGlobals.ViewModel.IsDevConfig Then
                If Not File.Exists(SpliceConnectionFile) Then
                    Dim tempFile As String = Path.GetTempFileName
                    File.WriteAllBytes(tempFile, My.Resources.SpliceConnection)
                    File.Move(tempFile, SpliceConnectionFile)
                    AppGlobals.LoggerFor().Debug("Moving Temp file to SpliceConnectionFile")
                End If
            End If

            'Set Specs file for Optitower run
            If AppGlobals.ViewModel.IsOptiTower Then
                ' An online OptiTower run forces the specs path to match the unit preference and
                ' selects the embedded database; an offline run keeps the user's saved specs
                ' settings. Both kinds of run turn on unique angle groups and common node
                ' creation.
                If Not AppGlobals.ViewModel.IsOptiTowerOffline Then
                    'Set SpecsPath regardless
                    If AppGlobals.ViewModel.PreferImperialUnits Then
                        My.Settings.DefSpecsPath = DefaultSpecs_I_File
                    Else
                        My.Settings.DefSpecsPath = DefaultSpecs_M_File
                    End If

                    My.Settings.SpecsSelection = EmbeddedDB
                End If
                AppGlobals.ViewModel.IncludeUniqueAngleGroups = True
                AppGlobals.ViewModel.CreateCommonNode = True
            End If

            'Check for Libary Specs File
            If Not File.Exists(My.Settings.DefSpecsPath) Then
                AppGlobals.LoggerFor().Debug("Specs File Not Found: {LibPath}", My.Settings.DefSpecsPath)
                If AppGlobals.ViewModel.PreferImperialUnits Then
                    MessageBox.Show("The Specifications File:" & Environment.NewLine & My.Settings.DefSpecsPath & Environment.NewLine &
                                    "was not found or could not be accessed." & Environment.NewLine & Environment.NewLine &
                                    "Default Imperial Specifications will be used.", "Application Settings",
                                    MessageBoxButton.OK, MessageBoxImage.Exclamation, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
                    My.Settings.DefSpecsPath = DefaultSpecs_I_File
                Else
                    MessageBox.Show("The Specifications File:" & Environment.NewLine & My.Settings.DefSpecsPath & Environment.NewLine &
                                    "was not found or could not be accessed." & Environment.NewLine & Environment.NewLine &
                                    "Default Metric Specifications will be used.", "Application Settings",
                                    MessageBoxButton.OK, MessageBoxImage.Exclamation, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
                    My.Settings.DefSpecsPath = DefaultSpecs_M_File
                End If
            End If

            'Set Temp Excel File and Specs Data
            TempEmptyExcelFile = Path.GetTempFileName
            File.WriteAllBytes(TempEmptyExcelFile, My.Resources.Empty_Excel_File)
            File.SetAttributes(TempEmptyExcelFile, FileAttributes.Hidden)
            ' The specs file name comes from the temp file name. For example, tmpA1B2.tmp gives
            ' TempSpecsFilePrefix & "tmpA1B2_Specs.xlsx" under TempBaseDir, so each window gets its
            ' own specs file.
            TempSpecsDataFile = Path.Combine(TempBaseDir, TempSpecsFilePrefix + Path.GetFileNameWithoutExtension(TempEmptyExcelFile) + "_Specs.xlsx")
            AppGlobals.LoggerFor().Debug("TempSpecsDataFile = {DataFile}", TempSpecsDataFile)

            'Load Libraries
            LoadParameterLibrary()
            If AppGlobals.ViewModel.IsDevConfig Then
                LoadAngleBackmarkGroups(Angle_Backmarks_File, False)
                AppGlobals.LoggerFor().Debug("Imported Angle Backmarks File")
                LoadSpliceConnectionLibraryFromFile(SpliceConnectionFile, False)
                AppGlobals.LoggerFor().Debug("Imported SpliceConnection File")
            End If

            'Setup Ribbon Button and Menu
            RibBtnDefaultColor.IsChecked = AppGlobals.ViewModel.ModelColor = CStr(ModelDefaultColor)
            RibBtnBandedColor.IsChecked = AppGlobals.ViewModel.ModelColor = CStr(ModelBandedColor)
            RibBtnBmTrColor.IsChecked = AppGlobals.ViewModel.ModelColor = CStr(ModelBMTRColor)
            RibBtnPatGenColor.IsChecked = AppGlobals.ViewModel.ModelColor = CStr(ModelPatGenColor)
            AppGlobals.LoggerFor().Debug("Setup Ribbon Button and Menu")

            ' Initial Leg Combination ID
            UniqueLegCombID = 0

        Catch ex As Exception
            ' Any startup exception is logged and shown. Serilog is then flushed so buffered
            ' entries are written before End stops the process without running further code.
            AppGlobals.LoggerFor().Error(ex, My.Resources.Main_Window_Title_Exception_Occurred)
            MessageBox.Show(Me, ex.Message, My.Resources.Main_Window_Title_Exception_Occurred, MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
            AppGlobals.LoggerFor().Information("Application Error. Shutting down")
            Log.CloseAndFlush()
            End
        End Try

    End Sub
#End Region

#Region "Backmark Handling"
    ''' <summary>
    ''' Handles the 3 Clearance Nodes for each Gusset Plate in Usual situation and the Loose Case.
    ''' </summary>
    Private Shared Sub FindClearanceNodes(ByVal ActivePanel As Pat_Panel, ByVal GussetClr As Pat_Arm.ClearanceData, ByRef ClrNode1 As Pat_Node, ByRef ClrNode2 As Pat_Node, ByRef ClrNode3 As Pat_Node)

        ' All three output nodes start as fresh empty nodes, so callers never get Nothing back,
        ' including when GussetClr is Nothing and nothing else runs.
        ClrNode1 = New Pat_Node : ClrNode2 = New Pat_Node : ClrNode3 = New Pat_Node
        If GussetClr Is Nothing Then Exit Sub

        ' Without a panel or its node list, no name can resolve, so all three clearance names are
        ' cleared and the empty nodes are returned.
        If ActivePanel Is Nothing OrElse ActivePanel.AllNodes Is Nothing Then
            GussetClr.Clearance1P = ""
            GussetClr.Clearance2P = ""
            GussetClr.Clearance3P = ""
            Exit Sub
        End If
        ' Each name is matched to the first node in AllNodes with an equal Name; if several nodes
        ' share a name, the later ones are never used.
        ClrNode1 = ActivePanel.AllNodes.FirstOrDefault(Function(o) o.Name = GussetClr.Clearance1P)
        ClrNode2 = ActivePanel.AllNodes.FirstOrDefault(Function(o) o.Name = GussetClr.Clearance2P)
        ClrNode3 = ActivePanel.AllNodes.FirstOrDefault(Function(o) o.Name = GussetClr.Clearance3P)

        ' A name that matches no node is blanked and its node is replaced with an empty one.
        ' Example: if Clearance2P names a node that is not in the panel, Clearance2P becomes ""
        ' and ClrNode2 is a new node, while nodes 1 and 3 keep their matches.
        If ClrNode1 Is Nothing Then GussetClr.Clearance1P = "" : ClrNode1 = New Pat_Node
        If ClrNode2 Is Nothing Then GussetClr.Clearance2P = "" : ClrNode2 = New Pat_Node
        If ClrNode3 Is Nothing Then GussetClr.Clearance3P = "" : ClrNode3 = New Pat_Node

    End Sub

#End Region


End Class
End Namespace
