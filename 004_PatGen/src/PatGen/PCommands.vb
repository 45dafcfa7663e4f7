Imports System.Windows.Input

Namespace PatGen
''' <summary>
''' Holds the shared routed commands as single instances, so XAML and code-behind refer to the same
''' command objects through these properties.
''' </summary>
Friend Module PCommands
    ''' <summary>
    ''' Every command uses the parameterless constructor, so it has no name, no owner type and no
    ''' input gestures. Any keyboard shortcut has to be attached where the command is bound.
    ''' </summary>
    Private _ZoomExtents As New RoutedCommand
    ''' <summary>
    ''' The getter always returns the instance created when the module initializes. WPF matches a
    ''' CommandBinding to its command by object identity, so replacing an instance after bindings
    ''' exist would disconnect them.
    ''' </summary>
    Public ReadOnly Property ZoomExtents() As RoutedCommand
        Get
            ' Returning the stored field, not a new RoutedCommand, is what lets every caller share
            ' one instance; a getter that built a new object on each call would leave bindings and
            ' command sources unmatched.
            Return _ZoomExtents
        End Get
    End Property

    ''' <summary>
    ''' Like the other backing fields here, this one is Private but not ReadOnly, so only code
    ''' inside the module could swap the instance, and nothing shown does.
    ''' </summary>
    Private _CmdValidate As New RoutedCommand
    ''' <summary>
    ''' The property is Public, but the Friend module limits its reach to the declaring assembly,
    ''' which includes XAML compiled into it.
    ''' </summary>
    Public ReadOnly Property CmdValidate() As RoutedCommand
        Get
            Return _CmdValidate
        End Get
    End Property

    ''' <summary>
    ''' Module field initializers run together when the module type is first touched, so reading any
    ''' one of these properties creates every command at once.
    ''' </summary>
    Private _CmdViewPattern As New RoutedCommand
    Public ReadOnly Property CmdViewPattern() As RoutedCommand
        Get
            ' When Execute gets a null target, WPF routes from the element that has keyboard
            ' focus, so which handler runs depends on focus at that moment.
            Return _CmdViewPattern
        End Get
    End Property

    Private _CmdIntermediateNode As New RoutedCommand
    ''' <summary>
    ''' Executing raises PreviewExecuted, tunnelling from the root down to the target, then
    ''' Executed, bubbling back up; the first binding that marks the event handled stops the route.
    ''' </summary>
    Public ReadOnly Property CmdIntermediateNode() As RoutedCommand
        Get
            Return _CmdIntermediateNode
        End Get
    End Property

    Private _CmdCrossNode As New RoutedCommand
    ''' <summary>
    ''' If no CommandBinding on the route answers CanExecute, the command reports that it cannot
    ''' execute, so a button or menu item tied to it shows as disabled.
    ''' </summary>
    Public ReadOnly Property CmdCrossNode() As RoutedCommand
        Get
            Return _CmdCrossNode
        End Get
    End Property

    Private _CmdXRefNode As New RoutedCommand
    ''' <summary>
    ''' Though declared the same way as the two commands that follow, this is a separate object; WPF
    ''' sees no link between them, so each needs its own CommandBinding.
    ''' </summary>
    Public ReadOnly Property CmdXRefNode() As RoutedCommand
        Get
            Return _CmdXRefNode
        End Get
    End Property

    Private _CmdYRefNode As New RoutedCommand
    Public ReadOnly Property CmdYRefNode() As RoutedCommand
        Get
            Return _CmdYRefNode
        End Get
    End Property

    Private _CmdZRefNode As New RoutedCommand
    Public ReadOnly Property CmdZRefNode() As RoutedCommand
        Get
            Return _CmdZRefNode
        End Get
    End Property

    Private _CmdDeleteNode As New RoutedCommand
    ''' <summary>
    ''' A parameter passed to Execute reaches handlers unchanged through
    ''' ExecutedRoutedEventArgs.Parameter; the command itself reads nothing from it.
    ''' </summary>
    Public ReadOnly Property CmdDeleteNode() As RoutedCommand
        Get
            Return _CmdDeleteNode
        End Get
    End Property

    ''' <summary>
    ''' A routed command holds no state of its own. Whether nodes are shown is kept wherever this
    ''' command is handled, not here.
    ''' </summary>
    Private _CmdToggleNodes As New RoutedCommand
    ''' <summary>
    ''' Controls ask CanExecute again only when CommandManager raises RequerySuggested, which
    ''' follows user input or an explicit InvalidateRequerySuggested call, so state changed in code
    ''' may need that call before enablement updates.
    ''' </summary>
    Public ReadOnly Property CmdToggleNodes() As RoutedCommand
        Get
            Return _CmdToggleNodes
        End Get
    End Property

    Private _CmdToggleSymmetryNodes As New RoutedCommand
    Public ReadOnly Property CmdToggleSymmetryNodes() As RoutedCommand
        Get
            Return _CmdToggleSymmetryNodes
        End Get
    End Property

    Private _CmdToggleNodesText As New RoutedCommand
    Public ReadOnly Property CmdToggleNodesText() As RoutedCommand
        Get
            Return _CmdToggleNodesText
        End Get
    End Property

    Private _CmdMemberWithNode As New RoutedCommand
    Public ReadOnly Property CmdMemberWithNode() As RoutedCommand
        Get
            Return _CmdMemberWithNode
        End Get
    End Property

    Private _CmdCrossWithoutNode As New RoutedCommand
    Public ReadOnly Property CmdCrossWithoutNode() As RoutedCommand
        Get
            Return _CmdCrossWithoutNode
        End Get
    End Property

    Private _CmdEditMember As New RoutedCommand
    Public ReadOnly Property CmdEditMember() As RoutedCommand
        Get
            Return _CmdEditMember
        End Get
    End Property

    Private _CmdDeleteMembers As New RoutedCommand
    ''' <summary>
    ''' The command carries no selection of its own; whatever it acts on must come from its handler,
    ''' through the parameter or the handler's own state.
    ''' </summary>
    Public ReadOnly Property CmdDeleteMembers() As RoutedCommand
        Get
            Return _CmdDeleteMembers
        End Get
    End Property

    Private _CmdOpenPatternViews As New RoutedCommand
    Public ReadOnly Property CmdOpenPatternViews() As RoutedCommand
        Get
            Return _CmdOpenPatternViews
        End Get
    End Property

    Private _CmdHideMembers As New RoutedCommand
    ''' <summary>
    ''' Being a separate instance, this and CmdUnhideMembers can each be enabled or disabled on its
    ''' own through its CanExecute handler.
    ''' </summary>
    Public ReadOnly Property CmdHideMembers() As RoutedCommand
        Get
            Return _CmdHideMembers
        End Get
    End Property

    Private _CmdToggleSymmetryMembers As New RoutedCommand
    Public ReadOnly Property CmdToggleSymmetryMembers() As RoutedCommand
        Get
            Return _CmdToggleSymmetryMembers
        End Get
    End Property

    Private _CmdUnhideMembers As New RoutedCommand
    Public ReadOnly Property CmdUnhideMembers() As RoutedCommand
        Get
            Return _CmdUnhideMembers
        End Get
    End Property

    Private _CmdToggleMembersText As New RoutedCommand
    Public ReadOnly Property CmdToggleMembersText() As RoutedCommand
        Get
            Return _CmdToggleMembersText
        End Get
    End Property

    Private _CmdToggleGroupsText As New RoutedCommand
    Public ReadOnly Property CmdToggleGroupsText() As RoutedCommand
        Get
            Return _CmdToggleGroupsText
        End Get
    End Property

    Private _CmdToggleRedundants As New RoutedCommand
    Public ReadOnly Property CmdToggleRedundants() As RoutedCommand
        Get
            Return _CmdToggleRedundants
        End Get
    End Property

    Private _CmdAddView As New RoutedCommand
    ''' <summary>
    ''' A routed command keeps no list of handlers, so the same instance added to several windows'
    ''' CommandBindings is handled by a window only while that window's elements lie on the route.
    ''' </summary>
    Public ReadOnly Property CmdAddView() As RoutedCommand
        Get
            Return _CmdAddView
        End Get
    End Property

    Private _CmdEditViews As New RoutedCommand
    Public ReadOnly Property CmdEditViews() As RoutedCommand
        Get
            Return _CmdEditViews
        End Get
    End Property

    Private _CmdEffecLenInputs As New RoutedCommand
    ''' <summary>
    ''' XAML reaches this through an x:Static reference to the property on the module type, which
    ''' resolves to the same object that code-behind gets.
    ''' </summary>
    Public ReadOnly Property CmdEffecLenInputs() As RoutedCommand
        Get
            Return _CmdEffecLenInputs
        End Get
    End Property

    Private _CmdMemberDetails As New RoutedCommand
    Public ReadOnly Property CmdMemberDetails() As RoutedCommand
        Get
            Return _CmdMemberDetails
        End Get
    End Property

    Private _CmdBeamTruss As New RoutedCommand
    ''' <summary>
    ''' Calling Execute from code with a target that is not a UIElement, ContentElement or
    ''' UIElement3D throws, so code-behind should pass an element or no target.
    ''' </summary>
    Public ReadOnly Property CmdBeamTruss() As RoutedCommand
        Get
            Return _CmdBeamTruss
        End Get
    End Property

    Private _CmdPatGenColor As New RoutedCommand
    Public ReadOnly Property CmdPatGenColor() As RoutedCommand
        Get
            Return _CmdPatGenColor
        End Get
    End Property

#Region "Properties of Dimensions Dialog Box"
    ''' <summary>
    ''' These three commands serve one dialog but are distinct instances, so a handler bound to one
    ''' never fires for another.
    ''' </summary>
    Private _CmdDimensions As New RoutedCommand
    Public ReadOnly Property CmdDimensions() As RoutedCommand
        Get
            Return _CmdDimensions
        End Get
    End Property

    Private _CmdDefaultDimensions As New RoutedCommand
    Public ReadOnly Property CmdDefaultDimensions() As RoutedCommand
        Get
            Return _CmdDefaultDimensions
        End Get
    End Property

    Private _CmdSubmitDimensions As New RoutedCommand
    Public ReadOnly Property CmdSubmitDimensions() As RoutedCommand
        Get
            Return _CmdSubmitDimensions
        End Get
    End Property
#End Region

#Region "General"
    ''' <summary>
    ''' Although it comes last, its place among these fields does not matter, because no initializer
    ''' here refers to another field.
    ''' </summary>
    Private _CmdGeneral As New RoutedCommand
    Public ReadOnly Property CmdGeneral() As RoutedCommand
        Get
            Return _CmdGeneral
        End Get
    End Property
#End Region

End Module
End Namespace
