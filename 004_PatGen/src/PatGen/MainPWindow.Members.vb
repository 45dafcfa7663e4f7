Imports System.Reflection
Imports App.Text
Imports App.UndoBinding
Imports AlreTor

Namespace PatGen
''' <summary>
''' The main window's constructor, its text constants and the members its pieces call.
''' </summary>
Partial Public Class MainPWindow
    Inherits Fluent.RibbonWindow

#Region "Text constants of the member records"
    ' Member records: fields separated by ";" and member numbers in field 0 separated by ",", as
    ' Grouping (LayoutPlanner, PanelNumbering) and the node-deletion checks read them.
    Private Const comma As String = ";"
    Private Const dash As String = ","
    Private Const NoText As String = ""
    ' Creation type (field 1) of a cross member, and face (field 5) of a member on both faces.
    Private Const CrossMemberText As String = "Cross"
    Private Const MembRectText As String = "Outside"
    ' Symmetry codes (field 6).
    Private Const X As String = "X"
    Private Const Y As String = "Y"
    Private Const HV As String = "HV"
    Private Const HorizontalTextCap As String = "HORIZONTAL"
    Private Const HorizontalText As String = "Horizontal"
    ' Member directions.
    Private Const VerticalTextCap As String = "VERTICAL"
    Private Const PerpendTextcap As String = "PERPENDICULAR"
    ' Markers that are stripped from the surface field.
    Private Const TorModifier As String = "(T)"
    Private Const EccTextLine As String = "(E)"
    ' Panel types containing this are drawn with vertical members.
    Private Const VWPanel As String = "VW"
    ' Body slope node that stands for none.
    Private Const NoCabText As String = ""
    ' Effective-length defaults of a new member.
    Private Const DefaultStr As String = "Default"
    Private Const BendDefStr As String = "1"
    ' View menu entry of the members that lie in no view.
    Private Shared ReadOnly DefaultNonViewSurfaceName As String = StringTable.GetString439()
    Private Shared ReadOnly GhostNodeFaces As String = StringTable.GetString439()
    Private Shared ReadOnly ToolTipNonViewFaceNodes As String = StringTable.GetString612()

    Private Const MainWindowTitle As String = "PatGen"
    Private Const ErrorCaption As String = "Error"
    Private Const NodeIsGhost As String = "A member cannot be connected to a ghost node."
    Private Const MemberNumError As String = "A member between these nodes already exists: "
    Private Const NodeSymError As String = "This member maps onto itself in X symmetry."
    Private Const NodeSymError2 As String = "This member maps onto itself in Y symmetry."
    Private Const NodeSymError3 As String = "This member maps onto itself in XY symmetry."
    Private Const MemberNumSymError As String = "The X-symmetric member already exists: "
    Private Const MemberNumSymError2 As String = "The Y-symmetric member already exists: "
    Private Const MemberNumSymError3 As String = "The XY-symmetric member already exists: "
#End Region

    Public Sub New()
        ViewModel = New MainPViewModel()
        _undoRedoManager = New UndoStack()
        _panelTreeExpansionStates = New Dictionary(Of String, Boolean)
        _selectedNodeNames = New HashSet(Of String)
        _selectedMemberNumbers = New HashSet(Of String)
        NodesText = New List(Of String)
        MembersText = New List(Of String)
        ' The shared defaults come first; MemberColors (key, tab, colour pairs joined by tabs, as
        ' SaveMemberColors writes it) overrides the keys it lists.
        MemColorList = New Dictionary(Of String, String)
        DefaultValues.SetDefaultMemberColors(MemColorList)
        Dim colorFields = Split(My.Settings.MemberColors, vbTab)
        For i As Integer = 0 To colorFields.Length - 2 Step 2
            MemColorList(colorFields(i)) = colorFields(i + 1)
        Next
        PanelType = StringTable.C()
        PanelName = StringTable.C()
        PanelShape = StringTable.C()
        Default_values()

        InitializeComponent()

        DataContext = ViewModel
        EditViewsWindow = New WinEditViews With {.ParentWin = Me}
        MemberDetailsWindow = New WinMemberDetails With {.ParentWin = Me}
        AddHandler _undoRedoManager.StateChanged, AddressOf HandleRefreshRequested
        InitializeQuickAccessMenus()
    End Sub

    ''' <summary>
    ''' The controls that the code-behind declares itself (Friend WithEvents) carry no x:Name in
    ''' the XAML, which would declare them twice: each names its field in x:Uid and is bound here
    ''' when the markup creates it.
    ''' </summary>
    Private Sub DeclaredControl_Initialized(sender As Object, e As EventArgs)
        Dim field As PropertyInfo = GetType(MainPWindow).GetProperty(CStr(DirectCast(sender, DependencyObject).GetValue(UIElement.UidProperty)), BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public)
        field.SetValue(Me, sender)
    End Sub

    ''' <summary>The 3D scene elements are content elements, which take no x:Uid: this one is bound by its own handler.</summary>
    Private Sub BillBoardJointErrors_Initialized(sender As Object, e As EventArgs)
        BillBoardJointErrors = sender
    End Sub

    ''' <summary>The member number picked in the view (single-member pick).</summary>
    Private ReadOnly Property GhostNodeN As String
        Get
            Return If(_selectedMemberNumbers.FirstOrDefault(), StringTable.C())
        End Get
    End Property

    ''' <summary>Framework nodes are the ones whose names the node renumbering reads.</summary>
    Private Shared Function IsFrameworkNode(node As Pat_Node) As Boolean
        Return node IsNot Nothing AndAlso node.FrameWorkNode
    End Function

    Private Shared Function GetNodeName(node As Pat_Node) As String
        Return node.Name
    End Function

End Class
End Namespace
