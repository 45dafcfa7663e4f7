' Holds the backing state and bindable properties of the main view model: application flags such
' as save state, version and developer configuration, the incremental calculation settings, and
' the HelixToolkit SharpDX geometry, materials and text used for 3D viewing. Every setter shown
' compares the incoming value with the stored one, returns early when nothing changed, stores the
' value, and then calls NotifyPropertyChanged with a name taken from ResourceStrings rather than a
' literal. IsDevConfig and MirilioIncrementalCalculationMode together decide
' EffectiveMirilioIncrementalCalculationMode, which has no notification of its own, so both
' setters also raise the shared name ResourceStrings.aDy(). Two setters reach beyond their own
' field: IsSaveChanges rewrites Title, and IsDevConfig can rebuild Notes.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Windows.Media
Imports Resources2
Imports HelixToolkit.Wpf.SharpDX
Imports PatGen
Imports AlreTor
Imports AlreTor.Pat_Enums
Imports Tekla.Structures.Catalogs


Namespace BelneRex
    Partial Public Class MainViewModel
        Inherits BaseViewModel

#Region "Fields"
        ''' <summary>
        ''' Backs IsSaveChanges. Its value also decides whether Title carries the
        ''' ResourceStrings.aCo() text, because the setter appends that text when the flag turns
        ''' False and replaces it when the flag turns True.
        ''' </summary>
        Private _isSaveChanges As Boolean
        Private _isMirilioInputsDirty As Boolean
        Private _appVersion As String
        Private _isDevConfig As Boolean
        Private _isDevAvailable As Boolean
        ''' <summary>
        ''' Stored only after the MirilioIncrementalCalculationMode setter has mapped undeclared
        ''' enum values to Full, and holds the enum's zero value until the first set.
        ''' EffectiveMirilioIncrementalCalculationMode reads it through the property, and only while
        ''' IsDevConfig is True.
        ''' </summary>
        Private _mirilioIncrementalCalculationMode As IFCIncrementalCalculationMode
        ''' <summary>
        ''' Written through MirilioApplyCalculationSummary, whose setter puts ResourceStrings.c() in
        ''' place of Nothing before comparing and storing.
        ''' </summary>
        Private _mirilioApplyCalculationSummary As String
        Private _statusText As String
        Private _labelText1 As BillboardText3D
        Private _labelText2 As BillboardText3D
        Private _isLabelText1Visible As Boolean
        Private _isLabelText2Visible As Boolean
        Private _labelText3 As BillboardText3D
        Private _labelText4 As BillboardText3D
        Private _isLabelText3Visible As Boolean
        Private _isLabelText4Visible As Boolean
        Private _meshModels As ObservableCollectionFast(Of MeshGeometryModel3D)
        Private _jointErrorCircles As BillboardText3D
        Private _highlightPanelBounds As LineGeometry3D
        Private _slopeLines As LineGeometry3D
        Private _panelLines As LineGeometry3D
        Private _hangarLines As LineGeometry3D
        Private _strainPlateLines As LineGeometry3D
        Private _offsetPlanes As MeshGeometry3D
        Private _redMaterial As PhongMaterial
        Private _grayMaterial As PhongMaterial
        Private _goodSpheres As MeshGeometry3D
        Private _fullEmeraldMaterial As PhongMaterial
        Private _emeraldMaterial As PhongMaterial
        Private _badSpheres As MeshGeometry3D
        Private _fullRubyMaterial As PhongMaterial
        Private _rubyMaterial As PhongMaterial
        Private _conductorGeometry As MeshGeometry3D
        Private _chromeMaterial As PhongMaterial
        Private _insulatorLines As MeshGeometry3D
        Private _copperMaterial As PhongMaterial
        Private _alternatePanelLines As LineGeometry3D
        Private _panelBeamLines As LineGeometry3D
        Private _panelTrussLines As LineGeometry3D
        Private _viewGrid As LineGeometry3D
        Private _towerText As BillboardText3D
        Private _lineMaterial As LineMaterial
        Private _gridMaterial As LineMaterial
        Private _gridTransform As Windows.Media.Media3D.Transform3D
        Private _flag01 As Boolean
        Private _backgroundColor As Color
        Private _text01 As String
        Private _flag02 As Boolean
        Private _flag03 As Boolean
        Private _flag04 As Boolean
        Private _flag05 As Boolean
        Private _flag06 As Boolean
        Private _flag07 As Boolean
        Private _flag08 As Boolean
        Private _flag09 As Boolean
        Private _flag10 As Boolean
        Private _flag11 As Boolean
        Private _flag12 As Boolean
        Private _flag13 As Boolean
        Private _flag14 As Boolean
        Private _flag15 As Boolean
        Private _flag16 As Boolean
        Private _flag17 As Boolean
        Private _flag18 As Boolean
        Private _flag19 As Boolean
        Private _flag20 As Boolean
        Private _flag21 As Boolean
        Private _flag22 As Boolean
        Private _flag23 As Boolean
        Private _flag24 As Boolean
        Private _number01 As Integer
        Private _flag25 As Boolean
        Private _flag26 As Boolean
        Private _flag27 As Boolean
        Private _flag28 As Boolean
        Private _flag29 As Boolean
        Private _flag30 As Boolean
        Private _flag31 As Boolean
        Private _text02 As String
        Private _flag32 As Boolean
        Private _flag33 As Boolean
        Private _flag34 As Boolean
        Private _flag35 As Boolean
        Private _flag36 As Boolean
        Private _flag37 As Boolean
        Private _flag38 As Boolean
        Private _flag39 As Boolean
        Private _flag40 As Boolean
        Private _value01 As Decimal
        Private _number02 As Integer
        Private _value02 As Decimal
        Private _value03 As Decimal
        Private _text03 As String
        Private _circuits As ObservableCollection(Of Pat_Arm.Circuit)
        Private _clearances As ObservableCollection(Of Pat_Arm.Clearance)
        Private _selectedClearance As Pat_Arm.Clearance
        Private _stringItems01 As ObservableCollection(Of String)
        Private _flag41 As Boolean
        Private _text04 As String
        Private _text05 As String
        Private _text06 As String
        Private _flag42 As Boolean
        Private _flag43 As Boolean
        Private _flag44 As Boolean
        Private _flag45 As Boolean
        Private _flag46 As Boolean
        Private _number03 As Integer
        Private _flag47 As Boolean
        Private _flag48 As Boolean
        Private _flag49 As Boolean
        Private _flag50 As Boolean
        Private _text07 As String
        Private _value04 As Decimal
        Private _value05 As Decimal
        Private _value06 As Decimal
        Private _value07 As Decimal
        Private _value08 As Decimal
        Private _flag51 As Boolean
        Private _flag52 As Boolean
        Private _flag53 As Boolean
        Private _flag54 As Boolean
        Private _text08 As String
        Private _stringList01 As ObservableCollectionFast(Of String)
        Private _text09 As String
        Private _stringList02 As ObservableCollectionFast(Of String)
        Private _flag55 As Boolean
        Private _flag56 As Boolean
        Private _ifcMembers As ObservableCollectionFast(Of Pat_IFC_Member)
        Private _materialItems As List(Of MaterialItem)
        Private _profileItems As List(Of ProfileItem)
        Private _allIfcMembers As List(Of Pat_IFC_Member)
        Private _flag57 As Boolean
        Private _flag58 As Boolean
        Private _flag59 As Boolean
        Private _text10 As String
        Private _flag60 As Boolean
        Private _flag61 As Boolean
        Private _text11 As String
        Private _stringList03 As ObservableCollectionFast(Of String)
        Private _selectedIfcMember As Pat_IFC_Member
        Private _text12 As String
        Private _value09 As Decimal
        Private _selectedMeshModel As MeshGeometryModel3D
        Private _stringList04 As ObservableCollectionFast(Of String)
        Private _stringList05 As ObservableCollectionFast(Of String)
        Private _anglesDb As ObservableCollectionFast(Of AnglesDB)
        Private _designGroups As ObservableCollectionFast(Of DesignGroup)
        Private _towCombsList As ObservableCollection(Of TowCombGrid)
        Private _extnSlopeNamesList As ObservableCollection(Of String)
        Private _bodyPanelNamesList As ObservableCollection(Of String)
        Private _crossarmsNamesList As ObservableCollection(Of String)
        Private _inclinedPeakNamesList As ObservableCollection(Of String)
        Private _extensionsNamesList As ObservableCollection(Of String)
        Private _beamPanelsNamesList As ObservableCollection(Of String)
        Private _legExtensionsCodesList As ObservableCollection(Of String)
        Private _allExtnCodesList As ObservableCollection(Of String)
        Private _slopesList As ObservableCollection(Of SlopeGrid)
        ''' <summary>
        ''' cbSlopesGridRow, cbTowCombGridRow and cbPCopyGrid are public fields with no property
        ''' wrapper. Assigning them calls no NotifyPropertyChanged, so nothing is announced when
        ''' they are reassigned.
        ''' </summary>
        Public cbSlopesGridRow As SlopeGrid
        Private _extnSlopesList As ObservableCollection(Of SlopeGrid)
        Private _extnPanelsList As ObservableCollection(Of PanelGrid)
        Private _legCombsList As ObservableCollection(Of LegCombGrid)
        Public cbTowCombGridRow As TowCombGrid
        Private _fullBodyPanelNamesList As ObservableCollectionFast(Of PanelsInfo)
        Public cbPCopyGrid As PanelGrid
        Private _fullCrossarmsNamesList As ObservableCollectionFast(Of PanelsInfo)
        Private _fullNonDiaPanelNames As ObservableCollectionFast(Of PanelsInfo)
        Private _fullInclinedPeakNamesList As ObservableCollectionFast(Of PanelsInfo)
        Private _fullExtensionsNamesList As ObservableCollectionFast(Of PanelsInfo)
        Private _fullBeamPanelsNamesList As ObservableCollectionFast(Of PanelsInfo)
        Private _slopeCount As Integer
        Private _extnSlopeCount As Integer
        Private _extnPanelCount As Integer
        Private _legCombCount As Integer
        Private _towCombCount As Integer
        Private _withRedundants As Boolean
        Private _includePLSInsulators As Boolean
        Private _isContinousRed As Boolean
        Private _unitSystem As UnitSystemEnum
        Private _usePanelCG As Boolean
        Private _towerShape As String
        Private _dimensionType As String
        Private _towCombSelected As TowCombGrid
        Private _clearanceCheck As Boolean
        Private _withExtensions As Boolean
        Private _nonDiaPanelNames As ObservableCollection(Of String)
        Private _cmbLeftBodyNodes As ObservableCollection(Of Pat_Node)
        Private _cmbRightBodyNodes As ObservableCollection(Of Pat_Node)
        Private _cmbBackBodyNodes As ObservableCollection(Of Pat_Node)
        Private _cmbFrontBodyNodes As ObservableCollection(Of Pat_Node)
        Private _cmbLCAIPNodes As ObservableCollection(Of Pat_Node)
        Private _cmbRCAIPNodes As ObservableCollection(Of Pat_Node)
        Private _cmbBCAIPNodes As ObservableCollection(Of Pat_Node)
        Private _cmbFCAIPNodes As ObservableCollection(Of Pat_Node)
        Private _cmbLCAInsulatorNodes As ObservableCollection(Of Pat_Node)
        Private _cmbRCAInsulatorNodes As ObservableCollection(Of Pat_Node)
        Private _cmbBCAInsulatorNodes As ObservableCollection(Of Pat_Node)
        Private _cmbFCAInsulatorNodes As ObservableCollection(Of Pat_Node)
        Private _cmbHorzInsulatorNodes As ObservableCollection(Of Pat_Node)
        Private _cmbLCAVInsulatorNodes As ObservableCollection(Of Pat_Node)
        Private _cmbRCAVInsulatorNodes As ObservableCollection(Of Pat_Node)
        Private _cmbBCAVInsulatorNodes As ObservableCollection(Of Pat_Node)
        Private _cmbFCAVInsulatorNodes As ObservableCollection(Of Pat_Node)
        Private _cmbHorzVInsulatorNodes As ObservableCollection(Of Pat_Node)
        Private _cmbLCAYInsulatorNodes As ObservableCollection(Of Pat_Node)
        Private _cmbRCAYInsulatorNodes As ObservableCollection(Of Pat_Node)
        Private _cmbBCAYInsulatorNodes As ObservableCollection(Of Pat_Node)
        Private _cmbFCAYInsulatorNodes As ObservableCollection(Of Pat_Node)
        Private _cmbHorzYInsulatorNodes As ObservableCollection(Of Pat_Node)
        Private _isLeftWindEnabled As Boolean
        Private _isRightWindEnabled As Boolean
        Private _isBackWindEnabled As Boolean
        Private _isFrontWindEnabled As Boolean
        Private _showTranLongModel As Boolean
        Private _isLeftCANameSelected As Boolean
        Private _isRightCANameSelected As Boolean
        Private _isBackCANameSelected As Boolean
        Private _isFrontCANameSelected As Boolean
        Private _isLeftIPWindEnabled As Boolean
        Private _isRightIPWindEnabled As Boolean
        Private _isLeftCAIPWindEnabled As Boolean
        Private _isRightCAIPWindEnabled As Boolean
        Private _isBackCAIPWindEnabled As Boolean
        Private _isFrontCAIPWindEnabled As Boolean
        Private _aiPanelData As ObservableCollection(Of AI_Panel_Data)
        Private _isBusy As Boolean
        Private _lengthUnitSuffix As String
        Private _pageTitle As String
        Private _extnPanelSelected As PanelGrid
        Private _cmbExtnBodySlopeNodes As ObservableCollection(Of Pat_Node)
        Private _cmbBodySlopeNodes As ObservableCollection(Of Pat_Node)
        ''' <summary>
        ''' Kept apart from _unitSystem, so the unit system recorded for the current input file can
        ''' differ from the one held in _unitSystem.
        ''' </summary>
        Private _currentInputFileUnitSystem As UnitSystemEnum
        Private _cmbWindCorners As ObservableCollection(Of String)
        Private _cmbShapeValues As ObservableCollection(Of String)
        Private _cmbDimensionValues As ObservableCollection(Of String)
        Private _cmbWindLoad As ObservableCollection(Of String)
        Private _cmbMinUpliftLoad As ObservableCollection(Of String)
        Private _notes As ObservableCollection(Of ReleaseNoteDisplay)
        ''' <summary>
        ''' The rules file name is a Const, so it is the same for every instance and cannot change
        ''' at run time. Using a different rules file means editing this literal.
        ''' </summary>
        Private Const _embeddedRulesFileName As String = "IFCDetailingRules.json"
        ''' <summary>
        ''' _catalogView, _rules, _rulesView and _selectedRule hold the rule catalog state.
        ''' _rulesView is typed as ICollectionView, the WPF interface that adds filtering, sorting
        ''' and a current-item position over a source collection.
        ''' </summary>
        Private _catalogView As RuleCatalog.CatalogView
        Private _rules As ObservableCollection(Of RuleCatalog.FlatRule)
        Private _rulesView As ICollectionView
        Private _text13 As String
        Private _selectedRule As RuleCatalog.FlatRule
        Private _number04 As Integer
        Private _text14 As String
        Private _flag62 As Boolean
        Private _text15 As String
        Private _text16 As String
        Private _flag63 As Boolean
        Private _boltLibrary As BoltParameterLibrary
        ''' <summary>
        ''' Because the field is ReadOnly, its reference can be assigned only in a declaration or
        ''' constructor, so the collection object stays the same for the instance's lifetime. Items
        ''' can still be added or removed, and anything holding the collection keeps seeing that
        ''' same instance.
        ''' </summary>
        Private ReadOnly _boltLibraryItems As ObservableCollection(Of TglbLibrary)
        Private _dependencyExpansion As IFCDependencyExpansionSnapshot
        Private _dependencyGraphStatus As String
#End Region

#Region "Properties: Special"
        ''' <summary>
        ''' These four brushes are Public Shared fields, so one brush object of each colour is
        ''' shared by every MainViewModel and by everything that references it. They are not
        ''' ReadOnly, so reassigning one replaces it for all instances, and changing a brush's Color
        ''' changes it everywhere it is used.
        ''' </summary>
        Public Shared DefaultBtnColor As SolidColorBrush = New SolidColorBrush(Color.FromRgb(247, 247, 247))
        Public Shared BlackColor As SolidColorBrush = New SolidColorBrush(Color.FromRgb(0, 0, 0))
        Public Shared WhiteColor As SolidColorBrush = New SolidColorBrush(Color.FromRgb(255, 255, 255))
        Public Shared GreenColor As SolidColorBrush = New SolidColorBrush(Color.FromRgb(96, 169, 23))

        ''' <summary>
        ''' Built once per type from 34 ResourceStrings lookups, and as a HashSet it collapses any
        ''' duplicate values into one entry. StringComparer.Ordinal makes membership exact and
        ''' case-sensitive, so a name matches only if its characters are identical to a stored
        ''' string. The set includes ResourceStrings.aDv() and aDV(), the names that IsDevConfig and
        ''' MirilioIncrementalCalculationMode raise for themselves.
        ''' </summary>
        Private Shared ReadOnly _validPropertyNames As New HashSet(Of String)(StringComparer.Ordinal) From {
            ResourceStrings.aDG(), ResourceStrings.aDg(), ResourceStrings.aDH(), ResourceStrings.aDh(),
            ResourceStrings.aDI(), ResourceStrings.aDi(), ResourceStrings.aDJ(), ResourceStrings.aDj(),
            ResourceStrings.aDK(), ResourceStrings.aDk(), ResourceStrings.aDL(), ResourceStrings.aDl(),
            ResourceStrings.aDM(), ResourceStrings.aDm(), ResourceStrings.aDN(), ResourceStrings.aDn(),
            ResourceStrings.aDO(), ResourceStrings.aDo(), ResourceStrings.aDP(), ResourceStrings.aDp(),
            ResourceStrings.aDQ(), ResourceStrings.aDq(), ResourceStrings.aDR(), ResourceStrings.aDr(),
            ResourceStrings.aDS(), ResourceStrings.aDs(), ResourceStrings.aDT(), ResourceStrings.aDt(),
            ResourceStrings.aDU(), ResourceStrings.aDu(), ResourceStrings.aDV(), ResourceStrings.aDv(),
            ResourceStrings.k(), ResourceStrings.aDW()}
#End Region

#Region "Properties: Interface"
        Public Property IsSaveChanges As Boolean
            Get
                Return _isSaveChanges
            End Get
            Set(value As Boolean)
                ' This early return does more than skip a redundant notification. Without it,
                ' setting False twice would append ResourceStrings.aCo() to Title a second time.
                If _isSaveChanges = value Then Return
                _isSaveChanges = value
                NotifyPropertyChanged(ResourceStrings.aDw())
                ' The property's own name is raised before Title is rewritten. Worked example:
                ' with Title "T" and the flag True, setting False gives "T" followed by the
                ' ResourceStrings.aCo() text. Setting True again runs Replace, which swaps every
                ' occurrence of that text in Title for ResourceStrings.c(), not just a trailing
                ' one.
                Title = If(_isSaveChanges, Title.Replace(ResourceStrings.aCo(), ResourceStrings.c()), Title + ResourceStrings.aCo())
            End Set
        End Property
        ''' <summary>
        ''' A plain flag that raises ResourceStrings.aDX(); unlike IsSaveChanges, setting it touches
        ''' no other property.
        ''' </summary>
        Public Property IsMirilioInputsDirty As Boolean
            Get
                Return _isMirilioInputsDirty
            End Get
            Set(value As Boolean)
                If _isMirilioInputsDirty = value Then Return
                _isMirilioInputsDirty = value
                NotifyPropertyChanged(ResourceStrings.aDX())
            End Set
        End Property
        Public Property AppVersion As String
            Get
                Return _appVersion
            End Get
            Set(value As String)
                ' The ordinal comparison counts strings that differ only in case or in
                ' culture-equivalent forms as different. String.Equals treats Nothing as equal
                ' only to Nothing, so moving between Nothing and any string is reported as a
                ' change.
                If String.Equals(_appVersion, value, StringComparison.Ordinal) Then Return
                _appVersion = value
                NotifyPropertyChanged(ResourceStrings.aDx())
            End Set
        End Property
        Public Property IsDevAvailable As Boolean
            Get
                Return _isDevAvailable
            End Get
            Set(value As Boolean)
                If _isDevAvailable = value Then Return
                _isDevAvailable = value
                NotifyPropertyChanged(ResourceStrings.aDY())
            End Set
        End Property

        Public Property IsDevConfig As Boolean
            Get
                Return _isDevConfig
            End Get
            Set(value As Boolean)
                ' This uses an If block instead of the early Return of the neighbouring setters,
                ' with the same effect: nothing below runs when the value is unchanged.
                If _isDevConfig <> value Then
                    _isDevConfig = value
                    NotifyPropertyChanged(ResourceStrings.aDv())
                    ' The same name is raised by the MirilioIncrementalCalculationMode setter. Both
                    ' inputs of EffectiveMirilioIncrementalCalculationMode report through it.
                    NotifyPropertyChanged(ResourceStrings.aDy())
                    ' Notes is rebuilt from LoadEmbeddedReleaseNotes only when _notes already
                    ' holds a collection, so toggling IsDevConfig before the notes exist does not
                    ' cause a first load. The new value is assigned through the Notes property,
                    ' not written to the field directly.
                    If _notes IsNot Nothing Then Notes = LoadEmbeddedReleaseNotes()
                End If
            End Set
        End Property

        Public Property MirilioIncrementalCalculationMode As IFCIncrementalCalculationMode
            Get
                Return _mirilioIncrementalCalculationMode
            End Get
            Set(value As IFCIncrementalCalculationMode)
                ' The first check compares the raw incoming value, so an unchanged mode never
                ' reaches the Enum.IsDefined call.
                If _mirilioIncrementalCalculationMode = value Then Return

                ' Enum.IsDefined accepts only values equal to a declared member. An arbitrary cast
                ' number, or a combination of members that is not itself declared, becomes Full
                ' and is never stored as given.
                Dim newMode = If([Enum].IsDefined(GetType(IFCIncrementalCalculationMode), value), value, IFCIncrementalCalculationMode.Full)
                ' The second check compares after coercion. Example: if 99 were not a declared
                ' member and the stored mode is Full, newMode is Full and the setter returns with
                ' no notification. If the stored mode is some other member, it becomes Full and
                ' both names are raised.
                If _mirilioIncrementalCalculationMode = newMode Then Return

                _mirilioIncrementalCalculationMode = newMode
                NotifyPropertyChanged(ResourceStrings.aDV())
                ' IsDevConfig raises this same name as well.
                ' EffectiveMirilioIncrementalCalculationMode reads both IsDevConfig and this
                ' property, so a change to either one is announced.
                NotifyPropertyChanged(ResourceStrings.aDy())
            End Set
        End Property

        Public Property MirilioApplyCalculationSummary As String
            Get
                Return _mirilioApplyCalculationSummary
            End Get
            Set(value As String)
                ' The raw value is compared first. The next line turns Nothing into
                ' ResourceStrings.c(), and the second comparison stops a Nothing set from raising
                ' a notification when the stored text already equals that substitute.
                If String.Equals(_mirilioApplyCalculationSummary, value, StringComparison.Ordinal) Then Return

                Dim newValue = If(value, ResourceStrings.c())
                If String.Equals(_mirilioApplyCalculationSummary, newValue, StringComparison.Ordinal) Then Return

                _mirilioApplyCalculationSummary = newValue
                NotifyPropertyChanged(ResourceStrings.aDZ())
            End Set
        End Property

        ''' <summary>
        ''' This property is read-only and has no backing field or notification of its own. It
        ''' depends on the same inputs raised as ResourceStrings.aDy() by IsDevConfig and
        ''' MirilioIncrementalCalculationMode.
        ''' </summary>
        Friend ReadOnly Property EffectiveMirilioIncrementalCalculationMode As IFCIncrementalCalculationMode
            Get
                ' Worked cases: with IsDevConfig False the result is Full, whatever mode is
                ' stored. With IsDevConfig True it is the stored mode, which the setter has
                ' already limited to declared members. VB's If operator evaluates only the chosen
                ' branch, so MirilioIncrementalCalculationMode is read only in the True case.
                Return If(IsDevConfig, MirilioIncrementalCalculationMode, IFCIncrementalCalculationMode.Full)
            End Get
        End Property
#End Region

#Region "Properties: Tekla Viewing"
        ''' <summary>
        ''' Every property in this region uses the same guard. Equals(a, b) here is the shared
        ''' Object.Equals, which returns True when both are Nothing, False when only one is, and
        ''' otherwise calls the stored object's Equals. Assigning the same instance again therefore
        ''' raises nothing.
        ''' </summary>
        Public Property JointErrorCircles As BillboardText3D
            Get
                Return _jointErrorCircles
            End Get
            Set(value As BillboardText3D)
                If Equals(_jointErrorCircles, value) Then Return
                _jointErrorCircles = value
                NotifyPropertyChanged(ResourceStrings.aDz())
            End Set
        End Property

        ''' <summary>
        ''' Only a replaced value is reported. Changing data inside the current LineGeometry3D does
        ''' not pass through this setter, so a notification comes only from assigning a different
        ''' geometry object.
        ''' </summary>
        Public Property HighlightPanelBounds As LineGeometry3D
            Get
                Return _highlightPanelBounds
            End Get
            Set(value As LineGeometry3D)
                If Equals(_highlightPanelBounds, value) Then Return
                _highlightPanelBounds = value
                NotifyPropertyChanged(ResourceStrings.adA())
            End Set
        End Property
        ''' <summary>
        ''' SlopeLines, PanelLines, HangarLines and StrainPlateLines each have their own backing
        ''' field and notification name, so each can be replaced and announced independently of the
        ''' others.
        ''' </summary>
        Public Property SlopeLines As LineGeometry3D
            Get
                Return _slopeLines
            End Get
            Set(value As LineGeometry3D)
                If Equals(_slopeLines, value) Then Return
                _slopeLines = value
                NotifyPropertyChanged(ResourceStrings.ada())
            End Set
        End Property

        Public Property PanelLines As LineGeometry3D
            Get
                Return _panelLines
            End Get
            Set(value As LineGeometry3D)
                If Equals(_panelLines, value) Then Return
                _panelLines = value
                NotifyPropertyChanged(ResourceStrings.adB())
            End Set
        End Property
        Public Property HangarLines As LineGeometry3D
            Get
                Return _hangarLines
            End Get
            Set(value As LineGeometry3D)
                If Equals(_hangarLines, value) Then Return
                _hangarLines = value
                NotifyPropertyChanged(ResourceStrings.adb())
            End Set
        End Property

        Public Property StrainPlateLines As LineGeometry3D
            Get
                Return _strainPlateLines
            End Get
            Set(value As LineGeometry3D)
                If Equals(_strainPlateLines, value) Then Return
                _strainPlateLines = value
                NotifyPropertyChanged(ResourceStrings.adC())
            End Set
        End Property

        ''' <summary>
        ''' OffsetPlanes holds mesh geometry rather than lines, but the same rule applies: only
        ''' replacing the object is announced. Setting Nothing while a mesh is stored also counts as
        ''' a change.
        ''' </summary>
        Public Property OffsetPlanes As MeshGeometry3D
            Get
                Return _offsetPlanes
            End Get
            Set(value As MeshGeometry3D)
                If Equals(_offsetPlanes, value) Then Return
                _offsetPlanes = value

                NotifyPropertyChanged(ResourceStrings.adc())
            End Set
        End Property
        ''' <summary>
        ''' Materials are compared the same way, so assigning a material that Equals the current one
        ''' is ignored. Editing colours on the current PhongMaterial instance is not announced by
        ''' this setter.
        ''' </summary>
        Public Property RedMaterial As PhongMaterial
            Get
                Return _redMaterial
            End Get
            Set(value As PhongMaterial)
                If Equals(_redMaterial, value) Then Return
                _redMaterial = value
                NotifyPropertyChanged(ResourceStrings.adD())
            End Set
        End Property

        Public Property GrayMaterial As PhongMaterial
            Get
                Return _grayMaterial
            End Get
            Set(value As PhongMaterial)
                If Equals(_grayMaterial, value) Then Return
                _grayMaterial = value
                NotifyPropertyChanged(ResourceStrings.add())
            End Set
        End Property

        ''' <summary>
        ''' GoodSpheres and BadSpheres are separate mesh properties with distinct notification
        ''' names, so replacing one raises nothing for the other.
        ''' </summary>
        Public Property GoodSpheres As MeshGeometry3D
            Get
                Return _goodSpheres
            End Get
            Set(value As MeshGeometry3D)
                If Equals(_goodSpheres, value) Then Return
                _goodSpheres = value
                NotifyPropertyChanged(ResourceStrings.adE())
            End Set
        End Property

        ''' <summary>
        ''' FullEmeraldMaterial and EmeraldMaterial are independent properties, each with its own
        ''' field and notification name, so setting one leaves the other unchanged.
        ''' </summary>
        Public Property FullEmeraldMaterial As PhongMaterial
            Get
                Return _fullEmeraldMaterial
            End Get
            Set(value As PhongMaterial)
                If Equals(_fullEmeraldMaterial, value) Then Return
                _fullEmeraldMaterial = value
                NotifyPropertyChanged(ResourceStrings.ade())
            End Set
        End Property

        Public Property EmeraldMaterial As PhongMaterial
            Get
                Return _emeraldMaterial
            End Get
            Set(value As PhongMaterial)
                If Equals(_emeraldMaterial, value) Then Return
                _emeraldMaterial = value
                NotifyPropertyChanged(ResourceStrings.adF())
            End Set
        End Property

        Public Property BadSpheres As MeshGeometry3D
            Get
                Return _badSpheres
            End Get
            Set(value As MeshGeometry3D)
                If Equals(_badSpheres, value) Then Return
                _badSpheres = value
                NotifyPropertyChanged(ResourceStrings.adf())
            End Set
        End Property

        ''' <summary>
        ''' Like the emerald pair, FullRubyMaterial and RubyMaterial are stored and announced
        ''' separately.
        ''' </summary>
        Public Property FullRubyMaterial As PhongMaterial
            Get
                Return _fullRubyMaterial
            End Get
            Set(value As PhongMaterial)
                If Equals(_fullRubyMaterial, value) Then Return
                _fullRubyMaterial = value
                NotifyPropertyChanged(ResourceStrings.adG())
            End Set
        End Property

        Public Property RubyMaterial As PhongMaterial
            Get
                Return _rubyMaterial
            End Get
            Set(value As PhongMaterial)
                If Equals(_rubyMaterial, value) Then Return
                _rubyMaterial = value
                NotifyPropertyChanged(ResourceStrings.adg())
            End Set
        End Property

        ''' <summary>
        ''' ConductorGeometry and InsulatorLines are both MeshGeometry3D, despite the second one's
        ''' name. InsulatorLines is therefore replaced with a mesh object, not a LineGeometry3D.
        ''' </summary>
        Public Property ConductorGeometry As MeshGeometry3D
            Get
                Return _conductorGeometry
            End Get
            Set(value As MeshGeometry3D)
                If Equals(_conductorGeometry, value) Then Return
                _conductorGeometry = value
                NotifyPropertyChanged(ResourceStrings.adH())
            End Set
        End Property

        Public Property ChromeMaterial As PhongMaterial
            Get
                Return _chromeMaterial
            End Get
            Set(value As PhongMaterial)
                If Equals(_chromeMaterial, value) Then Return
                _chromeMaterial = value
                NotifyPropertyChanged(ResourceStrings.adh())
            End Set
        End Property

        Public Property InsulatorLines As MeshGeometry3D
            Get
                Return _insulatorLines
            End Get
            Set(value As MeshGeometry3D)
                If Equals(_insulatorLines, value) Then Return
                _insulatorLines = value
                NotifyPropertyChanged(ResourceStrings.adI())
            End Set
        End Property

        Public Property CopperMaterial As PhongMaterial
            Get
                Return _copperMaterial
            End Get
            Set(value As PhongMaterial)
                If Equals(_copperMaterial, value) Then Return
                _copperMaterial = value
                NotifyPropertyChanged(ResourceStrings.adi())
            End Set
        End Property

        ''' <summary>
        ''' AlternatePanelLines, PanelBeamLines and PanelTrussLines are line sets kept apart from
        ''' PanelLines, and each is announced under its own ResourceStrings name.
        ''' </summary>
        Public Property AlternatePanelLines As LineGeometry3D
            Get
                Return _alternatePanelLines
            End Get
            Set(value As LineGeometry3D)
                If Equals(_alternatePanelLines, value) Then Return
                _alternatePanelLines = value
                NotifyPropertyChanged(ResourceStrings.adJ())
            End Set
        End Property

        Public Property PanelBeamLines As LineGeometry3D
            Get
                Return _panelBeamLines
            End Get
            Set(value As LineGeometry3D)
                If Equals(_panelBeamLines, value) Then Return
                _panelBeamLines = value
                NotifyPropertyChanged(ResourceStrings.adj())
            End Set
        End Property
        Public Property PanelTrussLines As LineGeometry3D
            Get
                Return _panelTrussLines
            End Get
            Set(value As LineGeometry3D)
                If Equals(_panelTrussLines, value) Then Return
                _panelTrussLines = value
                NotifyPropertyChanged(ResourceStrings.adK())
            End Set
        End Property
        ''' <summary>
        ''' ViewGrid holds only the grid's line geometry. GridMaterial and GridTransform are
        ''' separate properties, so the grid's material or transform can be replaced without
        ''' assigning a new ViewGrid.
        ''' </summary>
        Public Property ViewGrid As LineGeometry3D
            Get
                Return _viewGrid
            End Get
            Set(value As LineGeometry3D)
                If Equals(_viewGrid, value) Then Return
                _viewGrid = value
                NotifyPropertyChanged(ResourceStrings.adk())
            End Set
        End Property

        ''' <summary>
        ''' TowerText is a BillboardText3D like JointErrorCircles, and as with the geometry
        ''' properties, only assigning a different object raises the notification.
        ''' </summary>
        Public Property TowerText As BillboardText3D
            Get
                Return _towerText
            End Get
            Set(value As BillboardText3D)
                If Equals(_towerText, value) Then Return
                _towerText = value
                NotifyPropertyChanged(ResourceStrings.adL())
            End Set
        End Property

        Public Property LineMaterial As LineMaterial
            Get
                Return _lineMaterial
            End Get
            Set(value As LineMaterial)
                If Equals(_lineMaterial, value) Then Return
                _lineMaterial = value
                NotifyPropertyChanged(ResourceStrings.adl())
            End Set
        End Property

        Public Property GridMaterial As LineMaterial
            Get
                Return _gridMaterial
            End Get
            Set(value As LineMaterial)
                If Equals(_gridMaterial, value) Then Return
                _gridMaterial = value
                NotifyPropertyChanged(ResourceStrings.adM())
            End Set
        End Property

        ''' <summary>
        ''' This property uses WPF's Media3D Transform3D, written with its namespace path, rather
        ''' than a HelixToolkit type. As with the other properties here, replacing the object is
        ''' what raises the notification. Changing the current transform in place is not reported by
        ''' this setter.
        ''' </summary>
        Public Property GridTransform As Windows.Media.Media3D.Transform3D
            Get
                Return _gridTransform
            End Get
            Set(value As Windows.Media.Media3D.Transform3D)
                If Equals(_gridTransform, value) Then Return
                _gridTransform = value
                NotifyPropertyChanged(ResourceStrings.adm())
            End Set
        End Property
#End Region

    End Class
End Namespace
