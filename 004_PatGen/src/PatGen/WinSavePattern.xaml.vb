' Asks for a panel name and a library file before the owning window saves a pattern. On load it
' checks that the library exists and copies ParentWin.PanelName into the bound N_PanelName, so
' ParentWin must be set before the window is shown. Save_Click refuses names containing library
' markers and writes the name back to ParentWin and the path to My.Settings.SaveLibPath. It then
' scans the library so that SaveDataExists tells the caller whether the name is already present.
' The dialog closes with DialogResult True either way.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Windows.Input
Imports App.UndoBinding

Namespace PatGen
Public Class WinSavePattern
    Implements INotifyPropertyChanged
    'Implements INotifyPropertyChanged: this interface provides for automatic two way updates of notifiying items


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    ReadOnly _dialogUndoContext As New UndoBinder

    Public ParentWin As MainPWindow
    Public SaveDataExists As Boolean
    Public Property PlibPath As String
        Get
            Return _PlibPath
        End Get
        Set(value As String)
            If String.Equals(_PlibPath, value, StringComparison.Ordinal) Then Exit Property
            _PlibPath = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _PlibPath As String
    Public Property N_PanelName As String
        Get
            Return _N_PanelName
        End Get
        Set(value As String)
            If String.Equals(_N_PanelName, value, StringComparison.Ordinal) Then Exit Property
            _N_PanelName = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _N_PanelName As String

    Public Sub New()
        MyBase.New()
        ' PlibPath is set before InitializeComponent, so the bound controls start with the saved
        ' path.
        PlibPath = My.Settings.SaveLibPath 'Path to Plib, default
        InitializeComponent()
        _dialogUndoContext.HookWindow(Me)
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        'update PlibPath to current setting
        PlibPath = My.Settings.SaveLibPath

        'check if library path exists
        If Not System.IO.File.Exists(My.Settings.SaveLibPath) Then
            MsgBox(My.Resources.PLIBLoadedOpen1 & My.Settings.SaveLibPath & My.Resources.PLIBLoadedSave2, MsgBoxStyle.Critical, My.Resources.mWarning)
            PlibPath = MainPWindow.LoadLibraryFile(My.Resources.PLIBFilter)
            ' When no file is picked, the name is not loaded and RegisterRoot is skipped;
            ' Save_Click catches this case by checking PlibPath.
            If PlibPath = My.Resources.ERRORstring Then Exit Sub
        End If

        'if valid, proceed with setting up the window
        N_PanelName = ParentWin.PanelName
        TxtPanelName.Focus()
        ' The caret moves to the end so typing continues the existing name.
        TxtPanelName.CaretIndex = TxtPanelName.Text.Length
        _dialogUndoContext.RegisterRoot(Me)

    End Sub

    Private Sub Browse_Click(sender As Object, e As RoutedEventArgs)
        Dim PlibPreviousPath As String = PlibPath
        PlibPath = MainPWindow.LoadLibraryFile(My.Resources.PLIBFilter)
        If PlibPath = My.Resources.ERRORstring Then PlibPath = PlibPreviousPath
    End Sub

    Private Sub Save_Click(sender As Object, e As RoutedEventArgs)
        Dim L_PanelName As String
        ' No library was chosen at load, so there is nothing to save into.
        If PlibPath = My.Resources.ERRORstring Then
            MsgBox(My.Resources.PLIBLoadedOpen1 & My.Settings.SaveLibPath & My.Resources.PLIBLoadedSave2, MsgBoxStyle.Critical, My.Resources.mWarning)
            Exit Sub
        End If
        If N_PanelName = My.Resources.ERRORstring Then
            MsgBox(My.Resources.SaveEmptyName, MsgBoxStyle.OkOnly, My.Resources.mWarning)
            Exit Sub
        End If

        ' Names containing the panel-name, comment or end marker are refused, and the field is
        ' reset to ERRORstring so the user must type again.
        If InStr(N_PanelName, My.Resources.PLIBPanelName) > 0 _
            Or InStr(N_PanelName, My.Resources.PLIBComment) > 0 _
            Or InStr(N_PanelName, My.Resources.PLIBEnd) > 0 Then
            MsgBox(My.Resources.SaveInvalidName, MsgBoxStyle.OkOnly, My.Resources.mWarning)
            N_PanelName = My.Resources.ERRORstring
            Exit Sub
        End If

        ParentWin.PanelName = N_PanelName
        My.Settings.SaveLibPath = PlibPath
        ' This is reset before every scan so that a result from an earlier click cannot carry
        ' over.
        SaveDataExists = False

        Using OpenFileReader As StreamReader = My.Computer.FileSystem.OpenTextFileReader(My.Settings.SaveLibPath)
            Do While OpenFileReader.EndOfStream = False
                L_PanelName = OpenFileReader.ReadLine
                ' The line after each panel-type marker names a panel, either bare or starting
                ' with the panel-name prefix; both forms are compared with N_PanelName.
                If InStr(L_PanelName, My.Resources.PLIBPanelType) <> 0 Then
                    L_PanelName = OpenFileReader.ReadLine
                    If N_PanelName = L_PanelName Then
                        'le nom est trouve dans le plib, on arrete donc de le chercher
                        SaveDataExists = True
                        Me.DialogResult = True
                        ' Exit Sub inside Using still disposes the reader.
                        Exit Sub
                    ElseIf InStr(L_PanelName, My.Resources.PLIBPanelName) = 1 Then
                        ' Because the prefix sits at position 1, splitting leaves an empty element
                        ' 0 and the name in element 1; for example, the prefix followed by Door
                        ' gives "" and Door.
                        Dim line As String() = Split(L_PanelName, My.Resources.PLIBPanelName)
                        If N_PanelName = line(1) Then
                            SaveDataExists = True
                            Me.DialogResult = True
                            Exit Sub
                        End If
                    End If
                End If
            Loop
            OpenFileReader.Close()
        End Using

        ' No match means a new panel name; SaveDataExists stays False.
        Me.DialogResult = True
    End Sub

    ''' <summary>
    ''' Marking Space as handled stops the key from reaching the name text box.
    ''' </summary>
    Private Sub TextBox_HandleSpace(ByVal sender As Object, ByVal e As KeyEventArgs)
        'this subroutine disables the usage of the space bar to the user in N_PanelName.
        e.Handled = e.Key = Key.Space
    End Sub
End Class
End Namespace
