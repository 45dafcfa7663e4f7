' Holds the bindable state for a 3D view built on HelixToolkit's SharpDX renderer: billboard text
' layers, lighting, a hit point, display toggles, object sizes, a library path, a search text and
' a menu item collection. Every property follows one pattern: a backing field, an early return
' when the new value equals the old one, and a change notification whose name comes from
' StringTable. The constructor builds the effects manager, view cube texture and an orthographic
' camera. It then restores display options from My.Settings by splitting two delimited strings,
' and finally sets the toggle defaults.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Media.Media3D
Imports System.Windows.Media
Imports HelixToolkit.Wpf.SharpDX
Imports right = HelixToolkit.Wpf.SharpDX.MeshGeometry3D
Imports mp = System.Windows.MessageBox
Imports fo = System.IO.SearchOption
Imports System.Windows.Controls
Imports AlreTor.alretor
Imports PatGen.Converters
Imports fputil = AlreTor.alretor.AlreTorUtil.FilePutUtil
Imports AlreTor.alretor.AlreTorUtil
Imports SharpDX
Imports App.Text

Namespace PatGen
''' <summary>
''' Each setter compares before storing and returns without notifying when nothing changed, so a
''' two-way binding that writes back the same value raises no second notification.
''' </summary>
Public Class MainPViewModel
    Inherits BaseViewModel

    ''' <summary>
    ''' Text layers are compared with Object.Equals, which for a type without its own Equals means
    ''' identity: a new BillboardText3D instance notifies even if its content matches, while editing
    ''' the current instance in place does not.
    ''' </summary>
    Public Property NodesText As BillboardText3D
        Get
            Return _nodesText
        End Get
        Set(value As BillboardText3D)
            If Object.Equals(_nodesText, value) Then
                Return
            End If
            _nodesText = value
            ' The notification name is fetched from StringTable rather than written as a literal,
            ' so renaming the property leaves the raised name unchanged; the two must agree for
            ' anything listening by name.
            NotifyPropertyChanged(StringTable.GetString732())
        End Set
    End Property
    Private _nodesText As BillboardText3D
    Public Property MembersText As BillboardText3D
        Get
            Return _membersText
        End Get
        Set(value As BillboardText3D)
            If Object.Equals(_membersText, value) Then
                Return
            End If
            _membersText = value
            NotifyPropertyChanged(StringTable.GetString733())
        End Set
    End Property
    Private _membersText As BillboardText3D

    Public Property JointErrorCircles As BillboardText3D
        Get
            Return _jointErrorCircles
        End Get
        Set(value As BillboardText3D)
            If Object.Equals(_jointErrorCircles, value) Then
                Return
            End If
            _jointErrorCircles = value
            NotifyPropertyChanged(StringTable.GetString734())
        End Set
    End Property
    Private _jointErrorCircles As BillboardText3D
    ''' <summary>
    ''' PanelText is the only text layer the constructor does not create, so it is Nothing after
    ''' construction until something assigns it.
    ''' </summary>
    Public Property PanelText As BillboardText3D
        Get
            Return _panelText
        End Get
        Set(value As BillboardText3D)
            If Object.Equals(_panelText, value) Then
                Return
            End If
            _panelText = value
            NotifyPropertyChanged(StringTable.GetString735())
        End Set
    End Property
    Private _panelText As BillboardText3D
    Public Property AmbientLightColor As System.Windows.Media.Color
        Get
            Return _ambientLightColor
        End Get
        Set(value As System.Windows.Media.Color)
            ' Color.Equals compares channel values; the field starts as the default Color with
            ' every channel zero, so the constructor's assignment of White does notify.
            If System.Windows.Media.Color.Equals(_ambientLightColor, value) Then
                Return
            End If
            _ambientLightColor = value
            NotifyPropertyChanged(StringTable.GetString736())
        End Set
    End Property
    Private _ambientLightColor As System.Windows.Media.Color

     ''' <summary>
     ''' Compared with the = operator of SharpDX's Vector3; the constructor seeds it with NaN
     ''' components, so the zero vector stays a real position rather than the starting state.
     ''' </summary>
     Public Property PointHit As Vector3
        Get
            Return _pointHit
        End Get
        Set(value As Vector3)
            If _pointHit = value Then
                Return
            End If
            _pointHit = value
            NotifyPropertyChanged(StringTable.GetString737())
        End Set
    End Property
    Private _pointHit As Vector3
    Public Property MainTitle As String
        Get
            Return _mainTitle
        End Get
        Set(value As String)
            ' Ordinal comparison is case sensitive: changing "Title" to "title" notifies, and
            ' Nothing versus an empty string also counts as a change.
            If String.Equals(_mainTitle, value, StringComparison.Ordinal) Then
                Return
            End If
            _mainTitle = value
            NotifyPropertyChanged(StringTable.GetString738())
        End Set
    End Property
    Private _mainTitle As String

    ''' <summary>
    ''' Restored from the setting of the same name in the constructor; nothing in this class writes
    ''' it back to My.Settings.
    ''' </summary>
    Public Property ShowMemberTopologyNotifications As Boolean
        Get
            Return _showMemberTopologyNotifications
        End Get
        Set(value As Boolean)
            If _showMemberTopologyNotifications = value Then
                Return
            End If
            _showMemberTopologyNotifications = value
            NotifyPropertyChanged(StringTable.GetString739())
        End Set
    End Property
    Private _showMemberTopologyNotifications As Boolean
    ''' <summary>
    ''' Held as a string, not a Color; whatever My.Settings.ModelColor contains is stored without
    ''' parsing or validation.
    ''' </summary>
    Public Property ModelColor As String
        Get
            Return _modelColor
        End Get
        Set(value As String)
            If String.Equals(_modelColor, value, StringComparison.Ordinal) Then
                Return
            End If
            _modelColor = value
            NotifyPropertyChanged(StringTable.GetString740())
        End Set
    End Property
    Private _modelColor As String
    Public Property BGBLack As Boolean
        Get
            Return _bgBlack
        End Get
        Set(value As Boolean)
            If _bgBlack = value Then
                Return
            End If
            _bgBlack = value
            NotifyPropertyChanged(StringTable.GetString741())
        End Set
    End Property
    Private _bgBlack As Boolean
    Public Property ShowAxes As Boolean
        Get
            Return _showAxes
        End Get
        Set(value As Boolean)
            If _showAxes = value Then
                Return
            End If
            _showAxes = value
            NotifyPropertyChanged(StringTable.GetString742())
        End Set
    End Property
    Private _showAxes As Boolean
    Public Property ShowText As Boolean
        Get
            Return _showText
        End Get
        Set(value As Boolean)
            If _showText = value Then
                Return
            End If
            _showText = value
            NotifyPropertyChanged(StringTable.GetString743())
        End Set
    End Property
    Private _showText As Boolean
    Public Property ShowViewCube As Boolean
        Get
            Return _showViewCube
        End Get
        Set(value As Boolean)
            If _showViewCube = value Then
                Return
            End If
            _showViewCube = value
            NotifyPropertyChanged(StringTable.GetString744())
        End Set
    End Property
    Private _showViewCube As Boolean
    Public Property NodeSize As Decimal
        Get
            Return _nodeSize
        End Get
        Set(value As Decimal)
            ' Decimal.Equals compares numeric value, not scale, so changing 1.0 to 1.00 raises no
            ' notification while 1.0 to 1.1 does.
            If Decimal.Equals(_nodeSize, value) Then
                Return
            End If
            _nodeSize = value
            NotifyPropertyChanged(StringTable.GetString745())
        End Set
    End Property
    Private _nodeSize As Decimal

    Public Property NodeTextSize As Decimal
        Get
            Return _nodeTextSize
        End Get
        Set(value As Decimal)
            If Decimal.Equals(_nodeTextSize, value) Then
                Return
            End If
            _nodeTextSize = value
            NotifyPropertyChanged(StringTable.GetString746())
        End Set
    End Property
    Private _nodeTextSize As Decimal

    Public Property MemberSize As Decimal
        Get
            Return _memberSize
        End Get
        Set(value As Decimal)
            If Decimal.Equals(_memberSize, value) Then
                Return
            End If
            _memberSize = value
            NotifyPropertyChanged(StringTable.GetString747())
        End Set
    End Property
    Private _memberSize As Decimal

    ''' <summary>
    ''' Fourth of the four sizes read from the ObjectSize setting, after node size, node text size
    ''' and member size.
    ''' </summary>
    Public Property MemberTextSize As Decimal
        Get
            Return _memberTextSize
        End Get
        Set(value As Decimal)
            If Decimal.Equals(_memberTextSize, value) Then
                Return
            End If
            _memberTextSize = value
            NotifyPropertyChanged(StringTable.GetString748())
        End Set
    End Property
    Private _memberTextSize As Decimal
    ''' <summary>
    ''' Read directly as a Boolean setting, unlike the four display flags that come from splitting
    ''' DrawBG.
    ''' </summary>
    Public Property FadeBacksideObjects As Boolean
        Get
            Return _fadeBacksideObjects
        End Get
        Set(value As Boolean)
            If _fadeBacksideObjects = value Then
                Return
            End If
            _fadeBacksideObjects = value
            NotifyPropertyChanged(StringTable.GetString749())
        End Set
    End Property
    Private _fadeBacksideObjects As Boolean
    ''' <summary>
    ''' Starts as the ViewLibPath setting; the setter accepts any string, including Nothing, without
    ''' checking that the path exists.
    ''' </summary>
    Public Property TxtViewLibrary As String
        Get
            Return _txtViewLibrary
        End Get
        Set(value As String)
            If String.Equals(_txtViewLibrary, value, StringComparison.Ordinal) Then
                Return
            End If
            _txtViewLibrary = value
            NotifyPropertyChanged(StringTable.GetString750())
        End Set
    End Property
    Private _txtViewLibrary As String
    ''' <summary>
    ''' Initialised to the same StringTable title as StatusBarText, so it starts neither empty nor
    ''' Nothing.
    ''' </summary>
    Public Property PatternSearchText As String
        Get
            Return _patternSearchText
        End Get
        Set(value As String)
            If String.Equals(_patternSearchText, value, StringComparison.Ordinal) Then
                Return
            End If
            _patternSearchText = value
            NotifyPropertyChanged(StringTable.GetString751())
        End Set
    End Property
    Private _patternSearchText As String
    Public Property ShowRecentPatterns As Boolean
        Get
            Return _showRecentPatterns
        End Get
        Set(value As Boolean)
            If _showRecentPatterns = value Then
                Return
            End If
            _showRecentPatterns = value
            NotifyPropertyChanged(StringTable.GetString752())
        End Set
    End Property
    Private _showRecentPatterns As Boolean
    Public Property IsViewPatternOpen As Boolean
        Get
            Return _isViewPatternOpen
        End Get
        Set(value As Boolean)
            If _isViewPatternOpen = value Then
                Return
            End If
            _isViewPatternOpen = value
            NotifyPropertyChanged(StringTable.GetString753())
        End Set
    End Property
    Private _isViewPatternOpen As Boolean
    ''' <summary>
    ''' The constructor turns this on together with ToggleSymmetryNodes, ToggleRedundants and
    ''' ToggleSymmetryMembers; ToggleNodesText, ToggleMembersText and ToggleGroupsText are never set
    ''' there and start False.
    ''' </summary>
    Public Property ToggleNodes As Boolean
        Get
            Return _toggleNodes
        End Get
        Set(value As Boolean)
            If _toggleNodes = value Then
                Return
            End If
            _toggleNodes = value
            NotifyPropertyChanged(StringTable.GetString754())
        End Set
    End Property
    Private _toggleNodes As Boolean
    Public Property ToggleNodesText As Boolean
        Get
            Return _toggleNodesText
        End Get
        Set(value As Boolean)
            If _toggleNodesText = value Then
                Return
            End If
            _toggleNodesText = value
            NotifyPropertyChanged(StringTable.GetString755())
        End Set
    End Property
    Private _toggleNodesText As Boolean
    Public Property ToggleSymmetryNodes As Boolean
        Get
            Return _toggleSymmetryNodes
        End Get
        Set(value As Boolean)
            If _toggleSymmetryNodes = value Then
                Return
            End If
            _toggleSymmetryNodes = value
            NotifyPropertyChanged(StringTable.GetString756())
        End Set
    End Property
    Private _toggleSymmetryNodes As Boolean
    Public Property ToggleMembersText As Boolean
        Get
            Return _toggleMembersText
        End Get
        Set(value As Boolean)
            If _toggleMembersText = value Then
                Return
            End If
            _toggleMembersText = value
            NotifyPropertyChanged(StringTable.GetString757())
        End Set
    End Property
    Private _toggleMembersText As Boolean
    Public Property SplitPanelViews As ObservableCollectionFast(Of MenuItem)
        Get
            Return _splitPanelViews
        End Get
        Set(value As ObservableCollectionFast(Of MenuItem))
            ' Compared through the getter, which returns the same field, so this behaves like the
            ' other setters; replacing the collection notifies, but adding items to the existing
            ' instance never passes through this setter.
            If Object.Equals(SplitPanelViews, value) Then
                Return
            End If
            _splitPanelViews = value
            NotifyPropertyChanged(StringTable.GetString758())
        End Set
    End Property
    Private _splitPanelViews As ObservableCollectionFast(Of MenuItem)
    Public Property ToggleGroupsText As Boolean
        Get
            Return _toggleGroupsText
        End Get
        Set(value As Boolean)
            If _toggleGroupsText = value Then
                Return
            End If
            _toggleGroupsText = value
            NotifyPropertyChanged(StringTable.GetString759())
        End Set
    End Property
    Private _toggleGroupsText As Boolean
    Public Property ToggleSymmetryMembers As Boolean
        Get
            Return _toggleSymmetryMembers
        End Get
        Set(value As Boolean)
            If _toggleSymmetryMembers = value Then
                Return
            End If
            _toggleSymmetryMembers = value
            NotifyPropertyChanged(StringTable.GetString760())
        End Set
    End Property
    Private _toggleSymmetryMembers As Boolean
    Public Property ToggleRedundants As Boolean
        Get
            Return _toggleRedundants
        End Get
        Set(value As Boolean)
            If _toggleRedundants = value Then
                Return
            End If
            _toggleRedundants = value
            NotifyPropertyChanged(StringTable.GetString761())
        End Set
    End Property
    Private _toggleRedundants As Boolean
    Public Property StatusBarText As String
        Get
            Return _statusBarText
        End Get
        Set(value As String)
            If String.Equals(_statusBarText, value, StringComparison.Ordinal) Then
                Return
            End If
            _statusBarText = value
            NotifyPropertyChanged(StringTable.GetString762())
        End Set
    End Property
    Private _statusBarText As String

    ''' <summary>
    ''' Order matters: EffectsManager must exist before the view cube texture is built from it, and
    ''' SetDefaultValues runs only after the settings-driven values are in place.
    ''' </summary>
    Sub New()
        EffectsManager = New DefaultEffectsManager()
        Title = StringTable.GetTitle()
        MainTitle = StringTable.GetMainTitle()

        ' Builds the view cube texture from six face strings and eighteen RGBA colours: six form
        ' green, red and blue pairs and twelve are white. These are followed by a further
        ' StringTable string, SemiBold weight, Normal style and the numbers 64 and 100.
        ViewCubeTexture = BitmapExtensions.CreateViewBoxTexture(EffectsManager, StringTable.GetString763(), StringTable.GetString764(), StringTable.GetString765(), StringTable.GetString766(), StringTable.GetString767(), StringTable.GetViewCubeSixthFaceText(), New SharpDX.Color4(0F, 0.6F, 0.0F, 1.0F), New SharpDX.Color4(0F, 0.6F, 0.0F, 1.0F), New SharpDX.Color4(0.7F, 0.0F, 0.0F, 1.0F), New SharpDX.Color4(0.7F, 0.0F, 0.0F, 1.0F), New SharpDX.Color4(0.0F, 0.0F, 0.7F, 1.0F), New SharpDX.Color4(0.0F, 0.0F, 0.7F, 1.0F), New SharpDX.Color4(1.0F, 1.0F, 1.0F, 1.0F), New SharpDX.Color4(1.0F, 1.0F, 1.0F, 1.0F), New SharpDX.Color4(1.0F, 1.0F, 1.0F, 1.0F), New SharpDX.Color4(1.0F, 1.0F, 1.0F, 1.0F), New SharpDX.Color4(1.0F, 1.0F, 1.0F, 1.0F), New SharpDX.Color4(1.0F, 1.0F, 1.0F, 1.0F), StringTable.GetString768(), SharpDX.DirectWrite.FontWeight.SemiBold, SharpDX.DirectWrite.FontStyle.Normal, 64, 100)

        AmbientLightColor = Colors.White

        ' Created empty so bindings see non-null layers from the start; each assignment notifies
        ' because the fields begin as Nothing.
        NodesText = New BillboardText3D()
        MembersText = New BillboardText3D()
        JointErrorCircles = New BillboardText3D()

        Dim orthoCamera = New HelixToolkit.Wpf.SharpDX.OrthographicCamera()
        ' Position plus LookDirection is (0,-100,0)+(0,100,0) = origin, so the camera looks at the
        ' origin from 100 units along negative Y, with Z as up.
        orthoCamera.Position = New Point3D(0, -100, 0)
        orthoCamera.LookDirection = New Vector3D(0, 100, 0)
        orthoCamera.UpDirection = New Vector3D(0, 0, 1)
        orthoCamera.NearPlaneDistance = 0.1
        ' A finite far plane of 1000, HelixToolkit's default, keeps depth values distinct. The
        ' near plane stays at 0.1.
        orthoCamera.FarPlaneDistance = 1000
        Camera = orthoCamera
        
        PointHit = New SharpDX.Vector3(Single.NaN, Single.NaN, Single.NaN)
        
        ShowMemberTopologyNotifications = My.Settings.ShowMemberTopologyNotifications
        ModelColor = My.Settings.ModelColor
        ' DrawBG must split into at least four parts, each accepted by CBool; fewer parts throw
        ' IndexOutOfRangeException here and construction fails. For example, parts True, False,
        ' True, True give BGBLack True, ShowAxes False, ShowText True and ShowViewCube True.
        Dim getText1 = Split(My.Settings.DrawBG, StringTable.GetListDelimiter())
        BGBLack = CBool(getText1(0))
        ShowAxes = CBool(getText1(1))
        ShowText = CBool(getText1(2))
        ShowViewCube = CBool(getText1(3))

        ' ObjectSize follows the same four-part rule; CDec parses each part using the current
        ' culture, so the decimal separator in the stored string must match it.
        Dim getText2 = Split(My.Settings.ObjectSize, StringTable.GetListDelimiter())
        NodeSize = CDec(getText2(0))
        NodeTextSize = CDec(getText2(1))
        MemberSize = CDec(getText2(2))
        MemberTextSize = CDec(getText2(3))

        FadeBacksideObjects = My.Settings.FadeBacksideObjects


        ' Called after the settings above are loaded, so anything it assigns overrides them.
        SetDefaultValues()
        StatusBarText = StringTable.GetTitle()
        ' IsViewPatternOpen here and ShowRecentPatterns below are set to False, their default
        ' value, so neither assignment raises a notification.
        IsViewPatternOpen = False

        TxtViewLibrary = My.Settings.ViewLibPath
        PatternSearchText = StringTable.GetTitle()

        ShowRecentPatterns = False
        ToggleNodes = True ' Set nodes and members toggle buttons as true
        ToggleSymmetryNodes = True
        ToggleRedundants = True
        ToggleSymmetryMembers = True

        ' A fresh, empty collection per instance; it notifies once because the field starts as
        ' Nothing.
        SplitPanelViews = New ObservableCollectionFast(Of MenuItem)

    End Sub
    Public Sub SetDefaultValues()

    End Sub

End Class

End Namespace
