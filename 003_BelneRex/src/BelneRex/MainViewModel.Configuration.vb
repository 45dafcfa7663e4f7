Imports System.Collections.ObjectModel
Imports AlreTor
Imports PatGen

Namespace BelneRex
Partial Public Class MainViewModel
    Inherits BaseViewModel


#Region " Standard Configuration - Slopes"


    ''' <summary>
    ''' Observable Collection of Extension Slopes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ExtnSlopesList As ObservableCollection(Of SlopeGrid)
        Get
            Return _extnSlopesList
        End Get
        Set(value As ObservableCollection(Of SlopeGrid))
            ' Object.Equals compares references here, because ObservableCollection does not
            ' override Equals. Assigning the same instance raises nothing, while a new instance
            ' with identical contents raises a change. Object.Equals(Nothing, Nothing) is True, so
            ' clearing a property that is already Nothing is silent. Items added to or removed
            ' from the collection never pass through this setter; the view sees those only through
            ' the collection's own CollectionChanged event.
            If Object.Equals(_extnSlopesList, value) Then Exit Property
            _extnSlopesList = value
            NotifyPropertyChanged(NameOf(ExtnSlopesList))
        End Set
    End Property

    ''' <summary>
    ''' List of Extension Slope Names displayed to user
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ExtnSlopeNamesList As ObservableCollection(Of String)
        Get
            Return _extnSlopeNamesList
        End Get
        Set(value As ObservableCollection(Of String))
            ' The name list is a separate collection from ExtnSlopesList; the two are not linked
            ' by this class, so their counts and order can differ if only one is replaced.
            If Object.Equals(_extnSlopeNamesList, value) Then Exit Property
            _extnSlopeNamesList = value
            NotifyPropertyChanged(NameOf(ExtnSlopeNamesList))
        End Set
    End Property

#End Region
#Region " Standard Configuration - Panels"

    ''' <summary>
    ''' Observable Collection of Extension Panels
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ExtnPanelsList As ObservableCollection(Of PanelGrid)
        Get
            Return _extnPanelsList
        End Get
        Set(value As ObservableCollection(Of PanelGrid))
            ' Reference check as for the other lists; editing a PanelGrid row in place does not go
            ' through this setter.
            If Object.Equals(_extnPanelsList, value) Then Exit Property
            _extnPanelsList = value
            NotifyPropertyChanged(NameOf(ExtnPanelsList))
        End Set
    End Property

#End Region

#Region " Standard Configuration - Legs "

    ''' <summary>
    ''' The Observable collection of leg combinations
    ''' </summary>
    ''' <remarks></remarks>
    Public Property LegCombsList As ObservableCollection(Of LegCombGrid)
        Get
            Return _legCombsList
        End Get
        Set(value As ObservableCollection(Of LegCombGrid))
            ' Reference check only; the grid sees row edits through the collection and the row
            ' objects, not through this notification.
            If Object.Equals(_legCombsList, value) Then Exit Property
            _legCombsList = value
            NotifyPropertyChanged(NameOf(LegCombsList))
        End Set
    End Property

#End Region

#Region " Standard Configuration - Towers "

    ''' <summary>
    ''' The Observable collection of tower combinations
    ''' </summary>
    ''' <remarks></remarks>
    Public Property TowCombsList As ObservableCollection(Of TowCombGrid)
        Get
            Return _towCombsList
        End Get
        Set(value As ObservableCollection(Of TowCombGrid))
            ' Reference check only. Replacing this list changes what SetDefaultTowComb,
            ' ApplySavedDefaultTowComb and GetDefaultTowCombID work on, because all three read
            ' TowCombsList at call time.
            If Object.Equals(_towCombsList, value) Then Exit Property
            _towCombsList = value
            NotifyPropertyChanged(NameOf(TowCombsList))
        End Set
    End Property

    ''' <summary>
    ''' Marks the Default TowComb and Save the Change
    ''' </summary>
    ''' <param name="_SelectedCombination">The selected Tow comb from the grid in tower tab</param>
    ''' <param name="_MakeDefault">A boolean value to check whether the selected tow comb to be default or not</param>
    Public Sub SetDefaultTowComb(_SelectedCombination As TowCombGrid, _MakeDefault As Boolean)

        ' The default flag is applied against whatever TowCombsList holds at call time; if the
        ' list has been replaced, only the new instance is passed on. _MakeDefault goes through
        ' unchanged, so clearing the default and setting it use the same call.
        MemberTopology.TowCombGridDefaults.SetDefault(TowCombsList, _SelectedCombination, _MakeDefault)


    End Sub
    ''' <summary>
    ''' Sets the Default Tow comb to the saved default comb
    ''' </summary>
    ''' <param name="_SavedDefaultID">The saved tow comb ID</param>
    ''' <returns>The index of the tow comb with the saved ID</returns>
    Public Function ApplySavedDefaultTowComb(_SavedDefaultID As Integer) As Integer

        ' The returned index refers to positions in the current TowCombsList instance, so it is
        ' only meaningful while that same list stays bound in the same order. Replacing or
        ' reordering the list afterwards makes the index point at a different row.
        Return MemberTopology.TowCombGridDefaults.FindIndexByID(TowCombsList, _SavedDefaultID)

    End Function
    ''' <summary>
    ''' Gets the ID of the default Tow comb
    ''' </summary>
    Public Function GetDefaultTowCombID() As Integer
        ' Reads the default from the current TowCombsList; replacing the list through its setter
        ' changes which rows are examined here.
        Return MemberTopology.TowCombGridDefaults.GetDefaultID(TowCombsList)
    End Function


#End Region


#Region " Standard Configuration - for CmbBox - Faces "

    ''' <summary>
    ''' The Observable collecion of full body panel names
    ''' </summary>
    ''' <remarks></remarks>
    Public Property FullBodyPanelNamesList As ObservableCollectionFast(Of PanelsInfo)
        Get
            Return _fullBodyPanelNamesList
        End Get
        Set(value As ObservableCollectionFast(Of PanelsInfo))
            ' The full PanelsInfo list and BodyPanelNamesList are separate properties. Nothing
            ' here keeps the name list in step with the full list, so a caller that replaces one
            ' has to replace the other if the two combo boxes are to match.
            If Object.Equals(_fullBodyPanelNamesList, value) Then Exit Property
            _fullBodyPanelNamesList = value
            NotifyPropertyChanged(NameOf(FullBodyPanelNamesList))
        End Set
    End Property

    ''' <summary>
    ''' The observable collection of body panel names
    ''' </summary>
    ''' <remarks></remarks>
    Public Property BodyPanelNamesList As ObservableCollection(Of String)
        Get
            Return _bodyPanelNamesList
        End Get
        Set(value As ObservableCollection(Of String))
            If Object.Equals(BodyPanelNamesList, value) Then Exit Property
            _bodyPanelNamesList = value
            NotifyPropertyChanged(NameOf(BodyPanelNamesList))
        End Set
    End Property


    ''' <summary>
    ''' The Observable collecion of full crossarm panel names
    ''' </summary>
    ''' <remarks></remarks>
    Public Property FullCrossarmsNamesList As ObservableCollectionFast(Of PanelsInfo)
        Get
            Return _fullCrossarmsNamesList
        End Get
        Set(value As ObservableCollectionFast(Of PanelsInfo))
            ' Paired with CrossarmsNamesList in the same way as the body lists; replacing this one
            ' leaves the name list unchanged.
            If Object.Equals(_fullCrossarmsNamesList, value) Then Exit Property
            _fullCrossarmsNamesList = value
            NotifyPropertyChanged(NameOf(FullCrossarmsNamesList))
        End Set
    End Property

    ''' <summary>
    ''' The observable collection of crossarm panel names
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CrossarmsNamesList As ObservableCollection(Of String)
        Get
            Return _crossarmsNamesList
        End Get
        Set(value As ObservableCollection(Of String))
            If Object.Equals(_crossarmsNamesList, value) Then Exit Property
            _crossarmsNamesList = value
            NotifyPropertyChanged(NameOf(CrossarmsNamesList))
        End Set
    End Property


    ''' <summary>
    ''' The Observable collection of Non-diagonal panel names
    ''' </summary>
    ''' <remarks></remarks>
    Public Property FullNonDiaPanelNames As ObservableCollectionFast(Of PanelsInfo)
        Get
            Return _fullNonDiaPanelNames
        End Get
        Set(value As ObservableCollectionFast(Of PanelsInfo))
            ' Paired with NonDiaPanelNames; each has its own setter and its own notification.
            If Object.Equals(_fullNonDiaPanelNames, value) Then Exit Property
            _fullNonDiaPanelNames = value
            NotifyPropertyChanged(NameOf(FullNonDiaPanelNames))
        End Set
    End Property

    ''' <summary>
    ''' Observable collection of Non-Diaphragm leg nodes for all panels 
    ''' </summary>
    ''' <remarks></remarks>
    Public Property NonDiaPanelNames As ObservableCollection(Of String)
        Get
            Return _nonDiaPanelNames
        End Get
        Set(value As ObservableCollection(Of String))
            If Object.Equals(_nonDiaPanelNames, value) Then Exit Property
            _nonDiaPanelNames = value
            NotifyPropertyChanged(NameOf(NonDiaPanelNames))
        End Set
    End Property

    ''' <summary>
    ''' The Observable collecion of full inclined panels
    ''' </summary>
    ''' <remarks></remarks>
    Public Property FullInclinedPeakNamesList As ObservableCollectionFast(Of PanelsInfo)
        Get
            Return _fullInclinedPeakNamesList
        End Get
        Set(value As ObservableCollectionFast(Of PanelsInfo))
            ' Paired with InclinedPeakNamesList; replacing this one does not rebuild the name
            ' list.
            If Object.Equals(_fullInclinedPeakNamesList, value) Then Exit Property
            _fullInclinedPeakNamesList = value
            NotifyPropertyChanged(NameOf(FullInclinedPeakNamesList))
        End Set
    End Property

    ''' <summary>
    ''' The observable collection of inclined panels
    ''' </summary>
    ''' <remarks></remarks>
    Public Property InclinedPeakNamesList As ObservableCollection(Of String)
        Get
            Return _inclinedPeakNamesList
        End Get
        Set(value As ObservableCollection(Of String))
            If Object.Equals(_inclinedPeakNamesList, value) Then Exit Property
            _inclinedPeakNamesList = value
            NotifyPropertyChanged(NameOf(InclinedPeakNamesList))
        End Set
    End Property

    ''' <summary>
    ''' The Observable collecion of full extension panels
    ''' </summary>
    ''' <remarks></remarks>
    Public Property FullExtensionsNamesList As ObservableCollectionFast(Of PanelsInfo)
        Get
            Return _fullExtensionsNamesList
        End Get
        Set(value As ObservableCollectionFast(Of PanelsInfo))
            ' Paired with ExtensionsNamesList; replacing this one does not rebuild the name list.
            If Object.Equals(_fullExtensionsNamesList, value) Then Exit Property
            _fullExtensionsNamesList = value
            NotifyPropertyChanged(NameOf(FullExtensionsNamesList))
        End Set
    End Property

    ''' <summary>
    ''' The observable collection of extension panels
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ExtensionsNamesList As ObservableCollection(Of String)
        Get
            Return _extensionsNamesList
        End Get
        Set(value As ObservableCollection(Of String))
            If Object.Equals(_extensionsNamesList, value) Then Exit Property
            _extensionsNamesList = value
            NotifyPropertyChanged(NameOf(ExtensionsNamesList))
        End Set
    End Property

    ''' <summary>
    ''' The Observable collecion of full beam panels
    ''' </summary>
    ''' <remarks></remarks>
    Public Property FullBeamPanelsNamesList As ObservableCollectionFast(Of PanelsInfo)
        Get
            Return _fullBeamPanelsNamesList
        End Get
        Set(value As ObservableCollectionFast(Of PanelsInfo))
            ' Paired with BeamPanelsNamesList; replacing this one does not rebuild the name list.
            If Object.Equals(_fullBeamPanelsNamesList, value) Then Exit Property
            _fullBeamPanelsNamesList = value
            NotifyPropertyChanged(NameOf(FullBeamPanelsNamesList))
        End Set
    End Property

    ''' <summary>
    ''' The observable collection of beam panel names
    ''' </summary>
    ''' <remarks></remarks>
    Public Property BeamPanelsNamesList As ObservableCollection(Of String)
        Get
            Return _beamPanelsNamesList
        End Get
        Set(value As ObservableCollection(Of String))
            If Object.Equals(_beamPanelsNamesList, value) Then Exit Property
            _beamPanelsNamesList = value
            NotifyPropertyChanged(NameOf(BeamPanelsNamesList))
        End Set
    End Property

    ''' <summary>
    ''' The observable collection of leg extension panel codes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property LegExtensionsCodesList As ObservableCollection(Of String)
        Get
            Return _legExtensionsCodesList
        End Get
        Set(value As ObservableCollection(Of String))
            If Object.Equals(_legExtensionsCodesList, value) Then Exit Property
            _legExtensionsCodesList = value
            NotifyPropertyChanged(NameOf(LegExtensionsCodesList))
        End Set
    End Property

    ''' <summary>
    ''' The observable collection of extension codes combined (legs + faces)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property AllExtnCodesList As ObservableCollection(Of String)
        Get
            Return _allExtnCodesList
        End Get
        Set(value As ObservableCollection(Of String))
            ' This combined list is held apart from LegExtensionsCodesList and the face lists;
            ' changing either source does not rebuild it here.
            If Object.Equals(_allExtnCodesList, value) Then Exit Property
            _allExtnCodesList = value
            NotifyPropertyChanged(NameOf(AllExtnCodesList))
        End Set
    End Property

#End Region

#Region " Extension Config Related Info "

    ''' <summary>
    ''' The number of slope combinations
    ''' </summary>
    ''' <remarks></remarks>
    Public Property nSlopes As Integer
        Get
            Return _slopeCount
        End Get
        Set(value As Integer)
            ' Integer comparison, so storing the same count again raises nothing. The counts are
            ' stored as given and are not checked against the matching collections, so nSlopes and
            ' the slope lists can disagree if only one is updated.
            If _slopeCount = value Then Exit Property
            _slopeCount = value
            NotifyPropertyChanged(NameOf(nSlopes))
        End Set
    End Property

    ''' <summary>
    ''' The number of slope extension combinations
    ''' </summary>
    ''' <remarks></remarks>
    Public Property nESlopes As Integer
        Get
            Return _extnSlopeCount
        End Get
        Set(value As Integer)
            ' Stored independently of ExtnSlopesList; updating the list does not change this
            ' count.
            If _extnSlopeCount = value Then Exit Property
            _extnSlopeCount = value
            NotifyPropertyChanged(NameOf(nESlopes))
        End Set
    End Property

    ''' <summary>
    ''' The number of panel extension combinations
    ''' </summary>
    ''' <remarks></remarks>
    Public Property nEPanels As Integer
        Get
            Return _extnPanelCount
        End Get
        Set(value As Integer)
            ' Stored independently of ExtnPanelsList; updating the list does not change this
            ' count.
            If _extnPanelCount = value Then Exit Property
            _extnPanelCount = value
            NotifyPropertyChanged(NameOf(nEPanels))
        End Set
    End Property

    ''' <summary>
    ''' The number of leg combinations
    ''' </summary>
    ''' <remarks></remarks>
    Public Property nLegCombs As Integer
        Get
            Return _legCombCount
        End Get
        Set(value As Integer)
            ' Stored independently of LegCombsList; a caller that replaces the leg list has to set
            ' this count separately.
            If _legCombCount = value Then Exit Property
            _legCombCount = value
            NotifyPropertyChanged(NameOf(nLegCombs))
        End Set
    End Property

    ''' <summary>
    ''' The number of tower combinations
    ''' </summary>
    ''' <remarks></remarks>
    Public Property nTowCombs As Integer
        Get
            Return _towCombCount
        End Get
        Set(value As Integer)
            ' Stored independently of TowCombsList; a caller that replaces the tower list has to
            ' set this count separately.
            If _towCombCount = value Then Exit Property
            _towCombCount = value
            NotifyPropertyChanged(NameOf(nTowCombs))
        End Set
    End Property

#End Region
#Region " Criteria For Governing Leg Panel - Redundants "
    ''' <summary>
    ''' Checking criteria to include or exclude redundant members from IF verification
    ''' </summary>
    ''' <remarks></remarks>
    Public Property WithRedundants As Boolean
        Get
            Return _withRedundants
        End Get
        Set(value As Boolean)
            If _withRedundants = value Then Exit Property
            _withRedundants = value
            NotifyPropertyChanged(NameOf(WithRedundants))
            ' The redundancy criteria feed the IF verification, so flipping any of them marks the
            ' screen as having unsaved changes. The flag is set after the notification and only
            ' when the value actually changed; reassigning the same Boolean exits first.
            IsSaveChanges = False
        End Set
    End Property
    ''' <summary>
    ''' Boolean Property to check if PLS is to be considered for IF calculations
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IncludePLSInsulators As Boolean
        Get
            Return _includePLSInsulators
        End Get
        Set(value As Boolean)
            If _includePLSInsulators = value Then Exit Property
            _includePLSInsulators = value
            NotifyPropertyChanged(NameOf(IncludePLSInsulators))
            ' Including or excluding PLS insulators changes the IF inputs, so this is treated as
            ' an unsaved edit like the other redundancy criteria.
            IsSaveChanges = False
        End Set
    End Property

    ''' <summary>
    ''' Boolean Property to check if Continuous members are to be considered for IF calculations
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsContinousRed As Boolean
        Get
            Return _isContinousRed
        End Get
        Set(value As Boolean)
            If _isContinousRed = value Then Exit Property
            _isContinousRed = value
            NotifyPropertyChanged(NameOf(IsContinousRed))
            ' Same rule as the other criteria in this region: a real change to the
            ' continuous-member setting marks the screen as unsaved.
            IsSaveChanges = False
        End Set
    End Property

#End Region
#Region " Setup Configuration "
    ''' <summary>
    ''' Sets the unit in which the tower is currently imported
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CurrentInputFileUnitSystem As Pat_Enums.UnitSystemEnum
        Get
            Return _currentInputFileUnitSystem
        End Get
        Set(value As Pat_Enums.UnitSystemEnum)
            If _currentInputFileUnitSystem = value Then Exit Property
            _currentInputFileUnitSystem = value
            NotifyPropertyChanged(NameOf(CurrentInputFileUnitSystem))
        End Set
    End Property

    ''' <summary>
    ''' The preferred unit system for results
    ''' </summary>
    ''' <remarks></remarks>
    Public Property UnitSystem As Pat_Enums.UnitSystemEnum
        Get
            Return _unitSystem
        End Get
        Set(value As Pat_Enums.UnitSystemEnum)
            ' Enum comparison by value, so selecting the unit system that is already active raises
            ' no notification and does not touch IsSaveChanges.
            If _unitSystem = value Then Exit Property

            ' Modify property data
            _unitSystem = value

            ' Also change some view data
            NotifyPropertyChanged(NameOf(UnitSystem))
            ' Every value derived from UnitSystem has to be raised from this setter. A bound field
            ' that depends on the unit system but is not notified here keeps showing the old units
            ' until something else refreshes it, so any new unit-dependent property needs its own
            ' notification added in this block.
            NotifyPropertyChanged(NameOf(LengthFactor))

            ' Length field and units:
            NotifyPropertyChanged(NameOf(LengthUnitSuffix))

            ' Mass and weight fields and units:
            NotifyPropertyChanged(NameOf(WeightUnitSuffix))

            ' Changing the result units counts as an unsaved edit. This line runs only when the
            ' value really changed, because assigning the current unit system again leaves through
            ' the early exit above and keeps the save state as it was.
            IsSaveChanges = False
        End Set
    End Property

    ''' <summary>
    ''' The String containing the length units
    ''' </summary>
    Public Property LengthUnitSuffix As String
        Get
            ' The suffix is rebuilt from UnitSystem on every read, so the string returned always
            ' matches the unit system in force at that moment. The resource text comes first and
            ' the unit name returned by GetUnit for "Length" is appended after it.
            _lengthUnitSuffix = ProgramFunctions.My.Resources.awAnima & AlreTor.Pat_Enums.GetUnit("Length", UnitSystem, True)
            Return _lengthUnitSuffix
        End Get
        Set(value As String)
            If String.Equals(_lengthUnitSuffix, value, StringComparison.Ordinal) Then Exit Property
            _lengthUnitSuffix = value
            NotifyPropertyChanged(NameOf(UnitSystem))
        End Set
    End Property

    ''' <summary>
    ''' The String containing the weight units
    ''' </summary>
    Public Property WeightUnitSuffix As String
        Get
            ' Built the same way as the length suffix but with "Weight", and also recomputed on
            ' every read from the current UnitSystem.
            _pageTitle = ProgramFunctions.My.Resources.awAnima & AlreTor.Pat_Enums.GetUnit("Weight", UnitSystem, True)
            Return _pageTitle
        End Get
        Set(value As String)
            If String.Equals(_pageTitle, value, StringComparison.Ordinal) Then Exit Property
            _pageTitle = value
            NotifyPropertyChanged(NameOf(LengthFactor))
        End Set
    End Property

    ''' <summary>
    ''' Identfies whether the cg of panel is to be used for calculations
    ''' </summary>
    ''' <remarks></remarks>
    Public Property UsePanelCG As Boolean
        Get
            Return _usePanelCG
        End Get
        Set(value As Boolean)
            If _usePanelCG = value Then Exit Property
            _usePanelCG = value
            NotifyPropertyChanged(NameOf(UsePanelCG))
            ' Switching between panel CG and other calculation input is a saved setting, so a real
            ' change marks unsaved changes.
            IsSaveChanges = False
        End Set
    End Property


    ''' <summary>
    ''' Unit of Tower Shape (METRIC/ENGLISH)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property TowerShape As String
        Get
            Return _towerShape
        End Get
        Set(value As String)
            ' Ordinal comparison is case-sensitive: changing only the letter case of the value
            ' counts as a change, raises the notification and marks unsaved changes. Two Nothing
            ' values compare equal and exit early.
            If String.Equals(_towerShape, value, StringComparison.Ordinal) Then Exit Property
            _towerShape = value
            NotifyPropertyChanged(NameOf(TowerShape))
            ' The tower shape is part of the saved setup, so any accepted change clears
            ' IsSaveChanges.
            IsSaveChanges = False
        End Set
    End Property

    ''' <summary>
    ''' Shape or peak to base taper dimension type (METRIC/ENGLISH)
    ''' </summary>
    ''' <remarks></remarks>
    Public Property DimensionType As String
        Get
            Return _dimensionType
        End Get
        Set(value As String)
            ' Case-sensitive ordinal check, as for TowerShape; a value that differs only in letter
            ' case is stored and marks unsaved changes.
            If String.Equals(_dimensionType, value, StringComparison.Ordinal) Then Exit Property
            _dimensionType = value
            NotifyPropertyChanged(NameOf(DimensionType))
            IsSaveChanges = False
        End Set
    End Property

    ''' <summary>
    ''' Identifies whether the tower is configured with extensions
    ''' </summary>
    ''' <remarks></remarks>
    Public Property WithExtensions As Boolean
        Get
            Return _withExtensions
        End Get
        Set(value As Boolean)
            If _withExtensions = value Then Exit Property
            _withExtensions = value
            NotifyPropertyChanged(NameOf(WithExtensions))
            ' Turning extensions on or off is a saved setup choice and marks the screen as
            ' unsaved. The extension lists and counts are separate properties and are not cleared
            ' or rebuilt by this setter.
            IsSaveChanges = False
        End Set
    End Property

#End Region

#Region " Add Horizontals to Extension "

    ''' <summary>
    ''' The Panel Grid row selected in the Add Horizontal Page
    ''' </summary>
    ''' <remarks></remarks>
    Public Property ExtnPanelSelected As PanelGrid
        Get
            Return _extnPanelSelected
        End Get
        Set(value As PanelGrid)
            ' Object.Equals calls the row's own Equals, so if PanelGrid defines value equality an
            ' equal but distinct row is treated as no change and raises nothing.
            If Object.Equals(_extnPanelSelected, value) Then Exit Property
            _extnPanelSelected = value
            NotifyPropertyChanged(NameOf(ExtnPanelSelected))
        End Set
    End Property

    ''' <summary>
    ''' The Tow Comb grid is selected for Line Loads preview
    ''' </summary>
    ''' <remarks></remarks>
    Public Property TowCombSelected As TowCombGrid
        Get
            Return _towCombSelected
        End Get
        Set(value As TowCombGrid)
            ' Same equality rule as ExtnPanelSelected: with value equality on TowCombGrid,
            ' selecting an equal but distinct row does not raise a change.
            If Object.Equals(_towCombSelected, value) Then Exit Property
            _towCombSelected = value
            NotifyPropertyChanged(NameOf(TowCombSelected))
        End Set
    End Property

    ''' <summary>
    ''' Property to identify if the checks for collision are to be done when adding horizontals
    ''' </summary>
    Public Property ClearanceCheck As Boolean
        Get
            Return _clearanceCheck
        End Get
        Set(value As Boolean)
            ' Unlike the setup settings, ClearanceCheck does not touch IsSaveChanges, so changing
            ' it never marks the screen as unsaved.
            If _clearanceCheck = value Then Exit Property
            _clearanceCheck = value
            NotifyPropertyChanged(NameOf(ClearanceCheck))
        End Set
    End Property

#End Region

#Region " Show Faces Page "

    ''' <summary>
    ''' Observable Collection containing the body slope nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbBodySlopeNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbBodySlopeNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            ' The node pickers are view lists only; none of their setters marks unsaved changes.
            If Object.Equals(_cmbBodySlopeNodes, value) Then Exit Property
            _cmbBodySlopeNodes = value
            NotifyPropertyChanged(NameOf(CmbBodySlopeNodes))
        End Set
    End Property

    ''' <summary>
    ''' Observable Collection containing the extension body slope nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbExtnBodySlopeNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbExtnBodySlopeNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            If Object.Equals(_cmbExtnBodySlopeNodes, value) Then Exit Property
            _cmbExtnBodySlopeNodes = value
            NotifyPropertyChanged(NameOf(CmbExtnBodySlopeNodes))
        End Set
    End Property


    ''' <summary>
    ''' Obs collection containing left body nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbLeftBodyNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbLeftBodyNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            ' The left, right, back and front node lists are independent properties; setting one
            ' does not fill or clear the others.
            If Object.Equals(_cmbLeftBodyNodes, value) Then Exit Property
            _cmbLeftBodyNodes = value
            NotifyPropertyChanged(NameOf(CmbLeftBodyNodes))
        End Set
    End Property

    ''' <summary>
    ''' Obs collection containing right body nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbRightBodyNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbRightBodyNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            If Object.Equals(_cmbRightBodyNodes, value) Then Exit Property
            _cmbRightBodyNodes = value
            NotifyPropertyChanged(NameOf(CmbRightBodyNodes))
        End Set
    End Property

    ''' <summary>
    ''' Obs collection containing back body nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbBackBodyNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbBackBodyNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            If Object.Equals(_cmbBackBodyNodes, value) Then Exit Property
            _cmbBackBodyNodes = value
            NotifyPropertyChanged(NameOf(CmbBackBodyNodes))
        End Set
    End Property

    ''' <summary>
    ''' Obs collection containing front body nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbFrontBodyNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbFrontBodyNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            If Object.Equals(_cmbFrontBodyNodes, value) Then Exit Property
            _cmbFrontBodyNodes = value
            NotifyPropertyChanged(NameOf(CmbFrontBodyNodes))
        End Set
    End Property

    ''' <summary>
    ''' Obs collection containing left crossarm ip nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbLCAIPNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbLCAIPNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            ' The four crossarm IP lists are independent properties; setting one does not fill or
            ' clear the others.
            If Object.Equals(_cmbLCAIPNodes, value) Then Exit Property
            _cmbLCAIPNodes = value
            NotifyPropertyChanged(NameOf(CmbLCAIPNodes))
        End Set
    End Property

    ''' <summary>
    ''' Obs collection containing right crossarm ip nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbRCAIPNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbRCAIPNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            If Object.Equals(_cmbRCAIPNodes, value) Then Exit Property
            _cmbRCAIPNodes = value
            NotifyPropertyChanged(NameOf(CmbRCAIPNodes))
        End Set
    End Property

    ''' <summary>
    ''' Obs collection containing back crossarm ip nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbBCAIPNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbBCAIPNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            If Object.Equals(_cmbBCAIPNodes, value) Then Exit Property
            _cmbBCAIPNodes = value
            NotifyPropertyChanged(NameOf(CmbBCAIPNodes))
        End Set
    End Property

    ''' <summary>
    ''' Obs collection containing front crossarm ip nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbFCAIPNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbFCAIPNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            If Object.Equals(_cmbFCAIPNodes, value) Then Exit Property
            _cmbFCAIPNodes = value
            NotifyPropertyChanged(NameOf(CmbFCAIPNodes))
        End Set
    End Property

    ''' <summary>
    ''' Obs collection containing left ca ins nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbLCAInsulatorNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbLCAInsulatorNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            ' Each side has its own insulator node list; this class does not keep the four sides
            ' or the Horz list in step.
            If Object.Equals(_cmbLCAInsulatorNodes, value) Then Exit Property
            _cmbLCAInsulatorNodes = value
            NotifyPropertyChanged(NameOf(CmbLCAInsulatorNodes))
        End Set
    End Property

    ''' <summary>
    ''' Obs collection containing right ca ins nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbRCAInsulatorNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbRCAInsulatorNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            If Object.Equals(_cmbRCAInsulatorNodes, value) Then Exit Property
            _cmbRCAInsulatorNodes = value
            NotifyPropertyChanged(NameOf(CmbRCAInsulatorNodes))
        End Set
    End Property

    ''' <summary>
    ''' Obs collection containing back ca ins nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbBCAInsulatorNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbBCAInsulatorNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            If Object.Equals(_cmbBCAInsulatorNodes, value) Then Exit Property
            _cmbBCAInsulatorNodes = value
            NotifyPropertyChanged(NameOf(CmbBCAInsulatorNodes))
        End Set
    End Property

    ''' <summary>
    ''' Obs collection containing front ca ins nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbFCAInsulatorNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbFCAInsulatorNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            If Object.Equals(_cmbFCAInsulatorNodes, value) Then Exit Property
            _cmbFCAInsulatorNodes = value
            NotifyPropertyChanged(NameOf(CmbFCAInsulatorNodes))
        End Set
    End Property


    ''' <summary>
    ''' Obs collection containing crossarm 'Horz' ins nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbHorzInsulatorNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbHorzInsulatorNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            If Object.Equals(_cmbHorzInsulatorNodes, value) Then Exit Property
            _cmbHorzInsulatorNodes = value
            NotifyPropertyChanged(NameOf(CmbHorzInsulatorNodes))
        End Set
    End Property

    ''' <summary>
    ''' Obs collection containing ip nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbLCAVInsulatorNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbLCAVInsulatorNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            ' The V lists follow the same per-side layout as the plain insulator lists, each
            ' replaced and notified on its own.
            If Object.Equals(_cmbLCAVInsulatorNodes, value) Then Exit Property
            _cmbLCAVInsulatorNodes = value
            NotifyPropertyChanged(NameOf(CmbLCAVInsulatorNodes))
        End Set
    End Property

    ''' <summary>
    ''' Obs collection containing ip nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbRCAVInsulatorNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbRCAVInsulatorNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            If Object.Equals(_cmbRCAVInsulatorNodes, value) Then Exit Property
            _cmbRCAVInsulatorNodes = value
            NotifyPropertyChanged(NameOf(CmbRCAVInsulatorNodes))
        End Set
    End Property

    ''' <summary>
    ''' Obs collection containing ip nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbBCAVInsulatorNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbBCAVInsulatorNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            If Object.Equals(_cmbBCAVInsulatorNodes, value) Then Exit Property
            _cmbBCAVInsulatorNodes = value
            NotifyPropertyChanged(NameOf(CmbBCAVInsulatorNodes))
        End Set
    End Property

    ''' <summary>
    ''' Obs collection containing ip nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbFCAVInsulatorNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbFCAVInsulatorNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            If Object.Equals(_cmbFCAVInsulatorNodes, value) Then Exit Property
            _cmbFCAVInsulatorNodes = value
            NotifyPropertyChanged(NameOf(CmbFCAVInsulatorNodes))
        End Set
    End Property


    ''' <summary>
    ''' Obs collection containing crossarm vert ins nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbHorzVInsulatorNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbHorzVInsulatorNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            If Object.Equals(_cmbHorzVInsulatorNodes, value) Then Exit Property
            _cmbHorzVInsulatorNodes = value
            NotifyPropertyChanged(NameOf(CmbHorzVInsulatorNodes))
        End Set
    End Property

    ''' <summary>
    ''' Obs collection containing ip nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbLCAYInsulatorNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbLCAYInsulatorNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            ' The Y lists follow the same per-side layout, each replaced and notified on its own.
            If Object.Equals(_cmbLCAYInsulatorNodes, value) Then Exit Property
            _cmbLCAYInsulatorNodes = value
            NotifyPropertyChanged(NameOf(CmbLCAYInsulatorNodes))
        End Set
    End Property

    ''' <summary>
    ''' Obs collection containing ip nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbRCAYInsulatorNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbRCAYInsulatorNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            If Object.Equals(_cmbRCAYInsulatorNodes, value) Then Exit Property
            _cmbRCAYInsulatorNodes = value
            NotifyPropertyChanged(NameOf(CmbRCAYInsulatorNodes))
        End Set
    End Property

    ''' <summary>
    ''' Obs collection containing ip nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbBCAYInsulatorNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbBCAYInsulatorNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            If Object.Equals(_cmbBCAYInsulatorNodes, value) Then Exit Property
            _cmbBCAYInsulatorNodes = value
            NotifyPropertyChanged(NameOf(CmbBCAYInsulatorNodes))
        End Set
    End Property

    ''' <summary>
    ''' Obs collection containing ip nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbFCAYInsulatorNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbFCAYInsulatorNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            If Object.Equals(_cmbFCAYInsulatorNodes, value) Then Exit Property
            _cmbFCAYInsulatorNodes = value
            NotifyPropertyChanged(NameOf(CmbFCAYInsulatorNodes))
        End Set
    End Property

    ''' <summary>
    ''' Obs collection containing ip nodes in list to show in combo boxes
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbHorzYInsulatorNodes As ObservableCollection(Of Pat_Node)
        Get
            Return _cmbHorzYInsulatorNodes
        End Get
        Set(value As ObservableCollection(Of Pat_Node))
            If Object.Equals(_cmbHorzYInsulatorNodes, value) Then Exit Property
            _cmbHorzYInsulatorNodes = value
            NotifyPropertyChanged(NameOf(CmbHorzYInsulatorNodes))
        End Set
    End Property

#End Region
#Region " Ins Notations "

    ''' <summary>
    ''' Checks whether the Left CA name is selected
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsLeftCANameSelected As Boolean
        Get
            Return _isLeftCANameSelected
        End Get
        Set(value As Boolean)
            ' The four crossarm name flags are independent; this class does not clear one when
            ' another is set, so more than one can be true at once.
            If _isLeftCANameSelected = value Then Exit Property
            _isLeftCANameSelected = value
            NotifyPropertyChanged(NameOf(IsLeftCANameSelected))
        End Set
    End Property

    ''' <summary>
    ''' Checks whether the Right CA name is selected
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsRightCANameSelected As Boolean
        Get
            Return _isRightCANameSelected
        End Get
        Set(value As Boolean)
            If _isRightCANameSelected = value Then Exit Property
            _isRightCANameSelected = value
            NotifyPropertyChanged(NameOf(IsRightCANameSelected))
        End Set
    End Property

    ''' <summary>
    ''' Checks whether the Back CA name is selected
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsBackCANameSelected As Boolean
        Get
            Return _isBackCANameSelected
        End Get
        Set(value As Boolean)
            If _isBackCANameSelected = value Then Exit Property
            _isBackCANameSelected = value
            NotifyPropertyChanged(NameOf(IsBackCANameSelected))
        End Set
    End Property

    ''' <summary>
    ''' Checks whether the Front CA name is selected
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsFrontCANameSelected As Boolean
        Get
            Return _isFrontCANameSelected
        End Get
        Set(value As Boolean)
            If _isFrontCANameSelected = value Then Exit Property
            _isFrontCANameSelected = value
            NotifyPropertyChanged(NameOf(IsFrontCANameSelected))
        End Set
    End Property

#End Region

#Region ">> Wind Directions"

    ''' <summary>
    ''' Checks whether the Left IP Wind is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsLeftIPWindEnabled As Boolean
        Get
            Return _isLeftIPWindEnabled
        End Get
        Set(value As Boolean)
            ' The wind direction flags are view state: none of them touches IsSaveChanges, and
            ' each one is set without affecting the others.
            If _isLeftIPWindEnabled = value Then Exit Property
            _isLeftIPWindEnabled = value
            NotifyPropertyChanged(NameOf(IsLeftIPWindEnabled))
        End Set
    End Property

    ''' <summary>
    ''' Checks whether the Right IP Wind is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsRightIPWindEnabled As Boolean
        Get
            Return _isRightIPWindEnabled
        End Get
        Set(value As Boolean)
            If _isRightIPWindEnabled = value Then Exit Property
            _isRightIPWindEnabled = value
            NotifyPropertyChanged(NameOf(IsRightIPWindEnabled))
        End Set
    End Property

    ''' <summary>
    ''' Checks whether the Left Tower Wind is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsLeftWindEnabled As Boolean
        Get
            Return _isLeftWindEnabled
        End Get
        Set(value As Boolean)
            ' The tower wind flags for the four faces are independent of the IP wind flags above;
            ' setting one here leaves those unchanged.
            If _isLeftWindEnabled = value Then Exit Property
            _isLeftWindEnabled = value
            NotifyPropertyChanged(NameOf(IsLeftWindEnabled))
        End Set
    End Property

    ''' <summary>
    ''' Checks whether the Right Tower Wind is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsRightWindEnabled As Boolean
        Get
            Return _isRightWindEnabled
        End Get
        Set(value As Boolean)
            If _isRightWindEnabled = value Then Exit Property
            _isRightWindEnabled = value
            NotifyPropertyChanged(NameOf(IsRightWindEnabled))
        End Set
    End Property

    ''' <summary>
    ''' Checks whether the Back Tower Wind is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsBackWindEnabled As Boolean
        Get
            Return _isBackWindEnabled
        End Get
        Set(value As Boolean)
            If _isBackWindEnabled = value Then Exit Property
            _isBackWindEnabled = value
            NotifyPropertyChanged(NameOf(IsBackWindEnabled))
        End Set
    End Property

    ''' <summary>
    ''' Checks whether the Front Tower Wind is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsFrontWindEnabled As Boolean
        Get
            Return _isFrontWindEnabled
        End Get
        Set(value As Boolean)
            If _isFrontWindEnabled = value Then Exit Property
            _isFrontWindEnabled = value
            NotifyPropertyChanged(NameOf(IsFrontWindEnabled))
        End Set
    End Property

    ''' <summary>
    ''' Checks whether the Left CA IP Wind is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsLeftCAIPWindEnabled As Boolean
        Get
            Return _isLeftCAIPWindEnabled
        End Get
        Set(value As Boolean)
            ' The crossarm IP wind flags are independent of the tower wind flags; each side is
            ' toggled on its own.
            If _isLeftCAIPWindEnabled = value Then Exit Property
            _isLeftCAIPWindEnabled = value
            NotifyPropertyChanged(NameOf(IsLeftCAIPWindEnabled))
        End Set
    End Property

    ''' <summary>
    ''' Checks whether the Right CA IP Wind is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsRightCAIPWindEnabled As Boolean
        Get
            Return _isRightCAIPWindEnabled
        End Get
        Set(value As Boolean)
            If _isRightCAIPWindEnabled = value Then Exit Property
            _isRightCAIPWindEnabled = value
            NotifyPropertyChanged(NameOf(IsRightCAIPWindEnabled))
        End Set
    End Property

    ''' <summary>
    ''' Checks whether the Back CA IP Wind is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsBackCAIPWindEnabled As Boolean
        Get
            Return _isBackCAIPWindEnabled
        End Get
        Set(value As Boolean)
            If _isBackCAIPWindEnabled = value Then Exit Property
            _isBackCAIPWindEnabled = value
            NotifyPropertyChanged(NameOf(IsBackCAIPWindEnabled))
        End Set
    End Property

    ''' <summary>
    ''' Checks whether the Front CA IP Wind is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsFrontCAIPWindEnabled As Boolean
        Get
            Return _isFrontCAIPWindEnabled
        End Get
        Set(value As Boolean)
            If _isFrontCAIPWindEnabled = value Then Exit Property
            _isFrontCAIPWindEnabled = value
            NotifyPropertyChanged(NameOf(IsFrontCAIPWindEnabled))
        End Set
    End Property

#End Region
#Region " 3D View Options "
    Public Property ShowTranLongModel As Boolean
        Get
            Return _showTranLongModel
        End Get
        Set(value As Boolean)
            ' View toggle for the 3D model; the setter does not touch IsSaveChanges, so switching
            ' it never marks the screen as unsaved.
            If _showTranLongModel = value Then Exit Property
            _showTranLongModel = value
            NotifyPropertyChanged(NameOf(ShowTranLongModel))
        End Set
    End Property


#End Region
#Region " Insulator Configuration "
    ''' <summary>
    ''' Observable Collection of AI panel list and slect value observable collection for printing
    ''' </summary>
    ''' <remarks></remarks>
    Public Property AI_Panels As ObservableCollection(Of AI_Panel_Data)
        Get
            Return _aiPanelData
        End Get
        Set(value As ObservableCollection(Of AI_Panel_Data))
            ' Reference check only; edits to AI_Panel_Data rows reach the view through the
            ' collection and the row objects, not through this setter.
            If Object.Equals(_aiPanelData, value) Then Exit Property
            _aiPanelData = value
            NotifyPropertyChanged(NameOf(AI_Panels))
        End Set
    End Property

#End Region

#Region " 3D Config "

    ''' <summary>
    ''' The boolean to check if 3D CONFIG is loaded
    ''' </summary>
    Public Property IsIFCViewerLoading As Boolean
        Get
            Return _isBusy
        End Get
        Set(value As Boolean)
            ' The loading state is held in _isBusy; a notification is raised only on a real
            ' change, so setting True twice in a row raises a single update.
            If _isBusy = value Then Exit Property
            _isBusy = value
            NotifyPropertyChanged(NameOf(IsIFCViewerLoading))
        End Set
    End Property

#End Region

#Region " Add Horizontals Page "
    ''' <summary>
    ''' The observable collection for wind corners in AddHorizontals page
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbWindCorners As ObservableCollection(Of String)
        Get
            Return _cmbWindCorners
        End Get
        Set(value As ObservableCollection(Of String))
            ' The wind corner list is replaced as a whole; a new instance raises a change even
            ' when its contents are identical.
            If Object.Equals(_cmbWindCorners, value) Then Exit Property
            _cmbWindCorners = value
            NotifyPropertyChanged(NameOf(CmbWindCorners))
        End Set
    End Property

    ''' <summary>
    ''' The observable collection for shape or pk-base dimension in AddHorizontals page
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbShapeValues As ObservableCollection(Of String)
        Get
            Return _cmbShapeValues
        End Get
        Set(value As ObservableCollection(Of String))
            ' Replaced as a whole; the shape choices and the TowerShape value are separate, and
            ' this setter does not validate one against the other.
            If Object.Equals(_cmbShapeValues, value) Then Exit Property
            _cmbShapeValues = value
            NotifyPropertyChanged(NameOf(CmbShapeValues))
        End Set
    End Property
#End Region

#Region " Active Member Tab  "

    ''' <summary>
    ''' The Observable collection of dimension letters from p-base to p-peak
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbDimensionValues As ObservableCollection(Of String)
        Get
            Return _cmbDimensionValues
        End Get
        Set(value As ObservableCollection(Of String))
            ' Replaced as a whole; assigning the same instance again raises nothing.
            If Object.Equals(_cmbDimensionValues, value) Then Exit Property
            _cmbDimensionValues = value
            NotifyPropertyChanged(NameOf(CmbDimensionValues))
        End Set
    End Property


    ''' <summary>
    ''' The Obs collection of ap/tc/wind load names to show under wind load name combobox
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CmbWindLoad As ObservableCollection(Of String)
        Get
            Return _cmbWindLoad
        End Get
        Set(value As ObservableCollection(Of String))
            ' Reference check as for the other combo lists; the selected load name lives elsewhere
            ' and is not cleared when the list is replaced.
            If Object.Equals(_cmbWindLoad, value) Then Exit Property
            _cmbWindLoad = value
            NotifyPropertyChanged(NameOf(CmbWindLoad))
        End Set
    End Property

    ''' <summary>
    ''' The Obs collection of ap/tc/min uplift load names to show under min uplift load name combobox
    ''' </summary>
    ''' <remarks></remarks>
    Public Property UI_CmbVUpliftLoadList As ObservableCollection(Of String)
        Get
            Return _cmbMinUpliftLoad
        End Get
        Set(value As ObservableCollection(Of String))
            ' Reference check as for CmbWindLoad; replacing the list does not clear a selection
            ' held elsewhere.
            If Object.Equals(_cmbMinUpliftLoad, value) Then Exit Property
            _cmbMinUpliftLoad = value
            NotifyPropertyChanged(NameOf(UI_CmbVUpliftLoadList))
        End Set
    End Property
#End Region
#Region " Release notes page"

    ''' <summary>
    ''' Sets and gets the release notes
    ''' </summary>
    Public Property Notes As ObservableCollection(Of ReleaseNoteDisplay)
        Get
            Return _notes
        End Get
        Set(value As ObservableCollection(Of ReleaseNoteDisplay))
            ' Release notes are replaced as a whole; assigning the same instance does not refresh
            ' the page.
            If Object.Equals(_notes, value) Then Exit Property
            _notes = value
            NotifyPropertyChanged(NameOf(Notes))
        End Set
    End Property
#End Region
End Class
End Namespace
