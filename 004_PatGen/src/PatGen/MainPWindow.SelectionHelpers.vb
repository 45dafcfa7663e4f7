' Helpers on the main ribbon window that cancel the pending selection held in _selectionTcs and
' test whether a node or member is in the current selection. Nodes are matched by name against
' _selectedNodeNames, and members by member number against _selectedMemberNumbers. Every numbered
' CancelPendingSelection and IsSelectedNodeByName variant has the same body, so any one of them
' reads or cancels the same shared state. A nested PanelState class holds panel settings behind
' plain get/set properties with no checks.
Imports AlreTor
Imports HelixToolkit.Wpf.SharpDX

Namespace PatGen
Partial Public Class MainPWindow
    Inherits Fluent.RibbonWindow

#Region "Class Members and Constructors"

#End Region

    ''' <summary>
    ''' Cancels whatever is waiting on the current selection through the shared _selectionTcs field.
    ''' The Try form reports an already finished selection by its return value, which is ignored
    ''' here, so a repeat call changes nothing; if the field is Nothing the call throws.
    ''' </summary>
    Private Sub CancelPendingSelection1()
        _selectionTcs.TrySetCanceled()
    End Sub

    ''' <summary>
    ''' This checks the node name against every name in the set, so each selected name counts.
    ''' With an empty set no node matches, including one whose name is empty or Nothing.
    ''' </summary>
    Private Function IsSelectedNodeByName1(node As Pat_Node) As Boolean
        ' The node itself must not be Nothing, since its Name is read before the set is consulted.
        Return _selectedNodeNames.Contains(node.Name)
    End Function

    ''' <summary>
    ''' Same body as CancelPendingSelection1, so it cancels the same shared pending selection.
    ''' </summary>
    Private Sub CancelPendingSelection2()
        _selectionTcs.TrySetCanceled()
    End Sub

    ''' <summary>
    ''' Same test as IsSelectedNodeByName1, and it gives the same answer for the same node and set.
    ''' </summary>
    Private Function IsSelectedNodeByName2(node As Pat_Node) As Boolean
        Return _selectedNodeNames.Contains(node.Name)
    End Function

    Private Sub CancelPendingSelection3()
        _selectionTcs.TrySetCanceled()
    End Sub

    Private Function IsSelectedNodeByName3(node As Pat_Node) As Boolean
        Return _selectedNodeNames.Contains(node.Name)
    End Function

    Private Sub CancelPendingSelection4()
        _selectionTcs.TrySetCanceled()
    End Sub

    Private Function IsSelectedNodeByName4(node As Pat_Node) As Boolean
        Return _selectedNodeNames.Contains(node.Name)
    End Function

    Private Sub CancelPendingSelection5()
        _selectionTcs.TrySetCanceled()
    End Sub

    Private Function IsSelectedNodeByName5(node As Pat_Node) As Boolean
        Return _selectedNodeNames.Contains(node.Name)
    End Function

    Private Sub CancelPendingSelection6()
        _selectionTcs.TrySetCanceled()
    End Sub

    Private Function IsSelectedNodeByName6(node As Pat_Node) As Boolean
        Return _selectedNodeNames.Contains(node.Name)
    End Function

    Private Sub CancelPendingSelection7()
        _selectionTcs.TrySetCanceled()
    End Sub

    ''' <summary>
    ''' This checks the member number against every entry in the set, so each selected member
    ''' counts, and an empty set matches no member.
    ''' </summary>
    Private Function IsSelectedMember(member As Pat_Member) As Boolean
        ' Matching is by number alone, so two members with the same MemberNum are both treated as
        ' selected.
        Return _selectedMemberNumbers.Contains(member.MemberNum)
    End Function

    ''' <summary>
    ''' Acts on the same _selectionTcs as every other cancel helper, so whichever runs first settles
    ''' the selection.
    ''' </summary>
    Private Sub CancelPendingSelection8()
        _selectionTcs.TrySetCanceled()
    End Sub

    Private Sub CancelPendingSelection9()
        _selectionTcs.TrySetCanceled()
    End Sub

    Private Sub CancelPendingSelection10()
        _selectionTcs.TrySetCanceled()
    End Sub

    ''' <summary>
    ''' Same name lookup as the other IsSelectedNodeByName variants, so it reflects the current
    ''' contents of _selectedNodeNames.
    ''' </summary>
    Private Function IsSelectedNodeByName7(node As Pat_Node) As Boolean
        Return _selectedNodeNames.Contains(node.Name)
    End Function

    Private Sub CancelPendingSelection11()
        _selectionTcs.TrySetCanceled()
    End Sub

    Private Function IsSelectedNodeByName8(node As Pat_Node) As Boolean
        Return _selectedNodeNames.Contains(node.Name)
    End Function

    Private Sub CancelPendingSelection12()
        _selectionTcs.TrySetCanceled()
    End Sub

    Private Function IsSelectedNodeByName9(node As Pat_Node) As Boolean
        Return _selectedNodeNames.Contains(node.Name)
    End Function

    Private Sub CancelPendingSelection13()
        _selectionTcs.TrySetCanceled()
    End Sub

    Partial Friend Class PanelState
        ''' <summary>
        ''' Backs HasPanel and starts False, because the constructor sets nothing.
        ''' </summary>
        Private _panelFlag As Boolean
        Private _panelNameText As String
        Private _panelShapeText As String
        Private _panelTypeText As String
        ''' <summary>
        ''' Backs TempPanelType, which is stored separately from PanelType, so changing one never
        ''' alters the other.
        ''' </summary>
        Private _tempPanelTypeText As String
        ''' <summary>
        ''' Holds whatever DefaultValues object is assigned, as a reference; it is Nothing until
        ''' DefVal is set.
        ''' </summary>
        Private _defaultValuesStore As DefaultValues
        Private _panelItemList As List(Of PanelItem)
        Private _effectiveLengthText As List(Of String)
        Private _panelOffsetX As Integer
        Private _panelCount As Integer
        Private _panelVisible As Boolean

        ''' <summary>
        ''' Leaves every field at its default: strings and lists Nothing, numbers zero, flags False.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Get and set pass straight through to the field, with no check or change notification.
        ''' </summary>
        Public Property HasPanel As Boolean
            Get
                Return _panelFlag
            End Get
            Set(value As Boolean)
                _panelFlag = value
            End Set
        End Property

        Public Property PanelName As String
            Get
                Return _panelNameText
            End Get
            Set(value As String)
                _panelNameText = value
            End Set
        End Property

        Public Property PanelShape As String
            Get
                Return _panelShapeText
            End Get
            Set(value As String)
                _panelShapeText = value
            End Set
        End Property

        Public Property PanelType As String
            Get
                Return _panelTypeText
            End Get
            Set(value As String)
                _panelTypeText = value
            End Set
        End Property

        Public Property TempPanelType As String
            Get
                Return _tempPanelTypeText
            End Get
            Set(value As String)
                _tempPanelTypeText = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the assigned object itself, so changes made through it show wherever that object
        ''' is shared.
        ''' </summary>
        Public Property DefVal As DefaultValues
            Get
                Return _defaultValuesStore
            End Get
            Set(value As DefaultValues)
                _defaultValuesStore = value
            End Set
        End Property
    End Class
End Class
End Namespace
