Namespace BelneRex
' Texts and names MainWindow reads from these tables.
' Readable members hold plain values worked out from their names and callers (button names are the
' names of MainWindow.xaml's elements; WPFElements gives the elements themselves); E2.eW is a hidden text and gives String.Empty.

Friend NotInheritable Class ClearanceAttachments
    Private Sub New()
    End Sub
    Public Const Body As String = "Body"
    Public Const Body1 As String = "{0} body node 1"
    Public Const Body2 As String = "{0} body node 2"
    Public Const Horz As String = "Horizontal beam"
    Public Const IP As String = "Inclined peak"
    Public Const IP1 As String = "{0} inclined peak node 1"
    Public Const IP2 As String = "{0} inclined peak node 2"
    Public Const back As String = "Back"
    Public Const backIPslope As String = "Back cross arm inclined peak"
    Public Const backslope As String = "Back cross arm"
    Public Const btnBackIP As String = "BtnPickBCAIPNodes"
    Public Const btnFrontC As String = "BtnPickFCAC1Node"
    Public Const btnFrontC2 As String = "BtnPickFCAC23Nodes"
    Public Const btnFrontIP As String = "BtnPickFCAIPNodes"
    Public Const btnHzC1 As String = "BtnPickHzC1Node"
    Public Const btnHzC2 As String = "BtnPickHzC23Nodes"
    Public Const btnLeftIP As String = "BtnPickLCAIPNodes"
    Public Const btnRightIP As String = "BtnPickRCAIPNodes"
    Public Const btnbackC As String = "BtnPickBCAC1Node"
    Public Const btnbackC2 As String = "BtnPickBCAC23Nodes"
    Public Const btnbackbud As String = "BtnPickBCABodyNodes"
    Public Const btnfrontbud As String = "BtnPickFCABodyNodes"
    Public Const btnleftC As String = "BtnPickLCAC1Node"
    Public Const btnleftC2 As String = "BtnPickLCAC23Nodes"
    Public Const btnleftbud As String = "BtnPickLCABodyNodes"
    Public Const btnrightC As String = "BtnPickRCAC1Node"
    Public Const btnrightC2 As String = "BtnPickRCAC23Nodes"
    Public Const btnrightbud As String = "BtnPickRCABodyNodes"
    Public Const c1Block As String = "C1"
    Public Const conductorC2 As String = "Conductor C2"
    Public Const front As String = "Front"
    Public Const frontIPslope As String = "Front cross arm inclined peak"
    Public Const frontslope As String = "Front cross arm"
    Public Const insulator As String = "Insulator"
    Public Const insulatorC2 As String = "Insulator C2"
    Public Const insulatorC3 As String = "Insulator C3"
    Public Const ipnode1 As String = "IP node 1"
    Public Const ipnode2 As String = "IP node 2"
    Public Const left As String = "Left"
    Public Const leftIPslope As String = "Left cross arm inclined peak"
    Public Const leftslope As String = "Left cross arm"
    Public Const node1 As String = "Node 1"
    Public Const node2 As String = "Node 2"
    Public Const right As String = "Right"
    Public Const rightIPslope As String = "Right cross arm inclined peak"
    Public Const rightslope As String = "Right cross arm"
    Public Const slope As String = "Slope"
End Class

Friend NotInheritable Class IGlobal
    Private Sub New()
    End Sub
    Public Const BlankString As String = ""
    Public Const CreateNewString As String = "Create New"
    Public Const DeleteRowMessage1 As String = "Delete the selected row?"
    Public Const LegTypeString As String = "Leg"
    Public Const LuWindFullLingoLookup As String = "Full"
    Public Const TowerCombString As String = "TC"
    Public Const TowerString As String = "Tower"
End Class

Friend NotInheritable Class FunctionMsgs
    Private Sub New()
    End Sub
    Public Const Generating_IFC_Model_BGW_Open_File As String = "Generating IFC model BGW open file"
    Public Const Generating_Output_Files_BGW_Open_Output_Folder As String = "Generating output files BGW open output folder"
    Public Const Read_Output_File_BGW_Error_Msg_Data_Debug_Header As String = "Read output file BGW error msg data debug header"
    Public Const Read_Output_File_BGW_Error_Msg_Log_Template As String = "Read output file BGW error msg log template"
    Public Const Save_BGW_Error_Msg_Close_File As String = "Save BGW error msg close file"
    Public Const Save_BGW_Error_Msg_Diag_File_Name_Prefix As String = "Save BGW error msg diag file name prefix"
    Public Const Save_BGW_Error_Msg_Intro As String = "Save BGW error msg intro"
    Public Const Save_BGW_Error_Msg_Log_Template As String = "Save BGW error msg log template"
    Public Const Save_BGW_Error_Msg_Type_Mismatch As String = "Save BGW error msg type mismatch"
    Public Const Update_Syleza_BGW_Error_Msg_Intro As String = "Update syleza BGW error msg intro"
    Public Const Update_Syleza_BGW_Error_Msg_Log_Template As String = "Update syleza BGW error msg log template"
    Public Const Update_Syleza_BGW_Error_Msg_Manual_Open_Model As String = "Update syleza BGW error msg manual open model"
    Public Const Update_Syleza_BGW_Error_Msg_Open_Model As String = "Update syleza BGW error msg open model"
    Public Const Update_Syleza_BGW_Error_Msg_Unexpected_Result As String = "Update syleza BGW error msg unexpected result"
    Public Const Update_Syleza_BGW_Error_Msg_Unexpected_Result_User_Message As String = "Update syleza BGW error msg unexpected result user message"
    Public Const Update_Syleza_BGW_Fail_Unknown_Msg As String = "Update syleza BGW fail unknown msg"
    Public Const Update_Syleza_BGW_Success_Msg As String = "Update syleza BGW success msg"
End Class

Friend NotInheritable Class AppSettingNames
    Private Sub New()
    End Sub
    Public Const ActionCheckUpdate As String = "Action check update"
    Public Const ActionClose As String = "Action close"
    Public Const ActionContinueWorking As String = "Action continue working"
    Public Const ActionRunCalculator As String = "Action run calculator"
    Public Const ActionSelectInput As String = "Action select input"
    Public Const ActionStartNew As String = "Action start new"
    Public Const SpecifyNewFile As String = "Specify new file"
    Public Const Undefined As String = "Undefined"
End Class

Friend NotInheritable Class LogNames
    Private Sub New()
    End Sub
    Public Const BackgroundWorkCompleted As String = "BackgroundWorkCompleted"
    Public Const MainWindow As String = "MainWindow"
End Class

Friend NotInheritable Class WPFElements
    Private Sub New()
    End Sub
    Private Shared ReadOnly Property Window As MainWindow
        Get
            Return TryCast(System.Windows.Application.Current?.MainWindow, MainWindow)
        End Get
    End Property
    Public Shared ReadOnly Property CANameL As System.Windows.Controls.ComboBox
        Get
            Return Window?.LCAName
        End Get
    End Property
    Public Shared ReadOnly Property CANameR As System.Windows.Controls.ComboBox
        Get
            Return Window?.RCAName
        End Get
    End Property
    Public Shared ReadOnly Property CANameB As System.Windows.Controls.ComboBox
        Get
            Return Window?.BCAName
        End Get
    End Property
    Public Shared ReadOnly Property CANameF As System.Windows.Controls.ComboBox
        Get
            Return Window?.FCAName
        End Get
    End Property
    Public Shared ReadOnly Property ChkLInvert As System.Windows.Controls.CheckBox
        Get
            Return Window?.LCAInverted
        End Get
    End Property
    Public Shared ReadOnly Property ChkRInvert As System.Windows.Controls.CheckBox
        Get
            Return Window?.RCAInverted
        End Get
    End Property
    Public Shared ReadOnly Property ChkInvert As System.Windows.Controls.CheckBox
        Get
            Return Window?.BCAInverted
        End Get
    End Property
    Public Shared ReadOnly Property ChkFInvert As System.Windows.Controls.CheckBox
        Get
            Return Window?.FCAInverted
        End Get
    End Property
End Class

Friend NotInheritable Class SharedMsgs
    Private Sub New()
    End Sub
    Public Const InfoDialogTitle As String = "Information"
    Public Const UpdateBGW_Error_Msg_Close_File As String = "Update BGW error msg close file"
    Public Const UpdateBGW_Error_Msg_Intro As String = "Update BGW error msg intro"
    Public Const Update_Syleza_BGW_Error_Title As String = "Update syleza BGW error title"
End Class

Friend NotInheritable Class PanelTypes
    Private Sub New()
    End Sub
    Public Const OffsetCrossarm As String = "Offset crossarm"
    Public Const OtherSlope As String = "Other slope"
End Class

Friend NotInheritable Class FunctionNames
    Private Sub New()
    End Sub
    Public Const ReadOutputBGWTitle As String = "Read output BGW title"
    Public Const SaveBreadcrumbDiagPack As String = "Save breadcrumb diag pack"
    Public Const SaveInputFileBGWErrorTitle As String = "Save input file BGW error title"
    Public Const SaveInputFileBGWTitle As String = "Save input file BGW title"
    Public Const SkippingFunctionalityInSpecificApp As String = "Skipping functionality in specific app"
End Class

Friend NotInheritable Class AppFunctionMsgs
    Private Sub New()
    End Sub
    Public Const CheckForUpdateBGWTitle As String = "Check for update BGW title"
    Public Const StartNewLine As String = "Start new line"
    Public Const UpdateBGW_Error_Log_Msg As String = "Update BGW error log msg"
    Public Const UpdateBGW_Error_Title As String = "Update BGW error title"
    Public Const UpdateCheckFailMsg As String = "Update check fail msg"
    Public Const UpdateCheckNoInternetMsg As String = "Update check no internet msg"
End Class

Friend NotInheritable Class TV
    Private Sub New()
    End Sub
    Public Const Null_Pat_String As String = ""
End Class

Friend NotInheritable Class TowShape
    Private Sub New()
    End Sub
    Public Const Square As String = "Square"
End Class

Friend NotInheritable Class CADFunctionMsgs
    Private Sub New()
    End Sub
    Public Const AppDrawingCreatedMSG As String = "App drawing created MSG"
    Public Const PartialUpdateTekla As String = "Partial update tekla"
    Public Const UpdateTekla As String = "Update tekla"
End Class

Friend NotInheritable Class LogMsgs
    Private Sub New()
    End Sub
    Public Const Save_BGW_Complete_Diag_Package As String = "Save BGW complete diag package"
    Public Const Save_BGW_Failure_Complete_Diag_Package As String = "Save BGW failure complete diag package"
End Class

Friend NotInheritable Class CommonMsgs
    Private Sub New()
    End Sub
    Public Const SuccessTitle As String = "Success"
End Class

Friend NotInheritable Class AppWarningMsgs
    Private Sub New()
    End Sub
    Public Const AppTitle As String = "BelneRex"
End Class

Friend NotInheritable Class VisionA
    Private Sub New()
    End Sub
    Public Const cmdMaxLength As Integer = 1024
End Class

Friend NotInheritable Class DefaultText
    Private Sub New()
    End Sub
    Public Const [Select] As String = "-- Select --"
End Class

Friend NotInheritable Class CommonFunctionNames
    Private Sub New()
    End Sub
    Public Const OpenWithWindowsExplorer As String = "explorer.exe"
End Class

Friend NotInheritable Class E2
    Private Sub New()
    End Sub
    Public Const eW As String = ""
End Class

Friend Enum EnumPanelType
    BeamPanel
    InclinedPeak
    LegExtension
    Victroia
End Enum

Friend Enum EnumMemberClass
    LegDiaL
    LegMain
End Enum

Friend Enum EnumTowerType
    Narrow
    Standard
End Enum

Friend Enum EnumDiaDirection
    Inner
    Outer
End Enum

Friend Enum PartType
    TAPER
    UNDEFINED
End Enum

Friend Enum TriangularPanelAttachPointsEnum
    Center
End Enum

Friend Enum Pat_ConductorTypeEnum
    Data
End Enum

Friend NotInheritable Class StmOps
    Private Sub New()
    End Sub
    Public Shared Function ToVector3(p As System.Windows.Media.Media3D.Vector3D) As SharpDX.Vector3
        Return New SharpDX.Vector3(CSng(p.X), CSng(p.Y), CSng(p.Z))
    End Function
End Class

Friend NotInheritable Class MirilioMessages
    Private Sub New()
    End Sub
    ''' <summary>Tells that the model-input sidecar beside the project could not be used.</summary>
    Public Shared Sub ShowLoadWarning(load As MemberTopology.LoadResult)
        MessageBox.Show(String.Format("The model inputs stored beside the project ({0}) were not loaded: {1} {2}", load.SidecarPath, load.Status, load.ErrorMessage),
                        "BelneRex", MessageBoxButton.OK, MessageBoxImage.Warning)
    End Sub
End Class

''' <summary>The commands of the panel grids' context menus (MainWindow.SlopesInput.vb binds them).</summary>
Public NotInheritable Class ContextMenuCommands
    Private Sub New()
    End Sub
    Public Shared ReadOnly CopyPatternName As New System.Windows.Input.RoutedUICommand("Copy Pattern Name", "CopyPatternName", GetType(ContextMenuCommands))
    Public Shared ReadOnly P_Insert As New System.Windows.Input.RoutedUICommand("Insert", "P_Insert", GetType(ContextMenuCommands))
    Public Shared ReadOnly P_Delete As New System.Windows.Input.RoutedUICommand("Delete", "P_Delete", GetType(ContextMenuCommands))
    Public Shared ReadOnly P_ShowAIPanels As New System.Windows.Input.RoutedUICommand("Show AI Panels", "P_ShowAIPanels", GetType(ContextMenuCommands))
End Class
End Namespace

Namespace BelneRex
''' <summary>The prompt MainWindow.CrossArmCircuits.vb shows before clearances are removed (bc.HB.UI_ClearanceRemove).</summary>
Friend NotInheritable Class bc
    Private Sub New()
    End Sub
    Friend NotInheritable Class HB
        Private Sub New()
        End Sub
        Public Const UI_ClearanceRemove As String = "clearances"
    End Class
End Class
End Namespace
