' Holds the data for one tower arm: node, member and view lists, slope settings, circuit data and
' a list of per-conductor clearance entries, with nested Clearance, Insulator, swing and circuit
' types that raise PropertyChanged for data binding and report field errors through
' IDataErrorInfo. The geometry methods read a ClearanceData entry by list position, scale a given
' attachment point and shift its X by CM, lay out the bundle sub-conductors for the chosen bundle
' type around it, and then turn the whole bundle about its centroid by the conductor rotation
' angle, with the sign flipped by side. Suspension points are first swung about a pivot, tension
' points go through Pat_Math.Rotation_3D with deviation and down-drop angles, and pilot and
' V-string points are placed directly. Node lookups search AllNodes and return a fresh Pat_Node
' when nothing matches. SetFullPLSName copies a node's FullPLSName to its mirrored partners in
' this arm and in optional sibling arms.
Imports System.Collections.ObjectModel
Imports System.Windows.Media.Media3D
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

''' <summary>
''' Arm data holder whose public fields and lists are filled and read elsewhere. None of the methods
''' at the end add to or remove from the arm's lists. The geometry methods return new point lists in
''' scaled drawing units and store nothing back on the arm, while SetFullPLSName changes only the
''' FullPLSName of nodes that are already in AllNodes.
''' </summary>
Public Class Pat_Arm
#Region "Public Properties"
    Public PanelType As String
    Public PanelName As String
    Public PanelPattern As String
    ''' <summary>
    ''' Members, Allmembers and AllSubMembers are three separate lists. No method in this class
    ''' fills or reads them, so keeping them consistent is up to the code that fills them.
    ''' </summary>
    Public Members As New List(Of Pat_Member)
    Public Allmembers As New List(Of Pat_Member)
    Public AllSubMembers As New List(Of Pat_Member)
    Public IFC_Members As New List(Of Pat_IFC_Member)
    Public Views As New List(Of Pat_View)
    Public BasicNodes As New List(Of Pat_Node)
    ''' <summary>
    ''' Every node lookup in this class walks AllNodes, not BasicNodes, so a node has to be in
    ''' AllNodes to be found by FindNode or renamed by SetFullPLSName. When two nodes share a name
    ''' or a position, the one earlier in the list wins.
    ''' </summary>
    Public AllNodes As New List(Of Pat_Node)
    Public Node3P As String
    Public Projection As Decimal
    Public EndWidth As Decimal
    Public IsEndWidthAuto As Boolean
    Public TipHeight As Decimal
    Public IsInverted As Boolean
    Public IsMirrored As Boolean
    Public IsReversed As Boolean
    Public WindLoadAtTip As Boolean = True
    Public IsAuxilary As Boolean
    Public SameArm As Boolean
    Public SameArmNodes As Boolean
    Public WithDoubleSlope As Boolean
    ''' <summary>
    ''' Each arm starts with its own slope object. Pat_Arm.Clone copies only this reference, so a
    ''' clone and its source share the slope settings until one of them is given a new object, for
    ''' example through OArmSlope.Clone().
    ''' </summary>
    Public OArmSlope As New ArmSlope
    Public Property ConductorCircuit As Circuit
    Public Property MaxArmBotOffset As Decimal
    Public Property MaxArmTopOffset As Decimal
    Public Property MaxTowerOffset As Decimal
    Public Property CSelectedID As Integer = 1
    ''' <summary>
    ''' Read by position, not by ClrID. The four Calculate methods take _CID and use
    ''' ClearanceList(_CID), so _CID 0 is the first entry and an index at or past Count throws
    ''' ArgumentOutOfRangeException. Reordering this list changes which settings a given _CID picks
    ''' up.
    ''' </summary>
    Public Property ClearanceList As New List(Of ClearanceData)
#End Region

#Region "Definitions"
    ''' <summary>
    ''' Plain holder for the slope geometry of an arm: lengths, widths, the height and its shift,
    ''' plus two Boolean flags. Every field is a value type.
    ''' </summary>
    Public Class ArmSlope
        Public SlopeBotLength As Decimal
        Public SlopeTopLength As Decimal
        Public SlopeBotWidth As Decimal
        Public SlopeTopWidth As Decimal
        Public SlopeHeightShift As Decimal
        Public SlopeHeight As Decimal
        Public IsAutoSlopeHeight As Boolean = False
        Public BotWbasedonTopW As Boolean
        ''' <summary>
        ''' MemberwiseClone is enough because no field refers to another object, so changing the
        ''' copy never touches the source.
        ''' </summary>
        Public Function Clone() As ArmSlope
            Return MyBase.MemberwiseClone()
        End Function
        ''' <summary>
        ''' Compares the six Decimal size fields only. IsAutoSlopeHeight and BotWbasedonTopW take no
        ''' part, so two slopes that differ only in those flags compare as equal. A Nothing argument
        ''' gives False rather than an exception.
        ''' </summary>
        Public Function Object_Equals(obj As ArmSlope) As Boolean
            If obj Is Nothing Then Return False

            ' VB's And does not short-circuit, so all six comparisons run. The result is True only
            ' when every pair is exactly equal, with no tolerance: Decimal 1.50 and 1.5 match, but
            ' 1.5 and 1.5000001 do not.
            Return _
                Me.SlopeBotLength = obj.SlopeBotLength And
                Me.SlopeTopLength = obj.SlopeTopLength And
                Me.SlopeBotWidth = obj.SlopeBotWidth And
                Me.SlopeTopWidth = obj.SlopeTopWidth And
                Me.SlopeHeightShift = obj.SlopeHeightShift And
                Me.SlopeHeight = obj.SlopeHeight
        End Function
    End Class
    ''' <summary>
    ''' One entry of Pat_Arm.ClearanceList. It wraps a Clearance together with node and insulator
    ''' tip label names and the V and Y string sizes. Only ClrID raises PropertyChanged. The other
    ''' properties are auto-properties, so a bound view sees their changes only when it reads them
    ''' again.
    ''' </summary>
    Public Class ClearanceData
        Implements INotifyPropertyChanged
#Region "Raised Events"
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Every setter in these classes passes the property name as a literal string instead of
        ''' relying on the CallerMemberName default. A renamed property therefore needs its string
        ''' updated as well, or bound controls stop refreshing for it.
        ''' </summary>
        Private Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

#End Region

#Region "Public Properties"
        Private _ClrID As Integer
        Public Property ClrID As Integer
            Get
                Return _ClrID
            End Get
            Set(value As Integer)
                _ClrID = value
                NotifyPropertyChanged("ClrID") ' required for live updates
            End Set
        End Property
        ''' <summary>
        ''' Each ClearanceData starts with its own Clearance built with ID 0 and the empty-number
        ''' text as name, and that constructor creates its default insulators and one swing entry.
        ''' Assigning ConductorClearance swaps in a whole other object; no values are copied.
        ''' </summary>
        Private _Clearance As New Clearance(0, Pat_Lang.Lang_Number.Empty)
        Public Property ConductorClearance As Clearance
            Get
                Return _Clearance
            End Get
            Set(value As Clearance)
                _Clearance = value
            End Set
        End Property

        Public Sub New()

        End Sub


        Public Property Clearance1P As String
        Public Property Clearance2P As String
        Public Property Clearance3P As String

        Public Property NodeAttach_1_PLSName As String
        Public Property NodeAttach_1T_PLSName As String
        Public Property NodeAttach_1PS_PLSName As String
        Public Property NodeAttach_2PS_PLSName As String
        Public Property NodeAttach_2_PLSName As String
        Public Property NodeAttach_3_PLSName As String
        Public Property NodeAttach_Y_I_PLSName As String

        Public Property Insl_TipLabel_1_PLSName As String
        Public Property Insl_TipLabel_1T_PLSName As String
        Public Property Insl_TipLabel_1PS_PLSName As String
        Public Property Insl_TipLabel_2PS_PLSName As String
        Public Property Insl_TipLabel_V_PLSName As String
        Public Property Insl_TipLabel_Y_PLSName As String
        Public Property Insl_TipLabel_Y_I_PLSName As String


        ''' <summary>
        ''' The V and Y string lengths and angles start at 0, so code that reads them before they
        ''' are set sees zero-length strings at zero angle.
        ''' </summary>
        Public Property VStringLength As Decimal = 0
        Public Property VStringAngle As Decimal = 0
        Public Property YStringLength As Decimal = 0
        Public Property YStringAngle As Decimal = 0
        Public Property UsePilot As Boolean
        ''' <summary>
        ''' Held as a String starting at the Pat_Lang.Lang_Number.Condition text, not as a Decimal
        ''' like the neighbouring sizes.
        ''' </summary>
        Public Property MinUpliftLoad As String = Pat_Lang.Lang_Number.Condition
        Public Property IsAuxilary As Boolean = False
        ''' <summary>
        ''' Shallow copy. Strings and numbers are copied, but ConductorClearance still refers to the
        ''' same Clearance object, so editing the clone's clearance edits the original's too. Clone
        ''' that object separately when the two must stay independent.
        ''' </summary>
        Public Function Clone() As ClearanceData
            Return MyBase.MemberwiseClone
        End Function
#End Region

    End Class
    ''' <summary>
    ''' Full set of clearance settings for one conductor entry: insulators per string type,
    ''' insulator loads and capacities, offsets, bundle layout (type, spacing, rotation) and the
    ''' swing list. Every property except MinSwing and MaxSwing raises PropertyChanged from its
    ''' setter. The Calculate methods in Pat_Arm read the bundle type, both spacings, the rotation
    ''' angle, VerticalVOffset and the two tension insulators.
    ''' </summary>
    Public Class Clearance
        Implements INotifyPropertyChanged, IDataErrorInfo
#Region "Raised Events"
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' RaiseEvent does nothing when no handler is attached. That is why the constructor can
        ''' assign through the properties before any binding exists.
        ''' </summary>
        Private Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
#End Region

#Region "Public Properties"

        Private _ID As Integer
        Public Property ID As Integer
            Get
                Return _ID
            End Get
            Set(value As Integer)
                _ID = value
                NotifyPropertyChanged("ID") ' required for live updates
            End Set
        End Property
        Private _ClearanceName As String
        Public Property ClearanceName As String
            Get
                Return _ClearanceName
            End Get
            Set(value As String)
                _ClearanceName = value
                NotifyPropertyChanged("ClearanceName") ' required for live updates
            End Set
        End Property

        Private _ClearanceType As Pat_Enums.ClearanceTypeEnum
        Public Property ClearanceType As Pat_Enums.ClearanceTypeEnum
            Get
                Return _ClearanceType
            End Get
            Set(value As Pat_Enums.ClearanceTypeEnum)
                _ClearanceType = value
                NotifyPropertyChanged("ClearanceType") ' required for live updates
            End Set
        End Property

        Private _SuspensionInsulator As Insulator
        Public Property SuspensionInsulator As Insulator
            Get
                Return _SuspensionInsulator
            End Get
            Set(value As Insulator)
                _SuspensionInsulator = value
                NotifyPropertyChanged("SuspensionInsulator") ' required for live updates
            End Set
        End Property

        Private _DeviationDirection As Pat_Enums.DeviationEnum
        Public Property DeviationDirection As Pat_Enums.DeviationEnum
            Get
                Return _DeviationDirection
            End Get
            Set(value As Pat_Enums.DeviationEnum)
                _DeviationDirection = value
                NotifyPropertyChanged("DeviationDirection") ' required for live updates
            End Set
        End Property
        Private _IsSameAsOther As Boolean
        Public Property IsSameAsOther As Boolean
            Get
                Return _IsSameAsOther
            End Get
            Set(value As Boolean)
                _IsSameAsOther = value
                NotifyPropertyChanged("IsSameAsOther") ' required for live updates
            End Set
        End Property


        ''' <summary>
        ''' The tension calculation reads DeviationAngle and DownDropAngle from this insulator for
        ''' the front group of points and from TensionBackInsulator for the back group.
        ''' </summary>
        Private _TensionFrontInsulator As Insulator
        Public Property TensionFrontInsulator As Insulator
            Get
                Return _TensionFrontInsulator
            End Get
            Set(value As Insulator)
                _TensionFrontInsulator = value
                NotifyPropertyChanged("TensionFrontInsulator") ' required for live updates
            End Set
        End Property
        Private _TensionBackInsulator As Insulator
        Public Property TensionBackInsulator As Insulator
            Get
                Return _TensionBackInsulator
            End Get
            Set(value As Insulator)
                _TensionBackInsulator = value
                NotifyPropertyChanged("TensionBackInsulator") ' required for live updates
            End Set
        End Property
        Private _JumperDepth As Decimal
        Public Property JumperDepth As Decimal
            Get
                Return _JumperDepth
            End Get
            Set(value As Decimal)
                _JumperDepth = value
                NotifyPropertyChanged("JumperDepth") ' required for live updates
            End Set
        End Property
        Private _HasPilot As Boolean
        Public Property HasPilot As Boolean
            Get
                Return _HasPilot
            End Get
            Set(value As Boolean)
                _HasPilot = value
                NotifyPropertyChanged("HasPilot") ' required for live updates
            End Set
        End Property
        Private _IsOnePilot As Boolean
        Public Property IsOnePilot As Boolean
            Get
                Return _IsOnePilot
            End Get
            Set(value As Boolean)
                _IsOnePilot = value
                NotifyPropertyChanged("IsOnePilot") ' required for live updates
            End Set
        End Property
        Private _PilotInsulator As Insulator
        Public Property PilotInsulator As Insulator
            Get
                Return _PilotInsulator
            End Get
            Set(value As Insulator)
                _PilotInsulator = value
                NotifyPropertyChanged("PilotInsulator") ' required for live updates
            End Set
        End Property
        Private _VStringInsulator As Insulator
        Public Property VStringInsulator As Insulator
            Get
                Return _VStringInsulator
            End Get
            Set(value As Insulator)
                _VStringInsulator = value
                NotifyPropertyChanged("VStringInsulator") ' required for live updates
            End Set
        End Property
        Private _VStringRadius As Decimal
        Public Property VStringRadius As Decimal
            Get
                Return _VStringRadius
            End Get
            Set(value As Decimal)
                _VStringRadius = value
                NotifyPropertyChanged("VStringRadius") ' required for live updates
            End Set
        End Property
        ''' <summary>
        ''' Subtracted from the conductor node's Z, after scaling, in
        ''' CalculateVStringBundleCondcutorPoints, so a positive value moves the V-string bundle
        ''' down.
        ''' </summary>
        Private _VerticalVOffset As Decimal
        Public Property VerticalVOffset As Decimal
            Get
                Return _VerticalVOffset
            End Get
            Set(value As Decimal)
                _VerticalVOffset = value
                NotifyPropertyChanged("VerticalVOffset") ' required for live updates
            End Set
        End Property
        Private _YStringInsulator As Insulator
        Public Property YStringInsulator As Insulator
            Get
                Return _YStringInsulator
            End Get
            Set(value As Insulator)
                _YStringInsulator = value
                NotifyPropertyChanged("YStringInsulator") ' required for live updates
            End Set
        End Property

        Private _InslWeight As Decimal
        Public Property InslWeight As Decimal
            Get
                Return _InslWeight
            End Get
            Set(value As Decimal)
                _InslWeight = value
                NotifyPropertyChanged("InslWeight") ' required for live updates
            End Set
        End Property
        Private _InslWindArea As Decimal
        Public Property InslWindArea As Decimal
            Get
                Return _InslWindArea
            End Get
            Set(value As Decimal)
                _InslWindArea = value
                NotifyPropertyChanged("InslWindArea") ' required for live updates
            End Set
        End Property
        Private _InslTensionCapacity As Decimal
        Public Property InslTensionCapacity As Decimal
            Get
                Return _InslTensionCapacity
            End Get
            Set(value As Decimal)
                _InslTensionCapacity = value
                NotifyPropertyChanged("InslTensionCapacity") ' required for live updates
            End Set
        End Property
        Private _InslHardwareCapacity As Decimal
        Public Property InslHardwareCapacity As Decimal
            Get
                Return _InslHardwareCapacity
            End Get
            Set(value As Decimal)
                _InslHardwareCapacity = value
                NotifyPropertyChanged("InslHardwareCapacity") ' required for live updates
            End Set
        End Property


        Private _PilotInslWeight As Decimal
        Public Property PilotInslWeight As Decimal
            Get
                Return _PilotInslWeight
            End Get
            Set(value As Decimal)
                _PilotInslWeight = value
                NotifyPropertyChanged("PilotInslWeight") ' required for live updates
            End Set
        End Property
        Private _PilotInslWindArea As Decimal
        Public Property PilotInslWindArea As Decimal
            Get
                Return _PilotInslWindArea
            End Get
            Set(value As Decimal)
                _PilotInslWindArea = value
                NotifyPropertyChanged("PilotInslWindArea") ' required for live updates
            End Set
        End Property
        Private _PilotInslTensionCapacity As Decimal
        Public Property PilotInslTensionCapacity As Decimal
            Get
                Return _PilotInslTensionCapacity
            End Get
            Set(value As Decimal)
                _PilotInslTensionCapacity = value
                NotifyPropertyChanged("PilotInslTensionCapacity") ' required for live updates
            End Set
        End Property
        Private _PilotInslHardwareCapacity As Decimal
        Public Property PilotInslHardwareCapacity As Decimal
            Get
                Return _PilotInslHardwareCapacity
            End Get
            Set(value As Decimal)
                _PilotInslHardwareCapacity = value
                NotifyPropertyChanged("PilotInslHardwareCapacity") ' required for live updates
            End Set
        End Property

        Private _DrawingError As Decimal
        Public Property DrawingError As Decimal
            Get
                Return _DrawingError
            End Get
            Set(value As Decimal)
                _DrawingError = value
                NotifyPropertyChanged("DrawingError") ' required for live updates
            End Set
        End Property
        Private _TowerOffset As Decimal
        Public Property TowerOffset As Decimal
            Get
                Return _TowerOffset
            End Get
            Set(value As Decimal)
                _TowerOffset = value
                NotifyPropertyChanged("TowerOffset") ' required for live updates
            End Set
        End Property
        Private _ArmBotOffset As Decimal
        Public Property ArmBotOffset As Decimal
            Get
                Return _ArmBotOffset
            End Get
            Set(value As Decimal)
                _ArmBotOffset = value
                NotifyPropertyChanged("ArmBotOffset") ' required for live updates
            End Set
        End Property
        Private _ArmTopOffset As Decimal
        Public Property ArmTopOffset As Decimal
            Get
                Return _ArmTopOffset
            End Get
            Set(value As Decimal)
                _ArmTopOffset = value
                NotifyPropertyChanged("ArmTopOffset") ' required for live updates
            End Set
        End Property
        ''' <summary>
        ''' Every Calculate method compares this string for equality with the Pat_Lang.Lang_MenuItem
        ''' names C1, C2, CV3, CL4, CV4, CH6 and CO8. A value that matches none of them gives an
        ''' empty point list. The constructor sets C1.
        ''' </summary>
        Private _BundleConductorType As String
        Public Property BundleConductorType As String
            Get
                Return _BundleConductorType
            End Get
            Set(value As String)
                _BundleConductorType = value
                NotifyPropertyChanged("BundleConductorType") ' required for live updates
            End Set
        End Property
        ''' <summary>
        ''' Side length of the bundle shape before scaling. Every layout uses it, and it is
        ''' multiplied by Scale in each Calculate method.
        ''' </summary>
        Private _ConductorSpacingLength As Decimal
        Public Property ConductorSpacingLength As Decimal
            Get
                Return _ConductorSpacingLength
            End Get
            Set(value As Decimal)
                _ConductorSpacingLength = value
                NotifyPropertyChanged("ConductorSpacingLength") ' required for live updates
            End Set
        End Property
        ''' <summary>
        ''' Only the CV4 layout reads this value, as the vertical distance between its upper and
        ''' lower pair. The other bundle types ignore it.
        ''' </summary>
        Private _ConductorSpacingHeight As Decimal
        Public Property ConductorSpacingHeight As Decimal
            Get
                Return _ConductorSpacingHeight
            End Get
            Set(value As Decimal)
                _ConductorSpacingHeight = value
                NotifyPropertyChanged("ConductorSpacingHeight") ' required for live updates
            End Set
        End Property
        ''' <summary>
        ''' Angle by which the finished bundle is turned about its own centroid. Its sign is flipped
        ''' for points on one side of the arm, so the same stored value produces mirror-image
        ''' bundles on the two sides.
        ''' </summary>
        Private _ConductorRotationAngle As Decimal
        Public Property ConductorRotationAngle As Decimal
            Get
                Return _ConductorRotationAngle
            End Get
            Set(value As Decimal)
                _ConductorRotationAngle = value
                NotifyPropertyChanged("ConductorRotationAngle") ' required for live updates
            End Set
        End Property
        ''' <summary>
        ''' Kept apart from SwingList.Count. The constructor sets 1 to match the single default
        ''' swing, and no code in this class keeps the two in step afterwards.
        ''' </summary>
        Private _nSwingsList As Integer
        Public Property nSwingsList As Integer
            Get
                Return _nSwingsList
            End Get
            Set(value As Integer)
                _nSwingsList = value
                NotifyPropertyChanged("nSwingsList") ' required for live updates
            End Set
        End Property
        ''' <summary>
        ''' Replacing the collection raises PropertyChanged for SwingList. Adding or removing items
        ''' raises the ObservableCollection's own CollectionChanged instead, and edits to an item's
        ''' Angle or Radius come from that ClearanceSwing's PropertyChanged.
        ''' </summary>
        Private _SwingList As ObservableCollection(Of ClearanceSwing)
        Public Property SwingList As ObservableCollection(Of ClearanceSwing)
            Get
                Return _SwingList
            End Get
            Set(value As ObservableCollection(Of ClearanceSwing))
                _SwingList = value
                NotifyPropertyChanged("SwingList") ' required for live updates
            End Set
        End Property
        ''' <summary>
        ''' MinSwing and MaxSwing are plain auto-properties, so setting them raises no
        ''' PropertyChanged, unlike the rest of this class.
        ''' </summary>
        Public Property MinSwing As Decimal
        Public Property MaxSwing As Decimal
#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Passes ClearanceName as the first argument to String.Format with the
        ''' Pat_Lang.Lang_Number.Clearance text as format, so the displayed text follows that format
        ''' string.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format(Pat_Lang.Lang_Number.Clearance, ClearanceName)
        End Function
        ''' <summary>
        ''' With the default _CID of -1 the copy keeps the source's ID and name. Any other _CID sets
        ''' ID and also sets ClearanceName to _Name, so Clone(3) gives ID 3 and an empty name unless
        ''' a name is passed as well.
        ''' </summary>
        Public Function Clone(Optional _CID As Integer = -1, Optional _Name As String = "") As Clearance
            ' MemberwiseClone copies references. The copy shares the insulator objects and
            ' SwingList with its source, which is why the tension calculation clones the two
            ' tension insulators before changing their angles.
            Dim NewClr As Clearance = MyBase.MemberwiseClone()
            If _CID <> -1 Then
                NewClr.ID = _CID
                NewClr.ClearanceName = _Name
            End If
            Return NewClr
        End Function
        ''' <summary>
        ''' Returns Pat_Lang.Lang_Number.Empty for every column, so a binding that uses
        ''' IDataErrorInfo never flags a Clearance field.
        ''' </summary>
        Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
            Get
                Return Pat_Lang.Lang_Number.Empty
            End Get
        End Property
        Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
            Get
                Throw New NotImplementedException()
            End Get
        End Property
#End Region

#Region "Definitions"
        ''' <summary>
        ''' Assigns every default through its property. The results are one swing at angle 0 and
        ''' radius 0, bundle type C1, the default deviation, the I-string clearance type, a
        ''' Suspension-type suspension insulator, and empty-type tension, pilot, V and Y insulators.
        ''' Each instance builds its own insulator objects, so two new Clearances never share them.
        ''' </summary>
        Public Sub New(Optional _id As Integer = 0, Optional _clearanceName As String = "")
            ID = _id
            ClearanceName = _clearanceName
            nSwingsList = 1
            ' ClearanceSwing's constructor takes Angle first and Radius second; both are 0 here.
            ' The collection is built from a one-element array, which matches nSwingsList = 1 just
            ' above.
            Me.SwingList = New ObservableCollection(Of ClearanceSwing)({New ClearanceSwing(0, 0)})
            BundleConductorType = Pat_Lang.Lang_MenuItem.C1
            DeviationDirection = Pat_Enums.DeviationEnum.Default
            ClearanceType = Pat_Enums.ClearanceTypeEnum.Istring
            ' The type string matters: DownDropAngle and DownDropDistance clear each other only on
            ' an insulator whose InsulatorType equals the Suspension menu text.
            SuspensionInsulator = New Insulator(Pat_Lang.Lang_MenuItem.Suspension)
            TensionFrontInsulator = New Insulator(Pat_Lang.Lang_Number.Empty)
            TensionBackInsulator = New Insulator(Pat_Lang.Lang_Number.Empty)
            PilotInsulator = New Insulator(Pat_Lang.Lang_Number.Empty)
            VStringInsulator = New Insulator(Pat_Lang.Lang_Number.Empty)
            YStringInsulator = New Insulator(Pat_Lang.Lang_Number.Empty)
            ' The Y-string insulator carries a second, nested insulator of Suspension type. This
            ' line must follow the one that creates YStringInsulator, or it would dereference
            ' Nothing.
            YStringInsulator.YIStringInsulator = New Insulator(Pat_Lang.Lang_MenuItem.Suspension)
            IsSameAsOther = True
        End Sub
        ''' <summary>
        ''' Sizes and angles for one insulator string. The length fields are linked: changing
        ''' MaxInsulatorLength or AddlInsulatorLinks recomputes TotalInsulatorLength. The setters
        ''' also raise events for related fields so that bound editors query Item again for each of
        ''' them.
        ''' </summary>
        Public Class Insulator
            Implements INotifyPropertyChanged, IDataErrorInfo
#Region "Raised Events"
            Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
            Private Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
            End Sub
#End Region

#Region "Public Properties"
            Private _HangarLength As Decimal
            Private _StrainPlateWidth As Decimal
            Private _MinInsulatorLength As Decimal
            Private _MaxInsulatorLength As Decimal
            Private _AddlInsulatorLinks As Decimal
            Private _TotalInsulatorLength As Decimal
            Private _DownDropAngle As Decimal
            Private _DownDropDistance As Decimal
            Private _DeviationAngle As Decimal
            Private _YIStringInsulator As Insulator
            Private _InsulatorType As String


            ''' <summary>
            ''' The type string decides whether the down-drop angle and distance exclude each other.
            ''' Setting it raises no PropertyChanged, and changing it later does not clear either
            ''' value already stored.
            ''' </summary>
            Public Property InsulatorType As String
                Get
                    Return _InsulatorType
                End Get
                Set(value As String)
                    _InsulatorType = value
                End Set
            End Property
            Public Property HangarLength As Decimal
                Get
                    Return _HangarLength
                End Get
                Set(value As Decimal)
                    _HangarLength = value
                    NotifyPropertyChanged("HangarLength") ' required for live updates
                End Set
            End Property
            Public Property StrainPlateWidth As Decimal
                Get
                    Return _StrainPlateWidth
                End Get
                Set(value As Decimal)
                    _StrainPlateWidth = value
                    NotifyPropertyChanged("StrainPlateWidth") ' required for live updates
                End Set
            End Property
            Public Property MinInsulatorLength As Decimal
                Get
                    Return _MinInsulatorLength
                End Get
                Set(value As Decimal)
                    ' Also raises MaxInsulatorLength because Item reports the Min > Max error
                    ' under both names. Without the second event, a bound Max field would keep its
                    ' old error state. Total is not recomputed here because it depends only on Max
                    ' and the added links.
                    _MinInsulatorLength = value
                    NotifyPropertyChanged("MinInsulatorLength") ' required for live updates
                    NotifyPropertyChanged("MaxInsulatorLength") ' required for live updates
                End Set
            End Property
            Public Property MaxInsulatorLength As Decimal
                Get
                    Return _MaxInsulatorLength
                End Get
                Set(value As Decimal)
                    ' Raises events for Min and AddlInsulatorLinks as well, because Item's checks
                    ' for both of those fields depend on Max.
                    _MaxInsulatorLength = value
                    NotifyPropertyChanged("MaxInsulatorLength") ' required for live updates
                    NotifyPropertyChanged("MinInsulatorLength") ' required for live updates
                    NotifyPropertyChanged("AddlInsulatorLinks") ' required for live updates
                    ' Reads both parts back through the getters after storing the new value.
                    ' Example: Max set to 3.5 with AddlInsulatorLinks 0.25 gives
                    ' TotalInsulatorLength 3.75, and that assignment raises its own
                    ' TotalInsulatorLength event.
                    TotalInsulatorLength = Me.MaxInsulatorLength + Me.AddlInsulatorLinks
                End Set
            End Property
            Public Property AddlInsulatorLinks As Decimal
                Get
                    Return _AddlInsulatorLinks
                End Get
                Set(value As Decimal)
                    _AddlInsulatorLinks = value
                    NotifyPropertyChanged("AddlInsulatorLinks") ' required for live updates
                    NotifyPropertyChanged("MaxInsulatorLength") ' required for live updates
                    ' Same rule as for Max: Total is rebuilt from both parts. Example: Max 3.5
                    ' with links raised from 0.25 to 0.5 gives a Total of 4.0.
                    TotalInsulatorLength = Me.MaxInsulatorLength + Me.AddlInsulatorLinks
                End Set
            End Property
            ''' <summary>
            ''' Setting Total directly bypasses the sum, and no check ties the stored value to Max
            ''' plus links. The next change of Max or of the links overwrites it.
            ''' </summary>
            Public Property TotalInsulatorLength As Decimal
                Get
                    Return _TotalInsulatorLength
                End Get
                Set(value As Decimal)
                    _TotalInsulatorLength = value
                    NotifyPropertyChanged("TotalInsulatorLength") ' required for live updates
                End Set
            End Property


            Public Property DownDropAngle As Decimal
                Get
                    Return _DownDropAngle
                End Get
                Set(value As Decimal)
                    _DownDropAngle = value
                    NotifyPropertyChanged("DownDropAngle") ' required for live updates

                    ' For a Suspension-type insulator the angle and the distance exclude each
                    ' other, so a non-zero angle zeroes the distance. Example: with a distance of
                    ' 0.3, setting the angle to 5 leaves the distance at 0. Setting the angle to 0
                    ' leaves the distance alone. The nested setter call receives 0, so it does not
                    ' reset the angle in turn.
                    If InsulatorType = Pat_Lang.Lang_MenuItem.Suspension Then
                        If value <> 0 Then DownDropDistance = 0
                    End If
                End Set
            End Property
            Public Property DownDropDistance As Decimal
                Get
                    Return _DownDropDistance
                End Get
                Set(value As Decimal)
                    _DownDropDistance = value
                    NotifyPropertyChanged("DownDropDistance") ' required for live updates
                    ' Mirror of the angle rule: a non-zero distance on a Suspension insulator
                    ' zeroes the angle. For any other type, both values may be non-zero together.
                    If InsulatorType = Pat_Lang.Lang_MenuItem.Suspension Then
                        If value <> 0 Then DownDropAngle = 0
                    End If
                End Set
            End Property
            ''' <summary>
            ''' The tension calculation builds its Rotation_3D angle from this value: 90 + DirecSign
            ''' × angle for the front insulator and 90 − DirecSign × angle for the back one.
            ''' </summary>
            Public Property DeviationAngle As Decimal
                Get
                    Return _DeviationAngle
                End Get
                Set(value As Decimal)
                    _DeviationAngle = value
                    NotifyPropertyChanged("DeviationAngle") ' required for live updates
                End Set
            End Property

            ''' <summary>
            ''' Nested insulator used by the Y string. Insulator.Clone copies only this reference,
            ''' so a clone shares the nested object with its source.
            ''' </summary>
            Public Property YIStringInsulator As Insulator
                Get
                    Return _YIStringInsulator
                End Get
                Set(value As Insulator)
                    _YIStringInsulator = value
                    NotifyPropertyChanged("YIStringInsulator")
                End Set
            End Property
#End Region

#Region "Definitions"
            ''' <summary>
            ''' The object-level error text is always the empty-number text. Validation is reported
            ''' per field through Item.
            ''' </summary>
            Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
                Get
                    Return Pat_Lang.Lang_Number.Empty
                End Get
            End Property

            ''' <summary>
            ''' Per-field validation for bound editors. Example: Min 4 and Max 3 flag
            ''' MinInsulatorLength with the invalid-min text and MaxInsulatorLength with the
            ''' invalid-max text. Max 0 with links 0.5 flags AddlInsulatorLinks. Equal Min and Max
            ''' pass, and any other column name gets the empty text.
            ''' </summary>
            Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
                Get
                    Dim result As String = Pat_Lang.Lang_Number.Empty
                    ' VB's And evaluates both sides every time. The column name picks the message,
                    ' and the first two branches apply the same length comparison.
                    If columnName = "MinInsulatorLength" And MinInsulatorLength > MaxInsulatorLength Then
                        result = Pat_Lang.Lang_MenuItem._InvalidMinLn
                    ElseIf columnName = "MaxInsulatorLength" And MinInsulatorLength > MaxInsulatorLength Then
                        result = Pat_Lang.Lang_MenuItem._InvalidMaxLn
                    ElseIf columnName = "AddlInsulatorLinks" And MaxInsulatorLength = 0 And AddlInsulatorLinks > 0 Then
                        result = Pat_Lang.Lang_MenuItem._InvalidInslLn
                    Else
                        result = Pat_Lang.Lang_Number.Empty
                    End If
                    Return result
                End Get
            End Property

            ''' <summary>
            ''' Shallow copy. All Decimal fields and the type string are copied, but
            ''' YIStringInsulator stays shared with the source.
            ''' </summary>
            Public Function Clone() As Insulator
                Return MyBase.MemberwiseClone
            End Function
            ''' <summary>
            ''' The type is set through the property, so passing the Suspension menu text here turns
            ''' on the angle/distance exclusion from the start.
            ''' </summary>
            Public Sub New(Optional _Type As String = "")
                InsulatorType = _Type
            End Sub
#End Region

        End Class

#End Region

    End Class
    ''' <summary>
    ''' One swing case, held as an angle and a radius. Both raise PropertyChanged so a bound swing
    ''' table updates as it is edited. Instances live in Clearance.SwingList.
    ''' </summary>
    Public Class ClearanceSwing
        Implements INotifyPropertyChanged, IDataErrorInfo
#Region "Raised Events"
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Private Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
#End Region

#Region "Public Properties"
        Private _Radius As Decimal
        Public Property Radius As Decimal
            Get
                Return _Radius
            End Get
            Set(value As Decimal)
                _Radius = value
                NotifyPropertyChanged("Radius") ' required for live updates
            End Set
        End Property
        Private _Angle As Decimal
        Public Property Angle As Decimal
            Get
                Return _Angle
            End Get
            Set(value As Decimal)
                _Angle = value
                NotifyPropertyChanged("Angle") ' required for live updates
            End Set
        End Property
        Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
            Get
                Return Pat_Lang.Lang_Number.Empty
            End Get
        End Property
        Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
            Get
                Throw New NotImplementedException()
            End Get
        End Property
#End Region

#Region "Public Methods"
        Public Function Clone() As ClearanceSwing
            Return MyBase.MemberwiseClone()
        End Function
#End Region

#Region "Definitions"

        ''' <summary>
        ''' Argument order is Angle then Radius, the reverse of the property order above. For
        ''' example, New ClearanceSwing(10, 2) gives Angle 10 and Radius 2. The parameterless
        ''' constructor below leaves both at 0.
        ''' </summary>
        Public Sub New(Angle As Decimal, Radius As Decimal)
            Me.Angle = Angle
            Me.Radius = Radius
        End Sub
        Public Sub New()

        End Sub

#End Region

    End Class
    ''' <summary>
    ''' Per-circuit distances and angles: ground clearance, sag and sag error, arm-to-arm spacing,
    ''' shielding angle and two arm angles. Pat_Arm holds one of these as ConductorCircuit. Every
    ''' property raises PropertyChanged, and Item flags no field.
    ''' </summary>
    Public Class Circuit
        Implements INotifyPropertyChanged, IDataErrorInfo
#Region "Raised Events"
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Private Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
#End Region

#Region "Public Properties"
        Private _ID As Integer
        Public Property ID As Integer
            Get
                Return _ID
            End Get
            Set(value As Integer)
                _ID = value
                NotifyPropertyChanged("ID") ' required for live updates
            End Set
        End Property
        Private _CircuitName As String
        Public Property CircuitName As String
            Get
                Return _CircuitName
            End Get
            Set(value As String)
                _CircuitName = value
                NotifyPropertyChanged("CircuitName") ' required for live updates
            End Set
        End Property
        Private _GroundClear As Decimal
        Public Property GroundClear As Decimal
            Get
                Return _GroundClear
            End Get
            Set(value As Decimal)
                _GroundClear = value
                NotifyPropertyChanged("GroundClear") ' required for live updates
            End Set
        End Property

        Private _MaxCondSag As Decimal
        Public Property MaxCondSag As Decimal
            Get
                Return _MaxCondSag
            End Get
            Set(value As Decimal)
                _MaxCondSag = value
                NotifyPropertyChanged("MaxCondSag") ' required for live updates
            End Set
        End Property

        Private _SagError As Decimal
        ''' <summary>
        ''' SagErrorPercent is stored in _SagError and SagError in _ErrorSag. The field names cross
        ''' over, so keep each property paired with its own field when editing.
        ''' </summary>
        Public Property SagErrorPercent As Decimal
            Get
                Return _SagError
            End Get
            Set(value As Decimal)
                _SagError = value
                NotifyPropertyChanged("SagErrorPercent") ' required for live updates
            End Set
        End Property
        Private _ErrorSag As Decimal
        Public Property SagError As Decimal
            Get
                Return _ErrorSag
            End Get
            Set(value As Decimal)
                _ErrorSag = value
                NotifyPropertyChanged("SagError") ' required for live updates
            End Set
        End Property


        Private _VArmToArm As Decimal
        Public Property VArmToArm As Decimal
            Get
                Return _VArmToArm
            End Get
            Set(value As Decimal)
                _VArmToArm = value
                NotifyPropertyChanged("VArmToArm") ' required for live updates
            End Set
        End Property
        Private _HArmToArm As Decimal
        Public Property HArmToArm As Decimal
            Get
                Return _HArmToArm
            End Get
            Set(value As Decimal)
                _HArmToArm = value
                NotifyPropertyChanged("HArmToArm") ' required for live updates
            End Set
        End Property
        Private _ShieldingAngle As Decimal
        Public Property ShieldingAngle As Decimal
            Get
                Return _ShieldingAngle
            End Get
            Set(value As Decimal)
                _ShieldingAngle = value
                NotifyPropertyChanged("ShieldingAngle") ' required for live updates
            End Set
        End Property
        Private _InArmElevAngle As Decimal
        Public Property InArmElevAngle As Decimal
            Get
                Return _InArmElevAngle
            End Get
            Set(value As Decimal)
                _InArmElevAngle = value
                NotifyPropertyChanged("InArmElevAngle") ' required for live updates
            End Set
        End Property
        Private _InArmBotAngle As Decimal
        Public Property InArmBotAngle As Decimal
            Get
                Return _InArmBotAngle
            End Get
            Set(value As Decimal)
                _InArmBotAngle = value
                NotifyPropertyChanged("InArmBotAngle") ' required for live updates
            End Set
        End Property

        Public ReadOnly Property Item(columnName As String) As String Implements IDataErrorInfo.Item
            Get
                Return Pat_Lang.Lang_Number.Empty
            End Get
        End Property
        Public ReadOnly Property [Error] As String Implements IDataErrorInfo.Error
            Get
                Throw New NotImplementedException()
            End Get
        End Property

#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Uses the same format text as Clearance.ToString, with CircuitName as the argument, so
        ''' circuits and clearances are displayed alike.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format(Pat_Lang.Lang_Number.Clearance, CircuitName)
        End Function
        ''' <summary>
        ''' Every field is a value type or a String, so this shallow copy gives independent values.
        ''' </summary>
        Public Function Clone() As Circuit
            Return MyBase.MemberwiseClone
        End Function

#End Region

#Region "Definitions"
        ''' <summary>
        ''' Sets ID and name through the properties; all distances and angles start at 0. The
        ''' parameterless constructor leaves the name as Nothing.
        ''' </summary>
        Public Sub New(_id As Integer, _ctName As String)
            ID = _id
            CircuitName = _ctName
        End Sub
        Public Sub New()

        End Sub

#End Region

    End Class

#End Region
#Region "SubFunctions"
    ''' <summary>
    ''' Shallow copy. Value fields and strings are copied, but every List, OArmSlope,
    ''' ConductorCircuit and ClearanceList remain the same objects as in the source. Adding a node
    ''' to the clone's AllNodes therefore adds it to the source's too.
    ''' </summary>
    Public Function Clone() As Pat_Arm
        Return MyBase.MemberwiseClone()
    End Function
    ''' <summary>
    ''' Linear search of AllNodes by one of three names: NameOriginal, PLSName, or Name for
    ''' DefaultName and any other enum value. The first match is returned. With no match, a new,
    ''' empty Pat_Node comes back instead of Nothing, so a Nothing check cannot detect a miss.
    ''' </summary>
    Public Function FindNode(PName As String, Optional _CheckName As Pat_Enums.NodeNameEnum = Pat_Enums.NodeNameEnum.DefaultName, Optional _CheckUnmodified As Boolean = False) As Pat_Node
        For n = 0 To Me.AllNodes.Count - 1
            ' The mode is tested for each node inside the loop, but it never changes during the
            ' search, so every node is compared on the same property.
            If _CheckName = Pat_Enums.NodeNameEnum.OriginalName Then
                If PName = Me.AllNodes(n).NameOriginal Then
                    Return Me.AllNodes(n)
                Else
                    Continue For
                End If
            ElseIf _CheckName = Pat_Enums.NodeNameEnum.PLSName Then
                If PName = Me.AllNodes(n).PLSName Then
                    Return Me.AllNodes(n)
                Else
                    Continue For
                End If
            Else
                If PName = Me.AllNodes(n).Name Then
                    Return Me.AllNodes(n)
                End If
            End If
        Next
        ' The placeholder node is not added to AllNodes, so values written to it are not kept with
        ' the arm.
        Return New Pat_Node
    End Function
    ''' <summary>
    ''' Finds the first node in AllNodes whose x, y and z each pass Pat_Math.EqualApprox against the
    ''' arguments, with 0.00002 as the tolerance argument on every axis. Like the name lookup, it
    ''' returns a new Pat_Node when nothing matches.
    ''' </summary>
    Public Function FindNode(x As Decimal, y As Decimal, z As Decimal) As Pat_Node
        For n = 0 To Me.AllNodes.Count - 1
            ' And evaluates all three tests, and a node is returned only when all three axes pass.
            If _
                Pat_Math.EqualApprox(x, Me.AllNodes(n).x, 0.00002D) And
                Pat_Math.EqualApprox(y, Me.AllNodes(n).y, 0.00002D) And
                Pat_Math.EqualApprox(z, Me.AllNodes(n).z, 0.00002D) _
                Then
                Return Me.AllNodes(n)
            End If
        Next
        Return New Pat_Node
    End Function
    ''' <summary>
    ''' Copies point.FullPLSName to the node's mirror partners. A partner's name is the part of
    ''' point.Name before the first Underline symbol plus the Left or Right word. The partner's
    ''' FullPLSName becomes point's FullPLSName with its last character dropped and a side word
    ''' appended. This arm is searched for both sides, _SameRightArm only for Right partners and
    ''' _SameFrontArm only for Left partners. An optional arm that is Nothing is skipped.
    ''' </summary>
    Public Sub SetFullPLSName(point As Pat_Node, Optional _SameRightArm As Pat_Arm = Nothing, Optional _SameFrontArm As Pat_Arm = Nothing)
        Dim SymPoint As Pat_Node
        ' The Left block and the Right block both run when Symmetry contains both words. The tests
        ' are substring checks, so any Symmetry text containing the Left word counts.
        ' point.Symmetry must not be Nothing.
        If point.Symmetry.Contains(Pat_Lang.Lang_Word.Left) Then
            ' FirstOrDefault returns Nothing when no node has the built name, and the next line
            ' then does nothing. The search can find point itself if its own Name equals the built
            ' name. In that case the later blocks read the FullPLSName just written.
            SymPoint = Me.AllNodes.FirstOrDefault(Function(p) p.Name = (Split(point.Name, Pat_Lang.Lang_Symbol.Underline))(0) & Pat_Lang.Lang_Word.Left)
            ' Remove(Length - 1) drops exactly one character, so point.FullPLSName must be at
            ' least one character long; an empty string makes Remove(-1) throw
            ' ArgumentOutOfRangeException. Example: a five-character full name keeps its first
            ' four characters and gains the Left word.
            If SymPoint IsNot Nothing Then SymPoint.FullPLSName = point.FullPLSName.Remove(point.FullPLSName.Length - 1) & Pat_Lang.Lang_Word.Left
        End If
        If point.Symmetry.Contains(Pat_Lang.Lang_Word.Right) Then
            SymPoint = Me.AllNodes.FirstOrDefault(Function(p) p.Name = (Split(point.Name, Pat_Lang.Lang_Symbol.Underline))(0) & Pat_Lang.Lang_Word.Right)
            If SymPoint IsNot Nothing Then SymPoint.FullPLSName = point.FullPLSName.Remove(point.FullPLSName.Length - 1) & Pat_Lang.Lang_Word.Right
        End If
        ' In the arm passed as _SameRightArm, the Right partner gets the LeftShort word instead of
        ' Right, so the same base name carries a different side suffix there.
        If _SameRightArm IsNot Nothing Then
            If point.Symmetry.Contains(Pat_Lang.Lang_Word.Right) Then
                SymPoint = _SameRightArm.AllNodes.FirstOrDefault(Function(p) p.Name = (Split(point.Name, Pat_Lang.Lang_Symbol.Underline))(0) & Pat_Lang.Lang_Word.Right)
                If SymPoint IsNot Nothing Then SymPoint.FullPLSName = point.FullPLSName.Remove(point.FullPLSName.Length - 1) & Pat_Lang.Lang_Word.LeftShort
            End If
        End If
        If _SameFrontArm IsNot Nothing Then
            If point.Symmetry.Contains(Pat_Lang.Lang_Word.Left) Then
                SymPoint = _SameFrontArm.AllNodes.FirstOrDefault(Function(p) p.Name = (Split(point.Name, Pat_Lang.Lang_Symbol.Underline))(0) & Pat_Lang.Lang_Word.Left)
                ' The Left partner in _SameFrontArm gets the Left word followed by the Right word.
                ' When point's FullPLSName already ends with the Right word, the Empty word is
                ' appended instead. EndsWith checks the full name before its last character is
                ' removed.
                If SymPoint IsNot Nothing Then SymPoint.FullPLSName = point.FullPLSName.Remove(point.FullPLSName.Length - 1) & Pat_Lang.Lang_Word.Left & CStr(If(point.FullPLSName.EndsWith(Pat_Lang.Lang_Word.Right), Pat_Lang.Lang_Word.Empty, Pat_Lang.Lang_Word.Right))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the sub-conductor positions of a suspension bundle. It scales the attachment point,
    ''' lays out the bundle shape around it, swings each sub-conductor about PivotPoint by _SwAngle,
    ''' and then rotates the set about its centroid by the conductor rotation angle. Main-arm
    ''' results lie in the XZ plane with Y = 0, and auxiliary results lie in the YZ plane with X =
    ''' 0. PivotPoint is neither scaled nor shifted by CM, so the caller supplies it in drawing
    ''' units.
    ''' </summary>
    Public Function CalculateSuspensionBundleConductorPoints(_CID As Integer, PivotPoint As Vector3D, RotatePoint As Vector3D, _SwAngle As Decimal, Optional _IsAuxilary As Boolean = False, Optional Scale As Decimal = 1, Optional CM As Decimal = 0) As List(Of Vector3D)
        Dim Pnld As New List(Of Vector3D)
        Dim _ConductorList As New List(Of Vector3D)
        ' _CID is a list position, so ClearanceList(2) is the third entry whatever its ClrID is.
        Dim _BundleConductor As Clearance = Me.ClearanceList(_CID).ConductorClearance
        ' Spacing is scaled together with the point so the bundle keeps its proportions in drawing
        ' units. For example, spacing 0.45 at Scale 20 gives 9 between sub-conductors.
        Dim _BundleSpacingLength As Decimal = _BundleConductor.ConductorSpacingLength * Scale
        Dim _BundleSpacingHeight As Decimal = _BundleConductor.ConductorSpacingHeight * Scale
        ' Both angles pass through Pat_Math.ToRad and then into Math.Cos and Math.Sin, which take
        ' radians. _Angle swings each sub-conductor about the pivot, and _ConductorRotation later
        ' turns the finished bundle about its centroid.
        Dim _ConductorRotation As Decimal = Pat_Math.ToRad(_BundleConductor.ConductorRotationAngle)
        Dim _Angle As Decimal = Pat_Math.ToRad(_SwAngle)

        'scale the actual points
        RotatePoint.X *= Scale
        ' Vector3D is a structure, so RotatePoint is a private copy and these changes never reach
        ' the caller's vector. Only X is shifted by CM, and only after scaling: X 2, Scale 10 and
        ' CM 5 give 15, while Y and Z are only scaled.
        RotatePoint.X -= CM
        RotatePoint.Y *= Scale
        RotatePoint.Z *= Scale

        Dim x As Decimal
        Dim y As Decimal
        Dim z As Decimal

        'Invert the bundle
        If _IsAuxilary Then
            ' On auxiliary arms the side is read from Y, and the angle flips when Y is below 0. On
            ' main arms it flips when X is above 0. Example: a scaled, shifted X of 3 with a 15°
            ' rotation uses −15°, while an X of 0 or below keeps +15°, so bundles on the two sides
            ' come out as mirror images.
            If RotatePoint.Y < 0 Then
                _ConductorRotation = -_ConductorRotation
            End If
        Else
            If RotatePoint.X > 0 Then
                _ConductorRotation = -_ConductorRotation
            End If
        End If

        'calculate the points before symmetry
        'first conductor
        x = RotatePoint.X - _BundleSpacingLength / 2
        ' The default pair sits half a spacing either side of the point on both X and Y. Only the
        ' offset on the current plane's axis survives, because the main-arm form below drops y and
        ' the auxiliary form drops x.
        y = RotatePoint.Y - _BundleSpacingLength / 2
        z = RotatePoint.Z

        ' Rotation about PivotPoint by _Angle. Main example: pivot at the origin, x 1, z 0 and a
        ' 90° swing give x' ≈ 0 and z' = 1. The auxiliary form rotates in the YZ plane and also
        ' negates the Y offset: at a 0° swing it gives Y' = 2·PivotPoint.Y − y, so y 3 with pivot
        ' Y 1 lands at −1.
        Dim P1 As Vector3D = If(_IsAuxilary,
                                New Vector3D(0, PivotPoint.Y - ((y - PivotPoint.Y) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle)), PivotPoint.Z + (y - PivotPoint.Y) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)),
                                New Vector3D(PivotPoint.X + (x - PivotPoint.X) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle), 0, PivotPoint.Z + (x - PivotPoint.X) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)))

        'second conductor
        x = RotatePoint.X + _BundleSpacingLength / 2
        y = RotatePoint.Y + _BundleSpacingLength / 2
        z = RotatePoint.Z

        Dim P2 As Vector3D = If(_IsAuxilary,
                                New Vector3D(0, PivotPoint.Y - ((y - PivotPoint.Y) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle)), PivotPoint.Z + (y - PivotPoint.Y) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)),
                                New Vector3D(PivotPoint.X + (x - PivotPoint.X) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle), 0, PivotPoint.Z + (x - PivotPoint.X) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)))

        ' C1 discards the pair and uses the swung attachment point alone, giving a one-point list.
        If _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.C1 Then
            x = RotatePoint.X
            y = RotatePoint.Y
            z = RotatePoint.Z
            P1 = If(_IsAuxilary,
                        New Vector3D(0, PivotPoint.Y - ((y - PivotPoint.Y) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle)), PivotPoint.Z + (y - PivotPoint.Y) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)),
                        New Vector3D(PivotPoint.X + (x - PivotPoint.X) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle), 0, PivotPoint.Z + (x - PivotPoint.X) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)))
            Pnld.Add(P1)
        ElseIf _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.C2 Then
            ' C2 uses the pair already built: two sub-conductors a full spacing apart at the
            ' attachment height.
            Pnld.AddRange({P1, P2})
        ElseIf _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.CV3 Then
            x = RotatePoint.X
            y = RotatePoint.Y
            ' CV3 replaces P1 with a point spacing × √3/2 below the attachment and rebuilds the
            ' pair as P4 and P5, giving an equilateral triangle that points down. Spacing 0.4 puts
            ' the lower point 0.3464 under the pair.
            z = RotatePoint.Z - _BundleSpacingLength * Math.Sqrt(3) / 2
            P1 = If(_IsAuxilary,
                        New Vector3D(0, PivotPoint.Y - ((y - PivotPoint.Y) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle)), PivotPoint.Z + (y - PivotPoint.Y) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)),
                        New Vector3D(PivotPoint.X + (x - PivotPoint.X) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle), 0, PivotPoint.Z + (x - PivotPoint.X) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)))

            x = RotatePoint.X - _BundleSpacingLength / 2
            y = RotatePoint.Y - _BundleSpacingLength / 2
            z = RotatePoint.Z
            Dim P4 As Vector3D = If(_IsAuxilary,
                                    New Vector3D(0, PivotPoint.Y - ((y - PivotPoint.Y) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle)), PivotPoint.Z + (y - PivotPoint.Y) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)),
                                    New Vector3D(PivotPoint.X + (x - PivotPoint.X) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle), 0, PivotPoint.Z + (x - PivotPoint.X) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)))

            x = RotatePoint.X + _BundleSpacingLength / 2
            y = RotatePoint.Y + _BundleSpacingLength / 2
            z = RotatePoint.Z
            Dim P5 As Vector3D = If(_IsAuxilary,
                                    New Vector3D(0, PivotPoint.Y - ((y - PivotPoint.Y) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle)), PivotPoint.Z + (y - PivotPoint.Y) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)),
                                    New Vector3D(PivotPoint.X + (x - PivotPoint.X) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle), 0, PivotPoint.Z + (x - PivotPoint.X) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)))

            Pnld.AddRange({P1, P4, P5})
        ElseIf _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.CL4 Then
            x = RotatePoint.X + _BundleSpacingLength / 2
            y = RotatePoint.Y + _BundleSpacingLength / 2
            ' CL4 adds a lower pair a full spacing below the upper pair, forming a square with
            ' side equal to the spacing. The list order is upper minus side, upper plus side,
            ' lower plus side, lower minus side.
            z = RotatePoint.Z - _BundleSpacingLength
            Dim P3 As Vector3D = If(_IsAuxilary,
                                    New Vector3D(0, PivotPoint.Y - ((y - PivotPoint.Y) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle)), PivotPoint.Z + (y - PivotPoint.Y) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)),
                                    New Vector3D(PivotPoint.X + (x - PivotPoint.X) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle), 0, PivotPoint.Z + (x - PivotPoint.X) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)))

            x = RotatePoint.X - _BundleSpacingLength / 2
            y = RotatePoint.Y - _BundleSpacingLength / 2
            z = RotatePoint.Z - _BundleSpacingLength
            Dim P4 As Vector3D = If(_IsAuxilary,
                                    New Vector3D(0, PivotPoint.Y - ((y - PivotPoint.Y) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle)), PivotPoint.Z + (y - PivotPoint.Y) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)),
                                    New Vector3D(PivotPoint.X + (x - PivotPoint.X) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle), 0, PivotPoint.Z + (x - PivotPoint.X) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)))

            Pnld.AddRange({P1, P2, P3, P4})
        ElseIf _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.CV4 Then
            x = RotatePoint.X + _BundleSpacingLength / 2
            y = RotatePoint.Y + _BundleSpacingLength / 2
            ' CV4 builds the same four-point shape, but the lower pair drops by
            ' ConductorSpacingHeight instead of the spacing, so the rectangle can be taller or
            ' shorter than it is wide.
            z = RotatePoint.Z - _BundleSpacingHeight
            Dim P3 As Vector3D = If(_IsAuxilary,
                                    New Vector3D(0, PivotPoint.Y - ((y - PivotPoint.Y) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle)), PivotPoint.Z + (y - PivotPoint.Y) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)),
                                    New Vector3D(PivotPoint.X + (x - PivotPoint.X) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle), 0, PivotPoint.Z + (x - PivotPoint.X) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)))

            x = RotatePoint.X - _BundleSpacingLength / 2
            y = RotatePoint.Y - _BundleSpacingLength / 2
            z = RotatePoint.Z - _BundleSpacingHeight
            Dim P4 As Vector3D = If(_IsAuxilary,
                                    New Vector3D(0, PivotPoint.Y - ((y - PivotPoint.Y) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle)), PivotPoint.Z + (y - PivotPoint.Y) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)),
                                    New Vector3D(PivotPoint.X + (x - PivotPoint.X) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle), 0, PivotPoint.Z + (x - PivotPoint.X) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)))

            Pnld.AddRange({P1, P2, P3, P4})
        ElseIf _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.CH6 Then
            Dim _RotationAngle6 As Decimal = Pat_Math.ToRad(60)
            ' CH6 builds a regular hexagon, side equal to the spacing, hanging from the top pair.
            ' P3 and P6 sit one spacing out from the centre (½ + cos 60° = 1 on the plus side, −½
            ' + cos 120° = −1 on the minus side) at √3/2 spacings down, and P4 and P5 close the
            ' bottom edge at √3 spacings down. Spacing 1 gives a width of 2 and a height of 1.732.
            x = RotatePoint.X + _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(_RotationAngle6)
            y = RotatePoint.Y + _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(_RotationAngle6)
            z = RotatePoint.Z - _BundleSpacingLength * Math.Sin(_RotationAngle6)
            Dim P3 As Vector3D = If(_IsAuxilary,
                                    New Vector3D(0, PivotPoint.Y - ((y - PivotPoint.Y) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle)), PivotPoint.Z + (y - PivotPoint.Y) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)),
                                    New Vector3D(PivotPoint.X + (x - PivotPoint.X) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle), 0, PivotPoint.Z + (x - PivotPoint.X) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)))

            x = RotatePoint.X + _BundleSpacingLength / 2
            y = RotatePoint.Y + _BundleSpacingLength / 2
            z = RotatePoint.Z - Math.Sqrt(3) * _BundleSpacingLength
            Dim P4 As Vector3D = If(_IsAuxilary,
                                    New Vector3D(0, PivotPoint.Y - ((y - PivotPoint.Y) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle)), PivotPoint.Z + (y - PivotPoint.Y) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)),
                                    New Vector3D(PivotPoint.X + (x - PivotPoint.X) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle), 0, PivotPoint.Z + (x - PivotPoint.X) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)))

            x = RotatePoint.X - _BundleSpacingLength / 2
            y = RotatePoint.Y - _BundleSpacingLength / 2
            z = RotatePoint.Z - Math.Sqrt(3) * _BundleSpacingLength
            Dim P5 As Vector3D = If(_IsAuxilary,
                                    New Vector3D(0, PivotPoint.Y - ((y - PivotPoint.Y) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle)), PivotPoint.Z + (y - PivotPoint.Y) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)),
                                    New Vector3D(PivotPoint.X + (x - PivotPoint.X) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle), 0, PivotPoint.Z + (x - PivotPoint.X) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)))

            x = RotatePoint.X - _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(_RotationAngle6 * 2)
            y = RotatePoint.Y - _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(_RotationAngle6 * 2)
            z = RotatePoint.Z - _BundleSpacingLength * Math.Sin(_RotationAngle6 * 2)
            Dim P6 As Vector3D = If(_IsAuxilary,
                                    New Vector3D(0, PivotPoint.Y - ((y - PivotPoint.Y) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle)), PivotPoint.Z + (y - PivotPoint.Y) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)),
                                    New Vector3D(PivotPoint.X + (x - PivotPoint.X) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle), 0, PivotPoint.Z + (x - PivotPoint.X) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)))

            Pnld.AddRange({P1, P2, P3, P4, P5, P6})
        ElseIf _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.CO8 Then
            Dim _RotationAngle8 As Decimal = Pat_Math.ToRad(45)
            ' CO8 builds a regular octagon, side equal to the spacing, below the top pair. With
            ' spacing 1: P3 at +1.207 across and 0.707 down, P4 at +1.207 and 1.707 down, P5 and
            ' P6 at ±0.5 and 2.414 (1 + √2) down, and P7 and P8 at −1.207 and 1.707 and 0.707
            ' down.
            x = RotatePoint.X + _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(_RotationAngle8)
            y = RotatePoint.Y + _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(_RotationAngle8)
            z = RotatePoint.Z - _BundleSpacingLength * Math.Sin(_RotationAngle8)
            Dim P3 As Vector3D = If(_IsAuxilary,
                                    New Vector3D(0, PivotPoint.Y - ((y - PivotPoint.Y) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle)), PivotPoint.Z + (y - PivotPoint.Y) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)),
                                    New Vector3D(PivotPoint.X + (x - PivotPoint.X) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle), 0, PivotPoint.Z + (x - PivotPoint.X) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)))

            x = RotatePoint.X + _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(_RotationAngle8)
            y = RotatePoint.Y + _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(_RotationAngle8)
            z = RotatePoint.Z - _BundleSpacingLength * Math.Sin(_RotationAngle8) - _BundleSpacingLength
            Dim P4 As Vector3D = If(_IsAuxilary,
                                    New Vector3D(0, PivotPoint.Y - ((y - PivotPoint.Y) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle)), PivotPoint.Z + (y - PivotPoint.Y) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)),
                                    New Vector3D(PivotPoint.X + (x - PivotPoint.X) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle), 0, PivotPoint.Z + (x - PivotPoint.X) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)))

            x = RotatePoint.X + _BundleSpacingLength / 2
            y = RotatePoint.Y + _BundleSpacingLength / 2
            z = RotatePoint.Z - _BundleSpacingLength * (1 + Math.Sqrt(2))
            Dim P5 As Vector3D = If(_IsAuxilary,
                                    New Vector3D(0, PivotPoint.Y - ((y - PivotPoint.Y) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle)), PivotPoint.Z + (y - PivotPoint.Y) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)),
                                    New Vector3D(PivotPoint.X + (x - PivotPoint.X) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle), 0, PivotPoint.Z + (x - PivotPoint.X) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)))

            x = RotatePoint.X - _BundleSpacingLength / 2
            y = RotatePoint.Y - _BundleSpacingLength / 2
            z = RotatePoint.Z - _BundleSpacingLength * (1 + Math.Sqrt(2))
            Dim P6 As Vector3D = If(_IsAuxilary,
                                    New Vector3D(0, PivotPoint.Y - ((y - PivotPoint.Y) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle)), PivotPoint.Z + (y - PivotPoint.Y) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)),
                                    New Vector3D(PivotPoint.X + (x - PivotPoint.X) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle), 0, PivotPoint.Z + (x - PivotPoint.X) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)))

            x = RotatePoint.X - _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(3 * _RotationAngle8)
            y = RotatePoint.Y - _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(3 * _RotationAngle8)
            z = RotatePoint.Z - _BundleSpacingLength * Math.Sin(3 * _RotationAngle8) - _BundleSpacingLength
            Dim P7 As Vector3D = If(_IsAuxilary,
                                    New Vector3D(0, PivotPoint.Y - ((y - PivotPoint.Y) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle)), PivotPoint.Z + (y - PivotPoint.Y) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)),
                                    New Vector3D(PivotPoint.X + (x - PivotPoint.X) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle), 0, PivotPoint.Z + (x - PivotPoint.X) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)))

            x = RotatePoint.X - _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(3 * _RotationAngle8)
            y = RotatePoint.Y - _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(3 * _RotationAngle8)
            z = RotatePoint.Z - _BundleSpacingLength * Math.Sin(3 * _RotationAngle8)
            Dim P8 As Vector3D = If(_IsAuxilary,
                                    New Vector3D(0, PivotPoint.Y - ((y - PivotPoint.Y) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle)), PivotPoint.Z + (y - PivotPoint.Y) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)),
                                    New Vector3D(PivotPoint.X + (x - PivotPoint.X) * Math.Cos(_Angle) - (z - PivotPoint.Z) * Math.Sin(_Angle), 0, PivotPoint.Z + (x - PivotPoint.X) * Math.Sin(_Angle) + (z - PivotPoint.Z) * Math.Cos(_Angle)))

            Pnld.AddRange({P1, P2, P3, P4, P5, P6, P7, P8})
        End If

        'calculate the point after symmetry
        Dim _Center As New Vector3D(0, 0, 0)
        ' The bundle turns about the mean of its own points, not about the attachment point. For
        ' the downward shapes (CV3, CL4, CV4, CH6, CO8) that centre lies below the attachment, so
        ' a non-zero rotation also moves the top pair.
        For Each element As Vector3D In Pnld
            _Center.X += element.X
            _Center.Y += element.Y
            _Center.Z += element.Z
        Next
        ' With an unrecognised bundle type Pnld is empty. The Double division 0 / 0 then gives NaN
        ' without an exception, and the loop below adds nothing, so the method returns an empty
        ' list.
        _Center.X /= Pnld.Count
        _Center.Y /= Pnld.Count
        _Center.Z /= Pnld.Count

        ' component is a copy of the list entry because Vector3D is a structure. The rotated
        ' values reach the result only through the Add below, and Pnld keeps the unrotated points.
        For Each component As Vector3D In Pnld
            Dim x_new As Decimal
            Dim y_new As Decimal
            Dim z_new As Decimal
            If _IsAuxilary Then
                ' Auxiliary arms turn in the YZ plane with the same formula as the main-arm
                ' branch, so their bundles rotate about an axis along X instead of Y.
                y_new = _Center.Y + (component.Y - _Center.Y) * Math.Cos(_ConductorRotation) - (component.Z - _Center.Z) * Math.Sin(_ConductorRotation)
                z_new = _Center.Z + (component.Y - _Center.Y) * Math.Sin(_ConductorRotation) + (component.Z - _Center.Z) * Math.Cos(_ConductorRotation)
                component.Y = y_new
                component.Z = z_new
            Else
                ' Main-arm rotation about the centroid in the XZ plane. Example: centroid at the
                ' origin, a point at x 1 and z 0, and the angle flipped to −90° give x_new 0 and
                ' z_new −1, so the point moves one unit down.
                x_new = _Center.X + (component.X - _Center.X) * Math.Cos(_ConductorRotation) - (component.Z - _Center.Z) * Math.Sin(_ConductorRotation)
                z_new = _Center.Z + (component.X - _Center.X) * Math.Sin(_ConductorRotation) + (component.Z - _Center.Z) * Math.Cos(_ConductorRotation)
                component.X = x_new
                component.Z = z_new
            End If
            _ConductorList.Add(component)
        Next
        Return _ConductorList
    End Function
    ''' <summary>
    ''' Builds sub-conductor positions for a tension set. The front group around FPoint is turned
    ''' about FCenter with the front insulator's angles, and the back group around BPoint is turned
    ''' about BCenter with the back insulator's angles, each through Pat_Math.Rotation_3D. Each
    ''' group is then rotated about its own centroid. The front list is returned and the back list
    ''' is written to MainBackPoints. FCenter and BCenter are not scaled.
    ''' </summary>
    Public Function CalculateTensionBundleCondcutorPoints(_CID As Integer, FCenter As Vector3D, BCenter As Vector3D, FPoint As Vector3D, BPoint As Vector3D, ByRef MainBackPoints As List(Of Vector3D), DirecSign As Integer, Optional _IsAuxilary As Boolean = False, Optional Scale As Decimal = 1, Optional CM As Decimal = 0, Optional _EffectiveFrontDownDropAngle? As Decimal = Nothing, Optional _EffectiveBackDownDropAngle? As Decimal = Nothing) As List(Of Vector3D)
        Dim MainFrontPoints As New List(Of Vector3D)
        Dim BackPoints As New List(Of Vector3D)

        Dim _BundleConductor As Clearance = Me.ClearanceList(_CID).ConductorClearance
        ' Optional overrides of the down-drop angles. When either one is given, the clearance and
        ' both tension insulators are cloned and the override is applied to the copy, so
        ' ClearanceList keeps its stored angles. When both are Nothing, the stored objects are
        ' read directly and nothing is written.
        If _EffectiveFrontDownDropAngle IsNot Nothing OrElse _EffectiveBackDownDropAngle IsNot Nothing Then
            _BundleConductor = _BundleConductor.Clone(-1, Pat_Lang.Lang_Number.Empty)
            ' Clearance.Clone is shallow, so without these two clones the copy would still share
            ' the insulators and the DownDropAngle change below would alter the stored ones. On a
            ' Suspension-type insulator the DownDropAngle setter can also zero DownDropDistance,
            ' which now happens only on the copy.
            _BundleConductor.TensionFrontInsulator = _BundleConductor.TensionFrontInsulator.Clone()
            _BundleConductor.TensionBackInsulator = _BundleConductor.TensionBackInsulator.Clone()

            ' Each override replaces only its own side, so a front override leaves the back angle
            ' as stored.
            If _EffectiveFrontDownDropAngle IsNot Nothing Then _BundleConductor.TensionFrontInsulator.DownDropAngle = _EffectiveFrontDownDropAngle.Value
            If _EffectiveBackDownDropAngle IsNot Nothing Then _BundleConductor.TensionBackInsulator.DownDropAngle = _EffectiveBackDownDropAngle.Value
        End If

        Dim _BundleSpacingLength As Decimal = _BundleConductor.ConductorSpacingLength * Scale
        Dim _BundleSpacingHeight As Decimal = _BundleConductor.ConductorSpacingHeight * Scale
        Dim _ConductorRotation As Decimal = Pat_Math.ToRad(_BundleConductor.ConductorRotationAngle)
        ' Deviation angles passed to Rotation_3D: front is 90 + DirecSign × front deviation, back
        ' is 90 − DirecSign × back deviation. Example: both deviations 10 with DirecSign 1 give
        ' 100 in front and 80 behind, and DirecSign −1 swaps them to 80 and 100. DirecSign 0 gives
        ' 90 on both sides whatever the deviation.
        Dim _DeviationFrontAngle As Decimal = 90 + DirecSign * _BundleConductor.TensionFrontInsulator.DeviationAngle
        Dim _DeviationBackAngle As Decimal = 90 + DirecSign * (-_BundleConductor.TensionBackInsulator.DeviationAngle)

        'scale the actual points
        FPoint.X *= Scale
        ' FPoint and BPoint are structure copies, so scaling them here leaves the caller's vectors
        ' unchanged. X is shifted by CM after scaling, as in the suspension method.
        FPoint.X -= CM
        FPoint.Y *= Scale
        FPoint.Z *= Scale

        BPoint.X *= Scale
        BPoint.X -= CM
        BPoint.Y *= Scale
        BPoint.Z *= Scale


        Dim x As Decimal
        Dim y As Decimal
        Dim z As Decimal

        'Invert the bundle
        If _IsAuxilary Then
            ' The flip is decided from FPoint alone and applied to both groups, so the front and
            ' back bundles always turn the same way.
            If FPoint.Y < 0 Then
                _ConductorRotation = -_ConductorRotation
            End If
        Else
            If FPoint.X > 0 Then
                _ConductorRotation = -_ConductorRotation
            End If
        End If

        ' C1 passes each attachment point through Rotation_3D as it is, giving one front point and
        ' one back point.
        If _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.C1 Then
            x = FPoint.X
            y = FPoint.Y
            z = FPoint.Z
            ' Argument pattern used for every point below: centre, point, deviation angle, then
            ' the down-drop angle in the fourth slot for auxiliary arms or in the fifth slot for
            ' main arms, with 0 in the other slot.
            Dim P1 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))
            MainFrontPoints.Add(P1)

            x = BPoint.X
            y = BPoint.Y
            z = BPoint.Z
            Dim B1 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))
            BackPoints.Add(B1)
        ElseIf _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.C2 Then
            ' Unlike the suspension layout, tension offsets go to X on auxiliary arms and to Y on
            ' main arms, and each shape is built around the attachment point instead of hanging
            ' below it. C2 places two points half a spacing either side.
            x = FPoint.X - If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = FPoint.Y - If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = FPoint.Z
            Dim P1 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            x = FPoint.X + If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = FPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = FPoint.Z
            Dim P2 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))
            MainFrontPoints.AddRange({P1, P2})

            x = BPoint.X - If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = BPoint.Y - If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = BPoint.Z
            Dim B1 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            x = BPoint.X + If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = BPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = BPoint.Z
            Dim B2 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            BackPoints.AddRange({B1, B2})
        ElseIf _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.CV3 Then
            Dim _RotationAngle6 As Decimal = Pat_Math.ToRad(60)
            x = FPoint.X
            y = FPoint.Y
            ' CV3 places P1 spacing × √3/4 below the point, and P2 and P3 at ∓ half a spacing and
            ' spacing × √3/4 above it (−cos 60° = −½, −cos 120° = +½, sin 60° = sin 120° = √3/2,
            ' minus √3/4). Spacing 0.4 gives a lower point 0.1732 down and an upper pair 0.1732
            ' up, 0.4 apart.
            z = FPoint.Z - _BundleSpacingLength * Math.Sqrt(3) / 4
            Dim P1 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            x = FPoint.X + If(_IsAuxilary, -_BundleSpacingLength * Math.Cos(_RotationAngle6), 0)
            y = FPoint.Y + If(_IsAuxilary, 0, -_BundleSpacingLength * Math.Cos(_RotationAngle6))
            z = FPoint.Z - (-_BundleSpacingLength * Math.Sin(_RotationAngle6)) - _BundleSpacingLength * Math.Sqrt(3) / 2 / 2
            Dim P2 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            x = FPoint.X + If(_IsAuxilary, -_BundleSpacingLength * Math.Cos(2 * _RotationAngle6), 0)
            y = FPoint.Y + If(_IsAuxilary, 0, -_BundleSpacingLength * Math.Cos(2 * _RotationAngle6))
            z = FPoint.Z - (-_BundleSpacingLength * Math.Sin(2 * _RotationAngle6)) - _BundleSpacingLength * Math.Sqrt(3) / 2 / 2
            Dim P3 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            MainFrontPoints.AddRange({P1, P2, P3})

            x = BPoint.X
            y = BPoint.Y
            z = BPoint.Z - _BundleSpacingLength * Math.Sqrt(3) / 4
            Dim B1 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            x = BPoint.X + If(_IsAuxilary, -_BundleSpacingLength * Math.Cos(_RotationAngle6), 0)
            y = BPoint.Y + If(_IsAuxilary, 0, -_BundleSpacingLength * Math.Cos(_RotationAngle6))
            z = BPoint.Z - (-_BundleSpacingLength * Math.Sin(_RotationAngle6)) - _BundleSpacingLength * Math.Sqrt(3) / 2 / 2
            Dim B2 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            x = BPoint.X + If(_IsAuxilary, -_BundleSpacingLength * Math.Cos(2 * _RotationAngle6), 0)
            y = BPoint.Y + If(_IsAuxilary, 0, -_BundleSpacingLength * Math.Cos(2 * _RotationAngle6))
            z = BPoint.Z - (-_BundleSpacingLength * Math.Sin(2 * _RotationAngle6)) - _BundleSpacingLength * Math.Sqrt(3) / 2 / 2
            Dim B3 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))
            BackPoints.AddRange({B1, B2, B3})

        ElseIf _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.CL4 Then
            ' CL4 is a square with side equal to the spacing, centred on the point: corners at ±
            ' half a spacing across and ± half a spacing up and down.
            x = FPoint.X - If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = FPoint.Y - If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = FPoint.Z + _BundleSpacingLength / 2
            Dim P1 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            x = FPoint.X + If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = FPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = FPoint.Z + _BundleSpacingLength / 2
            Dim P2 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            x = FPoint.X - If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = FPoint.Y - If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = FPoint.Z - _BundleSpacingLength / 2
            Dim P3 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            x = FPoint.X + If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = FPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = FPoint.Z - _BundleSpacingLength / 2
            Dim P4 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            MainFrontPoints.AddRange({P1, P2, P3, P4})

            x = BPoint.X - If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = BPoint.Y - If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = BPoint.Z + _BundleSpacingLength / 2
            Dim B1 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            x = BPoint.X + If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = BPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = BPoint.Z + _BundleSpacingLength / 2
            Dim B2 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            x = BPoint.X - If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = BPoint.Y - If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = BPoint.Z - _BundleSpacingLength / 2
            Dim B3 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            x = BPoint.X + If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = BPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = BPoint.Z - _BundleSpacingLength / 2
            Dim B4 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            BackPoints.AddRange({B1, B2, B3, B4})
        ElseIf _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.CV4 Then
            ' CV4 is centred the same way but uses ConductorSpacingHeight for the vertical
            ' distance. Height 0.6 puts the pairs 0.3 above and 0.3 below.
            x = FPoint.X - If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = FPoint.Y - If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = FPoint.Z + _BundleSpacingHeight / 2
            Dim P1 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            x = FPoint.X + If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = FPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = FPoint.Z + _BundleSpacingHeight / 2
            Dim P2 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            x = FPoint.X - If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = FPoint.Y - If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = FPoint.Z - _BundleSpacingHeight / 2
            Dim P3 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            x = FPoint.X + If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = FPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = FPoint.Z - _BundleSpacingHeight / 2
            Dim P4 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))
            MainFrontPoints.AddRange({P1, P2, P3, P4})

            x = BPoint.X - If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = BPoint.Y - If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = BPoint.Z + _BundleSpacingHeight / 2
            Dim B1 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            x = BPoint.X + If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = BPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = BPoint.Z + _BundleSpacingHeight / 2
            Dim B2 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))


            x = BPoint.X - If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = BPoint.Y - If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = BPoint.Z - _BundleSpacingHeight / 2
            Dim B3 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            x = BPoint.X + If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = BPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = BPoint.Z - _BundleSpacingHeight / 2
            Dim B4 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            BackPoints.AddRange({B1, B2, B3, B4})
        ElseIf _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.CH6 Then
            Dim _RotationAngle6 As Decimal = Pat_Math.ToRad(60)
            x = FPoint.X - If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = FPoint.Y - If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = FPoint.Z + _BundleSpacingLength * Math.Sqrt(3) / 2
            Dim P1 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            x = FPoint.X + If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = FPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = FPoint.Z + _BundleSpacingLength * Math.Sqrt(3) / 2
            Dim P2 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            ' CH6 is a centred hexagon. The top and bottom pairs sit at ± half a spacing across
            ' and ± spacing × √3/2 up and down. P3 and P6 sit at the point's height one spacing
            ' out, because cos 120° − ½ = −1 and subtracting it gives +1. Spacing 1 puts P3 at +1
            ' and P6 at −1.
            x = FPoint.X - If(_IsAuxilary, _BundleSpacingLength * Math.Cos(2 * _RotationAngle6) - _BundleSpacingLength / 2, 0)
            y = FPoint.Y - If(_IsAuxilary, 0, _BundleSpacingLength * Math.Cos(2 * _RotationAngle6) - _BundleSpacingLength / 2)
            z = FPoint.Z
            Dim P3 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            x = FPoint.X + If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = FPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = FPoint.Z - _BundleSpacingLength * Math.Sqrt(3) / 2
            Dim P4 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            x = FPoint.X - If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = FPoint.Y - If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = FPoint.Z - _BundleSpacingLength * Math.Sqrt(3) / 2
            Dim P5 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            x = FPoint.X + If(_IsAuxilary, _BundleSpacingLength * Math.Cos(2 * _RotationAngle6) - _BundleSpacingLength / 2, 0)
            y = FPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength * Math.Cos(2 * _RotationAngle6) - _BundleSpacingLength / 2)
            z = FPoint.Z
            Dim P6 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            MainFrontPoints.AddRange({P1, P2, P3, P4, P5, P6})

            x = BPoint.X - If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = BPoint.Y - If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = BPoint.Z + _BundleSpacingLength * Math.Sqrt(3) / 2
            Dim B1 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            x = BPoint.X + If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = BPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = BPoint.Z + _BundleSpacingLength * Math.Sqrt(3) / 2
            Dim B2 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            x = BPoint.X - If(_IsAuxilary, _BundleSpacingLength * Math.Cos(2 * _RotationAngle6) - _BundleSpacingLength / 2, 0)
            y = BPoint.Y - If(_IsAuxilary, 0, _BundleSpacingLength * Math.Cos(2 * _RotationAngle6) - _BundleSpacingLength / 2)
            z = BPoint.Z
            Dim B3 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            x = BPoint.X + If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = BPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = BPoint.Z - _BundleSpacingLength * Math.Sqrt(3) / 2
            Dim B4 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            x = BPoint.X - If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = BPoint.Y - If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = BPoint.Z - _BundleSpacingLength * Math.Sqrt(3) / 2
            Dim B5 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            x = BPoint.X + If(_IsAuxilary, _BundleSpacingLength * Math.Cos(2 * _RotationAngle6) - _BundleSpacingLength / 2, 0)
            y = BPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength * Math.Cos(2 * _RotationAngle6) - _BundleSpacingLength / 2)
            z = BPoint.Z
            Dim B6 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            BackPoints.AddRange({B1, B2, B3, B4, B5, B6})
        ElseIf _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.CO8 Then
            Dim _RotationAngle8 As Decimal = Pat_Math.ToRad(45)
            x = FPoint.X - If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = FPoint.Y - If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            ' CO8 is a centred octagon with half-height h = spacing × (1 + √2)/2: top pair at ±½
            ' and +h, bottom pair at ±½ and −h. With spacing 1, h ≈ 1.207, P3 and P4 sit at +1.207
            ' across and +0.5 and −0.5 height, and P7 and P8 at −1.207 and −0.5 and +0.5.
            z = FPoint.Z + _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2
            Dim P1 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            x = FPoint.X + If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = FPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = FPoint.Z + _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2
            Dim P2 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            ' The side points stand ½ + cos 45° ≈ 1.207 spacings out, the same as h, so the
            ' octagon is as wide as it is tall.
            x = FPoint.X + If(_IsAuxilary, _BundleSpacingLength * Math.Cos(_RotationAngle8) + _BundleSpacingLength / 2, 0)
            y = FPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength * Math.Cos(_RotationAngle8) + _BundleSpacingLength / 2)
            z = FPoint.Z - _BundleSpacingLength * Math.Sin(_RotationAngle8) + _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2
            Dim P3 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            x = FPoint.X + If(_IsAuxilary, _BundleSpacingLength * Math.Cos(_RotationAngle8) + _BundleSpacingLength / 2, 0)
            y = FPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength * Math.Cos(_RotationAngle8) + _BundleSpacingLength / 2)
            z = FPoint.Z - _BundleSpacingLength * Math.Sin(_RotationAngle8) - _BundleSpacingLength + _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2
            Dim P4 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            x = FPoint.X + If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = FPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = FPoint.Z - _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2
            Dim P5 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            x = FPoint.X - If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = FPoint.Y - If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = FPoint.Z - _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2
            Dim P6 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            x = FPoint.X + If(_IsAuxilary, _BundleSpacingLength * Math.Cos(3 * _RotationAngle8) - _BundleSpacingLength / 2, 0)
            y = FPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength * Math.Cos(3 * _RotationAngle8) - _BundleSpacingLength / 2)
            z = FPoint.Z - _BundleSpacingLength * Math.Sin(3 * _RotationAngle8) - _BundleSpacingLength + _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2
            Dim P7 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))

            x = FPoint.X + If(_IsAuxilary, _BundleSpacingLength * Math.Cos(3 * _RotationAngle8) - _BundleSpacingLength / 2, 0)
            y = FPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength * Math.Cos(3 * _RotationAngle8) - _BundleSpacingLength / 2)
            z = FPoint.Z - _BundleSpacingLength * Math.Sin(3 * _RotationAngle8) + _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2
            Dim P8 As Vector3D = Pat_Math.Rotation_3D(FCenter, New Vector3D(x, y, z), _DeviationFrontAngle, If(_IsAuxilary, _BundleConductor.TensionFrontInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionFrontInsulator.DownDropAngle))
            MainFrontPoints.AddRange({P1, P2, P3, P4, P5, P6, P7, P8})

            x = BPoint.X - If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = BPoint.Y - If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = BPoint.Z + _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2
            Dim B1 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            x = BPoint.X + If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = BPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = BPoint.Z + _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2
            Dim B2 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            x = BPoint.X + If(_IsAuxilary, _BundleSpacingLength * Math.Cos(_RotationAngle8) + _BundleSpacingLength / 2, 0)
            y = BPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength * Math.Cos(_RotationAngle8) + _BundleSpacingLength / 2)
            z = BPoint.Z - _BundleSpacingLength * Math.Sin(_RotationAngle8) + _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2
            Dim B3 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            x = BPoint.X + If(_IsAuxilary, _BundleSpacingLength * Math.Cos(_RotationAngle8) + _BundleSpacingLength / 2, 0)
            y = BPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength * Math.Cos(_RotationAngle8) + _BundleSpacingLength / 2)
            z = BPoint.Z - _BundleSpacingLength * Math.Sin(_RotationAngle8) - _BundleSpacingLength + _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2
            Dim B4 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            x = BPoint.X + If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = BPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = BPoint.Z - _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2
            Dim B5 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            x = BPoint.X - If(_IsAuxilary, _BundleSpacingLength / 2, 0)
            y = BPoint.Y - If(_IsAuxilary, 0, _BundleSpacingLength / 2)
            z = BPoint.Z - _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2
            Dim B6 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            x = BPoint.X + If(_IsAuxilary, _BundleSpacingLength * Math.Cos(3 * _RotationAngle8) - _BundleSpacingLength / 2, 0)
            y = BPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength * Math.Cos(3 * _RotationAngle8) - _BundleSpacingLength / 2)
            z = BPoint.Z - _BundleSpacingLength * Math.Sin(3 * _RotationAngle8) - _BundleSpacingLength + _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2
            Dim B7 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            x = BPoint.X + If(_IsAuxilary, _BundleSpacingLength * Math.Cos(3 * _RotationAngle8) - _BundleSpacingLength / 2, 0)
            y = BPoint.Y + If(_IsAuxilary, 0, _BundleSpacingLength * Math.Cos(3 * _RotationAngle8) - _BundleSpacingLength / 2)
            z = BPoint.Z - _BundleSpacingLength * Math.Sin(3 * _RotationAngle8) + _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2
            Dim B8 As Vector3D = Pat_Math.Rotation_3D(BCenter, New Vector3D(x, y, z), _DeviationBackAngle, If(_IsAuxilary, _BundleConductor.TensionBackInsulator.DownDropAngle, 0), If(_IsAuxilary, 0, _BundleConductor.TensionBackInsulator.DownDropAngle))

            BackPoints.AddRange({B1, B2, B3, B4, B5, B6, B7, B8})
        End If

        'calculate the point after symmetry
        Dim _Center As New Vector3D(0, 0, 0)
        ' Front and back groups are turned about their own centroids. An empty group, from an
        ' unrecognised bundle type, gives NaN centres and no points, so both lists come back
        ' empty.
        For Each element As Vector3D In MainFrontPoints
            _Center.X += element.X
            _Center.Y += element.Y
            _Center.Z += element.Z
        Next
        _Center.X /= MainFrontPoints.Count
        _Center.Y /= MainFrontPoints.Count
        _Center.Z /= MainFrontPoints.Count

        Dim _NewListFront As New List(Of Vector3D)
        For Each component As Vector3D In MainFrontPoints
            Dim x_new As Decimal
            Dim y_new As Decimal
            Dim z_new As Decimal
            If _IsAuxilary Then
                ' This rotation runs after Rotation_3D, so the bundle turn is taken about the
                ' group already deviated and dropped, using the same plane choice as the
                ' suspension method.
                y_new = _Center.Y + (component.Y - _Center.Y) * Math.Cos(_ConductorRotation) - (component.Z - _Center.Z) * Math.Sin(_ConductorRotation)
                z_new = _Center.Z + (component.Y - _Center.Y) * Math.Sin(_ConductorRotation) + (component.Z - _Center.Z) * Math.Cos(_ConductorRotation)
                component.Y = y_new
                component.Z = z_new
            Else
                x_new = _Center.X + (component.X - _Center.X) * Math.Cos(_ConductorRotation) - (component.Z - _Center.Z) * Math.Sin(_ConductorRotation)
                z_new = _Center.Z + (component.X - _Center.X) * Math.Sin(_ConductorRotation) + (component.Z - _Center.Z) * Math.Cos(_ConductorRotation)
                component.X = x_new
                component.Z = z_new
            End If
            _NewListFront.Add(component)
        Next

        ' _Center is reset before the back sum so that the front totals do not carry over into the
        ' back centroid.
        _Center = New Vector3D(0, 0, 0)
        For Each element As Vector3D In BackPoints
            _Center.X += element.X
            _Center.Y += element.Y
            _Center.Z += element.Z
        Next
        _Center.X /= BackPoints.Count
        _Center.Y /= BackPoints.Count
        _Center.Z /= BackPoints.Count

        Dim _NewListBack As New List(Of Vector3D)
        For Each component As Vector3D In BackPoints
            Dim x_new As Decimal
            Dim y_new As Decimal
            Dim z_new As Decimal
            If _IsAuxilary Then
                y_new = _Center.Y + (component.Y - _Center.Y) * Math.Cos(_ConductorRotation) - (component.Z - _Center.Z) * Math.Sin(_ConductorRotation)
                z_new = _Center.Z + (component.Y - _Center.Y) * Math.Sin(_ConductorRotation) + (component.Z - _Center.Z) * Math.Cos(_ConductorRotation)
                component.Y = y_new
                component.Z = z_new
            Else
                x_new = _Center.X + (component.X - _Center.X) * Math.Cos(_ConductorRotation) - (component.Z - _Center.Z) * Math.Sin(_ConductorRotation)
                z_new = _Center.Z + (component.X - _Center.X) * Math.Sin(_ConductorRotation) + (component.Z - _Center.Z) * Math.Cos(_ConductorRotation)
                component.X = x_new
                component.Z = z_new
            End If

            _NewListBack.Add(component)
        Next
        ' MainBackPoints receives a new list object; any list the caller passed in is not filled.
        ' The caller must read the ByRef argument after the call.
        MainBackPoints = _NewListBack
        Return _NewListFront
    End Function
    ''' <summary>
    ''' Lays out a pilot bundle directly around PPoint, with no swing, deviation or down-drop, then
    ''' turns it about its centroid by the conductor rotation angle. Unlike the tension method,
    ''' offsets go to X on main arms and to Y on auxiliary arms. Neither coordinate is set to 0, so
    ''' the results keep the point's third coordinate.
    ''' </summary>
    Public Function CalculatePilotBundlePoints(_CID As Integer, PPoint As Vector3D, Optional _IsAuxilary As Boolean = False, Optional Scale As Decimal = 1, Optional CM As Decimal = 0) As List(Of Vector3D)
        Dim _Points As New List(Of Vector3D)
        Dim _Center As Vector3D
        ' Bundle settings come from the same ClearanceData entry as the main conductors, so the
        ' pilot bundle repeats the main bundle's type, spacing and rotation.
        Dim _Pilot As Clearance = Me.ClearanceList(_CID).ConductorClearance
        Dim _BundleSpacingLength As Decimal = _Pilot.ConductorSpacingLength * Scale
        Dim _BundleSpacingHeight As Decimal = _Pilot.ConductorSpacingHeight * Scale
        Dim _ConductorRotation As Decimal = Pat_Math.ToRad(_Pilot.ConductorRotationAngle)

        'scale the actual points
        PPoint.X *= Scale
        ' PPoint is a structure copy, so this scaling and CM shift stay local to the method.
        PPoint.X -= CM
        PPoint.Y *= Scale
        PPoint.Z *= Scale

        'Invert the bundle
        If _IsAuxilary Then
            If PPoint.Y < 0 Then
                _ConductorRotation = -_ConductorRotation
            End If
        Else
            If PPoint.X > 0 Then
                _ConductorRotation = -_ConductorRotation
            End If
        End If

        ' C1 returns the scaled point itself. A single point is its own centroid, so the rotation
        ' below leaves it in place.
        If _Pilot.BundleConductorType = Pat_Lang.Lang_MenuItem.C1 Then
            _Points.Add(PPoint)
        ElseIf _Pilot.BundleConductorType = Pat_Lang.Lang_MenuItem.C2 Then
            Dim P1 As New Vector3D(PPoint.X + If(_IsAuxilary, 0, _BundleSpacingLength / 2), PPoint.Y + If(_IsAuxilary, _BundleSpacingLength / 2, 0), PPoint.Z)
            Dim P2 As New Vector3D(PPoint.X - If(_IsAuxilary, 0, _BundleSpacingLength / 2), PPoint.Y - If(_IsAuxilary, _BundleSpacingLength / 2, 0), PPoint.Z)
            _Points.AddRange({P1, P2})
        ElseIf _Pilot.BundleConductorType = Pat_Lang.Lang_MenuItem.CV3 Then
            Dim _RotationAngle6 As Decimal = Pat_Math.ToRad(60)
            ' CV3 uses the same triangle as the tension method but lists P2 and P3 in the opposite
            ' order: P2 at +½ spacing and P3 at −½.
            Dim P1 As New Vector3D(PPoint.X, PPoint.Y, PPoint.Z - _BundleSpacingLength * Math.Sqrt(3) / 4)
            Dim P2 As New Vector3D(PPoint.X + If(_IsAuxilary, 0, -_BundleSpacingLength * Math.Cos(2 * _RotationAngle6)), PPoint.Y + If(_IsAuxilary, -_BundleSpacingLength * Math.Cos(2 * _RotationAngle6), 0), PPoint.Z - (-_BundleSpacingLength * Math.Sin(2 * _RotationAngle6)) - _BundleSpacingLength * Math.Sqrt(3) / 2 / 2)
            Dim P3 As New Vector3D(PPoint.X + If(_IsAuxilary, 0, -_BundleSpacingLength * Math.Cos(_RotationAngle6)), PPoint.Y + If(_IsAuxilary, -_BundleSpacingLength * Math.Cos(_RotationAngle6), 0), PPoint.Z - (-_BundleSpacingLength * Math.Sin(_RotationAngle6)) - _BundleSpacingLength * Math.Sqrt(3) / 2 / 2)
            _Points.AddRange({P1, P2, P3})
        ElseIf _Pilot.BundleConductorType = Pat_Lang.Lang_MenuItem.CL4 Then
            Dim P1 As New Vector3D(PPoint.X + If(_IsAuxilary, 0, _BundleSpacingLength / 2), PPoint.Y + If(_IsAuxilary, _BundleSpacingLength / 2, 0), PPoint.Z + _BundleSpacingLength / 2)
            Dim P2 As New Vector3D(PPoint.X - If(_IsAuxilary, 0, _BundleSpacingLength / 2), PPoint.Y - If(_IsAuxilary, _BundleSpacingLength / 2, 0), PPoint.Z + _BundleSpacingLength / 2)
            Dim P3 As New Vector3D(PPoint.X + If(_IsAuxilary, 0, _BundleSpacingLength / 2), PPoint.Y + If(_IsAuxilary, _BundleSpacingLength / 2, 0), PPoint.Z - _BundleSpacingLength / 2)
            Dim P4 As New Vector3D(PPoint.X - If(_IsAuxilary, 0, _BundleSpacingLength / 2), PPoint.Y - If(_IsAuxilary, _BundleSpacingLength / 2, 0), PPoint.Z - _BundleSpacingLength / 2)
            _Points.AddRange({P1, P2, P3, P4})
        ElseIf _Pilot.BundleConductorType = Pat_Lang.Lang_MenuItem.CV4 Then
            Dim P1 As New Vector3D(PPoint.X + If(_IsAuxilary, 0, _BundleSpacingLength / 2), PPoint.Y + If(_IsAuxilary, _BundleSpacingLength / 2, 0), PPoint.Z + _BundleSpacingHeight / 2)
            Dim P2 As New Vector3D(PPoint.X - If(_IsAuxilary, 0, _BundleSpacingLength / 2), PPoint.Y - If(_IsAuxilary, _BundleSpacingLength / 2, 0), PPoint.Z + _BundleSpacingHeight / 2)
            Dim P3 As New Vector3D(PPoint.X + If(_IsAuxilary, 0, _BundleSpacingLength / 2), PPoint.Y + If(_IsAuxilary, _BundleSpacingLength / 2, 0), PPoint.Z - _BundleSpacingHeight / 2)
            Dim P4 As New Vector3D(PPoint.X - If(_IsAuxilary, 0, _BundleSpacingLength / 2), PPoint.Y - If(_IsAuxilary, _BundleSpacingLength / 2, 0), PPoint.Z - _BundleSpacingHeight / 2)
            _Points.AddRange({P1, P2, P3, P4})
        ElseIf _Pilot.BundleConductorType = Pat_Lang.Lang_MenuItem.CH6 Then
            Dim _RotationAngle6 As Decimal = Pat_Math.ToRad(60)
            ' CH6 is the centred hexagon from the tension method with the points in a different
            ' order: P3 at −1 spacing, P6 at +1, and P4 and P5 on swapped sides.
            Dim P1 As New Vector3D(PPoint.X + If(_IsAuxilary, 0, _BundleSpacingLength / 2), PPoint.Y + If(_IsAuxilary, _BundleSpacingLength / 2, 0), PPoint.Z + _BundleSpacingLength * Math.Sqrt(3) / 2)
            Dim P2 As New Vector3D(PPoint.X - If(_IsAuxilary, 0, _BundleSpacingLength / 2), PPoint.Y - If(_IsAuxilary, _BundleSpacingLength / 2, 0), PPoint.Z + _BundleSpacingLength * Math.Sqrt(3) / 2)
            Dim P3 As New Vector3D(PPoint.X + If(_IsAuxilary, 0, _BundleSpacingLength * Math.Cos(2 * _RotationAngle6) - _BundleSpacingLength / 2), PPoint.Y + If(_IsAuxilary, _BundleSpacingLength * Math.Cos(2 * _RotationAngle6) - _BundleSpacingLength / 2, 0), PPoint.Z)
            Dim P4 As New Vector3D(PPoint.X - If(_IsAuxilary, 0, _BundleSpacingLength / 2), PPoint.Y - If(_IsAuxilary, _BundleSpacingLength / 2, 0), PPoint.Z - _BundleSpacingLength * Math.Sqrt(3) / 2)
            Dim P5 As New Vector3D(PPoint.X + If(_IsAuxilary, 0, _BundleSpacingLength / 2), PPoint.Y + If(_IsAuxilary, _BundleSpacingLength / 2, 0), PPoint.Z - _BundleSpacingLength * Math.Sqrt(3) / 2)
            Dim P6 As New Vector3D(PPoint.X - If(_IsAuxilary, 0, _BundleSpacingLength * Math.Cos(2 * _RotationAngle6) - _BundleSpacingLength / 2), PPoint.Y - If(_IsAuxilary, _BundleSpacingLength * Math.Cos(2 * _RotationAngle6) - _BundleSpacingLength / 2, 0), PPoint.Z)
            _Points.AddRange({P1, P2, P3, P4, P5, P6})
        ElseIf _Pilot.BundleConductorType = Pat_Lang.Lang_MenuItem.CO8 Then
            Dim _RotationAngle8 As Decimal = Pat_Math.ToRad(45)
            ' CO8 is the centred octagon listed in outline order. The order is the top pair, then
            ' the left side (P3 upper, P4 lower, at −1.207 spacings), then the bottom pair from
            ' left to right, then the right side (P7 lower, P8 upper, at +1.207).
            Dim P1 As New Vector3D(PPoint.X + If(_IsAuxilary, 0, _BundleSpacingLength / 2), PPoint.Y + If(_IsAuxilary, _BundleSpacingLength / 2, 0), PPoint.Z + _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2)
            Dim P2 As New Vector3D(PPoint.X - If(_IsAuxilary, 0, _BundleSpacingLength / 2), PPoint.Y - If(_IsAuxilary, _BundleSpacingLength / 2, 0), PPoint.Z + _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2)
            Dim P3 As New Vector3D(PPoint.X + If(_IsAuxilary, 0, _BundleSpacingLength * Math.Cos(3 * _RotationAngle8) - _BundleSpacingLength / 2), PPoint.Y + If(_IsAuxilary, _BundleSpacingLength * Math.Cos(3 * _RotationAngle8) - _BundleSpacingLength / 2, 0), PPoint.Z - _BundleSpacingLength * Math.Sin(3 * _RotationAngle8) + _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2)
            Dim P4 As New Vector3D(PPoint.X + If(_IsAuxilary, 0, _BundleSpacingLength * Math.Cos(3 * _RotationAngle8) - _BundleSpacingLength / 2), PPoint.Y + If(_IsAuxilary, _BundleSpacingLength * Math.Cos(3 * _RotationAngle8) - _BundleSpacingLength / 2, 0), PPoint.Z - _BundleSpacingLength * Math.Sin(3 * _RotationAngle8) - _BundleSpacingLength + _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2)
            Dim P5 As New Vector3D(PPoint.X - If(_IsAuxilary, 0, _BundleSpacingLength / 2), PPoint.Y - If(_IsAuxilary, _BundleSpacingLength / 2, 0), PPoint.Z - _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2)
            Dim P6 As New Vector3D(PPoint.X + If(_IsAuxilary, 0, _BundleSpacingLength / 2), PPoint.Y + If(_IsAuxilary, _BundleSpacingLength / 2, 0), PPoint.Z - _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2)
            Dim P7 As New Vector3D(PPoint.X + If(_IsAuxilary, 0, _BundleSpacingLength * Math.Cos(_RotationAngle8) + _BundleSpacingLength / 2), PPoint.Y + If(_IsAuxilary, _BundleSpacingLength * Math.Cos(_RotationAngle8) + _BundleSpacingLength / 2, 0), PPoint.Z - _BundleSpacingLength * Math.Sin(_RotationAngle8) - _BundleSpacingLength + _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2)
            Dim P8 As New Vector3D(PPoint.X + If(_IsAuxilary, 0, _BundleSpacingLength * Math.Cos(_RotationAngle8) + _BundleSpacingLength / 2), PPoint.Y + If(_IsAuxilary, _BundleSpacingLength * Math.Cos(_RotationAngle8) + _BundleSpacingLength / 2, 0), PPoint.Z - _BundleSpacingLength * Math.Sin(_RotationAngle8) + _BundleSpacingLength * (1 + Math.Sqrt(2)) / 2)
            _Points.AddRange({P1, P2, P3, P4, P5, P6, P7, P8})
        End If

        'calculate the point after symmetry
        _Center = New Vector3D(0, 0, 0)
        ' For the point-symmetric shapes (C2, CL4, CV4, CH6, CO8) the centroid falls on the scaled
        ' point, so the rotation turns those bundles about PPoint. The CV3 triangle's centroid
        ' sits spacing × √3/12 above it.
        For Each element As Vector3D In _Points
            _Center.X += element.X
            _Center.Y += element.Y
            _Center.Z += element.Z
        Next
        _Center.X /= _Points.Count
        _Center.Y /= _Points.Count
        _Center.Z /= _Points.Count

        ' Each component is a structure copy. The rotated copies go into _NewList while _Points
        ' keeps the unrotated layout. An unrecognised bundle type leaves _Points empty, and the
        ' result is an empty list.
        Dim _NewList As New List(Of Vector3D)
        For Each component As Vector3D In _Points
            Dim x_new As Decimal
            Dim y_new As Decimal
            Dim z_new As Decimal
            If _IsAuxilary Then
                y_new = _Center.Y + (component.Y - _Center.Y) * Math.Cos(_ConductorRotation) - (component.Z - _Center.Z) * Math.Sin(_ConductorRotation)
                z_new = _Center.Z + (component.Y - _Center.Y) * Math.Sin(_ConductorRotation) + (component.Z - _Center.Z) * Math.Cos(_ConductorRotation)
                component.Y = y_new
                component.Z = z_new
            Else
                x_new = _Center.X + (component.X - _Center.X) * Math.Cos(_ConductorRotation) - (component.Z - _Center.Z) * Math.Sin(_ConductorRotation)
                z_new = _Center.Z + (component.X - _Center.X) * Math.Sin(_ConductorRotation) + (component.Z - _Center.Z) * Math.Cos(_ConductorRotation)
                component.X = x_new
                component.Z = z_new
            End If

            _NewList.Add(component)
        Next

        Return _NewList
    End Function

    ''' <summary>
    ''' Lays out a V-string bundle hanging from _CondNode with no swing. The node is scaled, shifted
    ''' by CM on X and lowered by VerticalVOffset, the shape is built as in the suspension method
    ''' (top pair at node height, the rest below), and the set is turned about its centroid.
    ''' Main-arm points have Y = 0 and auxiliary points have X = 0.
    ''' </summary>
    Public Function CalculateVStringBundleCondcutorPoints(_CID As Integer, _CondNode As Vector3D, Optional _IsAuxilary As Boolean = False, Optional Scale As Decimal = 1, Optional CM As Decimal = 0) As List(Of Vector3D)
        Dim Pnld As New List(Of Vector3D)
        Dim _ConductorList As New List(Of Vector3D)
        Dim _BundleConductor As Clearance = Me.ClearanceList(_CID).ConductorClearance
        Dim _BundleSpacingLength As Decimal = _BundleConductor.ConductorSpacingLength * Scale
        Dim _BundleSpacingHeight As Decimal = _BundleConductor.ConductorSpacingHeight * Scale
        Dim _ConductorRotation As Decimal = Pat_Math.ToRad(_BundleConductor.ConductorRotationAngle)


        'scale the actual points
        _CondNode.X *= Scale
        _CondNode.X -= CM
        _CondNode.Y *= Scale
        _CondNode.Z *= Scale
        ' The offset is scaled as well: Z 10, Scale 2 and VerticalVOffset 0.5 give 20 − 1 = 19.
        _CondNode.Z -= _BundleConductor.VerticalVOffset * Scale

        Dim x As Decimal
        Dim y As Decimal
        Dim z As Decimal

        'Invert the bundle
        If _IsAuxilary Then
            If _CondNode.Y < 0 Then
                _ConductorRotation = -_ConductorRotation
            End If
        Else
            If _CondNode.X > 0 Then
                _ConductorRotation = -_ConductorRotation
            End If
        End If

        x = _CondNode.X - _BundleSpacingLength / 2
        y = _CondNode.Y - _BundleSpacingLength / 2
        z = _CondNode.Z
        ' Offsets are computed on both X and Y, and the plane choice keeps only one of them: main
        ' arms keep x and set Y to 0, auxiliary arms keep y and set X to 0.
        Dim P1 As Vector3D = New Vector3D(If(_IsAuxilary, 0, x), If(_IsAuxilary, y, 0), z)

        x = _CondNode.X + _BundleSpacingLength / 2
        y = _CondNode.Y + _BundleSpacingLength / 2
        z = _CondNode.Z
        Dim P2 As Vector3D = New Vector3D(If(_IsAuxilary, 0, x), If(_IsAuxilary, y, 0), z)

        ' C1 rebuilds P1 at the node itself and lists only that point, while C2 lists the prebuilt
        ' pair.
        If _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.C1 Then
            x = _CondNode.X
            y = _CondNode.Y
            z = _CondNode.Z
            P1 = New Vector3D(If(_IsAuxilary, 0, x), If(_IsAuxilary, y, 0), z)
            _ConductorList.Add(P1)
        ElseIf _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.C2 Then
            _ConductorList.AddRange({P1, P2})
        ElseIf _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.CV3 Then
            x = _CondNode.X
            y = _CondNode.Y
            ' CV3 adds a single point spacing × √3/2 under the pair, the same downward triangle as
            ' the suspension layout. Spacing 1 puts it 0.866 down.
            z = _CondNode.Z - _BundleSpacingLength * Math.Sqrt(3) / 2
            Dim P3 As Vector3D = New Vector3D(If(_IsAuxilary, 0, x), If(_IsAuxilary, y, 0), z)

            _ConductorList.AddRange({P1, P2, P3})
        ElseIf _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.CL4 Then
            x = _CondNode.X + _BundleSpacingLength / 2
            y = _CondNode.Y + _BundleSpacingLength / 2
            z = _CondNode.Z - _BundleSpacingLength
            Dim P3 As Vector3D = New Vector3D(If(_IsAuxilary, 0, x), If(_IsAuxilary, y, 0), z)

            x = _CondNode.X - _BundleSpacingLength / 2
            y = _CondNode.Y - _BundleSpacingLength / 2
            z = _CondNode.Z - _BundleSpacingLength
            Dim P4 As Vector3D = New Vector3D(If(_IsAuxilary, 0, x), If(_IsAuxilary, y, 0), z)

            _ConductorList.AddRange({P1, P2, P3, P4})
        ElseIf _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.CV4 Then
            x = _CondNode.X + _BundleSpacingLength / 2
            y = _CondNode.Y + _BundleSpacingLength / 2
            z = _CondNode.Z - _BundleSpacingHeight
            Dim P3 As Vector3D = New Vector3D(If(_IsAuxilary, 0, x), If(_IsAuxilary, y, 0), z)

            x = _CondNode.X - _BundleSpacingLength / 2
            y = _CondNode.Y - _BundleSpacingLength / 2
            z = _CondNode.Z - _BundleSpacingHeight
            Dim P4 As Vector3D = New Vector3D(If(_IsAuxilary, 0, x), If(_IsAuxilary, y, 0), z)

            _ConductorList.AddRange({P1, P2, P3, P4})
        ElseIf _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.CH6 Then
            Dim _RotationAngle6 As Decimal = Pat_Math.ToRad(60)
            ' CL4, CV4, CH6 and CO8 use the same offsets as the suspension method, only without
            ' the swing about a pivot.
            x = _CondNode.X + _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(_RotationAngle6)
            y = _CondNode.Y + _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(_RotationAngle6)
            z = _CondNode.Z - _BundleSpacingLength * Math.Sin(_RotationAngle6)
            Dim P3 As Vector3D = New Vector3D(If(_IsAuxilary, 0, x), If(_IsAuxilary, y, 0), z)

            x = _CondNode.X + _BundleSpacingLength / 2
            y = _CondNode.Y + _BundleSpacingLength / 2
            z = _CondNode.Z - Math.Sqrt(3) * _BundleSpacingLength
            Dim P4 As Vector3D = New Vector3D(If(_IsAuxilary, 0, x), If(_IsAuxilary, y, 0), z)

            x = _CondNode.X - _BundleSpacingLength / 2
            y = _CondNode.Y - _BundleSpacingLength / 2
            z = _CondNode.Z - Math.Sqrt(3) * _BundleSpacingLength
            Dim P5 As Vector3D = New Vector3D(If(_IsAuxilary, 0, x), If(_IsAuxilary, y, 0), z)

            x = _CondNode.X - _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(_RotationAngle6 * 2)
            y = _CondNode.Y - _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(_RotationAngle6 * 2)
            z = _CondNode.Z - _BundleSpacingLength * Math.Sin(_RotationAngle6 * 2)
            Dim P6 As Vector3D = New Vector3D(If(_IsAuxilary, 0, x), If(_IsAuxilary, y, 0), z)

            _ConductorList.AddRange({P1, P2, P3, P4, P5, P6})
        ElseIf _BundleConductor.BundleConductorType = Pat_Lang.Lang_MenuItem.CO8 Then
            Dim _RotationAngle8 As Decimal = Pat_Math.ToRad(45)
            x = _CondNode.X + _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(_RotationAngle8)
            y = _CondNode.Y + _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(_RotationAngle8)
            z = _CondNode.Z - _BundleSpacingLength * Math.Sin(_RotationAngle8)
            Dim P3 As Vector3D = New Vector3D(If(_IsAuxilary, 0, x), If(_IsAuxilary, y, 0), z)

            x = _CondNode.X + _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(_RotationAngle8)
            y = _CondNode.Y + _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(_RotationAngle8)
            z = _CondNode.Z - _BundleSpacingLength * Math.Sin(_RotationAngle8) - _BundleSpacingLength
            Dim P4 As Vector3D = New Vector3D(If(_IsAuxilary, 0, x), If(_IsAuxilary, y, 0), z)

            x = _CondNode.X + _BundleSpacingLength / 2
            y = _CondNode.Y + _BundleSpacingLength / 2
            z = _CondNode.Z - _BundleSpacingLength * (1 + Math.Sqrt(2))
            Dim P5 As Vector3D = New Vector3D(If(_IsAuxilary, 0, x), If(_IsAuxilary, y, 0), z)

            x = _CondNode.X - _BundleSpacingLength / 2
            y = _CondNode.Y - _BundleSpacingLength / 2
            z = _CondNode.Z - _BundleSpacingLength * (1 + Math.Sqrt(2))
            Dim P6 As Vector3D = New Vector3D(If(_IsAuxilary, 0, x), If(_IsAuxilary, y, 0), z)

            x = _CondNode.X - _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(3 * _RotationAngle8)
            y = _CondNode.Y - _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(3 * _RotationAngle8)
            z = _CondNode.Z - _BundleSpacingLength * Math.Sin(3 * _RotationAngle8) - _BundleSpacingLength
            Dim P7 As Vector3D = New Vector3D(If(_IsAuxilary, 0, x), If(_IsAuxilary, y, 0), z)

            x = _CondNode.X - _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(3 * _RotationAngle8)
            y = _CondNode.Y - _BundleSpacingLength / 2 + _BundleSpacingLength * Math.Cos(3 * _RotationAngle8)
            z = _CondNode.Z - _BundleSpacingLength * Math.Sin(3 * _RotationAngle8)
            Dim P8 As Vector3D = New Vector3D(If(_IsAuxilary, 0, x), If(_IsAuxilary, y, 0), z)

            _ConductorList.AddRange({P1, P2, P3, P4, P5, P6, P7, P8})
        End If

        'calculate the point after symmetry
        Dim _Center As New Vector3D(0, 0, 0)
        ' _ConductorList holds the unrotated layout and Pnld the rotated result. With an
        ' unrecognised type both stay empty, and an empty list is returned.
        For Each element As Vector3D In _ConductorList
            _Center.X += element.X
            _Center.Y += element.Y
            _Center.Z += element.Z
        Next
        _Center.X /= _ConductorList.Count
        _Center.Y /= _ConductorList.Count
        _Center.Z /= _ConductorList.Count

        ' Same centroid rotation and per-side sign as the other methods. A rotation angle of 0
        ' leaves every point where it was laid out.
        For Each component As Vector3D In _ConductorList
            Dim x_new As Decimal
            Dim y_new As Decimal
            Dim z_new As Decimal
            If _IsAuxilary Then
                y_new = _Center.Y + (component.Y - _Center.Y) * Math.Cos(_ConductorRotation) - (component.Z - _Center.Z) * Math.Sin(_ConductorRotation)
                z_new = _Center.Z + (component.Y - _Center.Y) * Math.Sin(_ConductorRotation) + (component.Z - _Center.Z) * Math.Cos(_ConductorRotation)
                component.Y = y_new
                component.Z = z_new
            Else
                x_new = _Center.X + (component.X - _Center.X) * Math.Cos(_ConductorRotation) - (component.Z - _Center.Z) * Math.Sin(_ConductorRotation)
                z_new = _Center.Z + (component.X - _Center.X) * Math.Sin(_ConductorRotation) + (component.Z - _Center.Z) * Math.Cos(_ConductorRotation)
                component.X = x_new
                component.Z = z_new
            End If
            Pnld.Add(component)
        Next

        Return Pnld
    End Function
#End Region
End Class
