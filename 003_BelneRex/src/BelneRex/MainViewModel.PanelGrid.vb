' Defines two bindable data types: PanelGrid, which extends Pat_Panel with text, flag, brush, 3D
' plane and sub-panel properties for a panel and its left, right, back and front cross-arm sets,
' and LegCombGrid, which holds a leg code and an integer flag. Every property setter compares the
' incoming value with its backing field, returns early on a match and otherwise stores it and
' raises PropertyChanged, so bound views refresh only on real changes. PanelPattern also writes
' the base class's PanelPattern, and StrPanelHeight keeps the typed text while parsing it into
' PanelHeight. PanelGrid's constructor derives ID from a location string and seeds labels and
' button brushes through the setters. Its Clone makes a shallow copy and then, on request,
' replaces the arm objects and sub-panel grids with copies.
Imports HelixToolkit.Wpf.SharpDX
Imports AlreTor
Imports PatGen
Imports System.Windows
Imports System.Windows.Media
Imports BelneRex
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows.Controls

Namespace BelneRex
Partial Public Class MainViewModel
    Inherits BaseViewModel


    Partial Public Class PanelGrid
        Inherits Pat_Panel
        Implements INotifyPropertyChanged
        Implements ICloneable

        ''' <summary>
        ''' Setting this writes the local backing field and also MyBase.PanelPattern, so the base
        ''' class receives each new value too; the getter returns only the local field. The
        ''' comparison is ordinal and case-sensitive, so changing "A1" to "a1" counts as a change.
        ''' Going from Nothing to an empty string also counts, because String.Equals treats the two
        ''' as different.
        ''' </summary>
        Public Property PanelPattern As String
            Get
                Return _panelName
            End Get

            Set(value As String)
                If Not String.Equals(_panelName, value, StringComparison.Ordinal) Then
                    _panelName = value
                    ' The base assignment comes before the notification, so a handler that runs
                    ' during PropertyChanged finds the base property already assigned.
                    MyBase.PanelPattern = value
                    RaisePropertyChanged()
                End If
            End Set
        End Property

        Public Property OldPanelType As String
            Get
                Return _oldPanelType
            End Get
            Set(value As String)
                ' The early return keeps a repeated assignment of the same text, such as a binding
                ' writing back an unchanged cell, from raising PropertyChanged and re-triggering
                ' listeners.
                If String.Equals(_oldPanelType, value, StringComparison.Ordinal) Then
                    Return
                End If
                _oldPanelType = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Keeps the height exactly as typed in its own field and derives the numeric PanelHeight
        ''' from it, so the grid can show the entered text while PanelHeight carries the Decimal
        ''' form.
        ''' </summary>
        Public Property StrPanelHeight As String
            Get
                Return _panelCode
            End Get
            Set(value As String)
                If String.Equals(_panelCode, value, StringComparison.Ordinal) Then
                    Return
                End If
                _panelCode = value
                ' IsNumeric guards the conversion. "12.5" becomes 12.5 through CDbl and then CDec,
                ' while "abc", an empty string or Nothing give 0 instead of throwing. Both
                ' IsNumeric and CDbl follow the current culture, so "12,5" is read differently by
                ' locale. Because the value passes through Double, numeric text beyond Decimal's
                ' range, such as "1e30", passes IsNumeric but makes CDec throw an
                ' OverflowException.
                PanelHeight = CDec(If(IsNumeric(value), CDbl(value), 0))
                ' PanelHeight is assigned before this notification, so listeners reacting to
                ' StrPanelHeight can already read the parsed value.
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Boolean flags like this compare with = and notify only when the value flips between True
        ''' and False.
        ''' </summary>
        Public Property HeightCellDisable As Boolean
            Get
                Return _heightCellDisable
            End Get
            Set(value As Boolean)
                If _heightCellDisable = value Then
                    Return
                End If
                _heightCellDisable = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Stored as plain text; unlike StrPanelHeight, no numeric counterpart is updated.
        ''' </summary>
        Public Property WindLoadLevel As String
            Get
                Return _sectionLabel
            End Get
            Set(value As String)
                If String.Equals(_sectionLabel, value, StringComparison.Ordinal) Then
                    Return
                End If
                _sectionLabel = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' The constructor starts this at En_Comm.ENc; after that it is only stored and notified.
        ''' </summary>
        Public Property ExtnPanelCode As String
            Get
                Return _extnPanelCode
            End Get
            Set(value As String)
                If String.Equals(_extnPanelCode, value, StringComparison.Ordinal) Then
                    Return
                End If
                _extnPanelCode = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Decimal.Equals compares by value, so 1.0D and 1.00D count as equal. Assigning one after
        ''' the other raises nothing, even though their scale differs.
        ''' </summary>
        Public Property WidthOfGirderTran As Decimal
            Get
                Return _lowerHeight
            End Get
            Set(value As Decimal)
                If Decimal.Equals(_lowerHeight, value) Then
                    Return
                End If
                _lowerHeight = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property WidthOfGirderLong As Decimal
            Get
                Return _upperHeight
            End Get
            Set(value As Decimal)
                If Decimal.Equals(_upperHeight, value) Then
                    Return
                End If
                _upperHeight = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property GirderTranCellDisable As Boolean
            Get
                Return _girderTranCellDisable
            End Get
            Set(value As Boolean)
                If _girderTranCellDisable = value Then
                    Return
                End If
                _girderTranCellDisable = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property GirderLongCellDisable As Boolean
            Get
                Return _girderLongCellDisable
            End Get
            Set(value As Boolean)
                If _girderLongCellDisable = value Then
                    Return
                End If
                _girderLongCellDisable = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property ExtnAddlInputsCellDisable As Boolean
            Get
                Return _extnAddlInputsCellDisable
            End Get
            Set(value As Boolean)
                If _extnAddlInputsCellDisable = value Then
                    Return
                End If
                _extnAddlInputsCellDisable = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Object.Equals falls back to the brush type's own Equals. Where that is reference
        ''' equality, assigning a new brush of the same colour still counts as a change and raises
        ''' PropertyChanged.
        ''' </summary>
        Public Property ButtonForeGroundColor As Brush
            Get
                Return _buttonForeGroundColor
            End Get
            Set(value As Brush)
                If Object.Equals(_buttonForeGroundColor, value) Then
                    Return
                End If
                _buttonForeGroundColor = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property ButtonColor As Brush
            Get
                Return _buttonColor
            End Get
            Set(value As Brush)
                If Object.Equals(_buttonColor, value) Then
                    Return
                End If
                _buttonColor = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' The tower planes are held by reference and Clone does not copy them. A cloned PanelGrid
        ''' therefore shares the same Polygon3D instances with its source until one side assigns a
        ''' new plane.
        ''' </summary>
        Public Property LeftTowerPlane As Polygon3D
            Get
                Return _lArmBotMesh
            End Get
            Set(value As Polygon3D)
                If Object.Equals(_lArmBotMesh, value) Then
                    Return
                End If
                _lArmBotMesh = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property RightTowerPlane As Polygon3D
            Get
                Return _lDArmBotMesh
            End Get
            Set(value As Polygon3D)
                If Object.Equals(_lDArmBotMesh, value) Then
                    Return
                End If
                _lDArmBotMesh = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property BackTowerPlane As Polygon3D
            Get
                Return _backTowerPlane
            End Get
            Set(value As Polygon3D)
                If Object.Equals(_backTowerPlane, value) Then
                    Return
                End If
                _backTowerPlane = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property FrontTowerPlane As Polygon3D
            Get
                Return _frontTowerPlane
            End Get
            Set(value As Polygon3D)
                If Object.Equals(_frontTowerPlane, value) Then
                    Return
                End If
                _frontTowerPlane = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' List(Of T) does not override Equals, so this comparison is by reference. Adding or
        ''' removing planes in the existing list raises no notification; only assigning a different
        ''' list instance does. The list is also shared between a PanelGrid and its clone.
        ''' </summary>
        Public Property HorzTowerPlanes() As List(Of Polygon3D)
            Get
                Return _horzTowerPlanes
            End Get
            Set(ByVal value As List(Of Polygon3D))
                If Object.Equals(_horzTowerPlanes, value) Then
                    Return
                End If
                _horzTowerPlanes = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Left, right, back and front each carry the same set: a cross-arm grid, three slope
        ''' strings, an inclusion flag, a CAIP grid, two Double dimensions and two string entries.
        ''' Clone with AddCrossarm set replaces each non-null grid of these sets with its BaseClone.
        ''' </summary>
        Public Property LeftCrossArmGrid As Pat_Panel
            Get
                Return _lArmPanel
            End Get
            Set(value As Pat_Panel)
                If Object.Equals(_lArmPanel, value) Then
                    Return
                End If
                _lArmPanel = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Slope values are kept as text, and no setter here parses them.
        ''' </summary>
        Public Property LSlopeOHeight As String
            Get
                Return _lArmLabel
            End Get
            Set(value As String)
                If String.Equals(_lArmLabel, value, StringComparison.Ordinal) Then
                    Return
                End If
                _lArmLabel = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property LSlopeWidth As String
            Get
                Return _lArmNote
            End Get
            Set(value As String)
                If String.Equals(_lArmNote, value, StringComparison.Ordinal) Then
                    Return
                End If
                _lArmNote = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property LSlopeOWidth As String
            Get
                Return _lArmTag
            End Get
            Set(value As String)
                If String.Equals(_lArmTag, value, StringComparison.Ordinal) Then
                    Return
                End If
                _lArmTag = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Toggling this flag does not create, clear or otherwise touch LeftCAIPGrid; the flag and
        ''' the grid are set independently.
        ''' </summary>
        Public Property WithLeftCAIP As Boolean
            Get
                Return _lArmEnabled
            End Get
            Set(value As Boolean)
                If _lArmEnabled = value Then
                    Return
                End If
                _lArmEnabled = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' The assigned panel is stored by reference, not copied, so later changes a caller makes
        ''' to that Pat_Panel show up through this property without a new notification.
        ''' </summary>
        Public Property LeftCAIPGrid As Pat_Panel
            Get
                Return _lArmDetailPanel
            End Get
            Set(value As Pat_Panel)
                If Object.Equals(_lArmDetailPanel, value) Then
                    Return
                End If
                _lArmDetailPanel = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Double equality uses =, under which NaN never equals itself. Assigning Double.NaN
        ''' therefore raises PropertyChanged on every set, even when the value was already NaN.
        ''' Other doubles compare exactly: 0.1 + 0.2 and 0.3 differ and count as a change.
        ''' </summary>
        Public Property LeftCAIPHeight As Double
            Get
                Return _lArmOffset
            End Get
            Set(value As Double)
                If _lArmOffset = value Then
                    Return
                End If
                _lArmOffset = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property LeftCAIPWidth As Double
            Get
                Return _lArmRatio
            End Get
            Set(value As Double)
                If _lArmRatio = value Then
                    Return
                End If
                _lArmRatio = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property LeftCAIP1 As String
            Get
                Return _lArmCaption
            End Get
            Set(value As String)
                If String.Equals(_lArmCaption, value, StringComparison.Ordinal) Then
                    Return
                End If
                _lArmCaption = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property LeftCAIP2 As String
            Get
                Return _lArmSuffix
            End Get
            Set(value As String)
                If String.Equals(_lArmSuffix, value, StringComparison.Ordinal) Then
                    Return
                End If
                _lArmSuffix = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' The right-side set mirrors the left field for field, with the same compare, store and
        ''' notify steps.
        ''' </summary>
        Public Property RightCrossArmGrid As Pat_Panel
            Get
                Return _rArmPanel
            End Get
            Set(value As Pat_Panel)
                If Object.Equals(_rArmPanel, value) Then
                    Return
                End If
                _rArmPanel = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property RSlopeOHeight As String
            Get
                Return _rArmLabel
            End Get
            Set(value As String)
                If String.Equals(_rArmLabel, value, StringComparison.Ordinal) Then
                    Return
                End If
                _rArmLabel = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property RSlopeWidth As String
            Get
                Return _rArmNote
            End Get
            Set(value As String)
                If String.Equals(_rArmNote, value, StringComparison.Ordinal) Then
                    Return
                End If
                _rArmNote = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property RSlopeOWidth As String
            Get
                Return _rArmTag
            End Get
            Set(value As String)
                If String.Equals(_rArmTag, value, StringComparison.Ordinal) Then
                    Return
                End If
                _rArmTag = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property WithRightCAIP As Boolean
            Get
                Return _rArmEnabled
            End Get
            Set(value As Boolean)
                If _rArmEnabled = value Then
                    Return
                End If
                _rArmEnabled = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property RightCAIPGrid As Pat_Panel
            Get
                Return _rArmDetailPanel
            End Get
            Set(value As Pat_Panel)
                If Object.Equals(_rArmDetailPanel, value) Then
                    Return
                End If
                _rArmDetailPanel = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property RightCAIPHeight As Double
            Get
                Return _rArmOffset
            End Get
            Set(value As Double)
                If _rArmOffset = value Then
                    Return
                End If
                _rArmOffset = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property RightCAIPWidth As Double
            Get
                Return _rArmRatio
            End Get
            Set(value As Double)
                If _rArmRatio = value Then
                    Return
                End If
                _rArmRatio = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property RightCAIP1 As String
            Get
                Return _rArmCaption
            End Get
            Set(value As String)
                If String.Equals(_rArmCaption, value, StringComparison.Ordinal) Then
                    Return
                End If
                _rArmCaption = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property RightCAIP2 As String
            Get
                Return _rArmSuffix
            End Get
            Set(value As String)
                If String.Equals(_rArmSuffix, value, StringComparison.Ordinal) Then
                    Return
                End If
                _rArmSuffix = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Back-side set; Clone treats BackArm and these grids the same way as the left side.
        ''' </summary>
        Public Property BackCrossArmGrid As Pat_Panel
            Get
                Return _bArmPanel
            End Get
            Set(value As Pat_Panel)
                If Object.Equals(_bArmPanel, value) Then
                    Return
                End If
                _bArmPanel = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property BSlopeOHeight As String
            Get
                Return _bArmLabel
            End Get
            Set(value As String)
                If String.Equals(_bArmLabel, value, StringComparison.Ordinal) Then
                    Return
                End If
                _bArmLabel = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property BSlopeWidth As String
            Get
                Return _bArmNote
            End Get
            Set(value As String)
                If String.Equals(_bArmNote, value, StringComparison.Ordinal) Then
                    Return
                End If
                _bArmNote = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property BSlopeOWidth As String
            Get
                Return _bArmTag
            End Get
            Set(value As String)
                If String.Equals(_bArmTag, value, StringComparison.Ordinal) Then
                    Return
                End If
                _bArmTag = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property WithBackCAIP As Boolean
            Get
                Return _bArmEnabled
            End Get
            Set(value As Boolean)
                If _bArmEnabled = value Then
                    Return
                End If
                _bArmEnabled = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property BackCAIPGrid As Pat_Panel
            Get
                Return _bArmDetailPanel
            End Get
            Set(value As Pat_Panel)
                If Object.Equals(_bArmDetailPanel, value) Then
                    Return
                End If
                _bArmDetailPanel = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property BackCAIPHeight As Double
            Get
                Return _bArmOffset
            End Get
            Set(value As Double)
                If _bArmOffset = value Then
                    Return
                End If
                _bArmOffset = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property BackCAIPWidth As Double
            Get
                Return _bArmRatio
            End Get
            Set(value As Double)
                If _bArmRatio = value Then
                    Return
                End If
                _bArmRatio = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property BackCAIP1 As String
            Get
                Return _bArmCaption
            End Get
            Set(value As String)
                If String.Equals(_bArmCaption, value, StringComparison.Ordinal) Then
                    Return
                End If
                _bArmCaption = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property BackCAIP2 As String
            Get
                Return _bArmSuffix
            End Get
            Set(value As String)
                If String.Equals(_bArmSuffix, value, StringComparison.Ordinal) Then
                    Return
                End If
                _bArmSuffix = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Front-side set, the last of the four whose grids Clone replaces when AddCrossarm is set.
        ''' </summary>
        Public Property FrontCrossArmGrid As Pat_Panel
            Get
                Return _fArmPanel
            End Get
            Set(value As Pat_Panel)
                If Object.Equals(_fArmPanel, value) Then
                    Return
                End If
                _fArmPanel = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property FSlopeOHeight As String
            Get
                Return _fArmLabel
            End Get
            Set(value As String)
                If String.Equals(_fArmLabel, value, StringComparison.Ordinal) Then
                    Return
                End If
                _fArmLabel = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property FSlopeWidth As String
            Get
                Return _fArmNote
            End Get
            Set(value As String)
                If String.Equals(_fArmNote, value, StringComparison.Ordinal) Then
                    Return
                End If
                _fArmNote = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property FSlopeOWidth As String
            Get
                Return _fArmTag
            End Get
            Set(value As String)
                If String.Equals(_fArmTag, value, StringComparison.Ordinal) Then
                    Return
                End If
                _fArmTag = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property WithFrontCAIP As Boolean
            Get
                Return _fArmEnabled
            End Get
            Set(value As Boolean)
                If _fArmEnabled = value Then
                    Return
                End If
                _fArmEnabled = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property FrontCAIPGrid As Pat_Panel
            Get
                Return _fArmDetailPanel
            End Get
            Set(value As Pat_Panel)
                If Object.Equals(_fArmDetailPanel, value) Then
                    Return
                End If
                _fArmDetailPanel = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property FrontCAIPHeight As Double
            Get
                Return _fArmOffset
            End Get
            Set(value As Double)
                If _fArmOffset = value Then
                    Return
                End If
                _fArmOffset = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property FrontCAIPWidth As Double
            Get
                Return _fArmRatio
            End Get
            Set(value As Double)
                If _fArmRatio = value Then
                    Return
                End If
                _fArmRatio = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property FrontCAIP1 As String
            Get
                Return _fArmCaption
            End Get
            Set(value As String)
                If String.Equals(_fArmCaption, value, StringComparison.Ordinal) Then
                    Return
                End If
                _fArmCaption = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property FrontCAIP2 As String
            Get
                Return _fArmSuffix
            End Get
            Set(value As String)
                If String.Equals(_fArmSuffix, value, StringComparison.Ordinal) Then
                    Return
                End If
                _fArmSuffix = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' The four body slope values are split by direction, Tran and Long, and stored as unparsed
        ''' text, unlike StrPanelHeight.
        ''' </summary>
        Public Property BodySlopeWidTran As String
            Get
                Return _bodySlopeWidTran
            End Get
            Set(value As String)
                If String.Equals(_bodySlopeWidTran, value, StringComparison.Ordinal) Then
                    Return
                End If
                _bodySlopeWidTran = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property BodySlopeHgtTran As String
            Get
                Return _bodySlopeHgtTran
            End Get
            Set(value As String)
                If String.Equals(_bodySlopeHgtTran, value, StringComparison.Ordinal) Then
                    Return
                End If
                _bodySlopeHgtTran = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property BodySlopeWidLong As String
            Get
                Return _bodySlopeWidLong
            End Get
            Set(value As String)
                If String.Equals(_bodySlopeWidLong, value, StringComparison.Ordinal) Then
                    Return
                End If
                _bodySlopeWidLong = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property BodySlopeHgtLong As String
            Get
                Return _bodySlopeHgtLong
            End Get
            Set(value As String)
                If String.Equals(_bodySlopeHgtLong, value, StringComparison.Ordinal) Then
                    Return
                End If
                _bodySlopeHgtLong = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property KinkHeight As String
            Get
                Return _kinkHeight
            End Get
            Set(value As String)
                If String.Equals(_kinkHeight, value, StringComparison.Ordinal) Then
                    Return
                End If
                _kinkHeight = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property KinkWidth As String
            Get
                Return _kinkWidth
            End Get
            Set(value As String)
                If String.Equals(_kinkWidth, value, StringComparison.Ordinal) Then
                    Return
                End If
                _kinkWidth = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' BWTLength is numeric while the paired BWTHeight is text, so code moving values between
        ''' them has to convert explicitly.
        ''' </summary>
        Public Property BWTLength As Double
            Get
                Return _bwtLength
            End Get
            Set(value As Double)
                If _bwtLength = value Then
                    Return
                End If
                _bwtLength = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property BWTHeight As String
            Get
                Return _bwtHeight
            End Get
            Set(value As String)
                If String.Equals(_bwtHeight, value, StringComparison.Ordinal) Then
                    Return
                End If
                _bwtHeight = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' Clone with AddCrossarm replaces LeftIPGrid and RightIPGrid with BaseClone copies. The
        ''' flags, names and sizes around them are copied as plain values by the memberwise copy.
        ''' </summary>
        Public Property LeftIPGrid As Pat_Panel
            Get
                Return _leftIPGrid
            End Get
            Set(value As Pat_Panel)
                If Object.Equals(_leftIPGrid, value) Then
                    Return
                End If
                _leftIPGrid = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property WithLeftIP As Boolean
            Get
                Return _isReadOnly
            End Get
            Set(value As Boolean)
                If _isReadOnly = value Then
                    Return
                End If
                _isReadOnly = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property LeftIPName As String
            Get
                Return _leftIPName
            End Get
            Set(value As String)
                If String.Equals(_leftIPName, value, StringComparison.Ordinal) Then
                    Return
                End If
                _leftIPName = value
                RaisePropertyChanged()
            End Set
        End Property

        ''' <summary>
        ''' The height is a Double while LeftIPWidth is a string, and the right IP set repeats the
        ''' same split.
        ''' </summary>
        Public Property LeftIPHeight As Double
            Get
                Return _leftIPHeight
            End Get
            Set(value As Double)
                If _leftIPHeight = value Then
                    Return
                End If
                _leftIPHeight = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property LeftIPWidth As String
            Get
                Return _leftIPWidth
            End Get
            Set(value As String)
                If String.Equals(_leftIPWidth, value, StringComparison.Ordinal) Then
                    Return
                End If
                _leftIPWidth = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property RightIPGrid As Pat_Panel
            Get
                Return _linkedPanel
            End Get
            Set(value As Pat_Panel)
                If Object.Equals(_linkedPanel, value) Then
                    Return
                End If
                _linkedPanel = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property WithRightIP As Boolean
            Get
                Return _isExcluded
            End Get
            Set(value As Boolean)
                If _isExcluded = value Then
                    Return
                End If
                _isExcluded = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property RightIPName As String
            Get
                Return _excludeReason
            End Get
            Set(value As String)
                If String.Equals(_excludeReason, value, StringComparison.Ordinal) Then
                    Return
                End If
                _excludeReason = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property RightIPHeight As Double
            Get
                Return _excludeValue
            End Get
            Set(value As Double)
                If _excludeValue = value Then
                    Return
                End If
                _excludeValue = value
                RaisePropertyChanged()
            End Set
        End Property

        Public Property RightIPWidth As String
            Get
                Return _excludeSource
            End Get
            Set(value As String)
                If String.Equals(_excludeSource, value, StringComparison.Ordinal) Then
                    Return
                End If
                _excludeSource = value
                RaisePropertyChanged()
            End Set
        End Property
        ''' <summary>
        ''' Builds an item from an optional location string. ID is taken from that string and
        ''' Location stores it whole. Labels and button brushes are then seeded through their
        ''' property setters, so each assignment also raises PropertyChanged.
        ''' </summary>
        Public Sub New(Optional PanelLocation As String = "")
            ' A location equal to En_Comm.ENc skips ID extraction and leaves ID untouched.
            If PanelLocation <> En_Comm.ENc Then
                ' ID is the second segment after splitting on En_Comm.ENDk, so a location with
                ' segments a, b and c yields b. A location that contains no delimiter splits into
                ' a single element, and indexing (1) then throws IndexOutOfRangeException.
                Me.ID = Split(PanelLocation, En_Comm.ENDk)(1)
            End If
            ' Location receives the full string, including the case where it equals En_Comm.ENc
            ' and ID was skipped.
            Location = PanelLocation
            Me.WindLoadLevel = En_Comm.ENc
            Me.ExtnPanelCode = En_Comm.ENc
            ' Assigning through PanelPattern rather than the field also pushes the value into
            ' MyBase.PanelPattern.
            Me.PanelPattern = En_Comm.ENc
            Me.ButtonColor = DefaultBtnColor
            Me.ButtonForeGroundColor = BlackColor
        End Sub

        ''' <summary>
        ''' Shadows the base Clone with a typed overload. A call made through a Pat_Panel-typed
        ''' reference resolves to the base method, not this one.
        ''' </summary>
        Public Shadows Function Clone(Optional AddCrossarm As Boolean = True) As PanelGrid
            ' MemberwiseClone makes a shallow copy. Value fields are duplicated and strings share
            ' immutable instances, but brushes, Polygon3D planes, HorzTowerPlanes and every arm
            ' and grid object still point at the source's instances until replaced below.
            Dim CloneObject As PanelGrid = MyBase.MemberwiseClone
            ' With AddCrossarm False the arms and grids remain shared, so editing a grid on the
            ' clone also edits it on the source.
            If AddCrossarm Then
                ' Each arm is copied only when present. An arm that is Nothing stays Nothing on
                ' the clone, because the memberwise copy already carried it over.
                If Me.LeftArm IsNot Nothing Then CloneObject.LeftArm = Me.LeftArm.Clone
                If Me.RightArm IsNot Nothing Then CloneObject.RightArm = Me.RightArm.Clone
                If Me.BackArm IsNot Nothing Then CloneObject.BackArm = Me.BackArm.Clone
                If Me.FrontArm IsNot Nothing Then CloneObject.FrontArm = Me.FrontArm.Clone

                ' Every cross-arm, CAIP and IP grid is replaced.
                If Me.LeftCrossArmGrid IsNot Nothing Then CloneObject.LeftCrossArmGrid = Me.LeftCrossArmGrid.BaseClone
                ' The grid assignments pass through the clone's own property setters, so each
                ' replacement raises PropertyChanged on the clone.
                If Me.LeftCAIPGrid IsNot Nothing Then CloneObject.LeftCAIPGrid = Me.LeftCAIPGrid.BaseClone
                If Me.RightCrossArmGrid IsNot Nothing Then CloneObject.RightCrossArmGrid = Me.RightCrossArmGrid.BaseClone
                If Me.RightCAIPGrid IsNot Nothing Then CloneObject.RightCAIPGrid = Me.RightCAIPGrid.BaseClone
                If Me.BackCrossArmGrid IsNot Nothing Then CloneObject.BackCrossArmGrid = Me.BackCrossArmGrid.BaseClone
                If Me.BackCAIPGrid IsNot Nothing Then CloneObject.BackCAIPGrid = Me.BackCAIPGrid.BaseClone
                If Me.FrontCrossArmGrid IsNot Nothing Then CloneObject.FrontCrossArmGrid = Me.FrontCrossArmGrid.BaseClone
                If Me.FrontCAIPGrid IsNot Nothing Then CloneObject.FrontCAIPGrid = Me.FrontCAIPGrid.BaseClone
                If Me.LeftIPGrid IsNot Nothing Then CloneObject.LeftIPGrid = Me.LeftIPGrid.BaseClone
                If Me.RightIPGrid IsNot Nothing Then CloneObject.RightIPGrid = Me.RightIPGrid.BaseClone
            End If
            ' OuterDim is replaced by Me.OuterDim.Clone whenever the clone's OuterDim is set,
            ' whether or not AddCrossarm is set.
            If CloneObject.OuterDim IsNot Nothing Then CloneObject.OuterDim = Me.OuterDim.Clone

            ' The return type is PanelGrid, so callers need no cast, unlike LegCombGrid.Clone,
            ' which returns Object.
            Return CloneObject
        End Function

    End Class
    Partial Public Class LegCombGrid
        Implements INotifyPropertyChanged
        Implements ICloneable

        ''' <summary>
        ''' Subscribers live in the event's hidden delegate field, which MemberwiseClone copies. A
        ''' clone made by Clone therefore raises its changes to the same handlers as its source.
        ''' </summary>
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' CallerMemberName fills propertyName with the calling member, so the UsingFlag setter
        ''' raises "UsingFlag" and LegCode's raises "LegCode". RaiseEvent does nothing when no
        ''' handler is attached.
        ''' </summary>
        Private Sub RaisePropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' Returns a shallow copy typed as Object through ICloneable, so callers must cast it back
        ''' to LegCombGrid. The copy keeps the same PropertyChanged subscribers as its source.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            Return Me.MemberwiseClone
        End Function
        ''' <summary>
        ''' Integer flag compared with =, so setting 1 twice in a row raises only once.
        ''' </summary>
        Private _usingFlag As Integer
        Public Property UsingFlag As Integer
            Get
                Return _usingFlag
            End Get
            Set(value As Integer)
                If _usingFlag = value Then
                    Return
                End If
                _usingFlag = value
                RaisePropertyChanged()
            End Set
        End Property
        Private _legCode As String

        ''' <summary>
        ''' The comparison is ordinal, so "L1" and "l1" differ and each assignment between them
        ''' notifies.
        ''' </summary>
        Public Property LegCode As String
            Get
                Return _legCode
            End Get
            Set(value As String)
                If String.Equals(_legCode, value, StringComparison.Ordinal) Then
                    Return
                End If
                _legCode = value
                RaisePropertyChanged()
            End Set
        End Property

    End Class

End Class

End Namespace
