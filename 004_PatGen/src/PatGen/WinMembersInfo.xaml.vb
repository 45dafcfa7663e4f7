' A dialog that collects the settings for a new or edited member: class, face, symmetry, surface,
' design type and group number. Window_Loaded fills the choice lists from the parent window's
' panel type and picks the starting selections. CmbFace_SelectedIndexChanged rebuilds the symmetry
' list and the member-number text whenever the face changes. BtnOK_Click validates the group and
' copies the selections into public fields, which the caller reads after the dialog closes. The
' parent window is read and written throughout: it holds the panel type, the existing members, and
' the last-used indices that carry from one new-member dialog to the next.
Option Explicit On
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Input
Imports AlreTor
Imports App.UndoBinding

Namespace PatGen
Public Class WinMembersInfo
    Inherits Window
    Implements INotifyPropertyChanged
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' CallerMemberName fills in the name of the property whose setter calls this, so each setter
    ''' raises the change for itself without passing a name.
    ''' </summary>
    Protected Sub NotifyPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Set by the caller before the window loads, and read only by ApplySurfaceAutoDetection; a
    ''' blank value leaves the surface selection as Window_Loaded set it.
    ''' </summary>
    Public Property AutoDetectedSurface As String
        Get
            Return _AutoDetectedSurface
        End Get
        Set
            ' Ordinal comparison lets an assignment of the same text return early, so bound
            ' controls get no PropertyChanged and no redundant update. The other string properties
            ' use the same guard.
            If String.Equals(_AutoDetectedSurface, value, StringComparison.Ordinal) Then Return
            _AutoDetectedSurface = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property StartName As String
        Get
            Return _StartName
        End Get
        Set
            If String.Equals(_StartName, value, StringComparison.Ordinal) Then Return
            _StartName = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property EndName As String
        Get
            Return _EndName
        End Get
        Set
            If String.Equals(_EndName, value, StringComparison.Ordinal) Then Return
            _EndName = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property StartName2 As String
        Get
            Return _StartName2
        End Get
        Set
            If String.Equals(_StartName2, value, StringComparison.Ordinal) Then Return
            _StartName2 = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property EndName2 As String
        Get
            Return _EndName2
        End Get
        Set
            If String.Equals(_EndName2, value, StringComparison.Ordinal) Then Return
            _EndName2 = value
            NotifyPropertyChanged()
        End Set
    End Property


    ''' <summary>
    ''' Display text of the member numbers, rebuilt from MembersNum each time the face selection
    ''' changes.
    ''' </summary>
    Public Property TxtMemberNum As String
        Get
            Return _TxtMemberNum
        End Get
        Set
            If String.Equals(_TxtMemberNum, value, StringComparison.Ordinal) Then Return
            _TxtMemberNum = value
            NotifyPropertyChanged()
        End Set
    End Property


    ''' <summary>
    ''' Must be assigned before the window loads, because Window_Loaded and both selection handlers
    ''' read it without a null check.
    ''' </summary>
    Public ParentWin As MainPWindow
    Private _AutoDetectedSurface As String
    Private _StartName As String
    Private _EndName As String
    Private _StartName2 As String
    Private _EndName2 As String
    Private _TxtMemberNum As String
    ''' <summary>
    ''' Comma-separated member numbers built in CmbFace_SelectedIndexChanged; it stays "M" when
    ''' TotalMem is zero or less.
    ''' </summary>
    Public MembersNum As String
    ''' <summary>
    ''' These fields carry the existing member's values in when EditCall is True, and carry the
    ''' chosen values out after OK.
    ''' </summary>
    Public MCls As String
    Public MFace As String
    Public MSymm As String
    Public Mtype As String
    Public MSurface As String
    ''' <summary>
    ''' Group number parsed from TxtGroupNo on OK; in edit mode it is also the starting group text.
    ''' </summary>
    Public Mgroup As Integer
    ''' <summary>
    ''' Number of members to create; the loop in CmbFace_SelectedIndexChanged hands out one or two
    ''' numbers per member from this count.
    ''' </summary>
    Public TotalMem As Integer
    ''' <summary>
    ''' True when the dialog edits an existing member. It switches Window_Loaded to restore the M*
    ''' fields, and it stops OK from saving the last-used indices.
    ''' </summary>
    Public EditCall As Boolean = False
    ''' <summary>
    ''' Any class selection change sets this, including the one made from code while loading.
    ''' Window_Loaded clears it once loading is done, so only later changes count.
    ''' </summary>
    Private IsMClassChanged As Boolean = False


    Public Property VisibleE2 As Boolean
        Get
            Return _VisibleE2
        End Get
        Set
            If _VisibleE2 = value Then Return
            _VisibleE2 = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property VisibleS2 As Boolean
        Get
            Return _VisibleS2
        End Get
        Set
            If _VisibleS2 = value Then Return
            _VisibleS2 = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _VisibleS2 As Boolean
    Private _VisibleE2 As Boolean

    Public Property DesignItems As ObservableCollectionFast(Of String)
        Get
            Return _DesignItems
        End Get
        Set
            ' The collection properties use Equals rather than the ordinal string check, so
            ' assigning an equal collection raises no change.
            If Equals(_DesignItems, value) Then Return
            _DesignItems = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' The index properties are strings although integers are assigned to them; the language
    ''' converts each one, so 0 becomes "0" and an IndexOf miss becomes "-1".
    ''' </summary>
    Public Property SelectedSurfaceIndex As String
        Get
            Return _SelectedSurfaceIndex
        End Get
        Set
            If String.Equals(_SelectedSurfaceIndex, value, StringComparison.Ordinal) Then Return
            _SelectedSurfaceIndex = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property SelectedSurface As String
        Get
            Return _SelectedSurface
        End Get
        Set
            If String.Equals(_SelectedSurface, value, StringComparison.Ordinal) Then Return
            _SelectedSurface = value
            NotifyPropertyChanged()
        End Set
    End Property


    Public Property SelectedSymmetryIndex As String
        Get
            Return _SelectedSymmetryIndex
        End Get
        Set
            If String.Equals(_SelectedSymmetryIndex, value, StringComparison.Ordinal) Then Return
            _SelectedSymmetryIndex = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property SelectedSymmetry As String
        Get
            Return _SelectedSymmetry
        End Get
        Set
            If String.Equals(_SelectedSymmetry, value, StringComparison.Ordinal) Then Return
            _SelectedSymmetry = value
            NotifyPropertyChanged()
        End Set
    End Property


    Public Property SelectedFaceIndex As String
        Get
            Return _SelectedFaceIndex
        End Get
        Set
            If String.Equals(_SelectedFaceIndex, value, StringComparison.Ordinal) Then Return
            _SelectedFaceIndex = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property SelectedFace As String
        Get
            Return _SelectedFace
        End Get
        Set
            If String.Equals(_SelectedFace, value, StringComparison.Ordinal) Then Return
            _SelectedFace = value
            NotifyPropertyChanged()
        End Set
    End Property


    Public Property SelectedClassIndex As String
        Get
            Return _SelectedClassIndex
        End Get
        Set
            If String.Equals(_SelectedClassIndex, value, StringComparison.Ordinal) Then Return
            _SelectedClassIndex = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property SelectedClass As String
        Get
            Return _SelectedClass
        End Get
        Set
            If String.Equals(_SelectedClass, value, StringComparison.Ordinal) Then Return
            _SelectedClass = value
            NotifyPropertyChanged()
        End Set
    End Property


    Public Property SelectedDesignIndex As String
        Get
            Return _SelectedDesignIndex
        End Get
        Set
            If String.Equals(_SelectedDesignIndex, value, StringComparison.Ordinal) Then Return
            _SelectedDesignIndex = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property SelectedDesign As String
        Get
            Return _SelectedDesign
        End Get
        Set
            If String.Equals(_SelectedDesign, value, StringComparison.Ordinal) Then Return
            _SelectedDesign = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property SymmetryItems As ObservableCollectionFast(Of String)
        Get
            Return _SymmetryItems
        End Get
        Set
            If Equals(_SymmetryItems, value) Then Return
            _SymmetryItems = value
            NotifyPropertyChanged()
        End Set
    End Property

    Public Property SurfaceItems As ObservableCollectionFast(Of String)
        Get
            Return _SurfaceItems
        End Get
        Set
            If Equals(_SurfaceItems, value) Then Return
            _SurfaceItems = value
            NotifyPropertyChanged()
        End Set
    End Property


    Public Property ClassItems As ObservableCollectionFast(Of String)
        Get
            Return _ClassItems
        End Get
        Set
            If Equals(_ClassItems, value) Then Return
            _ClassItems = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _SelectedDesign As String
    Private _SelectedClass As String
    Private _SelectedFace As String
    Private _SelectedSymmetry As String
    Private _SelectedSurface As String
    Private _SelectedSurfaceIndex As String
    Private _SelectedSymmetryIndex As String
    Private _SelectedDesignIndex As String
    Private _SelectedClassIndex As String
    Private _SelectedFaceIndex As String

    Public Property FaceItems As ObservableCollectionFast(Of String)
        Get
            Return _FaceItems
        End Get
        Set
            If Equals(_FaceItems, value) Then Return
            _FaceItems = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' A single undo binder per dialog. It is hooked to the window in the constructor and given the
    ''' root only at the end of Window_Loaded.
    ''' </summary>
    Private ReadOnly _dialogUndoContext As New UndoBinder()

    Private _FaceItems As ObservableCollectionFast(Of String)
    Private _ClassItems As ObservableCollectionFast(Of String)
    Private _SurfaceItems As ObservableCollectionFast(Of String)
    Private _SymmetryItems As ObservableCollectionFast(Of String)
    Private _DesignItems As ObservableCollectionFast(Of String)
    Private _TxtGroupNo As String

    Public Property TxtGroupNo As String
        Get
            Return _TxtGroupNo
        End Get
        Set
            If String.Equals(_TxtGroupNo, value, StringComparison.Ordinal) Then Return
            _TxtGroupNo = value
            NotifyPropertyChanged()
        End Set
    End Property

    ''' <summary>
    ''' The item collections are created here, before any Loaded handler runs, so Window_Loaded can
    ''' add to them without null checks.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        _dialogUndoContext.HookWindow(Me)

        ' Each assignment goes through its property setter and raises PropertyChanged, so bindings
        ' see the new empty lists.
        FaceItems = New ObservableCollectionFast(Of String)()
        ClassItems = New ObservableCollectionFast(Of String)()
        SurfaceItems = New ObservableCollectionFast(Of String)()
        DesignItems = New ObservableCollectionFast(Of String)()
        SymmetryItems = New ObservableCollectionFast(Of String)()

    End Sub

    ''' <summary>
    ''' The steps run in a fixed order: build the lists, choose selections, then clear
    ''' IsMClassChanged and register with the undo binder. Selections need the lists to be filled
    ''' first, and the flag and undo registration must come after every change made from code.
    ''' </summary>
    Private Sub Window_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        CmbClass.Focus()
        'Add Item in Face Combobox

        If Not (ParentWin.PanelType.Contains(My.Resources.StrTrimPanel) Or ParentWin.PanelType.Contains(My.Resources.StrBracketPanel) Or ParentWin.PanelType.Contains(My.Resources.StrCurveSIPanel) Or ParentWin.PanelType.Contains(My.Resources.StrSimpleSagTen) Or ParentWin.PanelType = My.Resources.StrOpenLapPanel) Then
            ' The outside face is left out for trim, bracket, curved SI, simple sag-tension and
            ' open-lap panels. For those, the face list holds only the inside face, at index 0.
            FaceItems.Add(My.Resources.StrOutsideAxisFace)
        End If
        FaceItems.Add(My.Resources.StrInsideAxisFace)

        ' The group box starts at the parent's current group; edit mode overwrites it with Mgroup
        ' further down.
        TxtGroupNo = ParentWin.MemGroup


        DesignItems.Add(My.Resources.StrFlatDesignType)  '0
        DesignItems.Add(My.Resources.StrCurveSIPanel)  '1

        ' The surface list depends only on the panel type and is built by
        ' PatGenMemberSurfacePolicy; ApplySurfaceAutoDetection later looks up entries in this same
        ' list.
        SurfaceItems.AddRange(PatGenMemberSurfacePolicy.GetSurfaceItems(ParentWin.PanelType))



        ' Only the first matching branch runs, so the order counts. The Contains tests match any
        ' panel type that includes the resource text, while the = tests need an exact match. A
        ' type caught by none of them gets the default list in the Else branch.
        If ParentWin.PanelType.Contains(My.Resources.StrTrimPanel) Then
            ClassItems.AddRange(New String() {My.Resources.StrTrimPostClass,
                                                                My.Resources.StrHipClass,
                                                                My.Resources.StrLapClass,
                                                                My.Resources.StrLapVertClass,
                                                                My.Resources.StrSloatClass,
                                                                My.Resources.StrTubeClass,
                                                                My.Resources.StrCutTubeClass})


        ElseIf ParentWin.PanelType = My.Resources.StrStripPanel Or ParentWin.PanelType = My.Resources.StrOpenLapPanel Then
            ClassItems.AddRange(New String() {My.Resources.StrPurlClass,
                                                                  My.Resources.StrTubeClass,
                                                                  My.Resources.StrLapVertClass,
                                                                  My.Resources.StrCutTubeClass})
        ElseIf ParentWin.PanelType.Contains(My.Resources.StrSimpleSagTen) Then
            ClassItems.AddRange(New String() {My.Resources.StrFabricClass,
                                                                My.Resources.StrRingClass,
                                                                My.Resources.StrLapVertClass,
                                                                My.Resources.StrTubeClass,
                                                                My.Resources.StrCutTubeClass})

        ElseIf ParentWin.PanelType.Contains(My.Resources.StrCurveSIPanel) Then
            ClassItems.AddRange(New String() {My.Resources.StrSIGridItem,
                                                                My.Resources.StrTubeClass,
                                                                My.Resources.StrLapVertClass,
                                                                My.Resources.StrCutTubeClass,
                                                                My.Resources.StrEndFittingClass,
                                                                My.Resources.StrRodTie})

        ElseIf ParentWin.PanelType = My.Resources.StrFacade Then
            ClassItems.AddRange(New String() {My.Resources.StrSIGridItem,
                                                                My.Resources.StrTubeClass,
                                                                My.Resources.StrLapVertClass,
                                                                My.Resources.StrCutTubeClass,
                                                                My.Resources.StrEndFittingClass,
                                                                My.Resources.StrRodTie,
                                                                My.Resources.StrTurnBackEndfitting})


        ElseIf ParentWin.PanelType.Contains(My.Resources.StrBracketPanel) Then
            ClassItems.AddRange(New String() {My.Resources.StrSIGridItem,
                                                                My.Resources.StrTubeClass,
                                                                My.Resources.StrLapVertClass,
                                                                My.Resources.StrCutTubeClass,
                                                                My.Resources.StrEndFittingClass,
                                                                My.Resources.StrRodTie,
                                                                My.Resources.StrTurnBackEndfitting})

        ElseIf ParentWin.PanelType = My.Resources.StrTruss_System Then
            ClassItems.AddRange(New String() {My.Resources.StrTubeClass,
                                                                My.Resources.StrLapVertClass,
                                                                My.Resources.StrCutTubeClass,
                                                                My.Resources.StrEndFittingClass,
                                                                My.Resources.StrTurnBackEndfitting})

        ElseIf ParentWin.PanelType = My.Resources.StrCableNetGrid Then
            ClassItems.AddRange(New String() {My.Resources.StrSIGridItem,
                                                                My.Resources.StrTubeClass,
                                                                My.Resources.StrLapVertClass,
                                                                My.Resources.StrCutTubeClass})
        Else
            ClassItems.AddRange(New String() {My.Resources.StrSIGridItem,
                                                                My.Resources.StrTubeClass,
                                                                My.Resources.StrLapVertClass,
                                                                My.Resources.StrCutTubeClass,
                                                                My.Resources.StrEndFittingClass,
                                                                My.Resources.StrRodTie,
                                                                My.Resources.StrTurnBackEndfitting})
        End If


        ' With no members yet, every list starts at its first entry; symmetry is reset separately
        ' by the face handler.
        If ParentWin.CADPanel.Members.Count = 0 Then
            SelectedClassIndex = 0
            SelectedFaceIndex = 0

            SelectedSurfaceIndex = 0
            SelectedDesignIndex = 0
        Else

            ' For a new member when members already exist, the indices saved by the last OK are
            ' restored. They are then zeroed on the parent, so each saved set is used only once.
            If EditCall = False Then

                SelectedClassIndex = CType(ParentWin.LastClsIndex, Integer)
                SelectedFaceIndex = CType(ParentWin.LastFaceIndex, Integer)
                SelectedSurfaceIndex = CType(ParentWin.LastSurfIndex, Integer)
                SelectedDesignIndex = CType(ParentWin.LastDesgnIndex, Integer)
                ParentWin.LastClsIndex = 0
                ParentWin.LastSurfIndex = 0
                ParentWin.LastFaceIndex = 0
                ParentWin.LastDesgnIndex = 0
            End If
        End If
        ' Edit mode looks each stored value up in the list just built; a value missing from the
        ' list gives -1, which means no selection.
        If EditCall = True Then
            SelectedClassIndex = ClassItems.IndexOf(MCls)
            SelectedFaceIndex = FaceItems.IndexOf(MFace)
            ' Symmetry is looked up after the face. The symmetry list is filled only by
            ' CmbFace_SelectedIndexChanged from the selected face, so the face must be chosen
            ' first.
            SelectedSymmetryIndex = SymmetryItems.IndexOf(MSymm)
            SelectedSurfaceIndex = SurfaceItems.IndexOf(MSurface)
            SelectedDesignIndex = DesignItems.IndexOf(Mtype)
            ' The group text comes from the stored integer; for example, Mgroup 7 gives "7".
            TxtGroupNo = CType(Mgroup, String)
        Else
            ' For new member creation: be sure to update combo box auto-detected surface value
            ' After having initialized ItemsSource (surface items and selected index resets on ItemsSource change)
            ApplySurfaceAutoDetection()
        End If
        ' Clears the flag that the class selections made above from code have set, so in
        ' BtnOK_Click it reflects only a class change the user made.
        IsMClassChanged = False

        ' Registered last, after every starting value is in place.
        _dialogUndoContext.RegisterRoot(Me)
    End Sub

    ''' <summary>
    ''' Picks the surface list entry that best matches AutoDetectedSurface;
    ''' PatGenMemberSurfacePolicy decides the match.
    ''' </summary>
    Private Sub ApplySurfaceAutoDetection()
        If Not String.IsNullOrWhiteSpace(AutoDetectedSurface) Then
            Dim bestIndex As Integer = PatGenMemberSurfacePolicy.GetBestSurfaceItemIndex(AutoDetectedSurface, SurfaceItems)

            ' A negative index means no entry matched, and the current surface selection is kept.
            If bestIndex >= 0 Then
                SelectedSurfaceIndex = CStr(bestIndex)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A preview handler on the window runs before the focused control, so Space acts as OK
    ''' anywhere in the dialog and never reaches a text or combo box.
    ''' </summary>
    Private Sub Window_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Input.Key.Space Then
            ' Raising ClickEvent runs the same BtnOK_Click validation as a mouse click, including
            ' the early returns that keep the dialog open.
            btnOK.RaiseEvent(New System.Windows.RoutedEventArgs(System.Windows.Controls.Primitives.ButtonBase.ClickEvent))
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Validation steps return before DialogResult is set, so a failed check leaves the dialog open
    ''' and the user's choices in place.
    ''' </summary>
    Private Sub BtnOK_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' The M* fields are written before validation, so after a failed check they already hold
        ' the current selections.
        MCls = SelectedClass
        MFace = SelectedFace
        MSymm = SelectedSymmetry
        Mtype = SelectedDesign
        MSurface = SelectedSurface
        ' CType throws if the group text is empty or not numeric. The dialog then stays open.
        Try
            Mgroup = CType(TxtGroupNo, Integer)
        Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            MessageBox.Show("Please enter a valid group number.",
                            My.Resources.StrCaption, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
            Return
        End Try

        ' if class is changed : disable checking if member group already exists with class different from MCls 
        If Not (EditCall = True And IsMClassChanged = True) Then

            ' check member group to ensure it uses only one type of class
            For i As Integer = 0 To ParentWin.CADPanel.Members.Count - 1
                ' Blocks a group that an existing member already uses with another class. For
                ' example, if group 3 holds a member of class A, choosing class B with group 3
                ' shows the warning. In edit mode with the class unchanged, the edited member
                ' itself passes because its class equals MCls.
                If ParentWin.CADPanel.Members(i).GroupNum = Mgroup AndAlso Not MCls = ParentWin.CADPanel.Members(i).MClass Then
                    MessageBox.Show(My.Resources.StrGroup & ParentWin.CADPanel.Members(i).MClass & My.Resources.StrGroupAlreadySetWarning,
                                    My.Resources.StrCaption, MessageBoxButton.OK, MessageBoxImage.Information, MessageBoxResult.OK, MessageBoxOptions.DefaultDesktopOnly)
                    Return
                End If
            Next
        End If

        ' Only new-member dialogs save their indices, which Window_Loaded and the face handler
        ' restore the next time. The string indices are converted to Short here.
        If EditCall = False Then
            ParentWin.LastClsIndex = CType(SelectedClassIndex, Short)
            ParentWin.LastFaceIndex = CType(SelectedFaceIndex, Short)
            ParentWin.LastSymmIndex = CType(SelectedSymmetryIndex, Short)
            ParentWin.LastSurfIndex = CType(SelectedSurfaceIndex, Short)
            ParentWin.LastDesgnIndex = CType(SelectedDesignIndex, Short)

        End If


        ' Setting DialogResult closes a window shown with ShowDialog and returns True to the
        ' caller, which then reads the M* fields.
        DialogResult = True

    End Sub

    ''' <summary>
    ''' Any class selection change sets this, including ones made from code before Window_Loaded
    ''' clears the flag.
    ''' </summary>
    Private Sub CmbClass_SelectionChanged(ByVal sender As Object, ByVal e As Controls.SelectionChangedEventArgs)
        IsMClassChanged = True
    End Sub

    Private Sub CmbFace_SelectedIndexChanged(ByVal sender As Object, ByVal e As Controls.SelectionChangedEventArgs)
        ' The symmetry list is rebuilt on every face change, so the choices shown always match the
        ' current face and panel type.
        SymmetryItems.Clear()

        'not applicable for flat member for these panel type
        If ParentWin.PanelType <> My.Resources.StrCableNetGrid Then
            ' InStr returns 0 when the trim text is absent. So this branch covers every type
            ' except trim, open-lap, curved and dome panels, which get a single symmetry entry
            ' instead.
            If InStr(ParentWin.PanelType, My.Resources.StrTrimPanel) = 0 And
                            ParentWin.PanelType <> My.Resources.StrOpenLapPanel And
                            ParentWin.PanelType <> My.Resources.StrCurvedPanel And
                            ParentWin.PanelType <> My.Resources.StrDomePanel Then

                ' Inside face: four entries, including symmetry about mid-thickness. The other
                ' face gets three entries, with symmetry about the central axis.
                If SelectedFace = My.Resources.StrInsideAxisFace Then
                    SymmetryItems.AddRange(New String() {My.Resources.StrAsymmetricSymm,
                                                         My.Resources.StrSymmetricAboutMidThickness,
                                                         My.Resources.StrSymmOutAxis,
                                                         My.Resources.StrSymmInAxis})
                Else
                    SymmetryItems.AddRange(New String() {My.Resources.StrAsymmetricSymm,
                                                         My.Resources.StrSymmetricAboutCentralAxis,
                                                         My.Resources.StrSymmInAxis})
                End If
            Else
                ' Trim, open-lap, curved and dome panels get a single symmetry option here;
                ' cable-net grids skip this block and get no entry from it.
                SymmetryItems.Add(My.Resources.StrSymmOutAxis)
            End If
        End If

        'new Item in Symmetry Combobox
        SymmetryItems.Add(My.Resources.StrInsideAxisFace)

        ' After the entry that every case appends, the list has 5 items for the inside face, 4 for
        ' the outside face, 2 for the single-option panel types and 1 for cable-net grids.
        If ParentWin.CADPanel.Members.Count = 0 Then
            SelectedSymmetryIndex = 0
        Else
            ' A saved index of 4 exists only in the 5-item inside list. The outside list's last
            ' index is 3, so 4 is lowered to 3 to keep the selection in range.
            If SelectedFace = My.Resources.StrOutsideAxisFace And ParentWin.LastSymmIndex = 4 Then
                ParentWin.LastSymmIndex = 3
            End If
            SelectedSymmetryIndex = CType(ParentWin.LastSymmIndex, Integer)
            ' Zeroed once restored, so the saved symmetry applies only to the first face change
            ' after a new-member OK.
            ParentWin.LastSymmIndex = 0
        End If

        ' Numbering restarts from MemberPrefix on every face change, so switching faces never
        ' skips numbers. tempMemprefix is left on the parent at the next unused number.
        ParentWin.tempMemprefix = ParentWin.MemberPrefix
        ' "M" marks that no number has been written yet, so the first number is not preceded by a
        ' comma.
        MembersNum = "M"
        ' Each member takes one number, plus a second one on the outside face. Example: prefix 5,
        ' TotalMem 2, Outside gives "5,6,7,8". Inside gives "5,6".
        For i As Integer = 1 To TotalMem
            If MembersNum = "M" Then
                MembersNum = CType(ParentWin.tempMemprefix, String)
                ParentWin.tempMemprefix += 1
            Else
                MembersNum = MembersNum & "," & CType(ParentWin.tempMemprefix, String)
                ParentWin.tempMemprefix += 1
            End If
            If SelectedFace = My.Resources.StrOutsideAxisFace Then
                MembersNum = MembersNum & "," & CType(ParentWin.tempMemprefix, String)
                ParentWin.tempMemprefix += 1
            End If
        Next
        ' Publishing the string through the property updates the bound member-number display.
        TxtMemberNum = MembersNum

    End Sub
End Class
End Namespace
