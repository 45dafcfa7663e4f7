Imports System.Collections.ObjectModel
Imports AlreTor
Imports PatGen

Namespace BelneRex
''' <summary>
''' Members of MainViewModel that MainWindow uses.
''' </summary>
Partial Public Class MainViewModel

    ' Plane and panel type names MainWindow compares the panels with; the cross-arm sides are the
    ' side names the clearance drawing passes (CrossArmTypes).
    Public Const CrossArmLeft As String = "Left"
    Public Const CrossArmRight As String = "Right"
    Public Const CrossArmFront As String = "Front"
    Public Const CrossArmBack As String = "Back"
    Public Const BSegment As String = "BSegment"
    Public Const PYLON As String = "Pylon"

    Public NotInheritable Class bodyPanel
        Private Sub New()
        End Sub
        Public Const PBPS As String = "PBPS"
        Public Const BSEGMENT As String = "BSegment"
    End Class

    ''' <summary>Name prefix and tag of the temporary node markers of a body-node pick.</summary>
    Public ReadOnly Property TempBodyNodeName As String = "TempBodyNode_"
    Public ReadOnly Property TempBodyNodeTag As String = "BelneRex.TempBodyNode"

    ''' <summary>Captions and tool tips of MainWindow.xaml's clearance rows (plain texts from their names).</summary>
    Public ReadOnly Property UI_Clearance As String = "Clearance"
    Public ReadOnly Property UI_ClearanceIDTT As String = "Clearance ID"
    Public ReadOnly Property UI_C1Ph As String = "C1 Ph"
    Public ReadOnly Property UI_C1PhTT As String = "C1 Ph"
    Public ReadOnly Property UI_C2Ph As String = "C2 Ph"
    Public ReadOnly Property UI_C3Ph As String = "C3 Ph"
    Public ReadOnly Property UI_UsePilot As String = "Use pilot"
    Public ReadOnly Property UI_UsePilotTT As String = "Use pilot"
    Public ReadOnly Property UI_VLoad As String = "V load"
    Public ReadOnly Property UI_VLoadTT As String = "V load"

    ''' <summary>The design workbook whose Mirilio inputs are open (closed on New, Open and Close).</summary>
    Public Property DesignWorkbookName As String = String.Empty

    ''' <summary>
    ''' Recomputes the slope angles of every slope from its bottom and top web sizes over the height
    ''' it uses: web thickness gives the transverse angle, web length the longitudinal one (radians).
    ''' </summary>
    Public Sub CalculateSlops()
        For Each slope In SlopesList
            If slope Is Nothing OrElse slope.UsedHeight <= 0 Then Continue For
            slope.TranSlopeAngle = CDec(Math.Atan2((slope.BottomWebThickness - slope.TopWebThickness) / 2, CDbl(slope.UsedHeight)))
            slope.LongSlopeAngle = CDec(Math.Atan2((slope.BottomWebLength - slope.TopWebLength) / 2, CDbl(slope.UsedHeight)))
        Next
    End Sub

    Partial Public Class PanelGrid
        ''' <summary>Gusset length at the arm root; arm nodes below twice this height are not offered for attachment.</summary>
        Public Property GussetLength As Decimal

        ''' <summary>Position of the cross arm this panel carries in the tower's arm list.</summary>
        Public Property ArmIndex As Integer

        ''' <summary>Set when the panel was taken out of its slope.</summary>
        Public Property IsRemoved As Boolean

        ' Name fragments of the panel's level nodes the node pick lists are filtered by.
        Public ReadOnly Property VLevel As String = "V"
        Public ReadOnly Property Top As String = "T"
        Public ReadOnly Property TopVert As String = "TV"

        ''' <summary>The panel's place as zero-based tower (slope) and panel indexes, read from its one-based
        ''' slope,panel Location; Nothing when Location holds no such place.</summary>
        Public ReadOnly Property GetBoxAsPanel As PanelBox
            Get
                Dim parts As String() = If(Location, String.Empty).Split(En_Comm.ENDk.ToCharArray())
                Dim towerNo, panelNo As Integer
                If parts.Length < 2 OrElse Not Integer.TryParse(parts(0).Trim(), towerNo) OrElse Not Integer.TryParse(parts(1).Trim(), panelNo) Then Return Nothing
                Return New PanelBox With {.TowerIndex = towerNo - 1, .PanelIndex = panelNo - 1}
            End Get
        End Property

        ''' <summary>ReadTowerWorkbook's drawing step: builds the panel's geometry from the library and renders it.</summary>
        Public Sub Draw_Panels()
            CreateGeometry(My.Settings.DefLibPath)
            Render = True
        End Sub
    End Class

    ''' <summary>A panel's place in the tower list (see PanelGrid.GetBoxAsPanel).</summary>
    Public NotInheritable Class PanelBox
        Public Property TowerIndex As Integer
        Public Property PanelIndex As Integer
    End Class

    ' Readable defaults and names the view model's settings fall back to (plain values from the names).
    Private Const DEFAULT_ARMTIPBENDLENGTH As String = "0"
    Private Const DEFAULT_BACKMARK_GROUP As String = "Default"
    Private Const NOTAPPLICABLE As String = "N/A"
    Private Const AUTO_DETECT_ITEM As String = "Auto Detect"
    Private Const PLANE_NAME_TOP As String = "Top"
    Private Const PLANE_NAME_BOTTOM As String = "Bottom"
    ''' <summary>Format of the selected member's length in millimetres.</summary>
    Private Const FORMATNUMBER As String = "0.##"

    ' Fields the constructor sets and no other piece declares.
    Private _isOptionEnabled As Boolean
    Private _clearanceGap As Decimal
    Private _memberFamilyNames As ObservableCollectionFast(Of String)
    Private _selectedMemberFamilyAssignment As String
    Private _selectedProfileName As String
    Private _profileNames As ObservableCollectionFast(Of String)
    Private _selectedMaterialName As String
    Private _flatRules As ObservableCollection(Of RuleCatalog.FlatRule)
    Private _selectedFlatRuleName As String
    Private _ruleStatusText As String
    Private _ruleFilterText As String
    Private _boltLibraryPath As String

    ''' <summary>Length units per metre shown: 1 in metric, feet per metre otherwise.</summary>
    Public ReadOnly Property LengthFactor As Decimal
        Get
            Return If(UnitSystem = Pat_Enums.UnitSystemEnum.Metric, 1D, 3.280839895D)
        End Get
    End Property

    Private _IFCCamera As HelixToolkit.Wpf.SharpDX.Camera
    ''' <summary>The camera of the IFC viewer (the main view has BaseViewModel.Camera).</summary>
    Public Property IFCCamera As HelixToolkit.Wpf.SharpDX.Camera
        Get
            Return _IFCCamera
        End Get
        Set(value As HelixToolkit.Wpf.SharpDX.Camera)
            _IFCCamera = value
            NotifyPropertyChanged(NameOf(IFCCamera))
        End Set
    End Property
End Class

''' <summary>Which release-note sections only the developer configuration shows.</summary>
Friend NotInheritable Class ReleaseSectionRules
    Private Sub New()
    End Sub
    Public Shared Function IsDeveloperSection(key As String) As Boolean
        Return key IsNot Nothing AndAlso key.IndexOf("Developer", StringComparison.OrdinalIgnoreCase) >= 0
    End Function
End Class

''' <summary>
''' The codes the grids' rows start from: ENc the empty code, ENDk the separator of a panel's
''' "slope,panel" location (the "," MainWindow splits Location with).
''' </summary>
Friend NotInheritable Class En_Comm
    Private Sub New()
    End Sub
    Public Const ENc As String = ""
    Public Const ENDk As String = ","
End Class

''' <summary>The empty entries a new tower combination and its levels start with.</summary>
Friend NotInheritable Class TowSymbols
    Private Sub New()
    End Sub
    Public Const EmptySiteName As String = ""
    Public Const EmptySlope As String = ""
    Public Const EmptyPanel As String = ""
    Public Const EmptyToBeDefined As String = "To be defined"
End Class
End Namespace
