Option Strict On

Imports System.ComponentModel
Imports System.IO.Compression
Imports Microsoft.Win32

Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text.Json

Imports System.Web.Script.Serialization

Imports HelixToolkit.Wpf.SharpDX
Imports ClosedXML.Excel
Imports Tekla.Structures
Imports Ookii.Dialogs.Wpf
Imports Serilog

Imports System.Windows.Controls
Imports HelixToolkit.SharpDX.core
Imports KeyCabinet.ConfigIniValues

Namespace BelneRex
Partial Public Class MainWindow
    Inherits Fluent.RibbonWindow

    Private _saveWorkingMirilioInputsOnSaveAs As Boolean
    Private _mirilioLoadWarningShown As Boolean
    Private JointErrFlag As Boolean

    ' User HighLight

    Private HighlightedPanelId As String
    ''' <summary>
    ''' When row virtualization is on, a DataGridRow that scrolls out of view can be dropped or
    ''' reused for another item. A row kept in one of these fields may then no longer show the item
    ''' it was taken for.
    ''' </summary>
    Private HighlightedRow As DataGridRow
    Private HighlightedExtnRow As DataGridRow
    Private HighlightedLegCombRow As DataGridRow
    Private HighlightedTowCombRow As DataGridRow

    ''' <summary>
    ''' These hold the bound data objects themselves, which stay valid when the row containers above
    ''' are discarded or reused.
    ''' </summary>
    Private HighlightedExtnItem As MainViewModel.PanelGrid
    Private HighlightedLegCombItem As MainViewModel.LegCombGrid
    Private HighlightedTowCombItem As MainViewModel.TowCombPanelsGrid


    'Declare Private variable                                           
    Private SlopeSelected As Integer
    Private PanelSelected As Integer
    Private ExtnPanelSelectedCode As String

    ' get product license data

    ''' <summary>
    ''' Nothing until a task is assigned. Awaiting Nothing raises NullReferenceException, and
    ''' awaiting a faulted task rethrows the exception it failed with.
    ''' </summary>
    Private _StartupPatternLoadTask As Task

    ' Temp Img Path

    Private _MirilioIncrementalModelContext As RuleCatalog.IncrementalModel

    ' Tekla Model

    ' Syleza Model

    ' Lines and Meshes in the main 3D window
    ''' <summary>
    ''' These builders are not ReadOnly, so each can be replaced with a new one. A builder that is
    ''' kept and reused still holds everything already added to it.
    ''' </summary>
    Private StrainPlateLB As LineBuilder
    ''' <summary>
    ''' Private constants, so they cannot change at run time and only this class can refer to them.
    ''' </summary>
    Private Const _BodyNodePickTag As String = "BelneRex.BodyNodePick"
    Private Const _BodyNodePickNamePrefix As String = "TG_BodyPick_"
    Private _MirilioLibraryRefreshSettings As MirilioSettingsWindow

    ''' <summary>
    ''' WithEvents ties the Handles clauses of this class to whatever control the field holds.
    ''' Assigning another control moves those handlers to it, and setting the field to Nothing
    ''' detaches them. Friend makes each field visible to the whole assembly, not just this class.
    ''' The Global prefix resolves type names from the root namespace, so a type called System,
    ''' Fluent, MahApps or HelixToolkit declared inside BelneRex cannot capture these declarations.
    ''' </summary>
    Friend WithEvents MainUIGrid As Global.System.Windows.Controls.Grid

    Friend WithEvents PrgLibraryLoading As Global.System.Windows.Controls.Grid

    Friend WithEvents FluentBackstage As Global.Fluent.Backstage

    Friend WithEvents RibBtnSlopes As Global.Fluent.Button

    Friend WithEvents RibBtnPanels As Global.Fluent.Button

    Friend WithEvents RibBtnExtensions As Global.Fluent.Button

    Friend WithEvents RibBtnValidate As Global.Fluent.Button

    Friend WithEvents RibBtnRun As Global.Fluent.Button

    Friend WithEvents RibBtnConsole As Global.Fluent.Button

    Friend WithEvents RibBtnTranLong As Global.Fluent.ToggleButton

    Friend WithEvents RibBtnHighlightPanel As Global.Fluent.ToggleButton

    Friend WithEvents RibBtnUpload As Global.Fluent.Button

    Friend WithEvents RibBtnRefreshTekla As Global.Fluent.Button

    Friend WithEvents RibBtnRefreshSyleza As Global.Fluent.Button

    Friend WithEvents SlopesGeometryModel3D As Global.HelixToolkit.Wpf.SharpDX.LineGeometryModel3D

    Friend WithEvents PanelsGeometryModel3D As Global.HelixToolkit.Wpf.SharpDX.LineGeometryModel3D

    Friend WithEvents PanelHighlightModel3D As Global.HelixToolkit.Wpf.SharpDX.LineGeometryModel3D

    ''' <summary>
    ''' When nothing is selected, a ComboBox reports SelectedItem as Nothing and SelectedIndex as
    ''' -1. This applies to every ComboBox field below.
    ''' </summary>
    Friend WithEvents CmbShape As Global.System.Windows.Controls.ComboBox

    Friend WithEvents ExpExtensions As Global.System.Windows.Controls.Expander

    Friend WithEvents TxtExtnSlopes As Global.MahApps.Metro.Controls.NumericUpDown

    Friend WithEvents ChkAutoSlope As Global.System.Windows.Controls.CheckBox

    Friend WithEvents GridExtnSlopes As Global.System.Windows.Controls.DataGrid

    Friend WithEvents TxtExtnPanels As Global.MahApps.Metro.Controls.NumericUpDown

    Friend WithEvents ExtnPanelsGrid As Global.System.Windows.Controls.DataGrid

    Friend WithEvents TxtLegComb As Global.MahApps.Metro.Controls.NumericUpDown

    Friend WithEvents LegCombImage As Global.System.Windows.Controls.Button

    Friend WithEvents GridLegComb As Global.System.Windows.Controls.DataGrid

    Friend WithEvents TxtTowComb As Global.MahApps.Metro.Controls.NumericUpDown

    Friend WithEvents GridTowerComb As Global.System.Windows.Controls.DataGrid

    Friend WithEvents cmnTowCombMakeDefault As Global.System.Windows.Controls.MenuItem

    Friend WithEvents FlyOutAIPanelsInput As Global.MahApps.Metro.Controls.Flyout

    Friend WithEvents AIPanelsGrid As Global.System.Windows.Controls.Grid

    Friend WithEvents TxtAIPanelID As Global.System.Windows.Controls.TextBlock

    Friend WithEvents ExpDoublePeak As Global.System.Windows.Controls.Expander

    Friend WithEvents DoublePeakImage As Global.System.Windows.Controls.Button

    Friend WithEvents TxtKinkHeight As Global.System.Windows.Controls.TextBox

    Friend WithEvents TxtKinkWidth As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblPeakProjection As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtPeakDist As Global.System.Windows.Controls.TextBox

    Friend WithEvents StkUnequalRadio As Global.System.Windows.Controls.StackPanel

    Friend WithEvents RdoUnequalLeft As Global.System.Windows.Controls.RadioButton

    Friend WithEvents RdoTranDirec As Global.System.Windows.Controls.RadioButton

    Friend WithEvents RdoLongDirec As Global.System.Windows.Controls.RadioButton

    Friend WithEvents ExpHorizontal As Global.System.Windows.Controls.Expander

    Friend WithEvents HorizontalImage As Global.System.Windows.Controls.Button

    Friend WithEvents LblHorzKinkHgt As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtHorzKinkHgt As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblHorzKinkWid As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtHorzKinkWid As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblBWTLen As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtBWTLen As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblP4Length As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtP4Length As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblP4Height As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtP4Height As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblBMHeight As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtBHeight As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblBMHShift As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtBMHShift As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblBWTHgt As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtBWTHgt As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblBeamPeakDist As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtBeamPeakDist As Global.System.Windows.Controls.TextBox

    Friend WithEvents StkBeamRadio As Global.System.Windows.Controls.StackPanel

    Friend WithEvents RdoBeamLeft As Global.System.Windows.Controls.RadioButton

    Friend WithEvents ExpInclinedPeak As Global.System.Windows.Controls.Expander

    Friend WithEvents LeftInclinedPeakImage As Global.System.Windows.Controls.Button

    Friend WithEvents ChkLIP As Global.System.Windows.Controls.CheckBox

    Friend WithEvents LIPWindLoad As Global.System.Windows.Controls.CheckBox

    Friend WithEvents LIPName As Global.System.Windows.Controls.ComboBox

    Friend WithEvents LblLIPHeight As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtLIPHeight As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblLIPWidth As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtLIPWidth As Global.System.Windows.Controls.TextBox

    Friend WithEvents ChkRIP As Global.System.Windows.Controls.CheckBox

    Friend WithEvents RightInclinedPeakImage As Global.System.Windows.Controls.Button

    Friend WithEvents RIPWindLoad As Global.System.Windows.Controls.CheckBox

    Friend WithEvents RIPName As Global.System.Windows.Controls.ComboBox

    Friend WithEvents LblRIPHeight As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtRIPHeight As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblRIPWidth As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtRIPWidth As Global.System.Windows.Controls.TextBox

    Friend WithEvents HzCircuitID As Global.System.Windows.Controls.ComboBox

    Friend WithEvents CmbHzClID As Global.System.Windows.Controls.ComboBox

    Friend WithEvents TxtHznC As Global.MahApps.Metro.Controls.NumericUpDown

    Friend WithEvents HzClearance As Global.System.Windows.Controls.ComboBox

    Friend WithEvents LblHzC1 As Global.System.Windows.Controls.TextBlock

    Friend WithEvents CmbHzC1 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents BtnPickHzC1Node As Global.System.Windows.Controls.Button

    Friend WithEvents LblHzC2 As Global.System.Windows.Controls.TextBlock

    Friend WithEvents BtnPickHzC23Nodes As Global.System.Windows.Controls.Button

    Friend WithEvents LblHzC3 As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LblHzCLen As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LblHzCAng As Global.System.Windows.Controls.TextBlock

    Friend WithEvents HzPilot As Global.System.Windows.Controls.CheckBox

    Friend WithEvents CmbHzVLoad As Global.System.Windows.Controls.ComboBox

    Friend WithEvents ExpBodySlope As Global.System.Windows.Controls.Expander

    Friend WithEvents BodySlopeImage As Global.System.Windows.Controls.Button

    Friend WithEvents ChkAddBodySlope As Global.System.Windows.Controls.CheckBox

    Friend WithEvents CmbBodySlopePoint As Global.System.Windows.Controls.ComboBox

    Friend WithEvents TxtSlopeWidTran As Global.System.Windows.Controls.TextBox

    Friend WithEvents TxtSlopeHgtTran As Global.System.Windows.Controls.TextBox

    Friend WithEvents TxtSlopeWidLong As Global.System.Windows.Controls.TextBox

    Friend WithEvents TxtSlopeHgtLong As Global.System.Windows.Controls.TextBox

    Friend WithEvents ChkLCA As Global.System.Windows.Controls.CheckBox

    Friend WithEvents LeftCrossArmImage As Global.System.Windows.Controls.Button

    Friend WithEvents LCAInverted As Global.System.Windows.Controls.CheckBox

    Friend WithEvents LCAWindLoad As Global.System.Windows.Controls.CheckBox

    Friend WithEvents LCAMirrored As Global.System.Windows.Controls.CheckBox

    Friend WithEvents CmbLCABP1 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents CmbLCABP2 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents BtnPickLCABodyNodes As Global.System.Windows.Controls.Button

    Friend WithEvents LCAName As Global.System.Windows.Controls.ComboBox

    Friend WithEvents LCAProjection As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblLEndWidth As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LCAEndWidth As Global.System.Windows.Controls.TextBox

    Friend WithEvents BtnLAutoEndW As Global.System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents LCATipHeight As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblLLen As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LCALength As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblLOLen As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LCAOLength As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblLHgt As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LCAHeight As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblLOHgt As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LCAOHeight As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblLWid As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LCAWidth As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblLOWid As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LCAOWidth As Global.System.Windows.Controls.TextBox

    Friend WithEvents ChkLBWTW As Global.System.Windows.Controls.CheckBox

    Friend WithEvents LCACircuitID As Global.System.Windows.Controls.ComboBox

    Friend WithEvents CmbLCAClID As Global.System.Windows.Controls.ComboBox

    Friend WithEvents TxtLCAnC As Global.MahApps.Metro.Controls.NumericUpDown

    Friend WithEvents LCAClearance As Global.System.Windows.Controls.ComboBox

    Friend WithEvents LblLCAC1 As Global.System.Windows.Controls.TextBlock

    Friend WithEvents CmbLCAC1 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents BtnPickLCAC1Node As Global.System.Windows.Controls.Button

    Friend WithEvents LblLCAC2 As Global.System.Windows.Controls.TextBlock

    Friend WithEvents BtnPickLCAC23Nodes As Global.System.Windows.Controls.Button

    Friend WithEvents LblLCAC3 As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LblLCACLen As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LblLCACAng As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LCAPilot As Global.System.Windows.Controls.CheckBox

    Friend WithEvents CmbLCAVLoad As Global.System.Windows.Controls.ComboBox

    Friend WithEvents LCAIPImage As Global.System.Windows.Controls.Button

    Friend WithEvents ChkLCAIP As Global.System.Windows.Controls.CheckBox

    Friend WithEvents LCAIPWindLoad As Global.System.Windows.Controls.CheckBox

    Friend WithEvents CmbLCAIPP1 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents CmbLCAIPP2 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents BtnPickLCAIPNodes As Global.System.Windows.Controls.Button

    Friend WithEvents LCAIPName As Global.System.Windows.Controls.ComboBox

    Friend WithEvents TxtLCAIPHeight As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblLCAIPWidth As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtLCAIPWidth As Global.System.Windows.Controls.TextBox

    Friend WithEvents ChkRCA As Global.System.Windows.Controls.CheckBox

    Friend WithEvents RightCrossArmImage As Global.System.Windows.Controls.Button

    Friend WithEvents RCAInverted As Global.System.Windows.Controls.CheckBox

    Friend WithEvents RCAWindLoad As Global.System.Windows.Controls.CheckBox

    Friend WithEvents RCAMirrored As Global.System.Windows.Controls.CheckBox

    Friend WithEvents CmbRCABP1 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents CmbRCABP2 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents BtnPickRCABodyNodes As Global.System.Windows.Controls.Button

    Friend WithEvents RCAName As Global.System.Windows.Controls.ComboBox

    Friend WithEvents RCAProjection As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblREndWidth As Global.System.Windows.Controls.TextBlock

    Friend WithEvents RCAEndWidth As Global.System.Windows.Controls.TextBox

    Friend WithEvents BtnRAutoEndW As Global.System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents RCATipHeight As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblRLen As Global.System.Windows.Controls.TextBlock

    Friend WithEvents RCALength As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblROLen As Global.System.Windows.Controls.TextBlock

    Friend WithEvents RCAOLength As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblRHgt As Global.System.Windows.Controls.TextBlock

    Friend WithEvents RCAHeight As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblROHgt As Global.System.Windows.Controls.TextBlock

    Friend WithEvents RCAOHeight As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblRWid As Global.System.Windows.Controls.TextBlock

    Friend WithEvents RCAWidth As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblROWid As Global.System.Windows.Controls.TextBlock

    Friend WithEvents RCAOWidth As Global.System.Windows.Controls.TextBox

    Friend WithEvents ChkRBWTW As Global.System.Windows.Controls.CheckBox

    Friend WithEvents RCACircuitID As Global.System.Windows.Controls.ComboBox

    Friend WithEvents CmbRCAClID As Global.System.Windows.Controls.ComboBox

    Friend WithEvents TxtRCAnC As Global.MahApps.Metro.Controls.NumericUpDown

    Friend WithEvents RCAClearance As Global.System.Windows.Controls.ComboBox

    Friend WithEvents LblRCAC1 As Global.System.Windows.Controls.TextBlock

    Friend WithEvents CmbRCAC1 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents BtnPickRCAC1Node As Global.System.Windows.Controls.Button

    Friend WithEvents LblRCAC2 As Global.System.Windows.Controls.TextBlock

    Friend WithEvents BtnPickRCAC23Nodes As Global.System.Windows.Controls.Button

    Friend WithEvents LblRCAC3 As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LblRCACLen As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LblRCACAng As Global.System.Windows.Controls.TextBlock

    Friend WithEvents RCAPilot As Global.System.Windows.Controls.CheckBox

    Friend WithEvents CmbRCAVLoad As Global.System.Windows.Controls.ComboBox

    Friend WithEvents RCAIPImage As Global.System.Windows.Controls.Button

    Friend WithEvents ChkRCAIP As Global.System.Windows.Controls.CheckBox

    Friend WithEvents RCAIPWindLoad As Global.System.Windows.Controls.CheckBox

    Friend WithEvents CmbRCAIPP1 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents CmbRCAIPP2 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents BtnPickRCAIPNodes As Global.System.Windows.Controls.Button

    Friend WithEvents RCAIPName As Global.System.Windows.Controls.ComboBox

    Friend WithEvents TxtRCAIPHeight As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblRCAIPWidth As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtRCAIPWidth As Global.System.Windows.Controls.TextBox

    Friend WithEvents ChkBCA As Global.System.Windows.Controls.CheckBox

    Friend WithEvents BCAInverted As Global.System.Windows.Controls.CheckBox

    Friend WithEvents BCAWindLoad As Global.System.Windows.Controls.CheckBox

    Friend WithEvents BCAMirrored As Global.System.Windows.Controls.CheckBox

    Friend WithEvents CmbBCABP1 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents CmbBCABP2 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents BtnPickBCABodyNodes As Global.System.Windows.Controls.Button

    Friend WithEvents BCAName As Global.System.Windows.Controls.ComboBox

    Friend WithEvents BCAProjection As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblBEndWidth As Global.System.Windows.Controls.TextBlock

    Friend WithEvents BCAEndWidth As Global.System.Windows.Controls.TextBox

    Friend WithEvents BtnBAutoEndW As Global.System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents BCATipHeight As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblBLen As Global.System.Windows.Controls.TextBlock

    Friend WithEvents BCALength As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblBOLen As Global.System.Windows.Controls.TextBlock

    Friend WithEvents BCAOLength As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblBHgt As Global.System.Windows.Controls.TextBlock

    Friend WithEvents BCAHeight As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblBOHgt As Global.System.Windows.Controls.TextBlock

    Friend WithEvents BCAOHeight As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblBWid As Global.System.Windows.Controls.TextBlock

    Friend WithEvents BCAWidth As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblBOWid As Global.System.Windows.Controls.TextBlock

    Friend WithEvents BCAOWidth As Global.System.Windows.Controls.TextBox

    Friend WithEvents ChkBBWTW As Global.System.Windows.Controls.CheckBox

    Friend WithEvents BCACircuitID As Global.System.Windows.Controls.ComboBox

    Friend WithEvents CmbBCAClID As Global.System.Windows.Controls.ComboBox

    Friend WithEvents TxtBCAnC As Global.MahApps.Metro.Controls.NumericUpDown

    Friend WithEvents BCAClearance As Global.System.Windows.Controls.ComboBox

    Friend WithEvents LblBCAC1 As Global.System.Windows.Controls.TextBlock

    Friend WithEvents CmbBCAC1 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents BtnPickBCAC1Node As Global.System.Windows.Controls.Button

    Friend WithEvents LblBCAC2 As Global.System.Windows.Controls.TextBlock

    Friend WithEvents BtnPickBCAC23Nodes As Global.System.Windows.Controls.Button

    Friend WithEvents LblBCAC3 As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LblBCACLen As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LblBCACAng As Global.System.Windows.Controls.TextBlock

    Friend WithEvents BCAPilot As Global.System.Windows.Controls.CheckBox

    Friend WithEvents CmbBCAVLoad As Global.System.Windows.Controls.ComboBox

    Friend WithEvents BCAIPImage As Global.System.Windows.Controls.Button

    Friend WithEvents ChkBCAIP As Global.System.Windows.Controls.CheckBox

    Friend WithEvents BCAIPWindLoad As Global.System.Windows.Controls.CheckBox

    Friend WithEvents CmbBCAIPP1 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents CmbBCAIPP2 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents BtnPickBCAIPNodes As Global.System.Windows.Controls.Button

    Friend WithEvents BCAIPName As Global.System.Windows.Controls.ComboBox

    Friend WithEvents TxtBCAIPHeight As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblBCAIPWidth As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtBCAIPWidth As Global.System.Windows.Controls.TextBox

    Friend WithEvents ChkFCA As Global.System.Windows.Controls.CheckBox

    Friend WithEvents FrontCrossArmImage As Global.System.Windows.Controls.Button

    Friend WithEvents FCAInverted As Global.System.Windows.Controls.CheckBox

    Friend WithEvents FCAWindLoad As Global.System.Windows.Controls.CheckBox

    Friend WithEvents FCAMirrored As Global.System.Windows.Controls.CheckBox

    Friend WithEvents CmbFCABP1 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents CmbFCABP2 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents BtnPickFCABodyNodes As Global.System.Windows.Controls.Button

    Friend WithEvents FCAName As Global.System.Windows.Controls.ComboBox

    Friend WithEvents FCAProjection As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblFEndWidth As Global.System.Windows.Controls.TextBlock

    Friend WithEvents FCAEndWidth As Global.System.Windows.Controls.TextBox

    Friend WithEvents BtnFAutoEndW As Global.System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents FCATipHeight As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblFLen As Global.System.Windows.Controls.TextBlock

    Friend WithEvents FCALength As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblFOLen As Global.System.Windows.Controls.TextBlock

    Friend WithEvents FCAOLength As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblFHgt As Global.System.Windows.Controls.TextBlock

    Friend WithEvents FCAHeight As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblFOHgt As Global.System.Windows.Controls.TextBlock

    Friend WithEvents FCAOHeight As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblFWid As Global.System.Windows.Controls.TextBlock

    Friend WithEvents FCAWidth As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblFOWid As Global.System.Windows.Controls.TextBlock

    Friend WithEvents FCAOWidth As Global.System.Windows.Controls.TextBox

    Friend WithEvents ChkFBWTW As Global.System.Windows.Controls.CheckBox

    Friend WithEvents FCACircuitID As Global.System.Windows.Controls.ComboBox

    Friend WithEvents CmbFCAClID As Global.System.Windows.Controls.ComboBox

    Friend WithEvents TxtFCAnC As Global.MahApps.Metro.Controls.NumericUpDown

    Friend WithEvents FCAClearance As Global.System.Windows.Controls.ComboBox

    Friend WithEvents LblFCAC1 As Global.System.Windows.Controls.TextBlock

    Friend WithEvents CmbFCAC1 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents BtnPickFCAC1Node As Global.System.Windows.Controls.Button

    Friend WithEvents LblFCAC2 As Global.System.Windows.Controls.TextBlock

    Friend WithEvents BtnPickFCAC23Nodes As Global.System.Windows.Controls.Button

    Friend WithEvents LblFCAC3 As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LblFCACLen As Global.System.Windows.Controls.TextBlock

    Friend WithEvents LblFCACAng As Global.System.Windows.Controls.TextBlock

    Friend WithEvents FCAPilot As Global.System.Windows.Controls.CheckBox

    Friend WithEvents CmbFCAVLoad As Global.System.Windows.Controls.ComboBox

    Friend WithEvents FCAIPImage As Global.System.Windows.Controls.Button

    Friend WithEvents ChkFCAIP As Global.System.Windows.Controls.CheckBox

    Friend WithEvents FCAIPWindLoad As Global.System.Windows.Controls.CheckBox

    Friend WithEvents CmbFCAIPP1 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents CmbFCAIPP2 As Global.System.Windows.Controls.ComboBox

    Friend WithEvents BtnPickFCAIPNodes As Global.System.Windows.Controls.Button

    Friend WithEvents FCAIPName As Global.System.Windows.Controls.ComboBox

    Friend WithEvents TxtFCAIPHeight As Global.System.Windows.Controls.TextBox

    Friend WithEvents LblFCAIPWidth As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtFCAIPWidth As Global.System.Windows.Controls.TextBox

    Friend WithEvents TxtBlkTowID As Global.System.Windows.Controls.TextBlock

    Friend WithEvents TxtTowCombPanels As Global.MahApps.Metro.Controls.NumericUpDown

    Friend WithEvents GridTowerCombPanels As Global.System.Windows.Controls.DataGrid

    Friend WithEvents TxtBlkExtnPanelID As Global.System.Windows.Controls.TextBlock

    Friend WithEvents ExpExtnBodySlope As Global.System.Windows.Controls.Expander

    Friend WithEvents ExtnBodySlopeImage As Global.System.Windows.Controls.Button

    Friend WithEvents ChkExtnAddBodySlope As Global.System.Windows.Controls.CheckBox

    Friend WithEvents CmbExtnBodySlopePoint As Global.System.Windows.Controls.ComboBox

    Friend WithEvents TxtExtnSlopeWidTran As Global.System.Windows.Controls.TextBox

    Friend WithEvents TxtExtnSlopeHgtTran As Global.System.Windows.Controls.TextBox

    Friend WithEvents TxtExtnSlopeWidLong As Global.System.Windows.Controls.TextBox

    Friend WithEvents TxtExtnSlopeHgtLong As Global.System.Windows.Controls.TextBox

End Class
End Namespace
