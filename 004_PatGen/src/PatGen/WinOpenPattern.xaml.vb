' Lets the user pick a panel from a pattern library text file and copies that panel's lines into
' OpenPlibText. The owner reads that text after the dialog closes with DialogResult True. On load,
' FillComboPanels scans the library and lists the line after each panel-type marker as a panel
' name. Browse_Click picks another file and rescans. Open_Click then rereads the file from the
' selected name onward.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Windows
Imports App.UndoBinding

Namespace PatGen
Public Class WinOpenPattern
    Implements INotifyPropertyChanged


    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub NotifyPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Filled by Open_Click and read by the owner after the dialog returns; lines are only appended
    ''' here, never cleared.
    ''' </summary>
    Public OpenPlibText As New StringBuilder
    Public ParentWin As MainPWindow


    Private _PanelSelected As String

    Public Property PlibPath As String
        Get
            Return _PlibPath
        End Get
        Set(value As String)
            ' The ordinal equality check stops PropertyChanged from firing when the value has not
            ' changed.
            If String.Equals(_PlibPath, value, StringComparison.Ordinal) Then Exit Property
            _PlibPath = value
            NotifyPropertyChanged()
        End Set
    End Property

    Private _PlibPath As String

    Public Property PanelSelected As String
        Get
            Return _PanelSelected
        End Get
        Set(ByVal value As String)
            If String.Equals(_PanelSelected, value, StringComparison.Ordinal) Then Exit Property
            _PanelSelected = value
            NotifyPropertyChanged()
        End Set
    End Property

    ReadOnly _dialogUndoContext As New UndoBinder

    Public Sub New()
        MyBase.New()
        InitializeComponent()
        _dialogUndoContext.HookWindow(Me)
        PlibPath = My.Settings.OpenLibPath
    End Sub
    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        FillComboPanels()
        _dialogUndoContext.RegisterRoot(Me)
    End Sub
    Private Sub Browse_Click(sender As Object, e As RoutedEventArgs)
        Dim PlibPreviousPath As String = PlibPath
        PlibPath = MainPWindow.LoadLibraryFile(My.Resources.PLIBFilter)
        ' When the picker returns the ERRORstring resource, the earlier path is restored before
        ' the combo is refilled.
        If PlibPath = My.Resources.ERRORstring Then PlibPath = PlibPreviousPath
        FillComboPanels()
    End Sub

    Private Sub Open_Click(sender As Object, e As RoutedEventArgs)

        Dim ReadText As String
        ' IsCorrect works as a small state: 0 before the selected name is seen, 1 while copying
        ' its lines, and 2 once the next panel-type marker ends the block.
        Dim IsCorrect As Integer = 0

        If PanelSelected Is Nothing Then Exit Sub
        Using OpenFileReader As StreamReader = My.Computer.FileSystem.OpenTextFileReader(My.Settings.OpenLibPath)
            Do While OpenFileReader.EndOfStream = False
                ReadText = OpenFileReader.ReadLine
                If ReadText = PanelSelected Then IsCorrect = 1
                ' Example: with the lines marker, A, x, y, marker, B and A selected, A, x and y
                ' are appended and reading stops at the second marker; the last panel in the file
                ' is copied to end of file.
                If (IsCorrect = 1) And InStr(ReadText, My.Resources.PLIBPanelType) Then IsCorrect = 2
                If IsCorrect = 1 Then OpenPlibText.AppendLine(ReadText)
                If IsCorrect = 2 Then Exit Do
            Loop
            OpenFileReader.Close()
        End Using

        ' DialogResult is set True even when the name was not found, in which case OpenPlibText is
        ' left unchanged.
        Me.DialogResult = True
    End Sub

    Private Sub FillComboPanels()

        Dim ReadText As String

        CmbPanelList.Focus()
        PlibPath = My.Settings.OpenLibPath

        ' A missing library prompts the user to pick one; if the pick returns ERRORstring, the
        ' combo keeps its old items.
        If Not System.IO.File.Exists(My.Settings.OpenLibPath) Then
            MsgBox(My.Resources.PLIBLoadedOpen1 & My.Settings.OpenLibPath & My.Resources.PLIBLoadedOpen2, MsgBoxStyle.Critical, My.Resources.mWarning)
            PlibPath = MainPWindow.LoadLibraryFile(My.Resources.PLIBFilter)
            If PlibPath = My.Resources.ERRORstring Then Exit Sub
        End If

        Using OpenFileReader As StreamReader = My.Computer.FileSystem.OpenTextFileReader(My.Settings.OpenLibPath)
            CmbPanelList.Items.Clear()
            Dim PanelTypeList As New List(Of String)
            Do While OpenFileReader.EndOfStream = False
                ReadText = OpenFileReader.ReadLine
                ' A panel's name sits on the line after its panel-type marker, so the next line is
                ' read and listed; the names are sorted before display.
                If InStr(ReadText, My.Resources.PLIBPanelType) <> 0 Then
                    ReadText = OpenFileReader.ReadLine
                    PanelTypeList.Add(ReadText)
                End If
            Loop
            OpenFileReader.Close()

            PanelTypeList.Sort()

            'Display panel options
            For Each _line In PanelTypeList
                CmbPanelList.Items.Add(_line)
            Next
        End Using
    End Sub
End Class
End Namespace
