Namespace Global.Localization
''' <summary>
''' The readable texts MainWindow's Syleza and drawing jobs read as Localization.Resources:
''' plain values worked out from each name and its caller (format strings get the placeholders their caller fills).
''' </summary>
Friend NotInheritable Class Resources
    Private Sub New()
    End Sub
    Public Const DebuggingCreatingUnitFrame As String = "Debugging creating unit frame"
    Public Const ErrorPlate As String = "The plate of member {0} in panel {1} could not be created"
    Public Const InfoOpenSylezaProject As String = "Info open syleza project"
    Public Const SubProductPrefix As String = "Sub_"
    Public Const TextBlockUseddlMemberNameAssignmentContent As String = "Text block useddl member name assignment content"
    Public Const WarningPlatePoints As String = "Warning plate points"
    Public Const WarningSylezaProjectPath As String = "Warning syleza project path"
    Public Const WarningUnitFrame As String = "Warning unit frame"
    Public Const clsPatUtils As String = "PatUtils"
    Public Const croppedViewPrefix As String = "Cropped_"
    Public Const errorSylezaModelPanel As String = "Panel {0} could not be sent to Syleza"
    Public Const lblBuildSylezaModel As String = "Build syleza model"
    Public Const lblBuildSylezaModelMgs As String = "Building the Syleza model: {0} of {1}"
    Public Const lblConnectionModel As String = "Connection model"
    Public Const lblCreateGADrawingProcess As String = "Create GA drawing process"
    Public Const lblCreateSpecialSurfacePointFail As String = "Create special surface point fail"
    Public Const lblError As String = "Error"
    Public Const lblErrorFunctions As String = "Error: {0}"
    Public Const lblErrorMessageDirectory As String = "Error message directory"
    Public Const lblErrorMessageSyleza As String = "Error message syleza"
    Public Const lblFinishProcess As String = "Finish process"
    Public Const lblGetTowerMemberError As String = "Get tower member error"
    Public Const lblInfoSylezaModel As String = "Info syleza model"
    Public Const lblInfoSylezaModelPanel As String = "Panel {0} sent to Syleza"
    Public Const lblInfoSylezaProject As String = "Info syleza project"
    Public Const lblInitialGeometry As String = "Initial geometry"
    Public Const lblInitializeSylezaModel As String = "Initialize syleza model"
    Public Const lblMemSuccess As String = "Member {0} of {1} created {2}"
    Public Const lblOpenSylezaModel As String = "Open syleza model"
    Public Const lblUnitFrameModel As String = "Unit frame model"
    Public Const lblVerifyErrorMessage As String = "Verify error message"
    Public Const lblWarningPanelID As String = "Warning panel ID"
End Class
End Namespace
