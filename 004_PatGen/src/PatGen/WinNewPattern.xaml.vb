' A WPF dialog lets the user pick a panel type from a fixed list and name a new panel, then hands
' both values to the owning main window. Choosing a type fills in a default name and decides which
' of the node and member option checkboxes are shown and ticked. The bound properties raise
' PropertyChanged so the view follows these changes. OK checks the name, copies type and name into
' ParentWin, resets its defaults when the type changed since the last accepted dialog, and closes
' with DialogResult True. Undo binding is hooked in the constructor, and its root is registered
' once the window has loaded.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports App.UndoBinding
Imports H = WelraZo.Helper
Namespace PatGen
Public Class WinNewPattern
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' CallerMemberName supplies the calling member's name when no argument is given; the setters
    ''' here pass NameOf explicitly instead.
    ''' </summary>
    Protected Sub NotifyPropertyChanged(<System.Runtime.CompilerServices.CallerMemberName> Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    ''' <summary>
    ''' The caller must assign this before OK is pressed, because BtnOK_Click uses it without a null
    ''' check.
    ''' </summary>
    Public ParentWin As MainPWindow
    Private _N_PanelName As String
    Public Property N_PanelName() As String

        Get
            Return _N_PanelName
        End Get
        Set(ByVal value As String)
            ' The ordinal comparison skips notification when the name is unchanged, including
            ' Nothing to Nothing, so bindings are not refreshed for no reason.
            If String.Equals(_N_PanelName, value, StringComparison.Ordinal) Then Return
            _N_PanelName = value
            NotifyPropertyChanged(NameOf(N_PanelName))
        End Set

    End Property
    Private _N_PanelType As String
    Public Property N_PanelType() As String

        Get
            Return _N_PanelType
        End Get
        Set(ByVal value As String)
            If String.Equals(_N_PanelType, value, StringComparison.Ordinal) Then Return
            _N_PanelType = value
            NotifyPropertyChanged(NameOf(N_PanelType))
        End Set

    End Property
    Private _OptNodeCheck As Boolean
    Public Property OptNodeCheck() As Boolean
        Get
            Return _OptNodeCheck
        End Get
        Set(ByVal value As Boolean)
            If _OptNodeCheck = value Then Return
            _OptNodeCheck = value
            NotifyPropertyChanged(NameOf(OptNodeCheck))

            ' Clearing the node option also clears the member option, so member can never stay
            ' ticked while node is unticked.
            If value = False Then
                OptMemberCheck = False
            End If
        End Set
    End Property
    Private _OptNodeVisible As Boolean
    Public Property OptNodeVisible() As Boolean
        Get
            Return _OptNodeVisible
        End Get
        Set(ByVal value As Boolean)
            If _OptNodeVisible = value Then Return
            _OptNodeVisible = value
            NotifyPropertyChanged(NameOf(OptNodeVisible))
        End Set
    End Property
    Private _OptMemberCheck As Boolean
    Public Property OptMemberCheck() As Boolean
        Get
            Return _OptMemberCheck
        End Get
        Set(ByVal value As Boolean)
            If _OptMemberCheck = value Then Return
            _OptMemberCheck = value
            NotifyPropertyChanged(NameOf(OptMemberCheck))
        End Set
    End Property
    Private _OptMemberVisible As Boolean
    Public Property OptMemberVisible() As Boolean
        Get
            Return _OptMemberVisible
        End Get
        Set(ByVal value As Boolean)
            If _OptMemberVisible = value Then Return
            _OptMemberVisible = value
            NotifyPropertyChanged(NameOf(OptMemberVisible))
        End Set
    End Property

    Private _N_PanelTypeList As ObjectModel.ObservableCollection(Of String)
    Public Property N_PanelTypeList() As ObjectModel.ObservableCollection(Of String)

        Get
            Return _N_PanelTypeList
        End Get
        Set(ByVal value As ObjectModel.ObservableCollection(Of String))
            ' For a collection, Object.Equals compares references, so assigning a new collection
            ' with the same items still notifies.
            If Object.Equals(_N_PanelTypeList, value) Then Return
            _N_PanelTypeList = value
            NotifyPropertyChanged(NameOf(N_PanelTypeList))
        End Set

    End Property
    ''' <summary>
    ''' This undo binder belongs to the dialog: the window is hooked in the constructor and
    ''' registered as the root in Window_Loaded.
    ''' </summary>
    Private ReadOnly _dialogUndoContext As New UndoBinder
    Public Sub New()

        ' この呼び出しはデザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。
        _dialogUndoContext.HookWindow(Me)

        ' Both options start visible and ticked until a type is chosen.
        OptNodeVisible = True
        OptNodeCheck = True
        OptMemberVisible = True
        OptMemberCheck = True

        ' Each entry here has a matching branch in ComboBox_SelectionChanged that supplies its
        ' default name.
        N_PanelTypeList = New ObjectModel.ObservableCollection(Of String) From {
            H.NodePanelType, H.MemberPanelType, H.WallPanelType, H.WallPanelOpeningType, H.BasementPanelType, H.BasementPanelOpeningType, H.FloorPanelType, H.BasementCladdingPanelType, H.FloorPanelOpeningType, H.BasementFloorPanelOpeningType,
        H.BoardOnWallType, H.BoardOnWallOpeningType, H.BoardOnFloorType, H.BoardOnFloorOpeningType, H.FramePurlinType, H.FramePurlinOpeningType, H.FrameRafterType, H.FrameRafterOpeningType, H.FrameColumnType, H.FrameColumnOpeningType
        }

    End Sub

    Private Sub ComboBox_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        Dim cmb = CType(sender, Controls.ComboBox)

        ' The node option is hidden first; only the node, member, wall and wall-opening branches
        ' below show it again.
        OptNodeVisible = False
        ' The member option is shown for any selection except basement cladding, and is hidden
        ' when nothing is selected. Node check follows that visibility, so for cladding the node
        ' option is unticked, and its setter then clears member as well.
        OptMemberVisible = If(cmb.SelectedItem Is Nothing, False, cmb.SelectedItem.ToString <> H.BasementCladdingPanelType)
        OptNodeCheck = OptMemberVisible

        ' Re-ticks member whenever it is visible, even if the user had cleared it for the previous
        ' type.
        If OptMemberVisible = True Then
            OptMemberCheck = True
        End If

        ' Each branch sets the default name for the chosen type. For example, choosing the wall
        ' type gives WallName with both options visible and ticked, while choosing basement
        ' cladding gives BoardOnFoundation with both options hidden and unticked.
        If cmb.SelectedItem = H.NodePanelType Then
            N_PanelName = H.AreaName
            OptNodeVisible = True

        ElseIf cmb.SelectedItem = H.MemberPanelType Then
            N_PanelName = H.SlabName
            OptNodeVisible = True

        ElseIf cmb.SelectedItem = H.WallPanelType Then
            N_PanelName = H.WallName
            OptNodeVisible = True

        ElseIf cmb.SelectedItem = H.BasementCladdingPanelType Then
            N_PanelName = H.BoardOnFoundation

        ElseIf cmb.SelectedItem = H.WallPanelOpeningType Then
            N_PanelName = H.BoardUnderOpeningName
            OptNodeVisible = True

        ElseIf cmb.SelectedItem = H.BasementPanelType Then
            N_PanelName = H.BoardOnFoundationUnder
            OptNodeVisible = False

        ElseIf cmb.SelectedItem = H.BasementPanelOpeningType Then
            N_PanelName = H.BoardUnderFoundationOpeningName
            OptNodeVisible = False

        ElseIf cmb.SelectedItem = H.FloorPanelType Then
            N_PanelName = H.FloorName
            OptNodeVisible = False

        ElseIf cmb.SelectedItem = H.FloorPanelOpeningType Then
            N_PanelName = H.BoardUnderSlabOpeningName
            OptNodeVisible = False

        ElseIf cmb.SelectedItem = H.BasementFloorPanelOpeningType Then
            N_PanelName = H.BoardUnderSlabFoundationOpeningName
            OptNodeVisible = False

        ElseIf cmb.SelectedItem = H.BoardOnWallType Then
            N_PanelName = H.BoardOnWallName
            OptNodeVisible = False

        ElseIf cmb.SelectedItem = H.BoardOnWallOpeningType Then
            N_PanelName = H.BoardOnWallOpeningName
            OptNodeVisible = False

        ElseIf cmb.SelectedItem = H.BoardOnFloorType Then
            N_PanelName = H.BoardOnSlabName
            OptNodeVisible = False

        ElseIf cmb.SelectedItem = H.BoardOnFloorOpeningType Then
            N_PanelName = H.BoardOnSlabOpeningName
            OptNodeVisible = False

        ElseIf cmb.SelectedItem = H.FramePurlinType Then
            N_PanelName = H.FramePurlinName
            OptNodeVisible = False

        ElseIf cmb.SelectedItem = H.FramePurlinOpeningType Then
            N_PanelName = H.FramePurlinOpeningName
            OptNodeVisible = False

        ElseIf cmb.SelectedItem = H.FrameRafterType Then
            N_PanelName = H.FrameRafterName
            OptNodeVisible = False

        ElseIf cmb.SelectedItem = H.FrameRafterOpeningType Then
            N_PanelName = H.FrameRafterOpeningName
            OptNodeVisible = False

        ElseIf cmb.SelectedItem = H.FrameColumnType Then
            N_PanelName = H.FrameColumnName
            OptNodeVisible = False

        ElseIf cmb.SelectedItem = H.FrameColumnOpeningType Then
            N_PanelName = H.FrameColumnOpeningName
            OptNodeVisible = False

        End If
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs)
        ' An empty name is rejected with a message and the dialog stays open.
        If N_PanelName = H.EmptyPanelName Then
            MsgBox(H.ErrMsgPanelInput, , H.Caption)
            Exit Sub
        End If

        ' InStr returns a 1-based position, or 0 when the character is absent, and Or combines the
        ' results bitwise. So any nonzero result, meaning at least one em space, delimiter or
        ' hyphen is present, rejects the name and clears it so the user must retype.
        If InStr(N_PanelName, H.EmSpaceChar) Or InStr(N_PanelName, H.DelimitChar) Or InStr(N_PanelName, H.HyphenChar) Then

            MsgBox(H.ErrMsgTools, , H.Caption)
            N_PanelName = H.EmptyPanelName
            Exit Sub
        End If

        With ParentWin

            .PanelType = N_PanelType
            .PanelName = N_PanelName
            ' The slope node fields are cleared on every accepted OK, whether or not the type
            ' changed.
            If .DefVal IsNot Nothing Then
                .DefVal.BodySlopeNode = H.EmptyPanelName
                .DefVal.BodySlopeFaceNode = H.EmptyPanelName
            End If
            ' TempPanelType holds the type from the previous accepted dialog. Defaults are rebuilt
            ' only when the type differs, so reopening with the same type keeps the current
            ' values. It must be updated after this comparison, not before.
            If .TempPanelType <> .PanelType Then
                .Default_values()
            End If
            .TempPanelType = N_PanelType

        End With

        ' Setting DialogResult closes a window shown with ShowDialog, which then returns True; the
        ' early exits above leave it unset so the dialog stays open.
        DialogResult = True

    End Sub

    Private Sub TextBox_HandleSpace(sender As Object, ByVal e As KeyEventArgs)
        ' Marking the Space key as handled stops typed spaces from reaching the text box.
        ' Characters that are pasted in are still caught by the check in BtnOK_Click.
        e.Handled = CBool(CBool((e.Key = Key.Space)))
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)

        ' The type combo box gets focus first, since the name and options depend on the choice
        ' made there.
        CmbPanelType.Focus()

        ' The window is registered as the undo root only once its content has loaded.
        _dialogUndoContext.RegisterRoot(Me)

    End Sub

    End Class
End Namespace
