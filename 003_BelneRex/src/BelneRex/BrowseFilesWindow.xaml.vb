' Backs a file-selection dialog that loads a library path, a specs path and a specs-selection code
' from My.Settings, lets the user pick new files through open dialogs, and writes the selection
' code back on OK. The save flag and the three selection flags raise PropertyChanged only when
' their value really changes. Picked file paths go into My.Settings at once, while the selection
' code is stored only when OK is clicked.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports Microsoft.Win32
Imports MemberTopology

Namespace BelneRex
Partial Public Class BrowseFilesWindow
    Implements INotifyPropertyChanged
    Private _DefSel, _InpSel, _DynSel As Boolean
    Private _InputFilePath As String
    Public Shadows Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' CallerMemberName fills in the calling property's name, so each setter raises the event for
    ''' itself without a literal string.
    ''' </summary>
    Private Sub OnPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private _IsSaveChanges As Boolean
    Public Property IsSaveChanges() As Boolean
        Get
            Return _IsSaveChanges
        End Get

        Set(ByVal value As Boolean)
            ' Equal values return early, so listeners only hear about real changes.
            If _IsSaveChanges = value Then Return
            _IsSaveChanges = value
            OnPropertyChanged()
        End Set
    End Property

    Public Property InputFilePath As String
        Get
            Return _InputFilePath
        End Get
        Set(value As String)
            ' Ordinal comparison counts a path that differs only in case as a change, while two
            ' Nothing values count as equal and raise nothing.
            If String.Equals(_InputFilePath, value, StringComparison.Ordinal) Then Return
            _InputFilePath = value
            OnPropertyChanged()
        End Set
    End Property

    Public Property DefSel As Boolean
        Get
            Return _DefSel
        End Get
        Set(ByVal value As Boolean)
            If _DefSel = value Then Return
            _DefSel = value
            OnPropertyChanged()

        End Set
    End Property

    Public Property InpSel As Boolean
        Get
            Return _InpSel
        End Get
        Set(ByVal value As Boolean)
            If _InpSel = value Then Return
            _InpSel = value
            OnPropertyChanged()
        End Set
    End Property

    Public Property DynSel As Boolean
        Get
            Return _DynSel
        End Get
        Set(ByVal value As Boolean)
            If _DynSel = value Then Return
            _DynSel = value
            OnPropertyChanged()
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        TxtLibrary.Text = My.Settings.DefLibPath
        TxtSpecs.Text = My.Settings.DefSpecsPath
        ' Only the three known codes set a flag; any other stored value leaves all three False.
        Select Case My.Settings.SpecsSelection
            Case "dd"
                DefSel = True
            Case "ee"
                InpSel = True
            Case "ff"
                DynSel = True
        End Select
    End Sub

    Private Sub BrowseFilesWindow_Loaded(sender As Object, e As RoutedEventArgs)
        ' Precedence reads this as (Not IsOptiTower) Or IsOptiTowerOffline, so the controls are
        ' disabled only when IsOptiTower is True and IsOptiTowerOffline is False.
        TxtSpecs.IsEnabled = Not AppGlobals.ViewModel.IsOptiTower Or AppGlobals.ViewModel.IsOptiTowerOffline
        RadioOptionsPanel.IsEnabled = Not AppGlobals.ViewModel.IsOptiTower Or AppGlobals.ViewModel.IsOptiTowerOffline
    End Sub

    Private Sub BtnLibrary_Click(sender As Object, e As RoutedEventArgs)
        Dim openFileDialog = New OpenFileDialog With {
            .Title = "Select the Library",
            .InitialDirectory = Path.GetDirectoryName(My.Settings.DefLibPath),
            .Filter = "ifc files (*.ifc)|*.ifc",
            .Multiselect = False,
            .RestoreDirectory = True
        }
        Dim result = openFileDialog.ShowDialog()
        ' ShowDialog returns a nullable Boolean, and the comparison binds before Not, so only True
        ' enters the block while False or Nothing skips it.
        If Not result = False Then
            ' The setting changes before OK is pressed, so closing the window another way still
            ' keeps the new path in My.Settings.
            My.Settings.DefLibPath = openFileDialog.FileName
            TxtLibrary.Text = openFileDialog.FileName
        End If
    End Sub

    Private Sub BtnSpecs_Click(sender As Object, e As RoutedEventArgs)
        Dim openFileDialog = New OpenFileDialog With {
            .Title = "Select a specs file",
            .InitialDirectory = Path.GetDirectoryName(My.Settings.DefSpecsPath),
            .Filter = "xlsx files (*.xlsx)|*.xlsx",
            .Multiselect = False,
            .RestoreDirectory = True
        }
        Dim result = openFileDialog.ShowDialog()
        If Not result = False Then
            My.Settings.DefSpecsPath = openFileDialog.FileName
            ' The comparison runs before the text box is overwritten, so choosing the same file
            ' again leaves IsSaveChanges untouched.
            If TxtSpecs.Text <> openFileDialog.FileName Then
                IsSaveChanges = False
            End If
            TxtSpecs.Text = openFileDialog.FileName


        End If
    End Sub

    Private Sub BtnOK_Click(sender As Object, e As RoutedEventArgs)
        ' The If-ElseIf order gives DefSel priority when several flags are set; with none set, the
        ' stored code is left as it was.
        If DefSel Then
            My.Settings.SpecsSelection = "dd"
        ElseIf InpSel Then
            My.Settings.SpecsSelection = "ee"
        ElseIf DynSel Then
            My.Settings.SpecsSelection = "ff"
        End If

        IsSaveChanges = False
        Me.Close()
    End Sub

    Private Sub RdoSepcs_CheckedChanged(sender As Object, e As RoutedEventArgs)
        ' The IsLoaded check keeps Checked events raised before the window has loaded from
        ' clearing IsSaveChanges.
        If Me.IsLoaded Then
            IsSaveChanges = False
        End If
    End Sub
End Class
End Namespace
