' Holds the bindable option and state values of the main view model for a WPF HelixToolkit SharpDX
' scene: display toggles, export switches, connection and member settings, lookup lists and the
' current selections. Each property is backed by a field. Each setter first compares the incoming
' value with the stored one and leaves when they match, so a two-way binding that writes back what
' it just read starts no second round of events. A few setters reshape input before storing it, by
' clamping, by substituting defaults or by narrowing it to an allowed pair of values. Two setters
' reach beyond their own field: the member selection refills its length text, and the diagnostics
' flag drives a shared debug log. Notification is raised only after the field is written, so a
' handler that reads the property back sees the new value.
Imports HelixToolkit.Wpf.SharpDX
Imports System.Collections.Concurrent
Imports SharpDX
Imports PatGen
Imports AlreTor
Imports SharpDX.Direct3D11
Imports System.Web.Script.Serialization
Imports System.Windows
Imports System
Imports System.Windows.Media
Imports System.Collections.ObjectModel

Namespace BelneRex
Partial Public Class MainViewModel
    Inherits BaseViewModel

    ''' <summary>
    ''' The field has no initializer, so this flag, like the other Boolean options here, starts as
    ''' False until something assigns it.
    ''' </summary>
    Private _GridEnabled As Boolean
    Public Property GridEnabled As Boolean

        Get
            Return _GridEnabled
        End Get
        Set(value As Boolean)
            ' Leaving early when the value matches stops a checkbox bound two-way from causing a
            ' notification for the value it has just pushed. With GridEnabled already True,
            ' assigning True again raises nothing.
            If _GridEnabled = value Then Return
            _GridEnabled = value
            ' This is raised after the field is written, so any PropertyChanged handler that reads
            ' GridEnabled gets the new state rather than the old one.
            NotifyPropertyChanged(NameOf(GridEnabled))
        End Set
    End Property

    ''' <summary>
    ''' Color is a structure, so this field starts as the default Color value rather than Nothing
    ''' and cannot hold a null.
    ''' </summary>
    Private _AmbientLightColor As System.Windows.Media.Color
    Public Property AmbientLightColor As System.Windows.Media.Color
        Get
            Return _AmbientLightColor
        End Get
        Set(ByVal value As System.Windows.Media.Color)
            ' Color.Equals compares the color values, not identity. Assigning a newly built Color
            ' with the same channels as the stored one counts as no change and raises nothing.
            If _AmbientLightColor.Equals(value) Then Return
            _AmbientLightColor = value
            NotifyPropertyChanged(NameOf(AmbientLightColor))
        End Set
    End Property

    ''' <summary>
    ''' This text object for one set of angle labels may be Nothing. The paired ShowTranAngle flag
    ''' is stored separately, and neither setter changes the other.
    ''' </summary>
    Private _TranAnglesText As BillboardText3D
    Public Property TranAnglesText As BillboardText3D
        Get
            Return _TranAnglesText
        End Get
        Set(value As BillboardText3D)
            ' Object.Equals accepts Nothing on either side. Clearing a set text to Nothing
            ' notifies, but clearing it when it is already Nothing does not. Editing the same
            ' object's contents in place does not go through this setter and raises nothing here.
            If Object.Equals(_TranAnglesText, value) Then Exit Property
            _TranAnglesText = value
            MyBase.NotifyPropertyChanged(NameOf(TranAnglesText))
        End Set
    End Property

    Private _ShowTranAngle As Boolean
    Public Property ShowTranAngle As Boolean
        Get
            Return _ShowTranAngle
        End Get
        Set(value As Boolean)
            ' Exit Property has the same effect as the Return used in the setters above: the field
            ' and its listeners are left untouched.
            If _ShowTranAngle = value Then Exit Property
            _ShowTranAngle = value
            MyBase.NotifyPropertyChanged(NameOf(ShowTranAngle))
        End Set
    End Property

    ''' <summary>
    ''' This is the counterpart text object to TranAnglesText and is guarded and notified the same
    ''' way. Its visibility is kept in ShowLongAngle.
    ''' </summary>
    Private _LongAnglesText As BillboardText3D
    Public Property LongAnglesText As BillboardText3D
        Get
            Return _LongAnglesText
        End Get
        Set(value As BillboardText3D)
            If Object.Equals(_LongAnglesText, value) Then Exit Property
            _LongAnglesText = value
            MyBase.NotifyPropertyChanged(NameOf(LongAnglesText))
        End Set
    End Property

    Private _ShowLongAngle As Boolean
    Public Property ShowLongAngle As Boolean
        Get
            Return _ShowLongAngle
        End Get
        Set(value As Boolean)
            If _ShowLongAngle = value Then Exit Property
            _ShowLongAngle = value
            MyBase.NotifyPropertyChanged(NameOf(ShowLongAngle))
        End Set
    End Property
    ''' <summary>
    ''' The X and Y base-width texts are two independent objects, each with its own Show flag.
    ''' ShowBaseWidthText further down is a separate flag, and no setter here links it to
    ''' ShowBaseWidthX or ShowBaseWidthY.
    ''' </summary>
    Private _TextBaseWidthX As BillboardText3D
    Public Property TextBaseWidthX As BillboardText3D
        Get
            Return _TextBaseWidthX
        End Get
        Set(value As BillboardText3D)
            If Object.Equals(_TextBaseWidthX, value) Then Exit Property
            _TextBaseWidthX = value
            MyBase.NotifyPropertyChanged(NameOf(TextBaseWidthX))
        End Set
    End Property

    Private _ShowBaseWidthX As Boolean
    Public Property ShowBaseWidthX As Boolean
        Get
            Return _ShowBaseWidthX
        End Get
        Set(value As Boolean)
            If _ShowBaseWidthX = value Then Exit Property
            _ShowBaseWidthX = value
            MyBase.NotifyPropertyChanged(NameOf(ShowBaseWidthX))
        End Set
    End Property
    Private _TextBaseWidthY As BillboardText3D
    Public Property TextBaseWidthY As BillboardText3D
        Get
            Return _TextBaseWidthY
        End Get
        Set(value As BillboardText3D)
            If Object.Equals(_TextBaseWidthY, value) Then Exit Property
            _TextBaseWidthY = value
            MyBase.NotifyPropertyChanged(NameOf(TextBaseWidthY))
        End Set
    End Property

    Private _ShowBaseWidthY As Boolean
    Public Property ShowBaseWidthY As Boolean
        Get
            Return _ShowBaseWidthY
        End Get
        Set(value As Boolean)
            If _ShowBaseWidthY = value Then Exit Property
            _ShowBaseWidthY = value
            MyBase.NotifyPropertyChanged(NameOf(ShowBaseWidthY))
        End Set
    End Property

    Private _MainTitle As String
    Public Property MainTitle As String
        Get
            Return _MainTitle
        End Get
        Set(value As String)
            ' Ordinal comparison is case-sensitive and treats Nothing and an empty string as
            ' different. Changing the title from Nothing to an empty string, or changing only its
            ' letter case, counts as a change and notifies.
            If String.Equals(_MainTitle, value, StringComparison.Ordinal) Then Exit Property
            _MainTitle = value
            MyBase.NotifyPropertyChanged(NameOf(MainTitle))
        End Set
    End Property
    Private _ModelColor As String
    ''' <summary>
    ''' The model color is held as free text. The setter neither parses nor checks it, so whatever
    ''' string arrives is stored and the reader has to interpret it.
    ''' </summary>
    Public Property ModelColor As String
        Get
            Return _ModelColor
        End Get
        Set(value As String)
            If String.Equals(_ModelColor, value, StringComparison.Ordinal) Then Exit Property
            _ModelColor = value
            MyBase.NotifyPropertyChanged(NameOf(ModelColor))
        End Set
    End Property
    ''' <summary>
    ''' This is a plain flag, stored and notified with no effect on the other display options.
    ''' </summary>
    Private _BGBLack As Boolean
    Public Property BGBLack As Boolean
        Get
            Return _BGBLack
        End Get
        Set(value As Boolean)
            If _BGBLack = value Then Exit Property
            _BGBLack = value
            MyBase.NotifyPropertyChanged(NameOf(BGBLack))
        End Set
    End Property
    Private _ShowAxes As Boolean
    Public Property ShowAxes As Boolean
        Get
            Return _ShowAxes
        End Get
        Set(value As Boolean)
            If _ShowAxes = value Then Exit Property
            _ShowAxes = value
            MyBase.NotifyPropertyChanged(NameOf(ShowAxes))
        End Set
    End Property
    ''' <summary>
    ''' ShowText, ShowAngles and ShowBaseWidthText are independent switches. Turning ShowText off
    ''' does not reset the angle or width switches, so any combination of the three can be stored.
    ''' </summary>
    Private _ShowText As Boolean
    Public Property ShowText As Boolean
        Get
            Return _ShowText
        End Get
        Set(value As Boolean)
            If _ShowText = value Then Exit Property
            _ShowText = value
            MyBase.NotifyPropertyChanged(NameOf(ShowText))
        End Set
    End Property
    Private _ShowAngles As Boolean
    Public Property ShowAngles As Boolean
        Get
            Return _ShowAngles
        End Get
        Set(value As Boolean)
            If _ShowAngles = value Then Exit Property
            _ShowAngles = value
            MyBase.NotifyPropertyChanged(NameOf(ShowAngles))
        End Set
    End Property
    Private _ShowBaseWidthText As Boolean
    Public Property ShowBaseWidthText As Boolean
        Get
            Return _ShowBaseWidthText
        End Get
        Set(value As Boolean)
            If _ShowBaseWidthText = value Then Exit Property
            _ShowBaseWidthText = value
            MyBase.NotifyPropertyChanged(NameOf(ShowBaseWidthText))
        End Set
    End Property
    Private _ShowViewCube As Boolean
    Public Property ShowViewCube As Boolean
        Get
            Return _ShowViewCube
        End Get
        Set(value As Boolean)
            If _ShowViewCube = value Then Exit Property
            _ShowViewCube = value
            MyBase.NotifyPropertyChanged(NameOf(ShowViewCube))
        End Set
    End Property


    Private _HighlightPanelMode As Boolean
    Public Property HighlightPanelMode As Boolean
        Get
            Return _HighlightPanelMode
        End Get
        Set(value As Boolean)
            If _HighlightPanelMode = value Then Exit Property
            _HighlightPanelMode = value
            MyBase.NotifyPropertyChanged(NameOf(HighlightPanelMode))
        End Set
    End Property

    ' (SHOW HANGAR , SHOW CLEARANCE , SHOW STRAIN PLATE LINES)
    Private _ShowClearanceModel As Boolean
    Public Property ShowClearanceModel As Boolean
        Get
            Return _ShowClearanceModel
        End Get
        Set(value As Boolean)
            If _ShowClearanceModel = value Then Exit Property
            _ShowClearanceModel = value
            MyBase.NotifyPropertyChanged(NameOf(ShowClearanceModel))
        End Set
    End Property


    ''' <summary>
    ''' Like the other line-visibility switches around it, this setter only stores the flag and
    ''' notifies. It builds or removes no geometry itself.
    ''' </summary>
    Private _ShowHangarLines As Boolean
    Public Property ShowHangarLines As Boolean
        Get
            Return _ShowHangarLines
        End Get
        Set(value As Boolean)
            If _ShowHangarLines = value Then Exit Property
            _ShowHangarLines = value
            MyBase.NotifyPropertyChanged(NameOf(ShowHangarLines))
        End Set
    End Property


    Private _ShowStrainPlateLines As Boolean
    Public Property ShowStrainPlateLines As Boolean
        Get
            Return _ShowStrainPlateLines
        End Get
        Set(value As Boolean)
            If _ShowStrainPlateLines = value Then Exit Property
            _ShowStrainPlateLines = value
            MyBase.NotifyPropertyChanged(NameOf(ShowStrainPlateLines))
        End Set
    End Property

    Private _ShowInsulatorLines As Boolean
    Public Property ShowInsulatorLines As Boolean
        Get
            Return _ShowInsulatorLines
        End Get
        Set(value As Boolean)
            If _ShowInsulatorLines = value Then Exit Property
            _ShowInsulatorLines = value
            MyBase.NotifyPropertyChanged(NameOf(ShowInsulatorLines))
        End Set
    End Property

    Private _ShowConductorGeometry As Boolean
    Public Property ShowConductorGeometry As Boolean
        Get
            Return _ShowConductorGeometry
        End Get
        Set(value As Boolean)
            If _ShowConductorGeometry = value Then Exit Property
            _ShowConductorGeometry = value
            MyBase.NotifyPropertyChanged(NameOf(ShowConductorGeometry))
        End Set
    End Property

    Private _ShowSwingSpheres As Boolean
    Public Property ShowSwingSpheres As Boolean
        Get
            Return _ShowSwingSpheres
        End Get
        Set(value As Boolean)
            If _ShowSwingSpheres = value Then Exit Property
            _ShowSwingSpheres = value
            MyBase.NotifyPropertyChanged(NameOf(ShowSwingSpheres))
        End Set
    End Property


    Private _ShowOffsetPlanes As Boolean
    Public Property ShowOffsetPlanes As Boolean
        Get
            Return _ShowOffsetPlanes
        End Get
        Set(value As Boolean)
            If _ShowOffsetPlanes = value Then Exit Property
            _ShowOffsetPlanes = value
            MyBase.NotifyPropertyChanged(NameOf(ShowOffsetPlanes))
        End Set
    End Property


    ''' <summary>
    ''' AskOutputFolder and OpenOutputFolder are stored independently, so both, either or neither
    ''' may be set at once.
    ''' </summary>
    Private _AskOutputFolder As Boolean
    Public Property AskOutputFolder As Boolean
        Get
            Return _AskOutputFolder
        End Get
        Set(value As Boolean)
            If _AskOutputFolder = value Then Exit Property
            _AskOutputFolder = value
            MyBase.NotifyPropertyChanged(NameOf(AskOutputFolder))
        End Set
    End Property

    '2d and 3D screenshots , 2D and 3D DXF files , individual tower files
    '---------------------------------------------
    Private _OpenOutputFolder As Boolean
    Public Property OpenOutputFolder As Boolean
        Get
            Return _OpenOutputFolder
        End Get
        Set(value As Boolean)
            If _OpenOutputFolder = value Then Exit Property
            _OpenOutputFolder = value
            MyBase.NotifyPropertyChanged(NameOf(OpenOutputFolder))
        End Set
    End Property

    ''' <summary>
    ''' The output switches from here to CreateIndividualTowFiles are independent. No setter
    ''' requires any of them to be True, so all of them may be False together.
    ''' </summary>
    Private _Create2DScr As Boolean
    Public Property Create2DScr As Boolean
        Get
            Return _Create2DScr
        End Get
        Set(value As Boolean)
            If _Create2DScr = value Then Exit Property
            _Create2DScr = value
            MyBase.NotifyPropertyChanged(NameOf(Create2DScr))
        End Set
    End Property
    Private _Create3DScr As Boolean
    Public Property Create3DScr As Boolean
        Get
            Return _Create3DScr
        End Get
        Set(value As Boolean)
            If _Create3DScr = value Then Exit Property
            _Create3DScr = value
            MyBase.NotifyPropertyChanged(NameOf(Create3DScr))
        End Set
    End Property
    Private _Create2DDxf As Boolean
    Public Property Create2DDxf As Boolean
        Get
            Return _Create2DDxf
        End Get
        Set(value As Boolean)
            If _Create2DDxf = value Then Exit Property
            _Create2DDxf = value
            MyBase.NotifyPropertyChanged(NameOf(Create2DDxf))
        End Set
    End Property
    Private _Create3DDxf As Boolean
    Public Property Create3DDxf As Boolean
        Get
            Return _Create3DDxf
        End Get
        Set(value As Boolean)
            If _Create3DDxf = value Then Exit Property
            _Create3DDxf = value
            MyBase.NotifyPropertyChanged(NameOf(Create3DDxf))
        End Set
    End Property
    Private _CreateIndividualTowFiles As Boolean
    Public Property CreateIndividualTowFiles As Boolean
        Get
            Return _CreateIndividualTowFiles
        End Get
        Set(value As Boolean)
            If _CreateIndividualTowFiles = value Then Exit Property
            _CreateIndividualTowFiles = value
            MyBase.NotifyPropertyChanged(NameOf(CreateIndividualTowFiles))
        End Set
    End Property

    ''' <summary>
    ''' This is a plain switch. Changing it alters none of the drawing or output switches near it.
    ''' </summary>
    Private _UseCustomDimensions As Boolean
    Public Property UseCustomDimensions As Boolean
        Get
            Return _UseCustomDimensions
        End Get
        Set(value As Boolean)
            If _UseCustomDimensions = value Then Exit Property
            _UseCustomDimensions = value
            MyBase.NotifyPropertyChanged(NameOf(UseCustomDimensions))
        End Set
    End Property
    ''' <summary>
    ''' Only the flag is stored. No other drawing option is changed when it flips.
    ''' </summary>
    Private _ColoredDwg As Boolean
    Public Property ColoredDwg As Boolean
        Get
            Return _ColoredDwg
        End Get
        Set(value As Boolean)
            If _ColoredDwg = value Then Exit Property
            _ColoredDwg = value
            MyBase.NotifyPropertyChanged(NameOf(ColoredDwg))
        End Set
    End Property
    ''' <summary>
    ''' The column count has no range check. Zero or a negative number is stored and notified
    ''' exactly as given, so such values reach whatever reads it unchanged.
    ''' </summary>
    Private _ViewColumns As Integer
    Public Property ViewColumns As Integer
        Get
            Return _ViewColumns
        End Get
        Set(value As Integer)
            If _ViewColumns = value Then Exit Property
            _ViewColumns = value
            NotifyPropertyChanged(NameOf(ViewColumns))
        End Set
    End Property
    Private _CreateCommonNode As Boolean
    Public Property CreateCommonNode As Boolean
        Get
            Return _CreateCommonNode
        End Get
        Set(value As Boolean)
            If _CreateCommonNode = value Then Exit Property
            _CreateCommonNode = value
            MyBase.NotifyPropertyChanged(NameOf(CreateCommonNode))
        End Set
    End Property
    ''' <summary>
    ''' IncludeUniqueAngleGroups and SortAngleGroups are separate flags, and setting one does not
    ''' change the other.
    ''' </summary>
    Private _IncludeUniqueAngleGroups As Boolean
    Public Property IncludeUniqueAngleGroups As Boolean
        Get
            Return _IncludeUniqueAngleGroups
        End Get
        Set(value As Boolean)
            If _IncludeUniqueAngleGroups = value Then Exit Property
            _IncludeUniqueAngleGroups = value
            NotifyPropertyChanged(NameOf(IncludeUniqueAngleGroups))
        End Set
    End Property
    ''' <summary>
    ''' This is independent of ConsoleWordWrap, since each console option is stored on its own.
    ''' </summary>
    Private _AutoCloseConsole As Boolean
    Public Property AutoCloseConsole As Boolean
        Get
            Return _AutoCloseConsole
        End Get
        Set(value As Boolean)
            If _AutoCloseConsole = value Then Exit Property
            _AutoCloseConsole = value
            MyBase.NotifyPropertyChanged(NameOf(AutoCloseConsole))
        End Set
    End Property
    Private _ConsoleWordWrap As Boolean
    Public Property ConsoleWordWrap As Boolean
        Get
            Return _ConsoleWordWrap
        End Get
        Set(value As Boolean)
            ' This is written as an If block instead of an early exit, with the same outcome: the
            ' field changes and PropertyChanged is raised only when the new value differs.
            If _ConsoleWordWrap <> value Then
                _ConsoleWordWrap = value
                NotifyPropertyChanged(NameOf(ConsoleWordWrap))
            End If
        End Set
    End Property
    Private _EnableSaveDiagnostics As Boolean
    Public Property EnableSaveDiagnostics As Boolean
        Get
            Return _EnableSaveDiagnostics
        End Get
        Set(value As Boolean)
            If _EnableSaveDiagnostics = value Then Exit Property
            _EnableSaveDiagnostics = value
            MyBase.NotifyPropertyChanged(NameOf(EnableSaveDiagnostics))
        End Set
    End Property
    ''' <summary>
    ''' This flag does not depend on EnableSaveDiagnostics. It may be True while diagnostics are
    ''' off, because the setter never reads the other flag.
    ''' </summary>
    Private _SaveDiagnosticsDisplayAlerts As Boolean
    Public Property SaveDiagnosticsDisplayAlerts As Boolean
        Get
            Return _SaveDiagnosticsDisplayAlerts
        End Get
        Set(value As Boolean)
            If _SaveDiagnosticsDisplayAlerts = value Then Exit Property
            _SaveDiagnosticsDisplayAlerts = value
            MyBase.NotifyPropertyChanged(NameOf(SaveDiagnosticsDisplayAlerts))
        End Set
    End Property
    Private _IncludeDescription As Boolean
    Public Property IncludeDescription As Boolean
        Get
            Return _IncludeDescription
        End Get
        Set(value As Boolean)
            If _IncludeDescription = value Then Exit Property
            _IncludeDescription = value
            MyBase.NotifyPropertyChanged(NameOf(IncludeDescription))
        End Set
    End Property
    Private _SortAngleGroups As Boolean
    Public Property SortAngleGroups As Boolean
        Get
            Return _SortAngleGroups
        End Get
        Set(value As Boolean)
            If _SortAngleGroups = value Then Exit Property
            _SortAngleGroups = value
            NotifyPropertyChanged(NameOf(SortAngleGroups))
        End Set
    End Property
    Private _DesignMembers As Boolean
    Public Property DesignMembers As Boolean
        Get
            Return _DesignMembers
        End Get
        Set(value As Boolean)
            If _DesignMembers = value Then Exit Property
            _DesignMembers = value
            MyBase.NotifyPropertyChanged(NameOf(DesignMembers))
        End Set
    End Property
    Private _ElevAngle3D As Boolean
    Public Property ElevAngle3D As Boolean
        Get
            Return _ElevAngle3D
        End Get
        Set(value As Boolean)
            If _ElevAngle3D = value Then Exit Property
            _ElevAngle3D = value
            NotifyPropertyChanged(NameOf(ElevAngle3D))
        End Set
    End Property
    ''' <summary>
    ''' Only the preference is stored. None of the Decimal measurement properties in this class are
    ''' converted when it changes, so they keep whatever numbers were assigned.
    ''' </summary>
    Private _PreferImperialUnits As Boolean
    Public Property PreferImperialUnits As Boolean
        Get
            Return _PreferImperialUnits
        End Get
        Set(value As Boolean)
            If _PreferImperialUnits = value Then Exit Property
            _PreferImperialUnits = value
            MyBase.NotifyPropertyChanged(NameOf(PreferImperialUnits))
        End Set
    End Property
    Private _AddNewLegComb As Boolean
    Public Property AddNewLegComb As Boolean
        Get
            Return _AddNewLegComb
        End Get
        Set(value As Boolean)
            If _AddNewLegComb = value Then Exit Property
            _AddNewLegComb = value
            NotifyPropertyChanged(NameOf(AddNewLegComb))
        End Set
    End Property
    ''' <summary>
    ''' CheckForUpdates, ShowChangeLogOnUpdate and LastSeenVersion are each stored on their own, and
    ''' none of these setters reads another.
    ''' </summary>
    Private _CheckForUpdates As Boolean
    Public Property CheckForUpdates As Boolean
        Get
            Return _CheckForUpdates
        End Get
        Set(value As Boolean)
            If _CheckForUpdates = value Then Exit Property
            _CheckForUpdates = value
            MyBase.NotifyPropertyChanged(NameOf(CheckForUpdates))
        End Set
    End Property
    Private _ShowChangeLogOnUpdate As Boolean
    Public Property ShowChangeLogOnUpdate As Boolean
        Get
            Return _ShowChangeLogOnUpdate
        End Get
        Set(value As Boolean)
            If _ShowChangeLogOnUpdate = value Then Exit Property
            _ShowChangeLogOnUpdate = value
            NotifyPropertyChanged(NameOf(ShowChangeLogOnUpdate))
        End Set
    End Property
    Private _LastSeenVersion As String
    Public Property LastSeenVersion As String
        Get
            Return _LastSeenVersion
        End Get
        Set(value As String)
            ' The version is compared as text, ordinally. Two strings that differ only in case or
            ' formatting count as a change even if they name the same release.
            If String.Equals(_LastSeenVersion, value, StringComparison.Ordinal) Then Exit Property
            _LastSeenVersion = value
            MyBase.NotifyPropertyChanged(NameOf(LastSeenVersion))
        End Set
    End Property


    ' ==========================================================================
    '  OptiTower properties
    ' ==========================================================================

    Private _IsOptiTower As Boolean
    ''' <summary>
    ''' IsOptiTower and IsOptiTowerOffline are independent, so the offline flag can be True while
    ''' IsOptiTower is False.
    ''' </summary>
    Public Property IsOptiTower As Boolean
        Get
            Return _IsOptiTower
        End Get
        Set(value As Boolean)
            If _IsOptiTower = value Then Exit Property
            _IsOptiTower = value
            NotifyPropertyChanged(NameOf(IsOptiTower))
        End Set
    End Property

    Private _IsOptiTowerOffline As Boolean
    Public Property IsOptiTowerOffline As Boolean
        Get
            Return _IsOptiTowerOffline
        End Get
        Set(value As Boolean)
            If _IsOptiTowerOffline = value Then Exit Property
            _IsOptiTowerOffline = value
            NotifyPropertyChanged(NameOf(IsOptiTowerOffline))
        End Set
    End Property
    Private _MuffingHeight As Decimal
    Public Property MuffingHeight As Decimal
        Get
            Return _MuffingHeight
        End Get
        Set(value As Decimal)
            ' Decimal.Equals compares numeric value and ignores scale. Assigning 2.50 when 2.5 is
            ' stored is no change: nothing is raised, and the stored value keeps its old scale,
            ' which shows only when it is turned into text.
            If Decimal.Equals(_MuffingHeight, value) Then Exit Property
            ' Unlike FlangeClearanceGap, no lower bound is applied here, so a negative height is
            ' stored as given.
            _MuffingHeight = value
            MyBase.NotifyPropertyChanged(NameOf(MuffingHeight))
        End Set
    End Property

    Private _NormalTowerID As Integer
    Public Property NormalTowerID As Integer
        Get
            Return _NormalTowerID
        End Get
        Set(value As Integer)
            ' There is no range check, so zero or negative IDs are stored as given.
            If _NormalTowerID = value Then Exit Property
            _NormalTowerID = value
            MyBase.NotifyPropertyChanged(NameOf(NormalTowerID))
        End Set
    End Property

    ''' <summary>
    ''' ClampDrop and ClampOffset use the same scale-blind comparison as MuffingHeight, and both
    ''' accept any sign.
    ''' </summary>
    Private _ClampDrop As Decimal
    Public Property ClampDrop As Decimal
        Get
            Return _ClampDrop
        End Get
        Set(value As Decimal)
            If Decimal.Equals(_ClampDrop, value) Then Exit Property
            _ClampDrop = value
            MyBase.NotifyPropertyChanged(NameOf(ClampDrop))
        End Set
    End Property

    Private _ClampOffset As Decimal
    Public Property ClampOffset As Decimal
        Get
            Return _ClampOffset
        End Get
        Set(value As Decimal)
            If Decimal.Equals(_ClampOffset, value) Then Exit Property
            _ClampOffset = value
            MyBase.NotifyPropertyChanged(NameOf(ClampOffset))
        End Set
    End Property

    Private _ClearanceTowerType As String
    Public Property ClearanceTowerType As String
        Get
            Return _ClearanceTowerType
        End Get
        Set(value As String)
            If String.Equals(_ClearanceTowerType, value, StringComparison.Ordinal) Then Exit Property
            _ClearanceTowerType = value
            MyBase.NotifyPropertyChanged(NameOf(ClearanceTowerType))
        End Set
    End Property


    Private _UI_CircuitList As ObservableCollection(Of Pat_Arm.Circuit)
    ''' <summary>
    ''' Replacing the whole collection notifies listeners of the new instance. Adding or removing
    ''' items in the existing collection is reported by ObservableCollection's own CollectionChanged
    ''' and does not go through this setter. ObservableCollection does not override Equals, so a new
    ''' instance with identical items still counts as a change.
    ''' </summary>
    Public Property UI_CircuitList As ObservableCollection(Of Pat_Arm.Circuit)
        Get
            Return _UI_CircuitList
        End Get
        Set(value As ObservableCollection(Of Pat_Arm.Circuit))
            If Object.Equals(_UI_CircuitList, value) Then Exit Property
            _UI_CircuitList = value
            MyBase.NotifyPropertyChanged(NameOf(UI_CircuitList))
        End Set
    End Property

    Private _UI_ClearanceList As ObservableCollection(Of Pat_Arm.Clearance)
    Public Property UI_ClearanceList As ObservableCollection(Of Pat_Arm.Clearance)
        Get
            Return _UI_ClearanceList
        End Get
        Set(value As ObservableCollection(Of Pat_Arm.Clearance))
            If Object.Equals(_UI_ClearanceList, value) Then Exit Property
            _UI_ClearanceList = value
            MyBase.NotifyPropertyChanged(NameOf(UI_ClearanceList))
        End Set
    End Property

    ''' <summary>
    ''' Object.Equals defers to Clearance's own Equals when one is defined. The setter does not
    ''' check that the chosen item belongs to UI_ClearanceList, so a selection can remain after that
    ''' list is replaced.
    ''' </summary>
    Public Property SelectedClearance As Pat_Arm.Clearance
        Get
            Return _SelectedClearance
        End Get
        Set(value As Pat_Arm.Clearance)
            If Object.Equals(_SelectedClearance, value) Then Exit Property
            _SelectedClearance = value
            MyBase.NotifyPropertyChanged(NameOf(SelectedClearance))
        End Set
    End Property

    ''' <summary>
    ''' Replacing the list notifies. Assigning Nothing is accepted and stored, unlike the backmark
    ''' and search lists further down, which swap Nothing for an empty collection.
    ''' </summary>
    Private _CmbBundleConductorList As ObservableCollection(Of String)
    Public Property CmbBundleConductorList As ObservableCollection(Of String)
        Get
            Return _CmbBundleConductorList
        End Get
        Set(value As ObservableCollection(Of String))
            If Object.Equals(_CmbBundleConductorList, value) Then Exit Property
            _CmbBundleConductorList = value
            NotifyPropertyChanged(NameOf(CmbBundleConductorList))
        End Set
    End Property


    Private _IsMirilioVisible As Boolean
    Public Property IsMirilioVisible As Boolean
        Get
            Return _IsMirilioVisible
        End Get
        Set(value As Boolean)
            If _IsMirilioVisible = value Then Exit Property
            _IsMirilioVisible = value
            MyBase.NotifyPropertyChanged(NameOf(IsMirilioVisible))
        End Set
    End Property

    '-----------------------------------------------------------------------
    ' SYLEZA SETTING
    '-----------------------------------------------------------------------

    Private _UpdatedDesignOutputFileName As String
    ''' <summary>
    ''' The file name is held as plain text. No path or extension check is made on assignment.
    ''' </summary>
    Public Property UpdatedDesignOutputFileName As String
        Get
            Return _UpdatedDesignOutputFileName
        End Get
        Set(value As String)
            If String.Equals(_UpdatedDesignOutputFileName, value, StringComparison.Ordinal) Then Exit Property
            _UpdatedDesignOutputFileName = value
            MyBase.NotifyPropertyChanged(NameOf(UpdatedDesignOutputFileName))
        End Set
    End Property


    Private _SylezaModelName As String
    Public Property SylezaModelName As String
        Get
            Return _SylezaModelName
        End Get
        Set(value As String)
            If String.Equals(_SylezaModelName, value, StringComparison.Ordinal) Then Exit Property
            _SylezaModelName = value
            MyBase.NotifyPropertyChanged(NameOf(SylezaModelName))
        End Set
    End Property


    Private _TeklaModelName As String
    Public Property TeklaModelName As String
        Get
            Return _TeklaModelName
        End Get
        Set(value As String)
            If String.Equals(_TeklaModelName, value, StringComparison.Ordinal) Then Exit Property
            _TeklaModelName = value
            MyBase.NotifyPropertyChanged(NameOf(TeklaModelName))
        End Set
    End Property


    ''' <summary>
    ''' AutoCreateGADrawings and AutoExportPDF are independent switches. The setter allows export to
    ''' be True while drawing creation is False.
    ''' </summary>
    Private _AutoCreateGADrawings As Boolean
    Public Property AutoCreateGADrawings As Boolean
        Get
            Return _AutoCreateGADrawings
        End Get
        Set(value As Boolean)
            If _AutoCreateGADrawings = value Then Exit Property
            _AutoCreateGADrawings = value
            MyBase.NotifyPropertyChanged(NameOf(AutoCreateGADrawings))
        End Set
    End Property

    Private _AutoExportPDF As Boolean
    Public Property AutoExportPDF As Boolean
        Get
            Return _AutoExportPDF
        End Get
        Set(value As Boolean)
            If _AutoExportPDF = value Then Exit Property
            _AutoExportPDF = value
            MyBase.NotifyPropertyChanged(NameOf(AutoExportPDF))
        End Set
    End Property

    Private _IFC_ConnectionsMode As Boolean
    Public Property IFC_ConnectionsMode As Boolean
        Get
            Return _IFC_ConnectionsMode
        End Get
        Set(value As Boolean)
            If _IFC_ConnectionsMode = value Then Exit Property
            _IFC_ConnectionsMode = value
            MyBase.NotifyPropertyChanged(NameOf(IFC_ConnectionsMode))
        End Set
    End Property
    Private _AutoConnectSyleza As Boolean
    Public Property AutoConnectSyleza As Boolean
        Get
            Return _AutoConnectSyleza
        End Get
        Set(value As Boolean)
            If _AutoConnectSyleza = value Then Exit Property
            _AutoConnectSyleza = value
            MyBase.NotifyPropertyChanged(NameOf(AutoConnectSyleza))
        End Set
    End Property
    Private _SaveSylezaRefPoints As Boolean
    Public Property SaveSylezaRefPoints As Boolean
        Get
            Return _SaveSylezaRefPoints
        End Get
        Set(value As Boolean)
            If _SaveSylezaRefPoints = value Then Exit Property
            _SaveSylezaRefPoints = value
            MyBase.NotifyPropertyChanged(NameOf(SaveSylezaRefPoints))
        End Set
    End Property

    Private _AddOnlySpliceConnectionsInSyleza As Boolean
    Public Property AddOnlySpliceConnectionsInSyleza As Boolean
        Get
            Return _AddOnlySpliceConnectionsInSyleza
        End Get
        Set(value As Boolean)
            ' This uses the If-block form, which behaves the same as the early exits around it.
            If _AddOnlySpliceConnectionsInSyleza <> value Then
                _AddOnlySpliceConnectionsInSyleza = value
                NotifyPropertyChanged(NameOf(AddOnlySpliceConnectionsInSyleza))
            End If
        End Set
    End Property

    Private _FirstSylezaMarkNo As Integer
    Public Property FirstSylezaMarkNo As Integer
        Get
            Return _FirstSylezaMarkNo
        End Get
        Set(value As Integer)
            ' The equality test runs on the raw input before the clamp. With 1 stored, assigning 0
            ' passes the test, is raised to 1, and PropertyChanged fires although the stored
            ' number is unchanged.
            If _FirstSylezaMarkNo = value Then Exit Property
            ' Zero and negative numbers are lifted to 1: assigning -5 stores 1, while assigning 7
            ' stores 7.
            If value <= 0 Then value = 1
            _FirstSylezaMarkNo = value
            MyBase.NotifyPropertyChanged(NameOf(FirstSylezaMarkNo))
        End Set
    End Property

    ''' <summary>
    ''' RemoveTeklaObjects, RefreshTeklaView and DisplayTeklaConfirm are independent, and no setter
    ''' among them reads another.
    ''' </summary>
    Private _RemoveTeklaObjects As Boolean
    Public Property RemoveTeklaObjects As Boolean
        Get
            Return _RemoveTeklaObjects
        End Get
        Set(value As Boolean)
            If _RemoveTeklaObjects = value Then Exit Property
            _RemoveTeklaObjects = value
            MyBase.NotifyPropertyChanged(NameOf(RemoveTeklaObjects))
        End Set
    End Property
    Private _RefreshTeklaView As Boolean
    Public Property RefreshTeklaView As Boolean
        Get
            Return _RefreshTeklaView
        End Get
        Set(value As Boolean)
            If _RefreshTeklaView = value Then Exit Property
            _RefreshTeklaView = value
            MyBase.NotifyPropertyChanged(NameOf(RefreshTeklaView))
        End Set
    End Property

    Private _DisplayTeklaConfirm As Boolean
    Public Property DisplayTeklaConfirm As Boolean
        Get
            Return _DisplayTeklaConfirm
        End Get
        Set(value As Boolean)
            If _DisplayTeklaConfirm = value Then Exit Property
            _DisplayTeklaConfirm = value
            MyBase.NotifyPropertyChanged(NameOf(DisplayTeklaConfirm))
        End Set
    End Property
    '---------------------------------------------

    Private _ArmTipBendLength As String
    ''' <summary>
    ''' This length is held as a string rather than a number, and the text is not parsed here.
    ''' </summary>
    Public Property ArmTipBendLength As String
        Get
            Return _ArmTipBendLength
        End Get
        Set(value As String)
            If String.Equals(_ArmTipBendLength, value, StringComparison.Ordinal) Then Exit Property
            ' In VB string equality, Nothing equals String.Empty, so both an empty entry and
            ' Nothing are replaced by DEFAULT_ARMTIPBENDLENGTH. Whitespace such as a single space
            ' is kept as typed. With the default already stored, clearing the box passes the first
            ' test, becomes the default again and still raises PropertyChanged.
            If value = String.Empty Then value = DEFAULT_ARMTIPBENDLENGTH
            _ArmTipBendLength = value
            MyBase.NotifyPropertyChanged(NameOf(ArmTipBendLength))
        End Set
    End Property

    Private _ArmTipPlateWidth As Decimal
    ''' <summary>
    ''' No clamp is applied here, in contrast to FlangeClearanceGap, so negative widths are stored
    ''' as given.
    ''' </summary>
    Public Property ArmTipPlateWidth As Decimal
        Get
            Return _ArmTipPlateWidth
        End Get
        Set(value As Decimal)
            If Decimal.Equals(_ArmTipPlateWidth, value) Then Exit Property
            _ArmTipPlateWidth = value
            MyBase.NotifyPropertyChanged(NameOf(ArmTipPlateWidth))
        End Set
    End Property
    Private _PeakPlateWidth As Decimal
    Public Property PeakPlateWidth As Decimal
        Get
            Return _PeakPlateWidth
        End Get
        Set(value As Decimal)
            If Decimal.Equals(_PeakPlateWidth, value) Then Exit Property
            _PeakPlateWidth = value
            MyBase.NotifyPropertyChanged(NameOf(PeakPlateWidth))
        End Set
    End Property
    Private _FlangeClearanceGap As Decimal
    Public Property FlangeClearanceGap As Decimal
        Get
            Return _FlangeClearanceGap
        End Get
        Set(value As Decimal)
            If Decimal.Equals(_FlangeClearanceGap, value) Then Exit Property
            ' Negative gaps are floored at zero: assigning -3 stores 0, while assigning 4.5 stores
            ' 4.5. The equality test runs before the floor, so with 0 stored, assigning -3 writes
            ' 0 again and still notifies.
            If value < 0D Then value = 0D
            _FlangeClearanceGap = value
            MyBase.NotifyPropertyChanged(NameOf(FlangeClearanceGap))
        End Set
    End Property


    Private _ThicknessOffsetDifferenceRuleLength As Decimal
    ''' <summary>
    ''' The length and the offset of the same rule are stored separately. Setting one does not
    ''' adjust the other, and neither is range-checked.
    ''' </summary>
    Public Property ThicknessOffsetDifferenceRuleLength As Decimal
        Get
            Return _ThicknessOffsetDifferenceRuleLength
        End Get
        Set(value As Decimal)
            If Decimal.Equals(_ThicknessOffsetDifferenceRuleLength, value) Then Exit Property
            _ThicknessOffsetDifferenceRuleLength = value
            MyBase.NotifyPropertyChanged(NameOf(ThicknessOffsetDifferenceRuleLength))
        End Set
    End Property
    Private _ThicknessOffsetDifferenceRuleOffset As Decimal
    Public Property ThicknessOffsetDifferenceRuleOffset As Decimal
        Get
            Return _ThicknessOffsetDifferenceRuleOffset
        End Get
        Set(value As Decimal)
            If Decimal.Equals(_ThicknessOffsetDifferenceRuleOffset, value) Then Exit Property
            _ThicknessOffsetDifferenceRuleOffset = value
            MyBase.NotifyPropertyChanged(NameOf(ThicknessOffsetDifferenceRuleOffset))
        End Set
    End Property
    Private _CheckSymmetryMemberLengthDifference As Boolean
    ''' <summary>
    ''' CheckSymmetryMemberLengthDifference and CheckNonRedundantSymmetryMemberLengthDifference are
    ''' independent, and both may be on at once.
    ''' </summary>
    Public Property CheckSymmetryMemberLengthDifference As Boolean
        Get
            Return _CheckSymmetryMemberLengthDifference
        End Get
        Set(value As Boolean)
            If _CheckSymmetryMemberLengthDifference = value Then Exit Property
            _CheckSymmetryMemberLengthDifference = value
            MyBase.NotifyPropertyChanged(NameOf(CheckSymmetryMemberLengthDifference))
        End Set
    End Property
    Private _CheckNonRedundantSymmetryMemberLengthDifference As Boolean
    Public Property CheckNonRedundantSymmetryMemberLengthDifference As Boolean
        Get
            Return _CheckNonRedundantSymmetryMemberLengthDifference
        End Get
        Set(value As Boolean)
            If _CheckNonRedundantSymmetryMemberLengthDifference = value Then Exit Property
            _CheckNonRedundantSymmetryMemberLengthDifference = value
            MyBase.NotifyPropertyChanged(NameOf(CheckNonRedundantSymmetryMemberLengthDifference))
        End Set
    End Property
    Private _OpenIFCFile As Boolean
    Public Property OpenIFCFile As Boolean
        Get
            Return _OpenIFCFile
        End Get
        Set(value As Boolean)
            If _OpenIFCFile = value Then Exit Property
            _OpenIFCFile = value
            MyBase.NotifyPropertyChanged(NameOf(OpenIFCFile))
        End Set
    End Property

    Private _AutoUploadDesignExcelFile As Boolean
    Public Property AutoUploadDesignExcelFile As Boolean
        Get
            Return _AutoUploadDesignExcelFile
        End Get
        Set(value As Boolean)
            If _AutoUploadDesignExcelFile = value Then Exit Property
            _AutoUploadDesignExcelFile = value
            MyBase.NotifyPropertyChanged(NameOf(AutoUploadDesignExcelFile))
        End Set
    End Property

    Private _AngleBackmarkGroup As String
    Public Property AngleBackmarkGroup As String
        Get
            Return _AngleBackmarkGroup
        End Get
        Set(value As String)
            ' The first test compares the raw input, and the second compares after normalisation.
            ' A blank entry while DEFAULT_BACKMARK_GROUP is already stored therefore changes
            ' nothing and raises nothing.
            If String.Equals(_AngleBackmarkGroup, value, StringComparison.Ordinal) Then Exit Property
            ' Nothing, an empty string and whitespace-only text such as three spaces all become
            ' DEFAULT_BACKMARK_GROUP. The value is not checked against AngleBackmarkGroupsList, so
            ' any other text is kept.
            If String.IsNullOrWhiteSpace(value) Then value = DEFAULT_BACKMARK_GROUP
            ' VB's string <> treats Nothing as empty, but value cannot be blank after the line
            ' above, so this is a plain comparison with the stored text.
            If _AngleBackmarkGroup <> value Then
                _AngleBackmarkGroup = value
                MyBase.NotifyPropertyChanged(NameOf(AngleBackmarkGroup))
            End If
        End Set
    End Property

    Private _AngleBackmarkGroupsList As ObservableCollectionFast(Of String)
    Public Property AngleBackmarkGroupsList As ObservableCollectionFast(Of String)
        Get
            Return _AngleBackmarkGroupsList
        End Get
        Set(value As ObservableCollectionFast(Of String))
            If Object.Equals(_AngleBackmarkGroupsList, value) Then Exit Property
            ' Nothing is replaced by a new empty collection, so bound lists get an empty source
            ' instead of none. However, the field starts as Nothing and the first test uses
            ' Object.Equals, so assigning Nothing while the field is still Nothing exits early and
            ' leaves it Nothing.
            If value Is Nothing Then value = New ObservableCollectionFast(Of String)()
            _AngleBackmarkGroupsList = value
            MyBase.NotifyPropertyChanged(NameOf(AngleBackmarkGroupsList))
        End Set
    End Property


    Private _MemberFamilyAssignmentType As String
    Public Property MemberFamilyAssignmentType As String
        Get
            Return _MemberFamilyAssignmentType
        End Get
        Set(value As String)
            If String.Equals(_MemberFamilyAssignmentType, value, StringComparison.Ordinal) Then Exit Property
            ' Only two values survive: NOTAPPLICABLE is kept, and any other input becomes
            ' AUTO_DETECT_ITEM. With NOTAPPLICABLE stored, assigning some other entry stores
            ' AUTO_DETECT_ITEM and notifies. With AUTO_DETECT_ITEM already stored, the same
            ' assignment passes the first test but is stopped by the second.
            If value <> NOTAPPLICABLE Then value = AUTO_DETECT_ITEM
            If _MemberFamilyAssignmentType <> value Then
                _MemberFamilyAssignmentType = value
                MyBase.NotifyPropertyChanged(NameOf(MemberFamilyAssignmentType))
            End If
        End Set
    End Property

    Private _MemberFamilyAssignmentTypes As ObservableCollectionFast(Of String)
    Public Property MemberFamilyAssignmentTypes As ObservableCollectionFast(Of String)
        Get
            Return _MemberFamilyAssignmentTypes
        End Get
        Set(value As ObservableCollectionFast(Of String))
            If Object.Equals(_MemberFamilyAssignmentTypes, value) Then Exit Property
            ' A Nothing list is rebuilt with the two entries the MemberFamilyAssignmentType setter
            ' accepts, AUTO_DETECT_ITEM first, so a bound selector still offers both choices.
            If value Is Nothing Then value = New ObservableCollectionFast(Of String) From {AUTO_DETECT_ITEM, NOTAPPLICABLE}
            _MemberFamilyAssignmentTypes = value
            MyBase.NotifyPropertyChanged(NameOf(MemberFamilyAssignmentTypes))
        End Set
    End Property

    Private _ShowBackmarkLinesByDefault As Boolean
    Public Property ShowBackmarkLinesByDefault As Boolean
        Get
            Return _ShowBackmarkLinesByDefault
        End Get
        Set(value As Boolean)
            ' This flag is independent of ShowBackmarkLinesForAllMembers further down, and neither
            ' setter reads the other.
            If _ShowBackmarkLinesByDefault = value Then Exit Property
            _ShowBackmarkLinesByDefault = value
            MyBase.NotifyPropertyChanged(NameOf(ShowBackmarkLinesByDefault))
        End Set
    End Property

    Private _MirilioDiagnosticsEnabled As Boolean
    Public Property MirilioDiagnosticsEnabled As Boolean
        Get
            Return _MirilioDiagnosticsEnabled
        End Get
        Set(value As Boolean)
            If _MirilioDiagnosticsEnabled = value Then Exit Property
            _MirilioDiagnosticsEnabled = value
            ' The shared ConnectionSolving.DebugLog switch is set before PropertyChanged is
            ' raised, so a handler reacting to this property finds logging already on or off. The
            ' mirror happens only when this property's value changes. If DebugLog.IsEnabled is
            ' altered elsewhere, assigning the same value here does not bring it back into line.
            ConnectionSolving.DebugLog.IsEnabled = value
            MyBase.NotifyPropertyChanged(NameOf(MirilioDiagnosticsEnabled))
        End Set
    End Property

    Private _TeklaSteelList As List(Of Tekla.Structures.Catalogs.MaterialItem)
    ''' <summary>
    ''' List(Of T) raises no change events and does not override Equals. Replacing the list with
    ''' another instance notifies even when the items match, while adding to or clearing the
    ''' existing list notifies nobody.
    ''' </summary>
    Public Property TeklaSteelList As List(Of Tekla.Structures.Catalogs.MaterialItem)
        Get
            Return _TeklaSteelList
        End Get
        Set(value As List(Of Tekla.Structures.Catalogs.MaterialItem))
            If Object.Equals(_TeklaSteelList, value) Then Exit Property
            _TeklaSteelList = value
            MyBase.NotifyPropertyChanged(NameOf(TeklaSteelList))
        End Set
    End Property

    Private _TeklaProfileList As List(Of Tekla.Structures.Catalogs.ProfileItem)
    Public Property TeklaProfileList As List(Of Tekla.Structures.Catalogs.ProfileItem)
        Get
            Return _TeklaProfileList
        End Get
        Set(value As List(Of Tekla.Structures.Catalogs.ProfileItem))
            If Object.Equals(_TeklaProfileList, value) Then Exit Property
            _TeklaProfileList = value
            MyBase.NotifyPropertyChanged(NameOf(TeklaProfileList))
        End Set
    End Property

    Private _StubLegsList As List(Of Pat_IFC_Member)
    ''' <summary>
    ''' StubLegsList has the same List semantics as the catalog lists above: only replacing the
    ''' whole list is reported.
    ''' </summary>
    Public Property StubLegsList As List(Of Pat_IFC_Member)
        Get
            Return _StubLegsList
        End Get
        Set(value As List(Of Pat_IFC_Member))
            If Object.Equals(_StubLegsList, value) Then Exit Property
            _StubLegsList = value
            MyBase.NotifyPropertyChanged(NameOf(StubLegsList))
        End Set
    End Property


    Private _TowerIFCMembers As ObservableCollectionFast(Of Pat_IFC_Member)
    ''' <summary>
    ''' The setter replaces the reference and notifies. Unlike IFCMemberSearchNames, it does not
    ''' substitute an empty collection for Nothing.
    ''' </summary>
    Public Property TowerIFCMembers As ObservableCollectionFast(Of Pat_IFC_Member)
        Get
            Return _TowerIFCMembers
        End Get
        Set(value As ObservableCollectionFast(Of Pat_IFC_Member))
            If Object.Equals(_TowerIFCMembers, value) Then Exit Property
            _TowerIFCMembers = value
            MyBase.NotifyPropertyChanged(NameOf(TowerIFCMembers))
        End Set
    End Property

    Private _IsFlangeMeshEnabled As Boolean
    ''' <summary>
    ''' The flange mesh and wireframe switches are stored independently, so both can be on together.
    ''' </summary>
    Public Property IsFlangeMeshEnabled As Boolean
        Get
            Return _IsFlangeMeshEnabled
        End Get
        Set(value As Boolean)
            If _IsFlangeMeshEnabled = value Then Exit Property
            _IsFlangeMeshEnabled = value
            MyBase.NotifyPropertyChanged(NameOf(IsFlangeMeshEnabled))
        End Set
    End Property

    Private _IsWireframeEnabled As Boolean
    Public Property IsWireframeEnabled As Boolean
        Get
            Return _IsWireframeEnabled
        End Get
        Set(value As Boolean)
            If _IsWireframeEnabled = value Then Exit Property
            _IsWireframeEnabled = value
            MyBase.NotifyPropertyChanged(NameOf(IsWireframeEnabled))
        End Set
    End Property


    Private _ShowBoltHoleMarkers As Boolean
    Public Property ShowBoltHoleMarkers As Boolean
        Get
            Return _ShowBoltHoleMarkers
        End Get
        Set(value As Boolean)
            If _ShowBoltHoleMarkers <> value Then
                _ShowBoltHoleMarkers = value
                MyBase.NotifyPropertyChanged(NameOf(ShowBoltHoleMarkers))
            End If
        End Set
    End Property


    Private _BackmarkSideMode As String
    Public Property BackmarkSideMode As String
        Get
            Return _BackmarkSideMode
        End Get
        Set(value As String)
            If String.Equals(_BackmarkSideMode, value, StringComparison.Ordinal) Then Exit Property
            ' Any value other than PLANE_NAME_TOP in some letter case becomes PLANE_NAME_BOTTOM,
            ' including Nothing and misspellings. A match on PLANE_NAME_TOP stores the constant
            ' itself, so a differently cased input is saved with the constant's casing.
            Dim candidate As String = If(String.Equals(value, PLANE_NAME_TOP, StringComparison.OrdinalIgnoreCase), PLANE_NAME_TOP, PLANE_NAME_BOTTOM)
            ' This second test stops a notification when the input differed only in case, or was
            ' other text that maps to the value already stored.
            If _BackmarkSideMode <> candidate Then
                _BackmarkSideMode = candidate
                MyBase.NotifyPropertyChanged(NameOf(BackmarkSideMode))
            End If
        End Set
    End Property

    Private _ShowBackmarkLinesForAllMembers As Boolean
    Public Property ShowBackmarkLinesForAllMembers As Boolean
        Get
            Return _ShowBackmarkLinesForAllMembers
        End Get
        Set(value As Boolean)
            If _ShowBackmarkLinesForAllMembers <> value Then
                _ShowBackmarkLinesForAllMembers = value
                MyBase.NotifyPropertyChanged(NameOf(ShowBackmarkLinesForAllMembers))
            End If
        End Set
    End Property

    Private _HideRedundantsInIFCViewer As Boolean
    ''' <summary>
    ''' The setter only stores and announces the flag. It does not refilter TowerIFCMembers.
    ''' </summary>
    Public Property HideRedundantsInIFCViewer As Boolean
        Get
            Return _HideRedundantsInIFCViewer
        End Get
        Set(value As Boolean)
            If _HideRedundantsInIFCViewer <> value Then
                _HideRedundantsInIFCViewer = value
                MyBase.NotifyPropertyChanged(NameOf(HideRedundantsInIFCViewer))
            End If
        End Set
    End Property
    Private _IFCMemberSearchText As String
    Public Property IFCMemberSearchText As String
        Get
            Return _IFCMemberSearchText
        End Get
        Set(value As String)
            If String.Equals(_IFCMemberSearchText, value, StringComparison.Ordinal) Then Exit Property
            ' Nothing is turned into an empty string, so after a real change the stored text is a
            ' string rather than Nothing.
            Dim candidate As String = If(value, String.Empty)
            ' VB's string <> treats Nothing and an empty string as equal. While the field still
            ' holds its initial Nothing, assigning an empty string stores nothing and raises
            ' nothing. The field stays Nothing until some non-empty text arrives.
            If _IFCMemberSearchText <> candidate Then
                _IFCMemberSearchText = candidate
                NotifyPropertyChanged(NameOf(IFCMemberSearchText))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other collection fields, this one is created together with the object, so it
    ''' starts as an empty collection rather than Nothing. The setter below keeps it that way by
    ''' replacing Nothing with a new empty collection.
    ''' </summary>
    Private _IFCMemberSearchNames As New ObservableCollectionFast(Of String)
    Public Property IFCMemberSearchNames As ObservableCollectionFast(Of String)
        Get
            Return _IFCMemberSearchNames
        End Get
        Set(value As ObservableCollectionFast(Of String))
            If Object.Equals(_IFCMemberSearchNames, value) Then Exit Property
            If value Is Nothing Then value = New ObservableCollectionFast(Of String)
            _IFCMemberSearchNames = value
            NotifyPropertyChanged(NameOf(IFCMemberSearchNames))
        End Set
    End Property
    Private _SelectedFlangeMesh As MeshGeometryModel3D
    Public Property SelectedFlangeMesh As MeshGeometryModel3D
        Get
            Return _SelectedFlangeMesh
        End Get
        Set(value As MeshGeometryModel3D)
            If Object.Equals(_SelectedFlangeMesh, value) Then Exit Property
            _SelectedFlangeMesh = value
            MyBase.NotifyPropertyChanged(NameOf(SelectedFlangeMesh))
        End Set
    End Property

    Public Property SelectedIFCMember As Pat_IFC_Member
        Get
            Return _SelectedIFCMember
        End Get
        Set(value As Pat_IFC_Member)
            If Object.Equals(_SelectedIFCMember, value) Then Exit Property
            _SelectedIFCMember = value
            ' Changing the selection also refreshes SelectedIFCMemberLengthText, and that
            ' property's notification fires before this one. A handler listening to
            ' SelectedIFCMember therefore already sees the matching length text.
            If _SelectedIFCMember Is Nothing Then
                SelectedIFCMemberLengthText = String.Empty
            Else
                ' The length in millimetres is read once per selection change. Later edits to the
                ' same member's end points do not update the text until a different member is
                ' selected, because reselecting the same member is stopped by the guard above.
                Dim lenMM As Decimal = _SelectedIFCMember.GetEndpointLengthMillimeters()
                ' Only positive lengths are shown. A member measuring 1250.5 gives that number
                ' formatted with FORMATNUMBER, while 0 or a negative result gives an empty string,
                ' the same as having no selection.
                SelectedIFCMemberLengthText = If(lenMM > 0D, lenMM.ToString(FORMATNUMBER), String.Empty)
            End If
            NotifyPropertyChanged(NameOf(SelectedIFCMember))
        End Set
    End Property

    Private _SelectedIFCMemberLengthText As String
    Public Property SelectedIFCMemberLengthText As String
        Get
            Return _SelectedIFCMemberLengthText
        End Get
        Set(value As String)
            If String.Equals(_SelectedIFCMemberLengthText, value, StringComparison.Ordinal) Then Exit Property
            ' Nothing is stored as an empty string. As with IFCMemberSearchText, VB's <> treats
            ' Nothing and an empty string as equal, so clearing text that is still in its initial
            ' Nothing state raises nothing.
            Dim candidate As String = If(value, String.Empty)
            If _SelectedIFCMemberLengthText <> candidate Then
                _SelectedIFCMemberLengthText = candidate
                NotifyPropertyChanged(NameOf(SelectedIFCMemberLengthText))
            End If
        End Set
    End Property

    Private _IFCConnectionMoveOffsetMillimeters As Decimal
    Public Property IFCConnectionMoveOffsetMillimeters As Decimal
        Get
            Return _IFCConnectionMoveOffsetMillimeters
        End Get
        Set(value As Decimal)
            If Decimal.Equals(_IFCConnectionMoveOffsetMillimeters, value) Then Exit Property
            ' Decimal.Compare repeats the numeric test already made by Decimal.Equals, so once the
            ' first test lets a value through, this one does too. Both ignore scale, so assigning
            ' 5.0 when 5 is stored changes nothing.
            If Decimal.Compare(_IFCConnectionMoveOffsetMillimeters, value) <> 0 Then
                _IFCConnectionMoveOffsetMillimeters = value
                MyBase.NotifyPropertyChanged(NameOf(IFCConnectionMoveOffsetMillimeters))
            End If
        End Set
    End Property

    Private _AngleTypesList As ObservableCollectionFast(Of String)
    ''' <summary>
    ''' Angle types and sections are kept as separate lists. Replacing one does not rebuild or
    ''' filter the other.
    ''' </summary>
    Public Property AngleTypesList As ObservableCollectionFast(Of String)
        Get
            Return _AngleTypesList
        End Get
        Set(value As ObservableCollectionFast(Of String))
            If Object.Equals(_AngleTypesList, value) Then Exit Property
            _AngleTypesList = value
            MyBase.NotifyPropertyChanged(NameOf(AngleTypesList))
        End Set
    End Property


    Private _AngleSectionsList As ObservableCollectionFast(Of String)
    Public Property AngleSectionsList As ObservableCollectionFast(Of String)
        Get
            Return _AngleSectionsList
        End Get
        Set(value As ObservableCollectionFast(Of String))
            If Object.Equals(_AngleSectionsList, value) Then Exit Property
            _AngleSectionsList = value
            MyBase.NotifyPropertyChanged(NameOf(AngleSectionsList))
        End Set
    End Property

    Private _AllAngleProfilesList As ObservableCollectionFast(Of AnglesDB)
    ''' <summary>
    ''' These are whole profile records, unlike the string lists above. Nothing is accepted and
    ''' stored as given.
    ''' </summary>
    Public Property AllAngleProfilesList As ObservableCollectionFast(Of AnglesDB)
        Get
            Return _AllAngleProfilesList
        End Get
        Set(value As ObservableCollectionFast(Of AnglesDB))
            If Object.Equals(_AllAngleProfilesList, value) Then Exit Property
            _AllAngleProfilesList = value
            MyBase.NotifyPropertyChanged(NameOf(AllAngleProfilesList))
        End Set
    End Property

    Private _DesignGroupsList As ObservableCollectionFast(Of DesignGroup)
    Public Property DesignGroupsList As ObservableCollectionFast(Of DesignGroup)
        Get
            Return _DesignGroupsList
        End Get
        Set(value As ObservableCollectionFast(Of DesignGroup))
            If Object.Equals(_DesignGroupsList, value) Then Exit Property
            _DesignGroupsList = value
            MyBase.NotifyPropertyChanged(NameOf(DesignGroupsList))
        End Set
    End Property
    ''' <summary>
    ''' Replacing the slope list notifies, while row-level changes are reported by the
    ''' ObservableCollection itself. A new instance with the same rows still counts as a change,
    ''' because ObservableCollection does not override Equals.
    ''' </summary>
    Public Property SlopesList As ObservableCollection(Of SlopeGrid)
        Get
            Return _SlopesList
        End Get
        Set(value As ObservableCollection(Of SlopeGrid))
            If Object.Equals(_SlopesList, value) Then Exit Property
            _SlopesList = value
            MyBase.NotifyPropertyChanged(NameOf(SlopesList))
        End Set
    End Property
End Class
End Namespace
